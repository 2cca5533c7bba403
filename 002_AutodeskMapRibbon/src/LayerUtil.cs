/*
 * Helpers for ribbon commands: one finds the composite style view model the style tab is currently
 * editing, the other tells whether an AutoCAD command is running in the active document.
 */
using System;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;
using Autodesk.Gis.ObjectModels.LayerDefinition;

namespace Autodesk.Map.Ribbon
{
    static class LayerUtil
    {
        /// <summary>
        /// Walks from StyleRibbonTabContextManager.CurrentStyleTab down to a style and returns null
        /// at the first missing link. For text layers it takes the first composite style of the
        /// label panel's scale range. Otherwise it picks the current point, line or polygon style
        /// of the style panel according to GeometryTypeButtonContext.CurrentGeomType, and any other
        /// geometry type leaves the result null. The label panel used is whichever one
        /// StyleTabContext.LabelPanelContext selects for the current layer.
        /// </summary>
        public static CompositeStyleViewModel GetSelectedCompositeTypeStyle(bool isForTextLayer)
        {
            StyleTabContext styleTabContext = StyleRibbonTabContextManager.CurrentStyleTab;
            if (styleTabContext == null)
                return null;

            CompositeStyleViewModel csViewModel = null;
            if (isForTextLayer)
            {
                if (styleTabContext.LabelPanelContext == null)
                    return null;

                VectorScaleRangeLabelContext vecSrContext = styleTabContext.LabelPanelContext.VecScaleRangeContext as VectorScaleRangeLabelContext;
                // An empty CompositeStyles list also yields null, so index 0 below is always
                // valid.
                if (vecSrContext == null || vecSrContext.MgVecScaleRangeVM == null || vecSrContext.MgVecScaleRangeVM.CompositeStyles == null
                                || vecSrContext.MgVecScaleRangeVM.CompositeStyles.Count < 1)
                    return null;
                
                csViewModel = vecSrContext.MgVecScaleRangeVM.CompositeStyles[0];
            }
            else
            {
                if (styleTabContext.StylePanelContext == null)
                    return null;

                VectorScaleRangeVectorContext vecSrContext = styleTabContext.StylePanelContext.VecScaleRangeContext as VectorScaleRangeVectorContext;
                if (vecSrContext == null)
                    return null;

                GeometryContextType geoType = GeometryTypeButtonContext.CurrentGeomType;
                if (geoType == GeometryContextType.kGeomPointContext)
                {
                    csViewModel = vecSrContext.CurrentPointTypeStyle;
                }
                else if (geoType == GeometryContextType.kGeomLineContext)
                {
                    csViewModel = vecSrContext.CurrentLineTypeStyle;
                }
                else if (geoType == GeometryContextType.kGeomPolygonContext)
                {
                    csViewModel = vecSrContext.CurrentPolygonTypeStyle;
                }
            }

            return csViewModel;
        }

        public static bool IsAcadCommandInProgress()
        {
            Document doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            // CommandInProgress is trimmed, so a name made only of whitespace counts as no command
            // running.
            string cmdInProgress = doc.Editor.Document.CommandInProgress.Trim();
            return !string.IsNullOrEmpty(cmdInProgress);
        }
    }
}
