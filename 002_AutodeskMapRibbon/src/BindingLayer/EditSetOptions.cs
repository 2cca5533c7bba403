/*
 * Keeps a single WPF dependency object in step with the option values held by a RuleEventOption
 * wrapper, so ribbon controls can bind to them as boolean properties. Events raised by the option
 * object push new values into the dependency properties, and the static property-changed callbacks
 * write values set from the ribbon back to the option object. Each property's default is read from
 * Instance.m_Option while the property is registered, so registering the first property creates
 * the singleton. The auto-update-edits checked state is also reread whenever a document becomes
 * current, and a change to it made from the ribbon is applied by sending a command.
 */
using System;
using System.Windows;

using Autodesk.AutoCAD.ApplicationServices;
using AcMapRibbonWrapper;


namespace Autodesk.Map.Ribbon.BindingLayer
{
  public class EditSetOptions : DependencyObject
  {

    /// <summary>
    /// Registered under the name "IsIgnoreRules". The default is read from the option object, and
    /// OnIgnoreRulePropertyChanged writes later changes back to it.
    /// </summary>
    public static DependencyProperty IgnoreRulesProperty = DependencyProperty.Register("IsIgnoreRules", typeof(bool), typeof(EditSetOptions), new PropertyMetadata(Instance.m_Option.GetIgnoreRuleOptionChanged(), new PropertyChangedCallback(OnIgnoreRulePropertyChanged)));
    public bool IsIgnoreRules
    {
      get { return (bool)GetValue(IgnoreRulesProperty); }
      set { SetValue(IgnoreRulesProperty, value); }
    }

    public static DependencyProperty AutoCheckOutProperty = DependencyProperty.Register("AutoCheckOut", typeof(bool), typeof(EditSetOptions), new PropertyMetadata(Instance.m_Option.GetAutoCheckOutEnabled(), new PropertyChangedCallback(OnAutoCheckOutPropertyChanged)));
    public static DependencyProperty AutoUpdateEditsProperty = DependencyProperty.Register("AutoUpdateEdits", typeof(bool), typeof(EditSetOptions), new PropertyMetadata(Instance.m_Option.GetAutoUpdateEditsChecked(), new PropertyChangedCallback(OnAutoUpdateEditsPropertyChanged)));

    /// <summary>
    /// This property has no changed callback. Only OnAutoUpdateEditsOptionChanged sets it, so its
    /// value flows from the option object to the ribbon and is never written back.
    /// </summary>
    public static DependencyProperty AutoUpdateEditsEnableProperty = DependencyProperty.Register("AutoUpdateEditsEnable", typeof(bool), typeof(EditSetOptions), new PropertyMetadata(Instance.m_Option.GetAutoUpdateEditsEnabled()));
    public static DependencyProperty ArcTessellationProperty = DependencyProperty.Register("ArcTessellationEnable", typeof(bool), typeof(EditSetOptions), new PropertyMetadata(Instance.m_Option.GetArcTessellationEnabled(), new PropertyChangedCallback(OnArcTessellationPropertyChanged)));

    /// <summary>
    /// Holds the real option state. It is created once in the constructor, and the static callbacks
    /// reach it through Instance.
    /// </summary>
    private RuleEventOption m_Option;
    public static EditSetOptions _instance;
    public static EditSetOptions Instance
    {
      get
      {
        // Created on first access. The registration of IgnoreRulesProperty above is normally that
        // first access.
        if (_instance == null)
        {
          _instance = new EditSetOptions();
        }
        return _instance;
      }
    }

    /// <summary>
    /// Rereads the checked state after every document switch, so the bound control shows what the
    /// option object reports for the new current document.
    /// </summary>
    private void DocumentManager_DocumentBecameCurrent(object sender, DocumentCollectionEventArgs e)
    {
      IsAutoUpdateEditsChecked = m_Option.GetAutoUpdateEditsChecked();
    }
    
    /// <summary>
    /// Private, so Instance is the only way to get an object. It subscribes to all five option
    /// events and to the document manager.
    /// </summary>
    private EditSetOptions()
    {
      m_Option = new RuleEventOption();
      m_Option.OnIgnoreRuleOptionChanged += new RuleEventOption.IgnoreRuleOptionChangedHandler(OnIgnoreRuleOptionChanged);
      m_Option.OnAutoCheckOutOptionChanged += new RuleEventOption.AutoCheckOutOptionChangedHandler(OnAutoCheckOutOptionChanged);
      m_Option.OnAutoUpdateEditsOptionChanged += new RuleEventOption.AutoUpdateEditsOptionChangedHandler(OnAutoUpdateEditsOptionCheckChanged);
      m_Option.OnAutoUpdateEditsOptionEnableChanged += new RuleEventOption.AutoUpdateEditsOptionEnableChangedHandler(OnAutoUpdateEditsOptionChanged);
      m_Option.OnArcTessellationOptionChanged += new RuleEventOption.ArcTessellationOptionChangedHandler(OnArcTessellationOptionChanged);
      Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentBecameCurrent += new DocumentCollectionEventHandler(DocumentManager_DocumentBecameCurrent);
    }

    #region IgnoreRuleoption
    private void OnIgnoreRuleOptionChanged(bool bIgnore)
    {
      this.IsIgnoreRules = bIgnore;
    }
    /// <summary>
    /// WPF calls this only when the effective value changes. When OnIgnoreRuleOptionChanged assigns
    /// the value the property already holds, nothing is written back to the option object.
    /// </summary>
    static void OnIgnoreRulePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        Instance.m_Option.SetIgnoreRuleOptionChanged((bool)(e.NewValue));
    }
    #endregion

    #region ArcTessellationoption  
    public bool IsArcTessellation
    {
      get { return (bool)GetValue(ArcTessellationProperty); }
      set { SetValue(ArcTessellationProperty, value); }
    }
    private void OnArcTessellationOptionChanged(bool bEnabled)
    {
      this.IsArcTessellation = bEnabled;
    }
    /// <summary>
    /// After the value is stored, the ribbon accessor is notified and a new AcMapRibbonWP refreshes
    /// the arc segmentation state.
    /// </summary>
    static void OnArcTessellationPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      Instance.m_Option.SetArcTessellationEnabled((bool)(e.NewValue));
      Autodesk.Spatial.Studio.UI.RibbonAccessor.NotifyTessellateOptionChanged(); 
      new AcMapRibbonWP().SetArcSegmentationState();
    }
    #endregion

    #region AutoCheckOutoption
    public bool IsAutoCheckOutEnabled
    {
      get { return (bool)GetValue(AutoCheckOutProperty); }
      set { SetValue(AutoCheckOutProperty, value); }
    }

    private void OnAutoCheckOutOptionChanged(bool bEnabled)
    {
      this.IsAutoCheckOutEnabled = bEnabled;
    }
    static void OnAutoCheckOutPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      Instance.m_Option.SetAutoCheckOutEnabled((bool)(e.NewValue));
    }
    #endregion

    #region AutoUpdateEditsoption
    public bool IsAutoUpdateEditsEnabled
    {
      get { return (bool)GetValue(AutoUpdateEditsEnableProperty); }
      set { SetValue(AutoUpdateEditsEnableProperty, value); }
    }

    public bool IsAutoUpdateEditsChecked
    {
      get { return (bool)GetValue(AutoUpdateEditsProperty); }
      set { SetValue(AutoUpdateEditsProperty, value); }
    }
    /// <summary>
    /// The enable flag can be reported on a thread other than the ribbon's. CheckAccess picks
    /// between running the update directly and queuing it. If the enable state changes, the checked
    /// state is also reread. Example: the property is enabled and bEnabled is false, so enabled
    /// becomes false and checked is refreshed. If the state is unchanged and enabled, only the
    /// checked state is synchronised. If it is unchanged and disabled, nothing happens.
    /// </summary>
    private void OnAutoUpdateEditsOptionChanged(bool bEnabled)
    {
      if (this.CheckAccess())
      {
        //if the Ribbon is running under this thread
        if (this.IsAutoUpdateEditsEnabled != bEnabled)
        {
          this.IsAutoUpdateEditsEnabled = bEnabled;
          this.IsAutoUpdateEditsChecked = Instance.m_Option.GetAutoUpdateEditsChecked();

        }
        else if (bEnabled)
        {
          bool autoupdateedit = Instance.m_Option.GetAutoUpdateEditsChecked();
          if (this.IsAutoUpdateEditsChecked != autoupdateedit)
          {
            this.IsAutoUpdateEditsChecked = autoupdateedit;
          }
        }
      }
      else
      {
        //else we need to ask the Ribbon thread to do the job
        Dispatcher.BeginInvoke((Action)(() =>
        {
          if (this.IsAutoUpdateEditsEnabled != bEnabled)
          {
            this.IsAutoUpdateEditsEnabled = bEnabled;
            this.IsAutoUpdateEditsChecked = Instance.m_Option.GetAutoUpdateEditsChecked();

          }
          else if (bEnabled)
          {
            bool autoupdateedit = Instance.m_Option.GetAutoUpdateEditsChecked();
            if (this.IsAutoUpdateEditsChecked != autoupdateedit)
            {
              this.IsAutoUpdateEditsChecked = autoupdateedit;
            }
          }
        }));
      }
    }

    /// <summary>
    /// Setting the property here triggers OnAutoUpdateEditsPropertyChanged. That callback finds the
    /// value equal to the option object's and sends no command.
    /// </summary>
    private void OnAutoUpdateEditsOptionCheckChanged(bool bChecked)
    {
      if (this.IsAutoUpdateEditsChecked != bChecked)
      {
        this.IsAutoUpdateEditsChecked = bChecked;
      }
    }

    /// <summary>
    /// A value that matches the option object came from the option side and is ignored. A value
    /// that differs was set from the ribbon. It is not stored directly; the _MAPEDITSETAUTO command
    /// is sent to the active document, and the trailing newline submits it. Example: the option is
    /// false and the user sets true, so the values differ and the command is sent.
    /// </summary>
    static void OnAutoUpdateEditsPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      if ((bool)e.NewValue != Instance.m_Option.GetAutoUpdateEditsChecked())
      {
        // The arguments are activate = true, wrapUpInactiveDoc = false and echoCommand = false.
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("_MAPEDITSETAUTO\n", true, false, false);
      }
    }
    #endregion

  }
}
