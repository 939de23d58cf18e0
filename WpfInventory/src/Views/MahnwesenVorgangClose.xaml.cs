/*
 * A confirmation window whose two buttons set DialogResult to true or false and close it, so
 * ShowDialog returns that choice.
 */
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für MahnwesenVorgangClose.xaml
    /// </summary>
    public partial class MahnwesenVorgangClose : Window
    {
        public MahnwesenVorgangClose()
        {
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult works only for a window opened with ShowDialog.
            this.DialogResult = true;
            this.Close();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }
    }
}
