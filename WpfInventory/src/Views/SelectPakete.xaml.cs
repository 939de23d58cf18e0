/*
 * Code-behind for a package selection dialog: a themed grid with a saved column layout, OK and
 * cancel buttons that set the dialog result, and checkbox handlers that refresh the grid so rows
 * re-read their marks.
 */
using ExtendedGrid.ExtendedGridControl;
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für SelectPakete.xaml
    /// </summary>
    public partial class SelectPakete : Window
    {
        public SelectPakete()
        {
            InitializeComponent();

            //  Alle die unterschiedlich braunen Zeilen auf Weiß!!!
            GridExemplare.Theme = ExtendedDataGrid.Themes.Noir;
            GridExemplare.SetColumnInformation(Properties.Settings.Default.coGrPaketLeihe);
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Unlike the cancel handler, this has no Close call; assigning DialogResult closes a
            // window that was shown with ShowDialog.
            DialogResult = true;
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        private void CheckBox_Checked(object sender, RoutedEventArgs e)
        {
            GridExemplare.Items.Refresh();
        }

        private void CheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            GridExemplare.Items.Refresh();
        }
    }
}
