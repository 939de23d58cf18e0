/*
 * Colours an Exemplar by status and dates. With status Abgegeben it shows DeepSkyBlue until paid
 * and Green after. Otherwise it shows Green while RueckgabeDatum lies in the future and Red from
 * then on.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;
using Entities;
using InventoryBibliothek;

namespace WpfInventory.Helpers
{
    class ConverterStatusMahnwesen : IValueConverter
    {
        /// <summary>
        /// BezahltDatum values before this bound count as unpaid, so placeholder dates such as
        /// ConverterDatum's fallback never show as paid.
        /// </summary>
        DateTime? _dateTimeMin = new DateTime(1900, 2, 1);

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var exemplar = (Exemplar)value;
            if (exemplar.Status == enumLernmittelStatus.Abgegeben)
            {
                if (!exemplar.BezahltDatum.HasValue || exemplar.BezahltDatum < _dateTimeMin) return new SolidColorBrush(Colors.DeepSkyBlue);

                return  new SolidColorBrush(Colors.Green);
            }

            // The comparison uses local time, and a RueckgabeDatum equal to the current moment
            // already shows red.
            return exemplar.RueckgabeDatum > DateTime.Now ? new SolidColorBrush(Colors.Green):  new SolidColorBrush(Colors.Red);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
