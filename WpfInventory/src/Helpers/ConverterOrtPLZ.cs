/*
 * Combines two bound text values for display and splits edited text back into two parts. Convert
 * works like ConverterNameBezeichnung's, including the FormatLastFirst parameter. ConvertBack
 * keeps the first word as the first part and gives every later word to the second.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace WpfInventory.Helpers
{
    public class ConverterOrtPLZ : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            // Unresolved bindings give empty text before the string casts run.
            if (values[0] == DependencyProperty.UnsetValue ||
                values[1] == DependencyProperty.UnsetValue)
            {
                return string.Empty;
            }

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
            // Trim drops outer spaces. Empty text splits into one empty entry, which the one-word
            // branch returns as two empty parts.
            string[] myvalues = ((string)value).Trim().Split(' ');
            object[] p = { string.Empty, string.Empty };

            if (myvalues.Length == 1)
            {
                p = new object[] { myvalues[0], string.Empty };
                return p;

            }
            if (myvalues.Length == 2)
            {
                p = new object[] { myvalues[0], myvalues[1] };
                return p;

            }
            // Words after the first are rejoined with single spaces: "A B C" gives "A" and "B C".
            // This is the opposite grouping to ConverterNameBezeichnung, which keeps the last word
            // apart.
            if (myvalues.Length > 2)
            {
                string ort = myvalues[1];
                string first = myvalues[0];
                for (int i = 2; i < myvalues.Length; i++)
                {
                    ort = ort + " " + myvalues[i];

                }
                p = new object[] { first, ort };

            }
            return p;
        }
    }
}
