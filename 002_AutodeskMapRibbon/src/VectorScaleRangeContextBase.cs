/*
 * Builds the ribbon's symbol tree from one vector scale range, for either the Style panel or the
 * Label panel. UpdateItemsByScaleRange wraps the range in a view model and records a composite
 * style per point, line and area geometry. UpdateItems then clears SymbolItems and refills it with
 * an optional "no label" entry, then a filter node for each rule of each style that has a
 * geometry, then nodes for that rule's simple and compound symbol instances. The worth-rendering
 * checks keep only text symbols in label trees and only non-text symbols in vector trees. The
 * abstract AddSingleGraphicNode creates the selectable leaves; each subclass implements it against
 * its owning panel and numbers leaves from the shared counter. All nodes go into the single
 * SymbolItems list in depth-first order, and each node carries its tree level and parent.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using Autodesk.Windows;
using Autodesk.Gis.Map.ObjectData;
using Autodesk.Gis.ObjectModels.LayerDefinition;
using Autodesk.Gis.ObjectModels.SymbolDefinition;
using Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel;
using Autodesk.Gis.UI.EnhancedStyleEditor;
using Autodesk.Gis.UI.EnhancedStyleEditor.TreeNode;
using Autodesk.Spatial.Studio.UI;
using Autodesk.Gis.Utility;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Represents the symbol structure object for "Style" UI in the Ribbon.
    /// </summary>
    public abstract class VectorScaleRangeContextBase : ViewModelBase
    {        
        /// <summary>
        /// Set to 0 at the start of each UpdateItems call and post-incremented by
        /// AddSingleGraphicNode in both subclasses. The selectable leaves of one rebuild therefore
        /// get the indexes 0, 1, 2 and so on, in tree order.
        /// </summary>
        protected int selectableItemIndexCounter;

        /// <summary>
        /// Constructor
        /// </summary>
        public VectorScaleRangeContextBase(StyleTabPanelContextBase owner)
        {
            // In the shown code this collection is created only here; after that it is only
            // cleared and refilled. Bindings therefore keep watching the same instance across
            // rebuilds.
            SymbolItems = new SymbolInstanceItemCollection();
            Owner = owner;
        }

        /// <summary>
        /// The owner tab context
        /// </summary>
        public StyleTabPanelContextBase Owner {get; private set;}
        
        /// <summary>
        /// Clear the ModelItems of VectorScaleRange entries.
        /// </summary>
        public void ClearSymbolItems(ObservableCollection<SymbolInstanceBrowserItemContext> symbolItems)
        {
            if (null == symbolItems)
            {
                return;
            }

            // Works depth-first: an item's descendants are cleared before its own Children list is
            // emptied. Null items and items without Children are skipped, but they still leave the
            // list when it is cleared at the end.
            foreach (SymbolInstanceBrowserItemContext symbolItem in symbolItems)
            {
                if(symbolItem != null && symbolItem.Children != null)
                {
                    ClearSymbolItems(symbolItem.Children);
                    symbolItem.Children.Clear();
                }
            }
            symbolItems.Clear();
        }

        protected bool IsTextSymbol(SymbolInstanceViewModel symInstVM)
        {
            if (null == symInstVM)
            {
                return false;
            }

            // A null view model counts as not text. This is what lets a null sub-symbol pass the
            // vector-tree check further down.
            return symInstVM.IsTextLabel || symInstVM.IsTextSymbol;
        }

        protected bool HasImage(SymbolInstanceViewModel symInstVM)
        {
            if (null == symInstVM || null == symInstVM.SimpleSymbolDefinition || null == symInstVM.SimpleSymbolDefinition.Graphics || null == symInstVM.SimpleSymbolDefinition.Graphics.GraphicBases)
            {
                return false;
            }

            // Returns true at the first graphic that is an Image. It returns false when there is
            // none, or when any link in the definition-to-graphics chain is null.
            foreach (GraphicBase gb in symInstVM.SimpleSymbolDefinition.Graphics.GraphicBases)
            {
                if(gb is Autodesk.Gis.ObjectModels.SymbolDefinition.Image)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Update the VectorScaleRangeVM with the input MgVectorScaleRange instance, 
        /// then update the ModelItems and then notify property change.
        /// </summary>
        /// <param name="scaleRange">The base MgVectorScaleRange model</param>
        public void UpdateItemsByScaleRange(VectorScaleRange scaleRange)
        {
            // Every call builds a new view model using the current style context, and the previous
            // one is dropped.
            MgVecScaleRangeVM = new VectorScaleRangeViewModel(scaleRange, StyleRibbonInfoAccessor.CurrentStyleContext);

            if (null != MgVecScaleRangeVM.CompositeStyles)
            {
                foreach (CompositeStyleViewModel cStyle in MgVecScaleRangeVM.CompositeStyles)
                {
                    // A style's geometry is taken only from the symbolization of its first rule.
                    // Styles without rules, or whose first rule has no composite rule, are ignored
                    // here.
                    if (null != cStyle.Rules && cStyle.Rules.Count > 0 && null != cStyle.Rules[0].CompositeRule)
                    {
                        GeometryContextType geomType = SymbolizationHelper.SymbolizationForSingleGeometry(cStyle.Rules[0].CompositeRule.CompositeSymbolization);


                        // When several styles have the same geometry, the last one wins. A
                        // geometry with no match keeps its earlier value, because these properties
                        // are never reset.
                        switch (geomType)
                        {
                            case GeometryContextType.eMgPoint:
                                CurrentPointTypeStyle = cStyle;
                                break;
                            case GeometryContextType.eMgLine:
                                CurrentLineTypeStyle = cStyle;
                                break;

                            case GeometryContextType.eMgArea:
                                CurrentPolygonTypeStyle = cStyle;
                                break;
                            default:
                                break;
                        }
                    }
                }
            }

            // The tree is rebuilt only after the current styles are recorded; UpdateItems reads
            // MgVecScaleRangeVM, which was set above.
            UpdateItems();
        }

        /// <summary>
        /// Update the list of VectorScaleRange entries from the VectorScaleRange ViewModel
        /// </summary>
        protected virtual void UpdateItems()
        {
            // Clearing and resetting the counter happen before the null check, so a missing view
            // model leaves an empty tree and no change notification is raised.
            ClearSymbolItems(this.SymbolItems);
            selectableItemIndexCounter = 0;

            if (null == this.MgVecScaleRangeVM)
            {
                return;
            }

            // Only a rule whose filter equals the filter of the rule being edited in the enhanced
            // style editor can take part in the re-pointing below. With nothing being edited the
            // filter is the empty string, which a null filter does not equal.
            string filter = string.Empty;
            // the  Rule selected to add symbols in Update Symbol Workflow
            if (null != StyleRibbonInfoAccessor.EditingRuleInEnhancedStyleEditor)
            {
                filter = StyleRibbonInfoAccessor.EditingRuleInEnhancedStyleEditor.Filter;
            }
            
            if (IsForLabel)
            {
                // This is a plain, non-selectable entry at level 0, so it does not count for
                // HasSelectableItem.
                SymbolInstanceBrowserItemContext noLabelNode = new SymbolInstanceBrowserItemContext(0, GeometryContextType.eMgNone, Properties.Resources.NoLabel, null);
                SymbolItems.Add(noLabelNode);
            }

            // This counts only styles that have at least one rule, because it advances inside the
            // Count check. With styles [A with 0 rules, B with 2 rules], B is compared with the
            // editing index 0.
            int ruleIndex = 0;
            foreach (CompositeStyleViewModel cStyle in MgVecScaleRangeVM.CompositeStyles)
            {
                if (cStyle.Rules.Count > 0)
                {
                    // This is the rule's position within its style. It advances for every rule,
                    // null ones included, so it matches the rule's index in cStyle.Rules.
                    int RuleId = 0;
                    GeometryContextType ruleGeomType = GeometryContextType.eMgNone;
                    foreach (CompositeRuleViewModel ruleItem in cStyle.Rules)
                    {
                        if (ruleItem != null && ruleItem.CompositeRule != null && ruleItem.CompositeRule.Filter == filter)
                        {
                            // When a rule has the same filter as the editing rule and sits at the
                            // same style index and rule index, but is a different object, the
                            // editing reference is moved to this rule's CompositeRule. After the
                            // rebuild it then refers to the rule object in the new view model.
                            if (StyleRibbonInfoAccessor.EditingRuleInEnhancedStyleEditor != null
                                && StyleRibbonInfoAccessor.EditingRuleInEnhancedStyleEditor != ruleItem.CompositeRule
                                && StyleRibbonInfoAccessor.EditingRuleFeatureTypeStyleIndex == ruleIndex
                                && StyleRibbonInfoAccessor.EditingRuleCompositeRulesIndex == RuleId )
                            {
                                StyleRibbonInfoAccessor.EditingRuleInEnhancedStyleEditor = ruleItem.CompositeRule;
                            }
                        }
                        RuleId++;
                        // The style's geometry is the first value other than eMgNone found among
                        // its rules. Every filter node of this style gets that geometry, not its
                        // own rule's geometry.
                        if (ruleItem != null && ruleItem.GeometryContextType != GeometryContextType.eMgNone && ruleGeomType == GeometryContextType.eMgNone)
                        {
                            ruleGeomType = ruleItem.GeometryContextType;
                        }
                    }
                    ruleIndex++;
                    if (ruleGeomType == GeometryContextType.eMgNone)
                    {
                        // If no rule of this style has a geometry, the style is skipped and the
                        // rebuild goes on with the next one.
                        continue;
                    }

                    // This is the second pass over the same rules. Each non-null rule gets a
                    // level-0 filter node with no parent, and its symbols hang below it at level 1
                    // and deeper.
                    foreach (CompositeRuleViewModel ruleItem in cStyle.Rules)
                    {
                        if (null != ruleItem)
                        {
                            string displayRuleFilter = null;

                            // A null or empty filter is shown as the "all features" text; any
                            // other filter is inserted into the Symbol_Filter format string.
                            if (string.IsNullOrEmpty(ruleItem.CompositeRule.Filter))
                            {
                                displayRuleFilter = Properties.Resources.SingleRule_AllFeatures;
                            }
                            else
                            {
                                displayRuleFilter = string.Format(Properties.Resources.Symbol_Filter, ruleItem.CompositeRule.Filter);
                            }

                            SymbolInstanceBrowserItemContext filterNode = new SymbolInstanceBrowserItemContext(0, ruleGeomType, displayRuleFilter, null);
                            SymbolItems.Add(filterNode);

                            foreach (SymbolInstanceViewModel symbolInst in ruleItem.SymbolInstances)
                            {
                                // Instances whose SymbolInstance is null are skipped. An instance
                                // with a simple definition starts with elementIndex -1, so its
                                // leaves are named after definitions rather than numbered;
                                // otherwise it goes down the compound path.
                                if (null != symbolInst.SymbolInstance)
                                {
                                    if (null != symbolInst.SymbolInstance.SimpleSymbolDefinition)
                                    {
                                        int elementIndex = -1;
                                        AddSimpleSymbolDefinitionNode(1, symbolInst, ruleItem, Owner, filterNode, IsForLabel, ref elementIndex);
                                    }
                                    else
                                    {
                                        AddCompoundSymbolDefinition(1, symbolInst, ruleItem, Owner, filterNode, IsForLabel);                                                                                
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // This is raised once, after the whole list has been refilled.
            OnPropertyChanged("SymbolItems");
        }

        /// <summary>
        /// Check whether the symbol tree contains at least one selectable node.
        /// </summary>
        /// <returns>True if there is at least one symbolization node in the tree</returns>
        public bool HasSelectableItem()
        {
            if (null == this.SymbolItems)
            {
                return false;
            }

            // The list is flat, so this checks every node at any level. Only AddSingleGraphicNode
            // creates selectable items, so this is true exactly when at least one leaf was added.
            foreach (SymbolInstanceBrowserItemContext item in this.SymbolItems)
            {
                if(item is SymbolInstanceBrowserSelectableItemContext)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Check whether the symbol tree contains at least one selectable node of certain geometry.
        /// </summary>
        /// <returns>True if there is at least one symbolization node of the specified geometry</returns>
        public bool HasSelectableItem(GeometryContextType geomCtxType)
        {
            if (null == this.SymbolItems)
            {
                return false;
            }

            foreach (SymbolInstanceBrowserItemContext item in this.SymbolItems)
            {
                if (item is SymbolInstanceBrowserSelectableItemContext)
                {
                    // eMgNone works as a wildcard that matches any selectable item; any other
                    // value must equal the item's RuleGeometryType.
                    if (geomCtxType == GeometryContextType.eMgNone || geomCtxType == item.RuleGeometryType)
                    {
                        return true;
                    }
                }
            }

            return false;
        }
        
        protected void AddCompoundSymbolDefinition(uint treeLevel, SymbolInstanceViewModel compSymbolInst, CompositeRuleViewModel mgRuleVM, StyleTabPanelContextBase ownerRibbonTab, SymbolInstanceBrowserItemContext parentTreeItem, bool isForLabel)
        {
            // The whole compound instance, group node included, is dropped when none of its
            // sub-symbols passes the simple check for this tree kind.
            if (false == IsCompSymbolInstWorthRendering(compSymbolInst, isForLabel))
            {
                return;
            }

            // The group node is named after the compound definition and takes its geometry type
            // from the parent, which for top-level compounds is the filter node.
            SymbolInstanceBrowserItemContext treeNode = new SymbolInstanceBrowserItemContext(treeLevel, parentTreeItem.RuleGeometryType, compSymbolInst.SymbolDefinitionViewModel.Name, parentTreeItem);
            SymbolItems.Add(treeNode);

            // elementIndex stays -1 until the first SymbolGraphicsViewModel sub-symbol sets it to
            // 0. From then on, every following leaf is numbered through the ref pre-increment. For
            // sub-symbols [named, graphics, named], each without sub-symbols of its own, the
            // leaves read: the first definition's name, Element1, Element2.
            int elementIndex = -1;
            foreach (SymbolInstanceViewModel simpleInst in compSymbolInst.SubSymbolDefinitions)
            {
                if ( simpleInst is SymbolGraphicsViewModel && -1 == elementIndex)
                {
                    elementIndex = 0;
                }
                AddSimpleSymbolDefinitionNode(treeLevel + 1, simpleInst, mgRuleVM, ownerRibbonTab, treeNode, isForLabel, ref elementIndex);
            }
        }

        /// <summary>
        /// Each subclass turns one renderable symbol into a selectable leaf together with its
        /// editing context, or adds nothing if the owner or the symbol does not fit.
        /// </summary>
        protected abstract void AddSingleGraphicNode(uint treeLevel, SymbolInstanceViewModel symbolInst, CompositeRuleViewModel mgRuleVM, StyleTabPanelContextBase containingRibbonTab, SymbolInstanceBrowserItemContext parentTreeNode, string displayText);

        /// <summary>
        /// Get the sub-symbols in the layer with the give symbol, 
        /// add the corresponding sub-symbol surbodinate node in the Symbol Tree as well.
        /// </summary>
        protected void AddSimpleSymbolDefinitionNode(uint treeLevel, SymbolInstanceViewModel symbolInst, CompositeRuleViewModel mgRuleVM, StyleTabPanelContextBase ownerRibbonTab, SymbolInstanceBrowserItemContext parentTreeNode, bool isForLabel, ref int elementIndex)
        {        
            if (null == symbolInst || false == IsSimpleSymbolInstanceWorthRendering(symbolInst, isForLabel))
            {
                return;
            }

            string displayText;

            // There are three cases. With no sub-symbols, one leaf is made for the instance
            // itself. With exactly one, a single leaf is made for that sub-symbol at the same
            // level, and no group node is created. With more, a group node is created and its
            // leaves go one level deeper.
            if (symbolInst.SubSymbolDefinitions == null || symbolInst.SubSymbolDefinitions.Count == 0)
            {
                if (elementIndex > -1)
                {
                    // The pre-increment makes the first numbered leaf Element1, and through the
                    // ref it passes the count back so the next sibling becomes Element2.
                    displayText = string.Format("{0}{1}", Properties.Resources.Element, ++elementIndex);
                }
                else
                {
                    displayText = symbolInst.SimpleSymbolDefinition.Name;
                }
                AddSingleGraphicNode(treeLevel, symbolInst, mgRuleVM, ownerRibbonTab, parentTreeNode, displayText);
            }
            else if (symbolInst.SubSymbolDefinitions.Count == 1)
            {
                if (elementIndex > -1)
                {
                    displayText = string.Format("{0}{1}", Properties.Resources.Element, ++elementIndex);
                }
                else
                {
                    // Here the name comes from the single sub-symbol's own definition, not from
                    // the instance's definition.
                    displayText = symbolInst.SubSymbolDefinitions[0].SimpleSymbolDefinition.Name;
                }
                AddSingleGraphicNode(treeLevel, symbolInst.SubSymbolDefinitions[0], mgRuleVM, ownerRibbonTab, parentTreeNode, displayText);
            }
            else
            {
                // Unlike the single-child case, the group node is named after the instance's own
                // definition.
                SymbolInstanceBrowserItemContext compTreeNode = new SymbolInstanceBrowserItemContext(treeLevel, parentTreeNode.RuleGeometryType, symbolInst.SimpleSymbolDefinition.Name, parentTreeNode);
                SymbolItems.Add(compTreeNode);

                for (int i = 0; i < symbolInst.SubSymbolDefinitions.Count; i++)
                {
                    // The number comes from the position i + 1 and ignores elementIndex.
                    // Sub-symbols that fail the check are skipped but keep their number; with
                    // three sub-symbols where the second is text in a vector tree, the leaves read
                    // Element1 and Element3.
                    displayText = string.Format("{0}{1}", Properties.Resources.Element, i + 1);
                    if (IsSimpleSymbolInstanceWorthRendering(symbolInst.SubSymbolDefinitions[i], isForLabel))
                    {
                        AddSingleGraphicNode(treeLevel + 1, symbolInst.SubSymbolDefinitions[i], mgRuleVM, ownerRibbonTab, compTreeNode, displayText);
                    }
                }
            }
        }
        
        /// <summary>
        /// A compound symbol instance is worth rendering when at least one of its
        /// sub-symbols is worth rendering.
        /// If the symbol has no sub-symbol, it's not worth rendering.
        /// </summary>
        /// <param name="symbol">The compound SymbolInstance</param>
        /// <param name="isForLabel">Whether symbol is in Label category</param>
        /// <returns>True if it is worth rendering, otherwise return false</returns>
        protected bool IsCompSymbolInstWorthRendering(SymbolInstanceViewModel symbol, bool isForLabel)
        {                       
            // A null symbol, or one without sub-symbols, is never worth rendering as a compound,
            // even if it has a simple definition.
            if (null == symbol)
            {
                return false;
            }

            //when the symbol has no sub-symbol definition, it is not worth rendering.
            if (null == symbol.SubSymbolDefinitions || 0 == symbol.SubSymbolDefinitions.Count)
            {
                return false;
            }

            foreach (SymbolInstanceViewModel simbInst in symbol.SubSymbolDefinitions)
            {
                if(IsSimpleSymbolInstanceWorthRendering(simbInst, isForLabel))
                    return true;
            }
            
            return false;
        }

        /// <summary>
        /// A simple symbol instance is worth rendering when it has a valid symbolDef
        /// and its text kind matches the label category.
        /// </summary>
        protected bool IsSimpleSymbolInstanceWorthRendering(SymbolInstanceViewModel symbol, bool isForLabel)
        {                                      
            if (null == symbol)
            {
                return false;
            }

            bool isWorthRendering = false;

            // A symbol without sub-symbols must have a simple definition, and whether it is text
            // must match the tree kind. With sub-symbols, the first one that matches makes the
            // result true; if none match, the result is false.
            if (symbol.SubSymbolDefinitions == null || symbol.SubSymbolDefinitions.Count == 0)
            {
                if(null == symbol.SimpleSymbolDefinition)
                    return false;

                isWorthRendering = isForLabel ? IsTextSymbol(symbol) : !IsTextSymbol(symbol);                
            }
            else
            {
                foreach(SymbolInstanceViewModel subSymbol in symbol.SubSymbolDefinitions)
                {
                    isWorthRendering = isForLabel ? IsTextSymbol(subSymbol) : !IsTextSymbol(subSymbol);
                    if(isWorthRendering)
                        break;
                }   
            }

            return isWorthRendering;
        }

        /// <summary>
        /// The collection of VectorScaleRange entries for the current mc3 direct connection layer.
        /// </summary>
        public SymbolInstanceItemCollection SymbolItems {get; private set;}

        /// <summary>
        /// The VectorScaleRangeViewModel model object
        /// </summary>
        public VectorScaleRangeViewModel MgVecScaleRangeVM {get; private set;}

        /// <summary>
        /// These three properties are set only by UpdateItemsByScaleRange, and only for styles
        /// whose first rule resolves to that geometry.
        /// </summary>
        public CompositeStyleViewModel CurrentPointTypeStyle { get; private set; }
        public CompositeStyleViewModel CurrentLineTypeStyle { get; private set; }
        public CompositeStyleViewModel CurrentPolygonTypeStyle { get; private set; }

        /// <summary>
        /// True selects text-only filtering and adds the "no label" entry; false keeps only
        /// non-text symbols.
        /// </summary>
        public abstract bool IsForLabel { get; }
    }

    public class VectorScaleRangeLabelContext : VectorScaleRangeContextBase
    {
        public VectorScaleRangeLabelContext(StyleTabPanelContextBase owner) : base(owner)
        {
        }

        public override bool IsForLabel
        {
            get { return true; }
        }

        protected override void AddSingleGraphicNode(uint treeLevel, SymbolInstanceViewModel symbolInst, CompositeRuleViewModel mgRuleVM, StyleTabPanelContextBase ownerRibbonPanel, SymbolInstanceBrowserItemContext parentTreeNode, string displayText)
        {
            // Leaves are added only when the owner is the label panel; any other owner type yields
            // no node.
            StyleTabLabelPanelContext ownerLabelPanel
                    = ownerRibbonPanel as StyleTabLabelPanelContext;
            if(null == ownerLabelPanel)
            {
                return;
            }

            // The first label leaf added makes the label settings visible; the code never
            // collapses them again.
            if (ownerLabelPanel.LabelSettingVisibility != Visibility.Visible)
            {
                ownerLabelPanel.LabelSettingVisibility = System.Windows.Visibility.Visible;
            }

            // The text context takes the next index from the shared counter, so label leaves are
            // numbered in the order they are added.
            TextSymbolDefinitionContext simpleSymbolDef = new TextSymbolDefinitionContext(
                displayText, symbolInst.GeometryContext, symbolInst, mgRuleVM, ownerLabelPanel.LabelEditingPanelContext
                , ownerLabelPanel, this.selectableItemIndexCounter++);

            // The editing panel's selection is overwritten for each leaf, so after a rebuild it
            // holds the last label leaf added.
            ownerLabelPanel.LabelEditingPanelContext.SelectedSimpleSymbolDefinition = simpleSymbolDef;

            // The id is the view model's hash followed by "Label", so every label leaf from one
            // rebuild shares the same id.
            SymbolInstanceBrowserSelectableItemContext treeNode = new SymbolInstanceBrowserSelectableItemContext((this.MgVecScaleRangeVM.GetHashCode()).ToString() + "Label",
                    treeLevel, displayText, parentTreeNode);
            treeNode.SimpleSymbolInstance = simpleSymbolDef;
            this.SymbolItems.Add(treeNode);
        }
    }
    public class VectorScaleRangeVectorContext : VectorScaleRangeContextBase
    {
        public VectorScaleRangeVectorContext(StyleTabPanelContextBase owner)
            : base(owner)
        {
        }

        public override bool IsForLabel
        {
            get { return false; }
        }

        protected override void AddSingleGraphicNode(uint treeLevel, SymbolInstanceViewModel symbolInst, CompositeRuleViewModel mgRuleVM, StyleTabPanelContextBase ownerRibbonPanel, SymbolInstanceBrowserItemContext parentTreeNode, string displayText)
        {
            // Leaves are added only when the owner is the style panel; any other owner type yields
            // no node.
            StyleTabStylePanelContext ownerStylePanel
                    = ownerRibbonPanel as StyleTabStylePanelContext;
            
            if(null == ownerStylePanel)
            {
                return;
            }

            // Skip image symbol
            if (symbolInst.IsImageSymbol)
            {
                return;
            }
            


            SymbolEditingPanelContext geomEditingPanel = null;

            GeometryContextType geomType = GeometryContextType.eMgNone;

            // A symbol that is not a point, line or area gets no leaf, and in that case the
            // counter is not advanced.
            if (false == GetInitializationParams(ownerStylePanel, symbolInst, ref geomEditingPanel, ref geomType))
            {
                return;
            }

            SimpleSymbolDefinitionContext simpleSymbolDef = new SimpleSymbolDefinitionContext(
                displayText, geomType, symbolInst, mgRuleVM, geomEditingPanel
                , ownerStylePanel, this.selectableItemIndexCounter++);

            // The id combines the view model's hash with the name of the rule's geometry type, so
            // all leaves of rules with the same geometry in one rebuild share an id.
            string uniqueId = this.MgVecScaleRangeVM.GetHashCode().ToString() +
                                mgRuleVM.GeometryContextType.ToString();

            SymbolInstanceBrowserSelectableItemContext treeNode = new SymbolInstanceBrowserSelectableItemContext(uniqueId, treeLevel, displayText, parentTreeNode);
            treeNode.SimpleSymbolInstance = simpleSymbolDef;
            this.SymbolItems.Add(treeNode);
        }

        /// <summary>
        /// Checks point, then line, then area, and the first match chooses both the style panel's
        /// editing context and the geometry. When it returns false, the ref values are left as the
        /// caller set them.
        /// </summary>
        private bool GetInitializationParams(StyleTabStylePanelContext styleRibbonPanel, SymbolInstanceViewModel symbolInst, 
                                                ref SymbolEditingPanelContext editingPanel, ref GeometryContextType geomType)
        {
            if (null == symbolInst || null == styleRibbonPanel)
            {
                return false;
            }

            if (symbolInst.IsPointSymbol)
            {
                editingPanel = styleRibbonPanel.PointEditingPanelContext;
                geomType = GeometryContextType.eMgPoint;
            }
            else if(symbolInst.IsLineSymbol)
            {
                editingPanel = styleRibbonPanel.LineEditingPanelContext;
                geomType = GeometryContextType.eMgLine;
            }
            else if(symbolInst.IsAreaSymbol)
            {
                editingPanel = styleRibbonPanel.PolygonEditingPanelContext;
                geomType = GeometryContextType.eMgArea;
            }
            else
            {
                return false;
            }

            return true;
        }
    }
}
