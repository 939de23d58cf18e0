/*
 * A window whose button closes it without setting DialogResult.
 */
using System.Windows;

namespace WpfInventory.Views.Lizenz
{
    /// <summary>
    /// Interaktionslogik für Freischalten.xaml
    /// </summary>
    public partial class Freischalten : Window
    {
        public Freischalten()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Close alone leaves DialogResult unset, so a ShowDialog caller receives false.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
