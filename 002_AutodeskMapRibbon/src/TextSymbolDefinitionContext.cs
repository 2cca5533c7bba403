using System;
using System.Windows;
using System.Windows.Controls;
using Autodesk.Windows;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;
using Autodesk.Gis.UI.EnhancedStyleEditor;
using Autodesk.Spatial.Studio.UI;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// This TextSymbolDefinitionContext class extends the SimpleSymbolDefinitionContext to customize it for textsymbol.
    /// The major custmization to ensure the symbol being registered is textsymbol related symbol rule view model.
    /// </summary>
    public class TextSymbolDefinitionContext : SimpleSymbolDefinitionContext
    {
        /// <summary>
        /// Constructor of TextSymbolDefinitionContext
        /// </summary>
        /// <param name="name">Name of the context</param>
        /// <param name="type">The geometry type</param>
        /// <param name="si">symbol instance viewmodel</param>
        /// <param name="ownerRule">composite rule viewmodel the symbol instance in</param>
        /// <param name="editingPanel">The button with dropdown arrow to open symbol palette</param>
        /// <param name="parentPanel">The parent panel context for reverse reference</param>
        /// <param name="index">index for reverse reference</param>
        public TextSymbolDefinitionContext(String name, Autodesk.Gis.ObjectModels.LayerDefinition.GeometryContextType type, SymbolInstanceViewModel si,
            CompositeRuleViewModel ownerRule, Autodesk.Map.Ribbon.SymbolEditingPanelContext editingPanel, StyleTabPanelContextBase parentPanel, int index)
            : base(name, type, si, ownerRule, editingPanel, parentPanel, index)
        {
        }

        /// <summary>
        /// Overrided method to set the current selected symboldefinition to correct RuleVM for label rules.
        /// </summary>
        public override void RegisterCurrentSymbolInstance()
        {
            // Replaces the base registration. Only the composite rule that owns this symbol
            // instance is stored, as the current label rule, so label edits go to the rule holding
            // the text symbol rather than to a general current symbol instance.
            StyleRibbonInfoAccessor.CurrentLabelRuleVM = MgSymbolInstVM.CompositeRuleViewModel;
        }
    }
}
