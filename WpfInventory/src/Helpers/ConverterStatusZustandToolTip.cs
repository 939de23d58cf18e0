/*
 * Turns an Exemplar into a German tooltip text of the form "Zustand: ..." that names its
 * enumLernmittelZustand value. It covers the same eight states as the ConverterStatusZustand
 * colour mapping, so a colour and its tooltip can describe the same state. Any other value gets
 * the text "nicht erkannt", and ConvertBack returns null.
 */
using Entities;
using InventoryBibliothek;
using System;
using System.Globalization;
using System.Windows.Data;

namespace WpfInventory.Helpers
{
    class ConverterStatusZustandToolTip : IValueConverter
    {


        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The same cast rules apply as in the colour converter: a value of another type throws
            // here, and null throws at the Zustand read.
            Exemplar currentExemplar = (Exemplar)value;
            string currentToolTip;

            switch (currentExemplar.Zustand)
            {
                case enumLernmittelZustand.sehrGut:
                    currentToolTip = "Zustand: sehr gut";
                    break;
                case enumLernmittelZustand.gut:
                    currentToolTip = "Zustand: gut";
                    break;
                case enumLernmittelZustand.mittel:
                    currentToolTip = "Zustand: mittel";
                    break;
                case enumLernmittelZustand.neu:
                    currentToolTip = "Zustand: neu";
                    break;
                case enumLernmittelZustand.schlecht:
                    currentToolTip = "Zustand: schlecht";
                    break;
                case enumLernmittelZustand.sehrSchlecht:
                    currentToolTip = "Zustand: sehr schlecht";
                    break;
                case enumLernmittelZustand.unbekannt:
                    currentToolTip = "Zustand: unbekannt";
                    break;
                case enumLernmittelZustand.unzureichend:
                    currentToolTip = "Zustand: unzureichend";
                    break;
                // Reached only for values outside the eight listed states, so the tooltip still
                // shows text and never comes back null.
                default:
                    currentToolTip = "Zustand: nicht erkannt";
                    break;
            }

            return currentToolTip;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
