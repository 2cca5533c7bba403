using System;
using System.Linq;
using Autodesk.Windows;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using System.Windows.Media;
using System.ComponentModel;
using System.Windows.Controls;
using Autodesk.Spatial.Studio.UI;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// The class defines all the context for Geometry type panel in style ribbon tab.
    /// </summary>
    public class StyleTabGeometryPanelContext: RibbonItem
    {
        //Member variables
        public delegate void SelectedGeometryChangedHandler(GeometryContextType newGeomType);
        /// <summary>
        /// Setting CurrentGeometryType also refreshes the first rule of the selected composite type
        /// style.
        /// </summary>
        Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType currentGeomType = Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomInvalidContext;

        /// <summary>
        /// The constructor
        /// </summary>
        public StyleTabGeometryPanelContext()
        {
            // With no current style tab this returns early. The three contexts stay null and the
            // instance is not registered, so OnCurrentLayerChanged must not be called on it.
            var styleTabContext = StyleRibbonTabContextManager.CurrentStyleTab; 
            if (styleTabContext == null)
                return; // the context objects are initialized in style tab initialization 

            PointContext = new GeometryTypeButtonContext(Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPointContext);
            LineContext = new GeometryTypeButtonContext(Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomLineContext);
            PolygonContext = new GeometryTypeButtonContext(Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPolygonContext);
            // All three share one handler, which raises SelectedGeometryTypeChanged for whichever
            // button becomes checked.
            PointContext.PropertyChanged += FeatureTypeContext_PropertyChanged;
            LineContext.PropertyChanged += FeatureTypeContext_PropertyChanged;
            PolygonContext.PropertyChanged += FeatureTypeContext_PropertyChanged;

            styleTabContext.GeometryPanelContext = this; // set back the current instance of geometry panel context to the style tab context
        }

        /// <summary>
        /// The event is for to notify others when the selected geomtry type changed.
        /// Others can register the events to named the changes.
        /// </summary>
        public event SelectedGeometryChangedHandler SelectedGeometryTypeChanged;

        /// <summary>
        /// Every set re-reads the selected composite type style, even when the value is unchanged.
        /// Its first rule becomes FirstRuleVMofCurrentTypeStyle, or null when there is no style or
        /// it has no rules.
        /// </summary>
        public Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType CurrentGeometryType
        {
            get
            {
                return currentGeomType;
            }
            set
            {
                currentGeomType = value;
                var compositeStyleVM = LayerUtil.GetSelectedCompositeTypeStyle(false);
                bool RuleCountNotZero = compositeStyleVM != null && compositeStyleVM.Rules != null && compositeStyleVM.Rules.Count > 0;
                StyleRibbonInfoAccessor.FirstRuleVMofCurrentTypeStyle = RuleCountNotZero ? compositeStyleVM.Rules[0] : null;
            }
        }

        /// <summary>
        /// The GeometryContext for point type
        /// </summary>
        public GeometryTypeButtonContext PointContext { get; set; }

        /// <summary>
        /// The GeometryContext for line type
        /// </summary>
        public GeometryTypeButtonContext LineContext { get; set; }

        /// <summary>
        /// The GeometryContext for Polygon type
        /// </summary>
        public GeometryTypeButtonContext PolygonContext { get; set; }
        public int CurrentVectorScaleRangeIndex { get; set; }

        /// <summary>
        /// The event handler for the IsChecked property in geometry context buttons chanes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void FeatureTypeContext_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            GeometryTypeButtonContext notifier = sender as GeometryTypeButtonContext;
            if (notifier == null || !notifier.IsChecked)
                return; // only interested in the Non-null object that raise the changed notificaiton and is checked
            if (e.PropertyName != "IsChecked")
                return; // only interested in the IsChecked property change.

            // Unchecking also raises IsChecked but returns above, so listeners get one event per
            // new selection, carrying that button's type.
            if (SelectedGeometryTypeChanged != null)
                SelectedGeometryTypeChanged(notifier.Type);
        }

        /// <summary>
        /// This function is called when the current layer is changed.
        /// The method will use the layers symbol definitions to decide which geometry type options to show on the 
        /// Geometry type panel
        /// </summary>
        /// <param name="layerDef">The current layer definition</param>
        /// <param name="currScaleRangeIdx">The index of current scale range</param>
        public void OnCurrentLayerChanged(VectorLayerDefinition layerDef, int currScaleRangeIdx)
        {
            // Reset unchecks and disables all three first, so every early return below leaves all
            // buttons off.
            PointContext.Reset();
            LineContext.Reset();
            PolygonContext.Reset();

            // if there's not vector scale range or the current scale range index passed in invalid,
            // do not enable any geometry type context
            if (layerDef == null || layerDef.VectorScaleRanges.Count < 1)
                return;

            // An index past the end returns with everything off. A negative index skips the scan
            // below, enables nothing, and so also ends with nothing checked.
            if (currScaleRangeIdx >= layerDef.VectorScaleRanges.Count)
                return;

            // looping through all the symbol definitions to see if symbol for a give geometry type is defiend or not
            // Note since it is possible that a symbolization is not a composite symbolization, we need to to handle in the 
            // code to avoid unnecessary type cast which causes crashes.
            if (currScaleRangeIdx >= 0)
            {

                bool isEnabledCheckFinished = false;
                // Only CompositeTypeStyle rules are scanned; other type styles enable nothing. A
                // button is enabled if any symbol instance in the range uses its geometry context.
                foreach (var TypeStyle in layerDef.VectorScaleRanges[currScaleRangeIdx].FeatureTypeStyles)
                {
                    if (TypeStyle == null || !(TypeStyle is Autodesk.Gis.ObjectModels.LayerDefinition.CompositeTypeStyle))
                        continue;
                    Autodesk.Gis.ObjectModels.LayerDefinition.CompositeTypeStyle compStyle = TypeStyle as Autodesk.Gis.ObjectModels.LayerDefinition.CompositeTypeStyle;
                    foreach (Autodesk.Gis.ObjectModels.LayerDefinition.CompositeRule rule in compStyle.CompositeRules)
                    {
                        if (rule == null)
                            continue;
                        if (rule.CompositeSymbolization == null || rule.CompositeSymbolization.SymbolInstances == null)
                            continue;
                        foreach (Autodesk.Gis.ObjectModels.LayerDefinition.SymbolInstance SymInst in rule.CompositeSymbolization.SymbolInstances)
                        {
                            if (Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPointContext == SymInst.GeometryContext)
                                PointContext.IsEnabled = true;
                            else if (Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomLineContext == SymInst.GeometryContext)
                                LineContext.IsEnabled = true;
                            else if (Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPolygonContext == SymInst.GeometryContext)
                                PolygonContext.IsEnabled = true;
                            // Stops once all three are enabled. The matching breaks carry this out
                            // of every enclosing loop.
                            isEnabledCheckFinished = PointContext.IsEnabled && LineContext.IsEnabled && PolygonContext.IsEnabled;
                            if (isEnabledCheckFinished)
                                break;
                        }
                        if (isEnabledCheckFinished)
                            break;
                    }
                    if (isEnabledCheckFinished) //check done for the current vector scale range
                        break;
                }
            }

            // Try to set the geomtype filter to current selection 
            GeometryTypeButtonContext enabledNextGeomBut = null;
                // Prefers the geometry type chosen last, which StyleRibbonInfoAccessor keeps
                // across layer changes, if this layer enables it.
                if (StyleRibbonInfoAccessor.CurrentGeomTypeSelection.HasValue)
                {
                    switch (StyleRibbonInfoAccessor.CurrentGeomTypeSelection.Value)
                    {
                        case Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPointContext:
                            enabledNextGeomBut = PointContext;
                            break;
                        case Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomLineContext:
                            enabledNextGeomBut = LineContext;
                            break;
                        case Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType.kGeomPolygonContext:
                            enabledNextGeomBut = PolygonContext;
                            break;
                    }
                }
                if (enabledNextGeomBut != null && enabledNextGeomBut.IsEnabled)
                {
                    // Checking runs OnIsCheckedChanged, which updates the shared selection and
                    // raises SelectedGeometryTypeChanged.
                    enabledNextGeomBut.IsChecked = true;
                    return;
                }

            // Otherwise fall back in point, line, polygon order, and check nothing if none is
            // enabled. The fallback overwrites the remembered selection. Example: remembered
            // Polygon on a layer with point and line symbols checks Point, and Point is remembered
            // from then on.
            if (PointContext.IsEnabled)
            {
                PointContext.IsChecked = true;
            }
            else if (LineContext.IsEnabled)
            {
                LineContext.IsChecked = true;
            }
            else if (PolygonContext.IsEnabled)
            {
                PolygonContext.IsChecked = true;
            }
        }
    }
}
