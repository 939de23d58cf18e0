/*
 * Gives the tooltip text matching ConverterStatusMahnwesen's colour, using the same branches and
 * the same _dateTimeMin bound on BezahltDatum.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using Entities;
using InventoryBibliothek;

namespace WpfInventory.Helpers
{
    class ConverterStatusMahnwesenToolTip : IValueConverter
    {
        DateTime? _dateTimeMin = new DateTime(1900, 2, 1);

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The value must be an Exemplar; anything else makes the cast throw.
            var exemplar = (Exemplar)value;
            if (exemplar.Status == enumLernmittelStatus.Abgegeben)
            {
                if (!exemplar.BezahltDatum.HasValue || exemplar.BezahltDatum < _dateTimeMin) return "Exemplar noch nicht bezahlt";

                return "Exemplar wurde bezahlt";
            }
            // The deadline is written with the current culture's date and time pattern.
            return exemplar.RueckgabeDatum >DateTime.Now ? "Rückgabe bis "+exemplar.RueckgabeDatum.ToString(): "Rückgabefrist abgelaufen";
                
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
