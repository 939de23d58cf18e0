/*
 * Code-behind for a dialog that shows learning items in a themed grid, whose column layout comes
 * from stored settings. The two buttons close it with a true or false dialog result. After each
 * sort, the next layout pass hands the grid's current item view to the SelectLernmittelVM in the
 * DataContext, so the view model can read the items in on-screen order.
 */
using ExtendedGrid.ExtendedGridControl;
using System;
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für SelectLernmittel.xaml
    /// </summary>
    public partial class SelectLernmittel : Window
    {
        /// <summary>
        /// Starts true so that the first layout pass also publishes the initial order; every sort
        /// sets it again.
        /// </summary>
        private bool sortGridBestand = true;

        public SelectLernmittel()
        {
            InitializeComponent();

            //  Alle die unterschiedlich braunen Zeilen auf Weiß!!!
            GridBestand.Theme = ExtendedDataGrid.Themes.Noir;
            GridBestand.SetColumnInformation(Properties.Settings.Default.coGrVergabeExemplare);
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        private void CheckBox_Checked(object sender, RoutedEventArgs e)
        {
            GridBestand.Items.Refresh();
        }

        private void CheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            GridBestand.Items.Refresh();
        }

        private void GridBestand_LayoutUpdated(object sender, EventArgs e)
        {
            if (sortGridBestand)
            {
                (this.DataContext as SelectLernmittelVM).ListLernmittelSorted = GridBestand.Items;
                // Cleared before Refresh, because Refresh causes another layout pass that would
                // otherwise repeat this hand-over on every pass.
                sortGridBestand = false;
                GridBestand.Items.Refresh();
            }
        }

        private void GridBestand_Sorting(object sender, DataGridSortingEventArgs e)
        {
            sortGridBestand = true;
        }
    }
}
