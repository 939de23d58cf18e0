/*
 * Picks a two-colour gradient brush for a DrucklistenVorschau from its Kategorie, so each category
 * gets its own look. The switch chooses a pair of colours, and both are then placed as gradient
 * stops on a new LinearGradientBrush. Converting back yields null.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;
using Entities;
using InventoryBibliothek;

namespace WpfInventory.Helpers
{
    public class ConverterEnumToColor : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Left at its default start and end points, the brush runs diagonally from the
            // top-left corner to the bottom-right corner of the area it paints.
            LinearGradientBrush myBrush = new LinearGradientBrush();
            Color firstColor, secondColor;

            // The value must be a DrucklistenVorschau: another type makes the cast throw, and null
            // fails when Kategorie is read.
            switch (((DrucklistenVorschau)value).Kategorie)
            {
                case enumDrucklisteKategorie.Lerngruppenbildung:
                    // ColorConverter accepts known colour names as well as hex strings in
                    // #AARRGGBB form, and throws on text it cannot parse.
                    firstColor = (Color)ColorConverter.ConvertFromString("LightGray");
                    secondColor = (Color)ColorConverter.ConvertFromString("Black");
                    break;
                case enumDrucklisteKategorie.Jahrgangsstufe:
                    firstColor = (Color)ColorConverter.ConvertFromString("#0FB606B6");
                    secondColor = (Color)ColorConverter.ConvertFromString("Pink");
                    break;
                case enumDrucklisteKategorie.Schulabgang:
                    firstColor = (Color)ColorConverter.ConvertFromString("Green");
                    secondColor = (Color)ColorConverter.ConvertFromString("Red");
                    break;
                case enumDrucklisteKategorie.Schuljahreswechsel:
                    firstColor = (Color)ColorConverter.ConvertFromString("Lightgreen");
                    secondColor = (Color)ColorConverter.ConvertFromString("Green");
                    break;
                case enumDrucklisteKategorie.Schuljahresneuanfang:
                    // Both stops share one colour, so this category shows a flat fill.
                    firstColor = (Color)ColorConverter.ConvertFromString("Yellow");
                    secondColor = (Color)ColorConverter.ConvertFromString("Yellow");
                    break;
                case enumDrucklisteKategorie.Inventarliste:
                    firstColor = (Color)ColorConverter.ConvertFromString("Black");
                    secondColor = (Color)ColorConverter.ConvertFromString("Blue");
                    break;
                case enumDrucklisteKategorie.Sortierung:
                    firstColor = (Color)ColorConverter.ConvertFromString("#FFBFB6B6");
                    secondColor = (Color)ColorConverter.ConvertFromString("#FF42FF42");
                    break;
                case enumDrucklisteKategorie.Klasse:
                    firstColor = (Color)ColorConverter.ConvertFromString("Orange");
                    secondColor = (Color)ColorConverter.ConvertFromString("Red");
                    break;
                default:
                    // Any Kategorie value not listed above falls back to this pair.
                    firstColor = (Color)ColorConverter.ConvertFromString("Black");
                    secondColor = (Color)ColorConverter.ConvertFromString("Brown");
                    break;
            }



            // Offsets run opposite to declaration order: secondColor sits at offset 0, the start
            // corner, and firstColor at 1, the end corner. For Schulabgang the brush fades from
            // red at the top-left to green at the bottom-right.
            myBrush.GradientStops.Add(new GradientStop(firstColor, 1.0));
            myBrush.GradientStops.Add(new GradientStop(secondColor, 0.0));
            return myBrush;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }

}
