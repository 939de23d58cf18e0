/*
 * Shows a numeric value as a currency string with two decimals in the current culture's format,
 * and passes non-numeric text through unchanged.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace WpfInventory.Helpers
{
    public class ConverterPreisMitEuro : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Unset bindings, null, and values whose text is empty all show as empty.
            if (value == DependencyProperty.UnsetValue) return String.Empty;
            if (value == null) return String.Empty;
            if (string.IsNullOrEmpty(value.ToString())) return string.Empty;
            double r;
            // Parsing goes through the value's text in the current culture, so a double of 12.5
            // under a German culture becomes "12,50 €".
            if (double.TryParse(value.ToString(), out r))
            {
                return String.Format("{0:C2}", System.Convert.ToDouble(value.ToString()));
            }
            return value.ToString();


        }

        /// <summary>
        /// Converting back applies the same formatting, so the source receives formatted text
        /// rather than a number. Text that already carries a currency symbol does not parse and
        /// comes back unchanged.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == DependencyProperty.UnsetValue) return String.Empty;
            if (value == null) return String.Empty;
            if (string.IsNullOrEmpty(value.ToString())) return string.Empty;
            double r;
            if (double.TryParse(value.ToString(), out r))
            {
                return String.Format("{0:C2}", System.Convert.ToDouble(value.ToString()));
            }
            return value.ToString();
        }
    }
}
