// Stand-in for the host program's API: layer and symbol definitions, the style editor's view
// models and the style ribbon's shared state.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using Autodesk.Gis.ObjectModels.SymbolDefinition;

namespace Autodesk.Gis.ObjectModels.LayerDefinition
{
    /// <summary>The geometry a symbol or rule applies to; the several names of one geometry share a value.</summary>
    public enum GeometryContextType
    {
        kGeomInvalidContext = 0, NoGeometry = 0, eMgNone = 0,
        kGeomPointContext = 1, Point = 1, eMgPoint = 1,
        kGeomLineContext = 2, LineString = 2, eMgLine = 2,
        kGeomPolygonContext = 3, Polygon = 3, eMgArea = 3,
    }

    public class SymbolInstance
    {
        public GeometryContextType GeometryContext { get; set; }
        public SimpleSymbolDefinition SimpleSymbolDefinition { get; set; }
    }

    public class CompositeSymbolization
    {
        public List<SymbolInstance> SymbolInstances { get; } = new List<SymbolInstance>();
    }

    public class CompositeRule
    {
        public string Filter { get; set; } = string.Empty;
        public CompositeSymbolization CompositeSymbolization { get; set; }
    }

    public class CompositeTypeStyle
    {
        public List<CompositeRule> CompositeRules { get; } = new List<CompositeRule>();
    }

    public class VectorScaleRange
    {
        /// <summary>The range's type styles; composite ones are CompositeTypeStyle.</summary>
        public List<object> FeatureTypeStyles { get; } = new List<object>();
    }

    public class VectorLayerDefinition
    {
        public string ResourceId { get; set; }
        public List<VectorScaleRange> VectorScaleRanges { get; } = new List<VectorScaleRange>();
    }

    public class LayerDefinition
    {
        public LayerDefinition(string content) { Content = content; }
        public string Content { get; }
        public object BaseLayerDefinition { get; set; }
        public event EventHandler ModelChanged;

        public void OnModelChanged(string propertyName) => ModelChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}

namespace Autodesk.Gis.ObjectModels.SymbolDefinition
{
    public class GraphicBase { }

    public class Image : GraphicBase { }

    public class Graphics
    {
        public List<GraphicBase> GraphicBases { get; } = new List<GraphicBase>();
    }

    public class SimpleSymbolDefinition
    {
        public string Name { get; set; }
        public Graphics Graphics { get; set; }
    }
}

namespace Autodesk.Gis.UI.StyleEditor
{
    public interface IStyleEditorContext
    {
        object UtilityContext { get; }
    }
}

namespace Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel
{
    public class ViewModelBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    public class SymbolDefinitionViewModel : ViewModelBase
    {
        public string Name { get; set; }
    }

    public class SymbolInstanceViewModel : ViewModelBase
    {
        public SymbolInstance SymbolInstance { get; set; }
        public SimpleSymbolDefinition SimpleSymbolDefinition { get; set; }
        public SymbolDefinitionViewModel SymbolDefinitionViewModel { get; set; }
        public List<SymbolInstanceViewModel> SubSymbolDefinitions { get; } = new List<SymbolInstanceViewModel>();
        public CompositeRuleViewModel CompositeRuleViewModel { get; set; }
        public GeometryContextType GeometryContext { get; set; }
        public bool IsTextLabel { get; set; }
        public bool IsTextSymbol { get; set; }
        public bool IsImageSymbol { get; set; }
        public bool IsPointSymbol => GeometryContext == GeometryContextType.Point;
        public bool IsLineSymbol => GeometryContext == GeometryContextType.LineString;
        public bool IsAreaSymbol => GeometryContext == GeometryContextType.Polygon;
    }

    public class SymbolGraphicsViewModel : SymbolInstanceViewModel { }

    public class CompositeRuleViewModel : ViewModelBase
    {
        private int suppressed;
        public CompositeRule CompositeRule { get; set; }
        public GeometryContextType GeometryContextType { get; set; }
        public List<SymbolInstanceViewModel> SymbolInstances { get; } = new List<SymbolInstanceViewModel>();
        public SymbolInstanceViewModel SelectedInstance { get; set; }
        public bool IsSuppressRegen => suppressed > 0;

        /// <summary>Suppresses regeneration and returns the level to restore.</summary>
        public int SuppressUpdateRegen() => suppressed++;
        public void ActivateUpdateRegen(int level) => suppressed = level;
    }

    public class CompositeStyleViewModel : ViewModelBase
    {
        public CompositeTypeStyle CompositeTypeStyle { get; set; }
        public List<CompositeRuleViewModel> Rules { get; } = new List<CompositeRuleViewModel>();
    }

    /// <summary>The view model of a scale range: a style view model for each composite type style.</summary>
    public class VectorScaleRangeViewModel : ViewModelBase
    {
        public VectorScaleRangeViewModel(VectorScaleRange range, Autodesk.Gis.UI.StyleEditor.IStyleEditorContext context)
        {
            foreach (var style in range.FeatureTypeStyles)
            {
                if (!(style is CompositeTypeStyle composite)) continue;
                var styleVM = new CompositeStyleViewModel { CompositeTypeStyle = composite };
                foreach (var rule in composite.CompositeRules)
                {
                    var ruleVM = new CompositeRuleViewModel { CompositeRule = rule, GeometryContextType = Autodesk.Gis.Utility.SymbolizationHelper.SymbolizationForSingleGeometry(rule.CompositeSymbolization) };
                    foreach (var instance in rule.CompositeSymbolization?.SymbolInstances ?? new List<SymbolInstance>())
                        ruleVM.SymbolInstances.Add(new SymbolInstanceViewModel
                        {
                            SymbolInstance = instance, SimpleSymbolDefinition = instance.SimpleSymbolDefinition, GeometryContext = instance.GeometryContext,
                            CompositeRuleViewModel = ruleVM,
                            SymbolDefinitionViewModel = new SymbolDefinitionViewModel { Name = instance.SimpleSymbolDefinition?.Name },
                        });
                    styleVM.Rules.Add(ruleVM);
                }
                CompositeStyles.Add(styleVM);
            }
        }

        public List<CompositeStyleViewModel> CompositeStyles { get; } = new List<CompositeStyleViewModel>();
    }
}

namespace Autodesk.Gis.Utility
{
    public static class SymbolizationHelper
    {
        /// <summary>The one geometry all the symbolization's instances share, else none.</summary>
        public static GeometryContextType SymbolizationForSingleGeometry(CompositeSymbolization symbolization)
        {
            var found = GeometryContextType.NoGeometry;
            foreach (var instance in symbolization?.SymbolInstances ?? new List<SymbolInstance>())
            {
                if (found != GeometryContextType.NoGeometry && found != instance.GeometryContext) return GeometryContextType.NoGeometry;
                found = instance.GeometryContext;
            }
            return found;
        }
    }

    public static class StandardSymbols
    {
        /// <summary>A symbolization is an annotation when it holds no symbol with a geometry.</summary>
        public static bool SymbolizationIsAnnotation(object utilityContext, CompositeSymbolization symbolization) =>
            symbolization == null || symbolization.SymbolInstances.TrueForAll(i => i.GeometryContext == GeometryContextType.NoGeometry);
    }
}

namespace Autodesk.Gis.UI.EnhancedStyleEditor.InfoAccessor
{
    public static class ForceToUpdateViewService
    {
        public static event EventHandler SelectedLayerChangedEvent;
        public static void OnSelectedLayerChanged() => SelectedLayerChangedEvent?.Invoke(null, EventArgs.Empty);
    }
}

namespace Autodesk.Spatial.Studio.UI
{
    using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;

    public static class RibbonAccessor
    {
        public static int TessellateOptionChanges { get; private set; }
        public static void NotifyTessellateOptionChanged() => TessellateOptionChanges++;
    }

    /// <summary>The style ribbon's shared state: the current layer, scale range and selections.</summary>
    public static class StyleRibbonInfoAccessor
    {
        private static readonly Dictionary<GeometryContextType, int> symbolIndex = new Dictionary<GeometryContextType, int>();
        private static readonly Dictionary<GeometryContextType, int> labelIndex = new Dictionary<GeometryContextType, int>();

        public static event EventHandler SelectedLayerChanged;
        public static event EventHandler CurrentScaleChanged;

        public static string CurrentLayerName { get; set; }
        public static LayerDefinition CurrentLayerDef { get; set; }
        public static LayerDefinition PreviouslySelectedLayerDef { get; set; }
        public static VectorLayerDefinition CurrentVectorLayerDef => CurrentLayerDef?.BaseLayerDefinition as VectorLayerDefinition;
        public static int? CurrentVectorScaleRangeIndex { get; set; }
        public static bool? IsCurrentLayerText { get; set; }
        public static Autodesk.Gis.UI.StyleEditor.IStyleEditorContext CurrentStyleContext { get; set; }
        public static CompositeRuleViewModel CurrentSymbolRuleVM { get; set; }
        public static CompositeRuleViewModel CurrentLabelRuleVM { get; set; }
        public static CompositeRuleViewModel FirstRuleVMofCurrentTypeStyle { get; set; }
        public static CompositeRule EditingRuleInEnhancedStyleEditor { get; set; }
        public static int EditingRuleFeatureTypeStyleIndex { get; set; }
        public static int EditingRuleCompositeRulesIndex { get; set; }
        public static bool IsChangedByRibbonSymbolCombo { get; set; }
        public static bool IsChangeFromEditorByRibbon { get; set; }
        public static bool IsChangeFromRibbon { get; set; }
        public static GeometryContextType? CurrentGeomTypeSelection { get; private set; }

        public static void SetCurrentGeomTypeSelection(GeometryContextType type) => CurrentGeomTypeSelection = type;

        public static void SetCurrentSymbolIndexSelection(GeometryContextType type, int index) => symbolIndex[type] = index;
        public static void SetCurrentLabelIndexSelection(GeometryContextType type, int index) => labelIndex[type] = index;
        public static int? GetCurrentSymbolIndexSelection(GeometryContextType type) => symbolIndex.TryGetValue(type, out var i) ? i : (int?)null;
        public static int? GetCurrentLabelIndexSelection(GeometryContextType type) => labelIndex.TryGetValue(type, out var i) ? i : (int?)null;

        public static void ClearCurrentSymbolAndLabelIndexSelection()
        {
            symbolIndex.Clear();
            labelIndex.Clear();
        }

        /// <summary>The user selects another layer, or the view is told to re-read the selected one.</summary>
        public static void SelectLayer(string name, LayerDefinition layer, int? scaleRangeIndex, bool isText)
        {
            CurrentLayerName = name;
            PreviouslySelectedLayerDef = CurrentLayerDef;
            CurrentLayerDef = layer;
            CurrentVectorScaleRangeIndex = scaleRangeIndex;
            IsCurrentLayerText = isText;
            SelectedLayerChanged?.Invoke(null, EventArgs.Empty);
        }

        public static void ForceToUpdateSelectedLayer() => SelectedLayerChanged?.Invoke(null, EventArgs.Empty);

        public static void SetCurrentScaleRange(int? index)
        {
            CurrentVectorScaleRangeIndex = index;
            CurrentScaleChanged?.Invoke(null, EventArgs.Empty);
        }

        /// <summary>The current layer's content was changed elsewhere: the new definition keeps the vector layer.</summary>
        public static void NotifyCurrentLayerContentChangedByOthers(LayerDefinition layer)
        {
            if (layer.BaseLayerDefinition == null) layer.BaseLayerDefinition = CurrentLayerDef?.BaseLayerDefinition;
            PreviouslySelectedLayerDef = CurrentLayerDef;
            CurrentLayerDef = layer;
            SelectedLayerChanged?.Invoke(null, EventArgs.Empty);
        }

        public static int SymbolDefChanges { get; private set; }
        public static void NotifySymbolDefChangeOnCurrentLayer(object layer, bool suppressRegen) => SymbolDefChanges++;
    }
}

namespace Autodesk.Spatial.Studio.UI.Command
{
    public class CommandHandler { }
}

namespace Autodesk.Spatial.Studio.UI.Forms
{
    public static class FormsUtilities
    {
        public static DialogResult SetupDialog(Form dialog) => dialog.ShowDialog();
    }
}

namespace Autodesk.Spatial.Studio.UI.StyleEditor.Theming
{
    /// <summary>The theming dialog for a composite type style.</summary>
    public class CompositeThemingDialog : Form
    {
        public CompositeThemingDialog(Autodesk.Spatial.Studio.UI.Command.CommandHandler handler) { }
        public void SetContents(VectorLayerDefinition layer, CompositeTypeStyle style, Autodesk.Gis.UI.StyleEditor.IStyleEditorContext context)
        {
            Text = layer.ResourceId;
        }
    }
}

namespace Autodesk.Gis.Utility
{
    public static class DataConversion
    {
        /// <summary>A color written as a decimal or hexadecimal ARGB number; anything else gives Color.Empty.</summary>
        public static System.Drawing.Color StringToColor(string text)
        {
            text = text.Trim();
            if (text.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) text = text.Substring(2);
            if (uint.TryParse(text, out var value) || uint.TryParse(text, System.Globalization.NumberStyles.HexNumber, null, out value))
                return System.Drawing.Color.FromArgb((int)value);
            return System.Drawing.Color.Empty;
        }
    }
}
