/*
 * Converts a byte alpha value, where 255 is fully opaque, into a whole-number transparency
 * percentage and back again. For example, alpha 128 gives (int)(100 − 50.196) = 49, and
 * ConvertBack of 49 gives (byte)130.05 = 130.
 */
using System;
using System.Windows.Data;
using System.Globalization;
using System.Windows;

namespace Autodesk.Map.Ribbon
{
    public class AlphaValueToTransparencyConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            byte alphaValue = (byte)value;
            return (int)(100 - ((double)alphaValue / 255) * 100);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            double doubleValue = (double)value;
            return (byte)(((100 - doubleValue) / 100) * 255);
        }
    }
}
