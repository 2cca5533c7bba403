/*
 * View-model for the label panel of the style ribbon tab. A change to its Name property triggers
 * setup: it builds a new label scale-range context and, when a current style tab exists, registers
 * with that tab, hides the label settings, creates the text editing context and asks the tab to
 * sync with the current layer. After that, layer and geometry-type changes refill or clear the
 * scale-range items. The editing panel is enabled only when a selectable item is present.
 */
using Autodesk.Gis.ObjectModels.LayerDefinition;
using System;
using System.Linq;

namespace Autodesk.Map.Ribbon
{
    public class StyleTabLabelPanelContext : StyleTabPanelContextBase
    {
        System.Windows.Visibility labelSettingVisibility;

        protected override void OnPropertyChanged(string propertyName)
        {
            base.OnPropertyChanged(propertyName);

            // Setup runs on every Name change, so each change replaces VecScaleRangeContext. The
            // editing context is replaced as well when a tab exists.
            if (propertyName == "Name")
            {
                this.VecScaleRangeContext = new VectorScaleRangeLabelContext(this);

                StyleTabContext tab = StyleRibbonTabContextManager.CurrentStyleTab;
                if (tab == null)
                {
                    // With no current tab, LabelEditingPanelContext is not created here. The
                    // change handlers below read it, so they need a pass through this branch
                    // first.
                    return;
                }

                tab.RegisterNewCreatedLabelPanel(this);

                this.LabelSettingVisibility = System.Windows.Visibility.Collapsed;
                this.LabelEditingPanelContext = new TextSymbolEditingPanelContext();

                tab.SyncWithCurrentLayer();
            }
        }

        protected override void OnInitialized(object sender, EventArgs e)
        {
            base.OnInitialized(sender, e);
        }

        public System.Windows.Visibility LabelSettingVisibility
        {
            get
            {
                return this.labelSettingVisibility;
            }
            set
            {
                this.labelSettingVisibility = value;
                this.NotifyPropertyChanged("LabelSettingVisibility");
            }
        }

        public TextSymbolEditingPanelContext LabelEditingPanelContext
        {
            get;
            set;
        }

        /// <summary>
        /// Returns without doing anything when there is no layer, the layer has no scale ranges, or
        /// the index is past the end. For example, index 2 on a layer with two ranges is ignored.
        /// </summary>
        internal override void OnCurrLayerChanged(VectorLayerDefinition layerDef, int currScaleRangeIdx)
        {
            if (layerDef == null || layerDef.VectorScaleRanges.Count < 1)
            {
                return;
            }
            if (currScaleRangeIdx >= layerDef.VectorScaleRanges.Count)
            {
                return;
            }

            // A negative index such as -1 means no range is current, so the symbol items are
            // cleared instead of loaded.
            if (currScaleRangeIdx >= 0)
            {
                this.VecScaleRangeContext.UpdateItemsByScaleRange(layerDef.VectorScaleRanges[currScaleRangeIdx]);
            }
            else
            {
                this.VecScaleRangeContext.ClearSymbolItems(this.VecScaleRangeContext.SymbolItems);
            }

            this.LabelEditingPanelContext.IsEnabled = this.VecScaleRangeContext.HasSelectableItem();
        }

        protected override void OnSelectedGeometryTypeChanged(GeometryContextType newGeomType)
        {
            base.OnSelectedGeometryTypeChanged(newGeomType);

            // Same check as after a layer change, but limited to items of the newly chosen
            // geometry type.
            this.LabelEditingPanelContext.IsEnabled = this.VecScaleRangeContext.HasSelectableItem(newGeomType);
        }
    }
}
