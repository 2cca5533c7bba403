using System;
using System.Linq;
using System.Windows;
using Autodesk.Windows;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using Autodesk.Gis.UI.EnhancedStyleEditor;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// The concrete data context for the Style panel in the Style Tab on the Ribbon.
    /// </summary>
    public class StyleTabStylePanelContext : StyleTabPanelContextBase
    {
        public StyleTabStylePanelContext() : base()
        {
            // The editing panels must exist before the vector context is created, because its
            // leaves read these properties from the owner.
            this.PointEditingPanelContext = new SymbolEditingPanelContext(GeometryContextType.eMgPoint);
            this.LineEditingPanelContext = new SymbolEditingPanelContext(GeometryContextType.eMgLine);
            this.PolygonEditingPanelContext = new SymbolEditingPanelContext(GeometryContextType.eMgArea);

            this.VecScaleRangeContext = new VectorScaleRangeVectorContext(this);

#region register OnCurrLayerChanged

            // Attaches this panel to the current style tab. With no current tab, nothing is
            // attached.
            StyleTabContext currStyleTab = StyleRibbonTabContextManager.CurrentStyleTab;

            if (null != currStyleTab)
            {
                currStyleTab.StylePanelContext = this;
            }

#endregion register OnCurrLayerChanged    
        }

        /// <summary>
        /// The context object for the editing panel for a single mc3 direct connection symbol.
        /// </summary>
        public SymbolEditingPanelContext PointEditingPanelContext { get; set; }
        public SymbolEditingPanelContext LineEditingPanelContext { get; set; }
        public SymbolEditingPanelContext PolygonEditingPanelContext { get; set; }

        /// <summary>
        /// Custom callback to respond to the change of the mc3 direct connection layer in current task.
        /// This callback updates the display of the symbol structure tree, and makes the Ribbon "context sensitive".
        /// </summary>
        internal override void OnCurrLayerChanged(VectorLayerDefinition layerDef, int currScaleRangeIdx)
        {
            // A missing layer, an empty layer, or an index past the last scale range leaves the
            // tree unchanged.
            if (null == layerDef || layerDef.VectorScaleRanges.Count < 1)
            {
                return;
            }

            if (currScaleRangeIdx >= layerDef.VectorScaleRanges.Count)
            {
                return;
            }

            // A negative index means no scale range is current, so the tree is emptied instead of
            // rebuilt.
            if (currScaleRangeIdx >= 0)
            {
                this.VecScaleRangeContext.UpdateItemsByScaleRange(layerDef.VectorScaleRanges[currScaleRangeIdx]);
            }
            else
            {
                VecScaleRangeContext.ClearSymbolItems(VecScaleRangeContext.SymbolItems);
            }
        }

        /// <summary>
        /// Update Symbol Editing Panel to synchronize with the selection in symbol tree
        /// </summary>
        internal override void UpdateSymbolEditingPanel(GeometryContextType geomType)
        {
            // At most one panel is visible. Any other geometry value, None included, hides all
            // three.
            this.PointEditingPanelContext.Visibility  = (GeometryContextType.eMgPoint == geomType) ? Visibility.Visible : Visibility.Collapsed;
            this.LineEditingPanelContext.Visibility   = (GeometryContextType.eMgLine == geomType) ? Visibility.Visible : Visibility.Collapsed;
            this.PolygonEditingPanelContext.Visibility = (GeometryContextType.eMgArea == geomType) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Hides all three panels whatever the new type is; a panel becomes visible again only
        /// through UpdateSymbolEditingPanel.
        /// </summary>
        protected override void OnSelectedGeometryTypeChanged(GeometryContextType newGeomType)
        {
            HideSymbolEditingPanel(this.PointEditingPanelContext);
            HideSymbolEditingPanel(this.LineEditingPanelContext);
            HideSymbolEditingPanel(this.PolygonEditingPanelContext);
        }

        private void HideSymbolEditingPanel(SymbolEditingPanelContext symbolEditingPanelCtx)
        {
            if (null != symbolEditingPanelCtx)
            {
                symbolEditingPanelCtx.Visibility = Visibility.Collapsed;
            }
        }
    }
}
