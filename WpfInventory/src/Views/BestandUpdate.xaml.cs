/*
 * Code-behind for a modal dialog over a stock grid. The button closes the dialog with a positive
 * result, F1 opens a help page, and each change of selected cells refreshes the grid's items.
 */
using ExtendedGrid;
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für BestandUpdate.xaml
    /// </summary>
    public partial class BestandUpdate : Window
    {
        public BestandUpdate()
        {
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult to true makes ShowDialog return true to the caller; Close then
            // ends the modal loop.
            this.DialogResult = true;
            this.Close();
        }

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            // Only F1 is handled; every other key released is ignored.
            if (e.Key == Key.F1)
            {
                System.Diagnostics.Process.Start("http://dratania.example/doku.php?id=bestandupdate");
                return;
            }
        }

        private void GridBestand_LayoutUpdated(object sender, EventArgs e)
        {
        }

        private void GridBestand_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
        {
            // Refreshing re-evaluates every displayed row, so row content that depends on the
            // current selection is redrawn.
            GridBestand.Items.Refresh();
        }
    }
}
