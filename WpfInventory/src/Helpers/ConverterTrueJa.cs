/*
 * Maps a boolean, or the text "true"/"false" in any letter case, to a German yes/no text for
 * display, and maps "ja"/"nein" back to the strings "true"/"false". A real Boolean gives
 * capitalised "Ja"/"Nein", while string input gives lowercase "ja"/"nein". Text it does not
 * recognise returns an error string instead of throwing.
 */
using System;
using System.Globalization;
using System.Windows.Data;


namespace WpfInventory.Helpers
{
    /// <summary>
    /// convert true false zu ja nein
    /// </summary>
    public class ConverterTrueJa : IValueConverter
    {
        public ConverterTrueJa()
        {
        }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The runtime type name is checked, so a null value throws here. Any value that is not
            // a Boolean is then cast to string, which throws for other types such as an int.
            if (value.GetType().Name == "Boolean")
            {
                if ((bool)value == true)
                    return "Ja";
                else
                    return "Nein";
            }
            else
            {
                // An empty string counts as false.
                if (String.IsNullOrEmpty((string)value))
                    return @"nein";
                else
                {
                    switch (((string)value).ToLower())
                    {
                        case "true":
                            return @"ja";
                        case "false":
                            return @"nein";
                        default:
                            return "fehler! TrueJaConverter";
                    }
                }
            }
        }


        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // ConvertBack returns strings, not bool. For example "Ja" gives "true", and empty
            // input gives "false".
            if (String.IsNullOrEmpty((string)value))
                return @"false";
            else
            {
                switch (((string)value).ToLower())
                {
                    case "ja":
                        return @"true";
                    case "nein":
                        return @"false";
                    default:
                        return "fehler! TrueJaConverterBack";
                }
            }
        }
    }
}
