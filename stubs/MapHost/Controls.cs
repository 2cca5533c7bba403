// Stand-in for the host program's API: the style editor's controls that the ribbon's views use.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Autodesk.Gis.UI.EnhancedStyleEditor.View.Controls
{
    /// <summary>A radio button that shows its Text wrapped.</summary>
    public class WrappedRadioButton : RadioButton
    {
        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(WrappedRadioButton),
                new PropertyMetadata(null, (d, e) => ((WrappedRadioButton)d).Content = new TextBlock { Text = (string)e.NewValue, TextWrapping = TextWrapping.Wrap }));

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }
    }

    public class ToolTipChangedEventArgs : EventArgs
    {
        public object ToolTip { get; set; }
    }

    /// <summary>The drop-down of a color picker; it tells when the tooltip of the color under the mouse changes.</summary>
    public class ColorDropDownPopup : Popup
    {
        public event EventHandler<ToolTipChangedEventArgs> ToolTipChanged;

        protected void OnToolTipChanged(object toolTip) => ToolTipChanged?.Invoke(this, new ToolTipChangedEventArgs { ToolTip = toolTip });
    }
}
