using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Data;

namespace WpfInventory.Helpers
{
    /// <summary>
    /// Converter fuer Anzeige Strasse und Hausnr
    /// </summary>
    class ConverterStrasseHausnr : IMultiValueConverter
    {
        /// <summary>
        /// values[0] is the street, values[1] the house number; parameter picks the layout.
        /// </summary>
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            string res = string.Empty;

            // bei unset keine darstellung
            if (values[0] == DependencyProperty.UnsetValue || values[1] == DependencyProperty.UnsetValue)
            {
                return string.Empty;
            }
            // keine darstellung wenn alles leer aktuell um nicht . anzuzeigen!
            if (string.IsNullOrEmpty((string)values[0]) && string.IsNullOrEmpty((string)values[1]))
            {
                return string.Empty;
            }

            string values_0 = (values[0] ?? string.Empty).ToString();
            string values_1 = (values[1] ?? string.Empty).ToString();

            switch ((string)parameter)
            {
                // Example: "Hauptstraße", "5" gives "5, Hauptstraße".
                case "FormatLastFirst":
                    res = values_1 + ", " + values_0;
                    break;
                case "FormatNormal":
                    if (string.IsNullOrEmpty(values_1))
                    {
                        res = values_0;
                    }
                    // strasse oder weg im namen ohne punkt
                    else if (values_0.ToLower().Contains("straße") || values_0.ToLower().Contains("weg"))
                    {
                        res = values_0 + " " + values_1;
                    }
                    // punkt im namen: Platz---> Platz.1
                    else if (values_0.Contains("."))
                    {
                        res = values_0 + " " + values_1;
                    }
                    // hinzu fuegen von Punkt
                    else
                    {
                        res = values_0 + "." + values_1;
                    }
                    break;
                    default:
                    // Always true for a two-binding converter, so unknown parameters join with a
                    // dot.
                    if (values.Length > 1)
                    {
                        res = values_0 + "." + values_1;
                    }
                    break;
                }
                    // felder nicht initialisiert liefert dependencyproperty.unsetvalue zurueck
                    if ("{DependencyProperty.UnsetValue} {DependencyProperty.UnsetValue}" == res)
                    {
                        return string.Empty;
                    }
                    return res;
                }

            /// <summary>
            /// Splits edited text back into street and number, trying '.' first, then spaces.
            /// </summary>
            public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
            {
                object[] aobResult =
                {
                    string.Empty,
                    string.Empty
                };

                // trim damit nicht eine leerzeichen geteilt wird
                string str = ((string)value).Trim();
                // The number starts after the last dot or space that a digit follows, e.g. "Lange
                // Straße 5 b" gives "Lange Straße" and "5 b", "Bahnhofstr. 5" gives "Bahnhofstr."
                // and "5".
                Match nr = Regex.Match(str, @"[. ](?=\d)", RegexOptions.RightToLeft);
                if (nr.Success)
                {
                    return new object[] { str.Substring(0, nr.Index).TrimEnd(), str.Substring(nr.Index + 1).Trim() };
                }
                // backward zerlegen: in SOLL: bspw.: Bahnstrasse 23 b bzw 'Bahnstrasse.23b'
                // str mit punkt zerlegen oder mit leerzeichen
                string[] sa = str.Split(new char[] { '.' });

                // No dot found, so fall back to splitting on spaces.
                if (sa.Length == 1)
                {
                    sa = str.Split(new char[] { ' ' });
                }

                // No separator at all: everything becomes the street and the number stays empty.
                if (sa.Length == 1)
                {
                    aobResult[0] = sa[0];
                    return aobResult;
                }
                // Reached when no digit follows a separator: all parts after the first become the
                // number, e.g. "Am Markt a" gives "Am" and "Markt a".
                if (sa.Length > 2)
                {
                    string val2 = sa[1];
                    string val1 = sa[0];

                    for (int i = 2; i < sa.Length; i++)
                    {
                        val2 = val2 + " " + sa[i];
                    }

                    aobResult = new object[]
                    {
                            val1,
                            val2
                    };
                }
                else
                {
                    aobResult[0] = sa[0];
                    aobResult[1] = sa[1];
                }
                return aobResult;
            }
        }
    }
