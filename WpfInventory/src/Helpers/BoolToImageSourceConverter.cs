/*
 * Maps a bound value to one of three packed application images: null gives delete.png, true gives
 * accept.png, and false or any non-bool value gives V-icon.png.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace WpfInventory.Helpers
{
    public class BoolToImageSourceConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var isSelected = value is bool && (bool)value;
            // A new BitmapImage is built on every conversion.
            return new System.Windows.Media.Imaging.BitmapImage(
            new Uri(value == null ? "pack://application:,,,/Images/delete.png" : (isSelected ? "pack://application:,,,/Images/accept.png" : "pack://application:,,,/Images/V-icon.png")));
            }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }

}
