// Stand-in for the host program's API: the ribbon and its items.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;

namespace Autodesk.Windows
{
    [Flags]
    public enum RibbonItemResizeStyles { None = 0, StretchHorizontally = 1, NoResizeRemainingSize = 2 }

    /// <summary>An item on the ribbon; the host shows it through the data template for its type.</summary>
    public class RibbonItem : INotifyPropertyChanged
    {
        private string name;
        private string text;

        public string Id { get; set; }
        public string Name
        {
            get { return name; }
            set { if (name != value) { name = value; OnPropertyChanged("Name"); } }
        }
        public string Text
        {
            get { return text; }
            set { if (text != value) { text = value; OnPropertyChanged("Text"); } }
        }
        public string Description { get; set; }
        public RibbonItemResizeStyles ResizeStyle { get; set; }
        /// <summary>The binding that the host's control applies to its enabled state.</summary>
        public BindingBase IsEnabledBinding { get; set; }

        public virtual void CopyFrom(RibbonItem source)
        {
            Id = source.Id;
            Name = source.Name;
            Text = source.Text;
            Description = source.Description;
            ResizeStyle = source.ResizeStyle;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        /// <summary>Raised by the item's own property setters; a derived item may act on it.</summary>
        protected virtual void OnPropertyChanged(string propertyName) => NotifyPropertyChanged(propertyName);
    }

    public class RibbonToggleButton : RibbonItem
    {
        private bool isChecked;
        public bool IsChecked
        {
            get { return isChecked; }
            set { if (isChecked != value) { isChecked = value; NotifyPropertyChanged("IsChecked"); } }
        }

        /// <summary>The binding that the host's toggle control applies to its checked state.</summary>
        public BindingBase IsCheckedBinding { get; set; }
    }

    public class RibbonPanelSource
    {
        public string Title { get; set; }
        public ObservableCollection<RibbonItem> Items { get; } = new ObservableCollection<RibbonItem>();
    }

    public class RibbonPanel
    {
        public RibbonPanelSource Source { get; set; }
        public bool IsVisible { get; set; } = true;
    }

    public class RibbonTab
    {
        public string Id { get; set; }
        public string Title { get; set; }
        /// <summary>A contextual tab is shown only while its IsVisible is set.</summary>
        public bool IsContextualTab { get; set; }
        public bool IsVisible { get; set; } = true;
        public ObservableCollection<RibbonPanel> Panels { get; } = new ObservableCollection<RibbonPanel>();
    }

    public class RibbonControl
    {
        public ObservableCollection<RibbonTab> Tabs { get; } = new ObservableCollection<RibbonTab>();
        /// <summary>Resources the host's ribbon looks up the items' templates in.</summary>
        public ResourceDictionary Resources { get; } = new ResourceDictionary();
    }

    public static class ComponentManager
    {
        public static RibbonControl Ribbon { get; } = new RibbonControl();
    }
}

namespace Autodesk.Internal.Windows
{
    public class ToolTip : System.Windows.Controls.ToolTip { }
}

namespace Autodesk.Private.Windows
{
    /// <summary>The namespace the ribbon's code names by an alias; it holds nothing the code uses.</summary>
    public static class RibbonNamespace { }
}
