/*
 * Turns an Exemplar bound to a WPF element into a SolidColorBrush that colours it by its Zustand,
 * with one fixed colour for each listed enumLernmittelZustand value and blue for any other value.
 * Convert reads only the Zustand property, and ConvertBack returns null, so the mapping only goes
 * from state to colour.
 */
using Entities;
using InventoryBibliothek;
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace WpfInventory.Helpers
{
    class ConverterStatusZustand : IValueConverter
    {


        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A value that is not an Exemplar makes this cast throw InvalidCastException, and a
            // null value passes the cast but throws NullReferenceException at the Zustand read
            // below.
            Exemplar currentExemplar = (Exemplar)value;
            SolidColorBrush currentBrush;

            // Each case creates a new brush, so every call returns its own instance.
            switch (currentExemplar.Zustand)
            {
                case enumLernmittelZustand.neu:
                    currentBrush = new SolidColorBrush(Colors.White);
                    break;
                case enumLernmittelZustand.sehrGut:
                    currentBrush = new SolidColorBrush(Colors.LightGreen);
                    break;
                case enumLernmittelZustand.gut:
                    currentBrush = new SolidColorBrush(Colors.Green);
                    break;
                case enumLernmittelZustand.mittel:
                    currentBrush = new SolidColorBrush(Colors.Yellow);
                    break;
                case enumLernmittelZustand.schlecht:
                    currentBrush = new SolidColorBrush(Colors.Orange);
                    break;
                case enumLernmittelZustand.sehrSchlecht:
                    currentBrush = new SolidColorBrush(Colors.Red);
                    break;
                case enumLernmittelZustand.unbekannt:
                    currentBrush = new SolidColorBrush(Colors.Black);
                    break;
                case enumLernmittelZustand.unzureichend:
                    currentBrush = new SolidColorBrush(Colors.Brown);
                    break;
                // Blue marks a Zustand value that none of the cases above covers, for example a
                // number cast into the enum.
                default:
                    currentBrush = new SolidColorBrush(Colors.Blue);
                    break;
            }

            return currentBrush;
        }

        /// <summary>
        /// There is no mapping from a brush back to a Zustand.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
