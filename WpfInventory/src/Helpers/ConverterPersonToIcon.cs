/*
 * Chooses a relative icon path for an entity by comparing the full name of its runtime type.
 * Schueler and Praktikant values get a person icon picked by guest status, Geschlecht and
 * isAbgaenger. Lehrer, Klasse, Lernmittel and Exemplar each get one fixed icon.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using Entities;
using InventoryBibliothek;

namespace WpfInventory.Helpers
{
    public class ConverterPersonToIcon : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value != null)
            {
                // Names must match exactly, so a subclass or a type from another namespace falls
                // through to null.
                if (value.GetType().ToString() == "Entities.Schueler" || value.GetType().ToString() == "Entities.Praktikant")
                {
                    // Guest status is checked first and takes precedence over Geschlecht and
                    // isAbgaenger.
                    if (((Person)value).personArt == EFEntities.PersonArt.Gast) return "..\\..\\Images\\PersonGast.png";
                    var s = (Schueler)value;

                    // A missing Geschlecht shows the plain female icon whatever isAbgaenger holds.
                    if (s.Geschlecht == null) return "..\\..\\Images\\PersonW.png";
                    // The match ignores case and accepts the full word or its single letter; any
                    // other text gives the male icons. In both cases isAbgaenger selects the
                    // LargeAus variant.
                    if (s.Geschlecht.ToLower() == "weiblich" || s.Geschlecht.ToLower() == "w") return !s.isAbgaenger ? "..\\..\\Images\\PersonW.png" : "..\\..\\Images\\PersonWLargeAus.png";

                        return !s.isAbgaenger ? "..\\..\\Images\\PersonM.png" : "..\\..\\Images\\PersonMLargeAus.png";
                }

            if (value.GetType().ToString() == "Entities.Lehrer") return "..\\..\\Images\\PersonLehrer.png";

            if (value.GetType().ToString() == "Entities.Klasse") return "..\\..\\Images\\Klasse.png";

            if (value.GetType().ToString() == "Entities.Lernmittel") return "..\\..\\Images\\Lernm4.png";

            if (value.GetType().ToString() == "Entities.Exemplar") return "..\\..\\Images\\Lernm3.png";

        }

            // A null input or a type with no match gives null.
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
