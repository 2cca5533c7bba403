/*
 * Turns a lineweight value into a small row made of a black bar whose thickness follows the value,
 * with the number printed to its right. Values it cannot read as a number pass through unchanged.
 * ConvertBack throws, so bindings using this converter can only run one way.
 */
using System;
using System.Windows.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Converts a decimal number (Representing a lineweight) 
    /// To a line with that thickness
    /// </summary>
    public class NumberToLineWeightConverter : System.Windows.Data.IValueConverter
    {

        public object Convert(object sValue, Type targetType,
                             object parameter, System.Globalization.CultureInfo culture)
        {
            if (sValue == null)
                return sValue;

            // An Expression here is a WPF binding expression, not a number, so it is returned as
            // is. Parsing uses the thread's current culture, not the culture argument.
            if (sValue is Expression)
                return sValue;
            double sNum;
            if (!double.TryParse(sValue.ToString(), out sNum))
                return sValue;

            DockPanel panel = new DockPanel();
            panel.VerticalAlignment = VerticalAlignment.Center;
            panel.HorizontalAlignment = HorizontalAlignment.Stretch;
            panel.Height = 20;//Win7 row height is 20, Win XP is 18

            TextBlock number = new TextBlock();
            number.VerticalAlignment = VerticalAlignment.Center;
            number.Text = sNum.ToString();
            number.Margin = new Thickness(4, 0, 0, 0);
            panel.Children.Add(number);
            // The number is added first and docked right, and the bar is added last. Because
            // DockPanel fills with its last child, the bar stretches over the width that is left.
            DockPanel.SetDock(number, Dock.Right);

            Label line = new Label();
            line.VerticalAlignment = VerticalAlignment.Center;
            line.HorizontalAlignment = HorizontalAlignment.Stretch;
            line.Margin = new Thickness(4, 0, 0, 0);

            // The bar is one unit thicker than the weight and capped at 8. A weight of 0 gives 1,
            // 3 gives 4, and 7 or more gives 8.
            line.Height = sNum + 1;
            if (line.Height > 8)
            {
                line.Height = 8;
            }
            line.Background = Brushes.Black;
            DockPanel.SetDock(line, Dock.Left);

            panel.Children.Add(line);

            return panel;
        }

        public object ConvertBack(object value, Type targetType,
                                 object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
