using System;
using System.Windows;
using System.Windows.Data;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Windows;
using Autodesk.Spatial.Studio.UI;
using Autodesk.Map.Ribbon.BindingLayer;

[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
[assembly: ExtensionApplication(typeof(Autodesk.Map.Ribbon.AcMapRibbonApplication))]

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// The start the host calls when it loads the assembly. It puts the map's ribbon items on a
    /// tab of the host's ribbon, with the views that show the project's own items.
    /// </summary>
    public class AcMapRibbonApplication : IExtensionApplication
    {
        public void Initialize()
        {
            RibbonControl ribbon = ComponentManager.Ribbon;
            ribbon.Resources.MergedDictionaries.Add(new ResourceDictionary { Source = new Uri("/AcMapRibbon;component/Themes/Generic.xaml", UriKind.Relative) });

            RibbonToggleButton autoUpdateEdits = Toggle("Auto Update Edit Set", EditSetOptions.Instance, EditSetOptions.AutoUpdateEditsProperty);
            autoUpdateEdits.IsEnabledBinding = new Binding { Source = EditSetOptions.Instance, Path = new PropertyPath(EditSetOptions.AutoUpdateEditsEnableProperty) };
            RibbonItem viewportLayers = new RibbonItem { Text = "Viewport Layers" };
            viewportLayers.IsEnabledBinding = new Binding { Source = SelectViewportViewModel.Instance, Path = new PropertyPath("IsLayerAvailable") };

            RibbonTab tab = new RibbonTab { Id = "ACMAP_RIBBON", Title = "Map" };
            RibbonItem associate = new AcMapAssociationButton { Text = "Associate" };
            associate.IsEnabledBinding = new Binding { Source = SelectViewportViewModel.Instance, Path = new PropertyPath("IsEnabled") };
            tab.Panels.Add(Panel("Map", new AcMapTaskPaneToggleButton { Text = "Task Pane" }, new WorkflowCombo(), associate,
                Toggle("Auto Commit", DatabaseAutoCommit.Instance, "IsAutoCommit"), Toggle("Layer Selectable", LayerSelectable.Instance, "IsLayerSelectable"), viewportLayers));
            tab.Panels.Add(Panel("Edit Set", new AcMapIgnoreRulesToggleButton { Text = "Ignore Rules" }, Toggle("Auto Check Out", EditSetOptions.Instance, EditSetOptions.AutoCheckOutProperty),
                autoUpdateEdits, Toggle("Arc Tessellation", EditSetOptions.Instance, EditSetOptions.ArcTessellationProperty)));
            ribbon.Tabs.Add(tab);

            // The contextual style tab. The geometry panel comes first: the style and label panels
            // follow its selection.
            RibbonTab styleTab = new RibbonTab { Id = "ACMAP_STYLE_TAB", Title = "Style", IsContextualTab = true, IsVisible = false };
            styleTab.Panels.Add(Panel("Geometry", new StyleTabGeometryPanelContext()));
            styleTab.Panels.Add(Panel("Style", new StyleTabStylePanelContext()));
            StyleTabLabelPanelContext labelForVector = new StyleTabLabelPanelContext { Name = "LabelForVector" };
            RibbonPanel vectorLabels = Panel("Label", labelForVector);
            RibbonPanel textLabels = Panel("Label", new StyleTabLabelPanelContext { Name = "LabelForText" });
            styleTab.Panels.Add(vectorLabels);
            styleTab.Panels.Add(textLabels);
            ribbon.Tabs.Add(styleTab);
            // Runs after the style tab has synced its panels with the new layer, so their views are
            // built with the layer current.
            StyleRibbonInfoAccessor.SelectedLayerChanged += delegate
            {
                vectorLabels.IsVisible = StyleRibbonTabContextManager.CurrentStyleTab.LabelPanelContext == labelForVector;
                textLabels.IsVisible = !vectorLabels.IsVisible;
                styleTab.IsVisible = StyleRibbonInfoAccessor.CurrentVectorLayerDef != null;
            };
        }

        public void Terminate()
        {
        }

        private static RibbonPanel Panel(string title, params RibbonItem[] items)
        {
            RibbonPanelSource source = new RibbonPanelSource { Title = title };
            foreach (RibbonItem item in items)
            {
                source.Items.Add(item);
            }
            return new RibbonPanel { Source = source };
        }

        /// <summary>
        /// A toggle checked by a property of one of the binding layer's objects, both ways.
        /// </summary>
        private static RibbonToggleButton Toggle(string text, object source, object property)
        {
            RibbonToggleButton button = new RibbonToggleButton { Text = text };
            button.IsCheckedBinding = new Binding { Source = source, Path = new PropertyPath(property), Mode = BindingMode.TwoWay };
            return button;
        }
    }
}
