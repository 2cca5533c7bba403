using System;
using System.ComponentModel;
using System.Windows;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;
using Autodesk.Spatial.Studio.UI;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Collected symbol definition info, could be used for symbol-editing-purpose class initialization
    /// </summary>
    public class SimpleSymbolDefinitionContext : DependencyObject, INotifyPropertyChanged
    {
        public static readonly DependencyProperty IsCheckedProperty =
            DependencyProperty.Register("IsChecked", typeof(bool), typeof(SimpleSymbolDefinitionContext),
            new FrameworkPropertyMetadata(false, new PropertyChangedCallback(OnIsCheckedChanged)));

        /// <summary>
        /// ownerRule must be non-null. Building a context makes its instance the rule's
        /// SelectedInstance, so when several contexts share a rule the last one built stays
        /// selected.
        /// </summary>
        public SimpleSymbolDefinitionContext(
            string name,
            GeometryContextType type,
            SymbolInstanceViewModel mgVM,
            CompositeRuleViewModel ownerRule,
            SymbolEditingPanelContext editingPanel,
            StyleTabPanelContextBase parentPanel,
            int index)
        {
            Name = name;
            GeometryType = type;

            MgSymbolInstVM = mgVM;

            // if not explicitly set SelectedInstance, the editing panel will hold reference to a COPY of current symbol instance,
            // any change comibg from this editing panel will not be submitted to underlying Editor but only itself.
            ownerRule.SelectedInstance = MgSymbolInstVM;

            // if not explicitly set HoldingRibbonPanel, the editing panel will never show on panel visibility check operation from the panel
            HoldingRibbonPanel = parentPanel;

            EditingPanelContext = editingPanel;

            Index = index;
        }

        public SymbolEditingPanelContext EditingPanelContext
        {
            get;
            private set;
        }

        /// <summary>
        /// Used to notify panel visibility changes
        /// </summary>
        public StyleTabPanelContextBase HoldingRibbonPanel
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets or sets whether selected. used for binding
        /// </summary>
        public bool IsChecked
        {
            get
            {
                return (bool)GetValue(IsCheckedProperty);
            }
            set
            {
                // This is true only when the value is unchanged. A change fires
                // OnIsCheckedChanged, which already does the refresh. An unchanged value fires no
                // callback, so the setter refreshes itself and re-checking a checked item reloads
                // the panel. Bindings and direct SetValue calls skip this setter.
                bool shouldMakeCall = (bool)GetValue(IsCheckedProperty) == value;
                // Exceptions from SetValue, including those thrown inside the change callback, are
                // swallowed and the refresh is skipped.
                try
                {
                    SetValue(IsCheckedProperty, value);
                }
                catch (Exception)
                {
                    return;
                }

                if (!shouldMakeCall)
                {
                    return;
                }

                if (value)
                {
                    UpdateSymbolEditingRelatedInfo(this);
                }
            }
        }

        /// <summary>
        /// Gets display name
        /// </summary>
        public string Name
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets geometry type
        /// </summary>
        public GeometryContextType GeometryType
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets symbol instance index
        /// </summary>
        public int Index
        {
            get;
            private set;
        }

        /// <summary>
        /// Easier: gets mapguide symbol instance view model for advanced editing
        /// </summary>
        public SymbolInstanceViewModel MgSymbolInstVM
        {
            get;
            private set;
        }

        /// <summary>
        /// IsChecked property now bound with IsSelected property in view model,
        /// thus, the UI will update accordingly
        /// we here need to change the rule simple-mode primary symbol instance index
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        private static void OnIsCheckedChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            SimpleSymbolDefinitionContext ctx = d as SimpleSymbolDefinitionContext;
            if (ctx == null)
            {
                return;
            }

            // Unchecking leaves the spatial index selection and the editing panel as they were.
            if (!((bool)e.NewValue).Equals(true))
            {
                // removed from panel or unselected
                return;
            }

            UpdateSymbolEditingRelatedInfo(ctx);
        }

        /// <summary>
        /// HoldingRibbonPanel, its VecScaleRangeContext and MgSymbolInstVM must be non-null. Content
        /// is set before the visibility check so the panel is already filled when shown.
        /// </summary>
        private static void UpdateSymbolEditingRelatedInfo(SimpleSymbolDefinitionContext ctx)
        {
            if (ctx.HoldingRibbonPanel.VecScaleRangeContext.IsForLabel)
            {
                // tell spatial
                StyleRibbonInfoAccessor.SetCurrentLabelIndexSelection(GeometryTypeButtonContext.CurrentGeomType, ctx.Index);
            }
            else
            {
                // tell spatial
                StyleRibbonInfoAccessor.SetCurrentSymbolIndexSelection(GeometryTypeButtonContext.CurrentGeomType, ctx.Index);
            }

            // load up the data
            ctx.UpdateSymbolEditingPanelContent();

            // register into acad for the case that user might do symbol editing
            ctx.RegisterCurrentSymbolInstance();

            // see whether we should display corresponding symbol editing panel
            ctx.UpdateSymbolEditingPanelVisibility();
        }

        /// <summary>
        /// Shows the symbol editing panel for this geometry type when checked
        /// </summary>
        public void UpdateSymbolEditingPanelVisibility()
        {
            if (HoldingRibbonPanel == null)
            {
                return;
            }

            if (IsChecked)
            {
                HoldingRibbonPanel.UpdateSymbolEditingPanel(GeometryType);
            }
        }

        /// <summary>
        /// Need explicitly specify VectorRange type
        /// </summary>
        public virtual void RegisterCurrentSymbolInstance()
        {
            // Overrides can record more; the base needs MgSymbolInstVM to be non-null.
            StyleRibbonInfoAccessor.CurrentSymbolRuleVM = MgSymbolInstVM.CompositeRuleViewModel;
        }

        public void UpdateSymbolEditingPanelContent()
        {
            if (EditingPanelContext == null)
            {
                return;
            }

            if (!IsChecked)
            {
                return;
            }

            // The last context checked becomes the panel's selection.
            EditingPanelContext.SelectedSimpleSymbolDefinition = this;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        private void NotifyPropertyChange(string propName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propName));
            }
        }
    }
}
