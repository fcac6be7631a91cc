/*
 * A WPF binding converter that turns an int into a bool: true for any positive value. It turns a
 * bool back into 1 or 0.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace SensorConfigurationTool
{
    [ValueConversion(typeof(int), typeof(bool))]
    class IntToBool : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Zero and negative values both give false, so converting back gives 0 and a negative
            // source value is not restored.
            return ((int)value > 0);
            
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return ((bool)value)?1:0;
        }
    }

}
