/*
 * View-models for a tree of symbol entries in a browser list. Level-0 nodes act as group headers
 * and deeper nodes as entries, and the level sets the indent, font style and background. Each node
 * keeps its parent and adds itself to that parent's Children when it is built. Visibility is set
 * per branch: a header decides from the geometry type, and optionally from whether any descendant
 * is selectable, then pushes the same value to all its descendants.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Media;
using Autodesk.Gis.ObjectModels.LayerDefinition;

namespace Autodesk.Map.Ribbon
{
    public class SymbolInstanceBrowserItemContext : Autodesk.Gis.UI.EnhancedStyleEditor.ViewModel.ViewModelBase
    {
        public SymbolInstanceBrowserItemContext(uint treeLevel, GeometryContextType ruleGeomType,
                                                string text, SymbolInstanceBrowserItemContext parentNode)
        {
            // Every caption gets two leading spaces, so Text always starts with them.
            this.Text = "  " + text;
            this.TreeLevel = treeLevel;
            this.Parent = parentNode;
            this.RuleGeometryType = ruleGeomType;
            this.Children = new ObservableCollection<SymbolInstanceBrowserItemContext>();
            if (parentNode != null)
            {
                // Attaching to the parent here puts a node in the tree as soon as it exists; there
                // is no separate add step.
                parentNode.Children.Add(this);
            }

            // Goes through the setter so a Visibility change notification is raised, replacing the
            // Collapsed default of the field.
            this.Visibility = Visibility.Visible;

            // set the background color initially
            this.OnPropertyChanged("IsToSetBackground");
        }

        #region Properties

        public string Text
        {
            get;
            set;
        }

        public uint TreeLevel
        {
            get;
            set;
        }

        public SymbolInstanceBrowserItemContext Parent
        {
            get;
            private set;
        }

        public GeometryContextType RuleGeometryType
        {
            get;
            private set;
        }

        public ObservableCollection<SymbolInstanceBrowserItemContext> Children
        {
            get;
            private set;
        }

        /// <summary>
        /// Only level-0 nodes are headers; BackGround uses this flag to pick the tinted brush.
        /// </summary>
        public bool IsToSetBackground
        {
            get { return this.TreeLevel == 0; }
        }

        public FontStyle FontStyle
        {
            get
            {
                if (this.TreeLevel == 0)
                {
                    return FontStyles.Italic;
                }
                return FontStyles.Normal;
            }
        }

        public Brush BackGround
        {
            get
            {
                if (this.IsToSetBackground)
                {
                    return HeaderBkBrush;
                }
                else
                {
                    return Brushes.White;
                }
            }
        }

        /// <summary>
        /// Left indent is 10 per level, so level 0 gives 0 and level 2 gives 20. The other three
        /// sides stay at 1.
        /// </summary>
        public Thickness Margin
        {
            get
            {
                return new Thickness(this.TreeLevel * 10, 1, 1, 1);
            }
        }

        private Visibility visibility = Visibility.Collapsed;
        public Visibility Visibility
        {
            get
            {
                return visibility;
            }
            set
            {
                this.visibility = value;
                this.OnPropertyChanged("Visibility");
            }
        }

        #endregion

        #region Visibility Update

        /// <summary>
        /// Only headers act. A header whose RuleGeometryType equals newType shows its whole branch,
        /// and any other header hides it. Calls on deeper nodes do nothing.
        /// </summary>
        public void UpdateVisibilityByGeometryType(GeometryContextType newType)
        {
            // only update the visibility of group nodes
            if (this.TreeLevel != 0)
            {
                return;
            }

            // update visibility by the geometry type
            Visibility newVisi = (this.RuleGeometryType == newType) ? Visibility.Visible : Visibility.Collapsed;
            UpdateBranchVisibility(this, newVisi);
        }

        /// <summary>
        /// Like UpdateVisibilityByGeometryType, except that a header with no selectable descendant
        /// stays hidden even when its type matches. Returns true only when the branch was made
        /// visible, and false for non-header nodes.
        /// </summary>
        public bool UpdateVisibilityBySelectableNumber(GeometryContextType newType)
        {
            // only update the visibility of group nodes
            if (this.TreeLevel != 0)
            {
                return false;
            }

            // update visibility by the geometry type
            Visibility newVisi = Visibility.Collapsed;
            if (ShouldBranchBeVisible(this))
            {
                if (this.RuleGeometryType == newType)
                {
                    newVisi = Visibility.Visible;
                }
            }
            UpdateBranchVisibility(this, newVisi);
            return (newVisi == Visibility.Visible);
        }

        /// <summary>
        /// Shows this node and all of its descendants, whatever their level or geometry type.
        /// </summary>
        public void SetItemVisible()
        {
            UpdateBranchVisibility(this, Visibility.Visible);
        }

        /// <summary>
        /// Depth-first: each node is set before its children, and every descendant gets the same
        /// value, replacing any value set on it before.
        /// </summary>
        private static void UpdateBranchVisibility(SymbolInstanceBrowserItemContext item, Visibility visi)
        {
            item.Visibility = visi;
            foreach (SymbolInstanceBrowserItemContext child in item.Children)
            {
                UpdateBranchVisibility(child, visi);
            }
        }

        /// <summary>
        /// Used to update the header visibility
        /// </summary>
        private bool ShouldBranchBeVisible(SymbolInstanceBrowserItemContext item)
        {
            // A branch counts as worth showing when the node itself is selectable or any
            // descendant is. The search stops at the first match.
            if (item is SymbolInstanceBrowserSelectableItemContext)
            {
                return true;
            }

            foreach (SymbolInstanceBrowserItemContext child in item.Children)
            {
                if (ShouldBranchBeVisible(child))
                {
                    return true;
                }
            }

            return false;
        }

        #endregion

        /// <summary>
        /// One shared header brush; every header row returns this same instance.
        /// </summary>
        public static readonly SolidColorBrush HeaderBkBrush = new SolidColorBrush(Color.FromArgb(255, 251, 245, 245));
    }

    /// <summary>
    /// Entry that can be picked in the browser. Its presence under a header is what
    /// UpdateVisibilityBySelectableNumber checks for.
    /// </summary>
    public class SymbolInstanceBrowserSelectableItemContext : SymbolInstanceBrowserItemContext
    {
        /// <summary>
        /// parent must not be null, because its RuleGeometryType is read to build the base call.
        /// The entry therefore always takes its parent's geometry type.
        /// </summary>
        public SymbolInstanceBrowserSelectableItemContext(string groupName, uint treeLevel,
                                                          string text, SymbolInstanceBrowserItemContext parent)
            : base(treeLevel, parent.RuleGeometryType, text, parent)
        {
            this.GroupName = groupName;
        }

        public SimpleSymbolDefinitionContext SimpleSymbolInstance
        {
            get;
            set;
        }

        public string GroupName
        {
            get;
            private set;
        }
    }
}
