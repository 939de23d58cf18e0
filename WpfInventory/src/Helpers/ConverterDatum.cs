/*
 * Turns a DateTime into its short date text for display, and falls back to a fixed DateTime object
 * when the value is null or not a DateTime.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace WpfInventory.Helpers
{
    public class ConverterDatum:IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value == null) return new DateTime(1900, 1, 1);
                // A non-DateTime value makes this cast throw, and the catch turns that into the
                // fallback.
                DateTime d = (DateTime)value;
                // ToShortDateString formats with the thread's current culture, not the culture
                // argument.
                return d.ToShortDateString();
            }
            catch (Exception)
            {
                return new DateTime(1900, 1, 1);
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Edited text is discarded; converting back always yields the fallback.
            return new DateTime(1900, 1, 1);
        }
    }
}
