using System;
using System.Windows;
using System.Windows.Data;
using MiviTix.Properties;

namespace MiviTix
{
    /// <summary>
    /// Used for temperature fields; depending on the enablement of the Fahrenheit setting,
    /// the temperature is either displayed in Celsius or Fahrenheit.
    /// </summary>
    internal class FahrenheitSettingValueConverter : IMultiValueConverter
    {
        /// <summary>
        /// Return the temperature based on the value of the Fahrenheit setting in user settings.
        /// </summary>
        /// <param name="values"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (values[1] is bool)
            {
                if ((bool)values[1] == true)
                {
                    return values[2];
                }
                else
                {
                    return values[0];
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Return the value to convert back to the temperature slot that Convert shows (Fahrenheit
        /// at index 2, Celsius at index 0), along with the Fahrenheit setting at index 1.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="targetTypes"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            bool isFahrenheit = Settings.Default.IsApplicationDisplayFahrenheitEnabled;
            return new object[] { isFahrenheit ? Binding.DoNothing : value, isFahrenheit, isFahrenheit ? value : Binding.DoNothing };
        }
    }
}
