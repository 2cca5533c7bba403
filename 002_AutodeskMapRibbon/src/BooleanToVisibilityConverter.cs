/*
 * Two WPF converters between bool and Visibility. One maps true to Visible and false to Collapsed,
 * and converts both ways. The other inverts that mapping, treats null as Collapsed, and works one
 * way only.
 */
using System;
using System.Windows.Data;
using System.Windows;

namespace Autodesk.Map.Ribbon
{
    //bool to visible
    class BooleanToVisibilityConverter : IValueConverter
    {
        public Object Convert(Object value, Type targetType,
            Object parameter, System.Globalization.CultureInfo culture)
        {
            // The value must be a boxed bool, because this cast has no null guard.
            bool v = (bool)value;
            return v ? Visibility.Visible : Visibility.Collapsed;
        }

        public Object ConvertBack(Object value, Type targetType,
            Object parameter, System.Globalization.CultureInfo culture)
        {
            Visibility v = (Visibility)value;
            // Hidden converts back to false, the same as Collapsed.
            return (v == Visibility.Visible);
        }
    }

    class BooleanToVisibilityCollapsedConverter : IValueConverter
    {
        public Object Convert(Object value, Type targetType,
            Object parameter, System.Globalization.CultureInfo culture)
        {
            if (value == null)
            {
                return Visibility.Collapsed;
            }

            bool v = (bool)value;
            // Inverted: true hides the element and false shows it, e.g. when bound to a flag
            // meaning "has custom content".
            return v ? Visibility.Collapsed : Visibility.Visible;
        }

        public Object ConvertBack(Object value, Type targetType,
            Object parameter, System.Globalization.CultureInfo culture)
        {
            // Only usable in OneWay bindings, since any write-back from the target throws.
            throw new NotSupportedException();
        }
    }

}
