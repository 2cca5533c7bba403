/*
 * Shows the symbol or label instances of the current style tab as a scrollable ribbon list whose
 * data context is a SymbolInstanceItemCollection. When the control loads, and whenever the
 * geometry panel's selected geometry type changes, it filters the top-level items and restores the
 * selection. The selection comes from the index stored in StyleRibbonInfoAccessor, or failing that
 * from the first selectable child of the first visible top-level item, and the list then scrolls
 * to the top. A toggle button moves the same ScrollViewer between the ribbon panel and a popup to
 * give a taller list. Another button opens the composite theming dialog for the selected composite
 * style, with update regen suppressed on the current rule while the dialog is set up. Mouse
 * presses on items are swallowed while an AutoCAD command runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using System.Windows.Input;
using System.Windows.Shapes;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;
using Autodesk.Gis.Utility;
using Autodesk.Spatial.Studio.UI;
using Autodesk.Spatial.Studio.UI.Command;
using Autodesk.Spatial.Studio.UI.Forms;
using Autodesk.Spatial.Studio.UI.ObjectModels;
using Autodesk.Spatial.Studio.UI.Style;
using Autodesk.Spatial.Studio.UI.StyleEditor;
using Autodesk.Spatial.Studio.UI.StyleEditor.Theming;
using System.Runtime.InteropServices;

namespace Autodesk.Map.Ribbon
{
  /// <summary>
  /// Interaction logic for SymbolInstanceBrowserControl.xaml
  /// </summary>
  public partial class SymbolInstanceBrowserControl : UserControl
  {
    /// <summary>
    /// A native entry point, called each time before the theming dialog is created.
    /// </summary>
    [DllImport("AcMapStyleUIStarter.dll", CallingConvention = CallingConvention.StdCall)]
    private static extern void PreprareThemeEditorForRibbon();

    /// <summary>
    /// Keep in step with the MaxHeight of 66 in the XAML. RadioButton_Checked takes it as the
    /// visible band.
    /// </summary>
    private const double ScrollViewMaxHeight_Collapsed = 66.0;
    /// <summary>
    /// The scroller's maximum height while it lives in the popup. The collapsed value is restored
    /// when it returns to the ribbon.
    /// </summary>
    private const double ScrollViewMaxHeight_Expanded = 220.0;
    public bool IsForTextSymbols
    {
      get { return (bool)GetValue(IsForTextSymbolsProperty); }
      set { SetValue(IsForTextSymbolsProperty, value); }
    }
    /// <summary>
    /// Chooses the label path or the symbol path. The label path filters by selectable number and
    /// uses the stored label index; the symbol path filters by geometry type and uses the stored
    /// symbol index. This is separate from IsTextLayer, which reads the current layer.
    /// </summary>
    public static readonly DependencyProperty IsForTextSymbolsProperty =
        DependencyProperty.Register("IsForTextSymbols", typeof(bool), typeof(SymbolInstanceBrowserControl), new UIPropertyMetadata(false));
    /// <summary>
    /// One command handler per control, passed to every theming dialog this control opens.
    /// </summary>
    Autodesk.Spatial.Studio.UI.Command.CommandHandler cmdHandler = new Autodesk.Spatial.Studio.UI.Command.CommandHandler();
    public SymbolInstanceBrowserControl()
    {
      InitializeComponent();

      // The button stays disabled unless Loaded runs. The early returns below skip hooking Loaded
      // when there is no style tab or vector layer definition, or when a non-text layer has no
      // geometry panel.
      this.btnShowThemeEditor.IsEnabled = false;
      StyleTabContext styleTabContext = StyleRibbonTabContextManager.CurrentStyleTab;
      if (styleTabContext == null || StyleRibbonInfoAccessor.CurrentVectorLayerDef == null)
        return;
      if (!IsTextLayer && styleTabContext.GeometryPanelContext == null)
        return;

      this.Loaded += new RoutedEventHandler(SymbolInstanceBrowserControl_Loaded);
      // Text layers never subscribe to geometry changes. They select a node only once, when the
      // control loads.
      if (!IsTextLayer)
        styleTabContext.GeometryPanelContext.SelectedGeometryTypeChanged += new StyleTabGeometryPanelContext.SelectedGeometryChangedHandler(GeometryTabContext_SelectedGeometryChanged);
    }
 
    private void SymbolInstanceBrowserControl_Loaded(object sender, RoutedEventArgs e)
    {
      this.btnShowThemeEditor.IsEnabled = this.IsThemeEditorButtonEnabled;
      SymbolInstanceItemCollection coll;
      // Text layers skip the geometry filtering and the scroller height setup. A null data context
      // is allowed here because SelectDefaultNode returns on null.
      if (IsTextLayer)
      {
        coll = this.DataContext as SymbolInstanceItemCollection;
        this.SelectDefaultNode(coll);
        return;
      }

      this.scroller.MaxHeight = SymbolInstanceBrowserControl.ScrollViewMaxHeight_Collapsed;
      StyleTabContext styleTabContext = StyleRibbonTabContextManager.CurrentStyleTab;
      if (styleTabContext == null || styleTabContext.GeometryPanelContext == null)
        return;
      StyleTabGeometryPanelContext geoTabContext = styleTabContext.GeometryPanelContext;
      // If no geometry type has been chosen yet, one is taken from the check states in the order
      // point, line, polygon. Example: line and polygon both checked gives LineString. If none is
      // checked, the type stays NoGeometry.
      if (geoTabContext.CurrentGeometryType == GeometryContextType.NoGeometry)
      {
        GeometryContextType selType = GeometryContextType.NoGeometry;
        if (geoTabContext.PointContext != null && geoTabContext.PointContext.IsChecked)
          selType = GeometryContextType.Point;
        else if (geoTabContext.LineContext != null && geoTabContext.LineContext.IsChecked)
          selType = GeometryContextType.LineString;
        else if (geoTabContext.PolygonContext != null && geoTabContext.PolygonContext.IsChecked)
          selType = GeometryContextType.Polygon;
        geoTabContext.CurrentGeometryType = selType;
      }
      // Runs the same path as a geometry change event, so the initial state matches a later
      // switch.
      this.GeometryTabContext_SelectedGeometryChanged(geoTabContext.CurrentGeometryType);
    }

    private void GeometryTabContext_SelectedGeometryChanged(GeometryContextType selGeoType)
    {
      this.btnShowThemeEditor.IsEnabled = this.IsThemeEditorButtonEnabled;
      SymbolInstanceItemCollection coll = this.DataContext as SymbolInstanceItemCollection;
			if (coll == null) 
			{
				return;
			}

      bool hasVisibleItem = false;
      foreach (SymbolInstanceBrowserItemContext item in coll)
      {
        // Only top-level items are filtered. Deeper items are left untouched by this loop.
        if (item.TreeLevel > 0)
          continue;
        if (IsForTextSymbols)
        {
          if (item.UpdateVisibilityBySelectableNumber(selGeoType))
            hasVisibleItem = true;
        }
        else
          item.UpdateVisibilityByGeometryType(selGeoType);
      }

      // If no label item stayed visible, the first item of the collection is forced visible so the
      // list is not empty. Example: three items all hidden for Polygon means the first one is
      // shown.
      if(IsForTextSymbols && !hasVisibleItem)
      {
        if (coll.Count > 0)
        {
          SymbolInstanceBrowserItemContext item = coll.First();
          item.SetItemVisible();
        }
      }

      // The stored index is kept per geometry type. Null means nothing is stored, so the default
      // node is selected instead.
      int? selIndex = IsForTextSymbols ? StyleRibbonInfoAccessor.GetCurrentLabelIndexSelection(selGeoType) : StyleRibbonInfoAccessor.GetCurrentSymbolIndexSelection(selGeoType);
      if (selIndex != null)
        SelectNodeByIndex(coll, selIndex);
      else
        this.SelectDefaultNode(coll);

      this.scroller.ScrollToTop();
    }

    /// <summary>
    /// Looks only at the items of the passed collection, not their children. The first selectable
    /// item whose instance index equals index is checked. If none matches, or index is null, the
    /// default node is selected.
    /// </summary>
    private void SelectNodeByIndex(SymbolInstanceItemCollection items,int? index)
    {
      if (index != null)
      {
        foreach (SymbolInstanceBrowserItemContext item in items)
        {
          SymbolInstanceBrowserSelectableItemContext selectableItem = item as SymbolInstanceBrowserSelectableItemContext;
          if (selectableItem != null && selectableItem.SimpleSymbolInstance.Index == index)
          {
            selectableItem.SimpleSymbolInstance.IsChecked = true;
            return;
          }
        }
      }
      SelectDefaultNode(items);
    }

    /// <summary>
    /// Arbitrarily select the first visible symbol instance.
    /// </summary>
    private void SelectDefaultNode(SymbolInstanceItemCollection coll)
    {
      if (coll == null)
        return;

      // Takes the first visible top-level item that has children. If there is none, the stored
      // rule view model for labels or for symbols is cleared instead.
      foreach (SymbolInstanceBrowserItemContext item in coll)
      {
        if (item.TreeLevel == 0 && item.Children.Count > 0 && item.Visibility == Visibility.Visible)
        {
          SelectDefaultNode(item);
          return;
        }
      }

      if (IsForTextSymbols)
        StyleRibbonInfoAccessor.CurrentLabelRuleVM = null;
      else
        StyleRibbonInfoAccessor.CurrentSymbolRuleVM = null;
      return;
    }

    private void SelectDefaultNode(SymbolInstanceBrowserItemContext item)
    {
      if (item == null)
        return;

      SymbolInstanceBrowserSelectableItemContext currentSelectable = null;
      SymbolInstanceBrowserSelectableItemContext firstSelectable = null;
      GetCurrentAndFirstSelectableItems(item, ref currentSelectable, ref firstSelectable);
      // If a descendant is already checked, it is not checked again; only its editing panel is
      // refreshed. Otherwise the first selectable descendant is checked. If there is neither,
      // nothing changes.
      if (currentSelectable != null)
      {
        //
        // Update the symbol edit panel.
        currentSelectable.SimpleSymbolInstance.UpdateSymbolEditingPanelVisibility();
        currentSelectable.SimpleSymbolInstance.UpdateSymbolEditingPanelContent();
      }
      else if (firstSelectable != null)
      {
        firstSelectable.SimpleSymbolInstance.IsChecked = true;
      }
    }

    /// <summary>
    /// Collect the first and the current (selected) selectable item
    /// </summary>
    private void GetCurrentAndFirstSelectableItems(SymbolInstanceBrowserItemContext item,
                                                              ref SymbolInstanceBrowserSelectableItemContext currentSelectable,
                                                              ref SymbolInstanceBrowserSelectableItemContext firstSelectable)
    {
      // Walks the tree depth-first, visiting each child before its descendants, and stops as soon
      // as both results are set. firstSelectable is set on the first selectable item met, so
      // currentSelectable ends up as the first checked item in walk order. Example: children A
      // (unchecked) then B (checked) give first A and current B, and B's descendants are never
      // visited.
      if (item == null)
        return;

      foreach (SymbolInstanceBrowserItemContext childItem in item.Children)
      {
        if (childItem is SymbolInstanceBrowserSelectableItemContext)
        {
          SymbolInstanceBrowserSelectableItemContext selectableItem = childItem as SymbolInstanceBrowserSelectableItemContext;
          if (firstSelectable == null)
            firstSelectable = selectableItem;
          if (selectableItem.SimpleSymbolInstance.IsChecked)
            currentSelectable = selectableItem;
        }

        if (firstSelectable != null && currentSelectable != null)
          return;

        //
        // Process the child item.
        this.GetCurrentAndFirstSelectableItems(childItem, ref currentSelectable, ref firstSelectable);

        if (firstSelectable != null && currentSelectable != null)
          return;
      }
    }
    
    private void upBtn_Click(object sender, RoutedEventArgs e)
    {
      scroller.PageUp();
    }

    private void downBtn_Click(object sender, RoutedEventArgs e)
    {
      scroller.PageDown();
    }

    private void popUpBtn_Checked(object sender, RoutedEventArgs e)
    {
      popUpBtn_CheckedChanged();
    }

    private void popUpBtn_Unchecked(object sender, RoutedEventArgs e)
    {
      popUpBtn_CheckedChanged();
    }
    
    private void popUpBtn_CheckedChanged()
    {
      // A null (indeterminate) check state is ignored.
      if (popUpBtn.IsChecked == null)
        return;

      bool isExpanded = popUpBtn.IsChecked.Value;
      if (isExpanded)
      {
        // The scroller is detached from one holder before it is attached to the other, because a
        // WPF element can have only one parent. Collapsing does the same in reverse: it clears the
        // popup child first.
        this.ribbonContentHolder.Children.Remove(scroller);
        // The popup is made 2 pixels wider and 25 pixels taller than the control. The -1 offsets
        // move it up and left so it overlaps the control's edge.
        this.Popup.MinWidth = this.ActualWidth + 2;
        this.Popup.MinHeight = this.ActualHeight + 25.0;
        this.Popup.VerticalOffset = -1;
        this.Popup.HorizontalOffset = -1;
        scroller.VerticalScrollBarVisibility = ScrollBarVisibility.Visible;
        scroller.MaxHeight = SymbolInstanceBrowserControl.ScrollViewMaxHeight_Expanded;
        popupContentHolder.Child = scroller;
        this.itemList.BorderThickness = new Thickness(0, 0, 0, 1);

      }
      else
      {
        popupContentHolder.Child = null;
        this.ribbonContentHolder.Children.Add(scroller);
        scroller.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden;
        scroller.Visibility = Visibility.Visible;
        scroller.MaxHeight = SymbolInstanceBrowserControl.ScrollViewMaxHeight_Collapsed;
        this.itemList.BorderThickness = new Thickness(0);
      }
    }
    
    #region Theme Editor
    /// <summary>
    /// True only when a layer definition, a style tab, a style context and a selected composite
    /// style with at least one rule all exist. The first rule's symbolization must also be neither
    /// annotation nor one that resolves to no single geometry. Only that first rule is examined.
    /// </summary>
    public bool IsThemeEditorButtonEnabled
    {
      get 
      {
        if( StyleRibbonInfoAccessor.CurrentVectorLayerDef == null
            || StyleRibbonTabContextManager.CurrentStyleTab == null
            || StyleRibbonInfoAccessor.CurrentStyleContext == null)
          return false;

        CompositeStyleViewModel compositeStyleVM = LayerUtil.GetSelectedCompositeTypeStyle(IsTextLayer);
        if (compositeStyleVM == null || compositeStyleVM.CompositeTypeStyle == null)
          return false;

        if (compositeStyleVM.CompositeTypeStyle != null && compositeStyleVM.CompositeTypeStyle.CompositeRules.Count > 0)
        {
          CompositeSymbolization compSymb = compositeStyleVM.CompositeTypeStyle.CompositeRules[0].CompositeSymbolization;
          bool isDefaultStyle = StandardSymbols.SymbolizationIsAnnotation(StyleRibbonInfoAccessor.CurrentStyleContext.UtilityContext, compSymb) ||
                                 GeometryContextType.NoGeometry == SymbolizationHelper.SymbolizationForSingleGeometry(compSymb);
          return !isDefaultStyle; 
        }
        return false;
      }
    }

		private void btnShowThemeEditor_Click(object sender, RoutedEventArgs e)
		{
		  // The layer definition is refreshed first, so the checks and the dialog contents below
		  // read the current state.
		  StyleRibbonTabContextManager.ForceUpdateLayerDefinition();
		  if( StyleRibbonInfoAccessor.CurrentVectorLayerDef == null
		  	|| StyleRibbonInfoAccessor.CurrentStyleContext == null
		  	|| StyleRibbonTabContextManager.CurrentStyleTab  == null )
		  	return ;

		  CompositeStyleViewModel compositeStyleVM = LayerUtil.GetSelectedCompositeTypeStyle(IsTextLayer);
		  if( compositeStyleVM == null || compositeStyleVM.CompositeTypeStyle == null)
        return;

        PreprareThemeEditorForRibbon();
        CompositeThemingDialog dlg = new CompositeThemingDialog(cmdHandler);
		
        dlg.SetContents(StyleRibbonInfoAccessor.CurrentVectorLayerDef, compositeStyleVM.CompositeTypeStyle, StyleRibbonInfoAccessor.CurrentStyleContext );
        dlg.Visible = false;

        // The symbol rule view model is preferred over the label one. The value returned by
        // SuppressUpdateRegen is handed back to ActivateUpdateRegen after the dialog.
        CompositeRuleViewModel compRuleVm = null;
        int suppress = 0;
        if (StyleRibbonInfoAccessor.CurrentSymbolRuleVM != null)
        {
          compRuleVm = StyleRibbonInfoAccessor.CurrentSymbolRuleVM;
        }
        else if (StyleRibbonInfoAccessor.CurrentLabelRuleVM != null)
        {
          compRuleVm = StyleRibbonInfoAccessor.CurrentLabelRuleVM;
        }

        if (null != compRuleVm)
          suppress = compRuleVm.SuppressUpdateRegen();

        // The flag is true only while the dialog is set up and run from the ribbon, then reset.
        StyleRibbonInfoAccessor.IsChangeFromEditorByRibbon = true;
        FormsUtilities.SetupDialog(dlg);
        if (null != compRuleVm)
          compRuleVm.ActivateUpdateRegen(suppress);

        StyleRibbonInfoAccessor.IsChangeFromEditorByRibbon = false;
		}
    #endregion Theme Editor
    
    private void Item_Selected(object sender, RoutedEventArgs e)
    {
      // Choosing an item closes the expanded popup.
      this.Popup.IsOpen = false;
    }

    private bool IsTextLayer
    {
      get
      {
        // A null value (layer kind unknown) is treated as not a text layer.
        bool? isTextLayer = StyleRibbonInfoAccessor.IsCurrentLayerText;
        if (isTextLayer == null)
          return false;
        return StyleRibbonInfoAccessor.IsCurrentLayerText.Value;
      }
    }


    private void RadioButton_Checked(object sender, RoutedEventArgs e)
    {
      //
      // To scroll the newly selected control to the top of the scroll view.
      //
      RadioButton button = sender as RadioButton;
      if (button == null)
        return;

      object data = button.DataContext;
      if (data == null)
        return;

      // The generator returns null when no container exists for the item, and the method then does
      // nothing.
      FrameworkElement container = this.itemList.ItemContainerGenerator.ContainerFromItem(data) as FrameworkElement;
      if (container == null)
        return;

      // The item's top-left corner in itemList coordinates. Its Y value is compared with the
      // scroller's vertical offset below.
      Point relativeLocation = container.TranslatePoint(new Point(0, 0), this.itemList);
      // The visible band is taken as ScrollViewMaxHeight_Collapsed (66 pixels). At offset 40,
      // an item at Y 80 lies inside it (40 < 80 < 106) and nothing moves. An item at Y 120 is
      // scrolled to offset 120.
      if (this.scroller.VerticalOffset < relativeLocation.Y && this.scroller.VerticalOffset + ScrollViewMaxHeight_Collapsed
                  > relativeLocation.Y)
        return;
      this.scroller.ScrollToVerticalOffset(relativeLocation.Y);
    }

    private void RadioButton_PreviewMouseDown(object sender, MouseButtonEventArgs e)
    {
      // Marking the press handled keeps it from reaching the radio button, so the selection cannot
      // change while an AutoCAD command is in progress.
      if (LayerUtil.IsAcadCommandInProgress())
        e.Handled = true;
    }

   }
}
