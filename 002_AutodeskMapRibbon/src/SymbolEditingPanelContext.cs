using System.Windows;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// The editing panel for the symbols of one geometry type. It shows the symbol definition last
    /// selected in the symbol tree.
    /// </summary>
    public class SymbolEditingPanelContext : ViewModelBase
    {
        private Visibility visibility = Visibility.Collapsed;
        private SimpleSymbolDefinitionContext selectedSimpleSymbolDefinition;

        /// <summary>
        /// The geometry type is the one the holding panel shows this editing panel for.
        /// </summary>
        public SymbolEditingPanelContext(GeometryContextType geometryType)
        {
        }

        public Visibility Visibility
        {
            get { return visibility; }
            set
            {
                visibility = value;
                OnPropertyChanged("Visibility");
            }
        }

        public SimpleSymbolDefinitionContext SelectedSimpleSymbolDefinition
        {
            get { return selectedSimpleSymbolDefinition; }
            set
            {
                selectedSimpleSymbolDefinition = value;
                OnPropertyChanged("SelectedSimpleSymbolDefinition");
            }
        }
    }

    /// <summary>
    /// The editing panel for text symbols, whatever their geometry. It is enabled while the label
    /// tree has a selectable item.
    /// </summary>
    public class TextSymbolEditingPanelContext : SymbolEditingPanelContext
    {
        private bool isEnabled;

        public TextSymbolEditingPanelContext() : base(GeometryContextType.eMgNone)
        {
        }

        public bool IsEnabled
        {
            get { return isEnabled; }
            set
            {
                isEnabled = value;
                OnPropertyChanged("IsEnabled");
            }
        }
    }
}
