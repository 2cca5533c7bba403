using System;
using Autodesk.Windows;
using Autodesk.Gis.ObjectModels.LayerDefinition;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Base of the style tab's style and label panels. A panel follows the geometry type selected
    /// on the current style tab's geometry panel, and the current layer through OnCurrLayerChanged.
    /// </summary>
    public abstract class StyleTabPanelContextBase : RibbonItem
    {
        private VectorScaleRangeContextBase vecScaleRangeContext;

        protected StyleTabPanelContextBase()
        {
            // The geometry panel is created before the panels that follow its selection.
            StyleTabContext tab = StyleRibbonTabContextManager.CurrentStyleTab;
            if (tab != null && tab.GeometryPanelContext != null)
                tab.GeometryPanelContext.SelectedGeometryTypeChanged += OnSelectedGeometryTypeChanged;
        }

        /// <summary>
        /// The symbol structure of the current scale range shown by this panel.
        /// </summary>
        public VectorScaleRangeContextBase VecScaleRangeContext
        {
            get { return vecScaleRangeContext; }
            protected set
            {
                vecScaleRangeContext = value;
                OnPropertyChanged("VecScaleRangeContext");
            }
        }

        protected virtual void OnInitialized(object sender, EventArgs e)
        {
        }

        internal abstract void OnCurrLayerChanged(VectorLayerDefinition layerDef, int currScaleRangeIdx);

        internal virtual void UpdateSymbolEditingPanel(GeometryContextType geomType)
        {
        }

        protected virtual void OnSelectedGeometryTypeChanged(GeometryContextType newGeomType)
        {
        }
    }
}
