/*
 * Joins two bound text values into one display string and splits edited text back into two parts.
 * Convert puts the first value before the second, or the second before the first with a comma when
 * the converter parameter is FormatLastFirst. ConvertBack splits on spaces and ignores the
 * parameter.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace WpfInventory.Helpers
{
    public class ConverterNameBezeichnung : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // UnsetValue shows up while a binding has not resolved yet; here it yields empty text
            // before the string casts below can run.
            if (values[0] == DependencyProperty.UnsetValue ||
                values[1] == DependencyProperty.UnsetValue)
            {
                return string.Empty;
            }

            // Both values must be strings or null. For example, "A" and "B" give "B, A" with
            // FormatLastFirst and "A B" otherwise.
            if ((string)values[0] == string.Empty && (string)values[1] == string.Empty)
            {
                return string.Empty;
            }

            switch ((string)parameter)
            {
                case "FormatLastFirst":
                    return values[1] + ", " + values[0];

                default:
                    return values[0] + " " + values[1];
            }


        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            // A single word or empty text gives an empty second part. Extra words go to the
            // first part, last word to the second: "Anna Maria Meier" gives "Anna Maria" and
            // "Meier".
            string[] myvalues = ((string)value).Trim().Split(' ');

            // Split keeps empty entries, so a double space counts as a word: "A  B" splits into
            // three entries and gives "A " and "B".
            object[] p = { myvalues[0], myvalues.Length > 1 ? myvalues[1] : string.Empty };
            if (myvalues.Length > 2)
            {
                string nachname = myvalues[myvalues.Length - 1];
                string first = myvalues[0];
                for (int i = 1; i < myvalues.Length - 1; i++)
                {
                    first = first + " " + myvalues[i];

                }
                p = new object[] { first, nachname };
            }
            return p;
        }
    }
}
