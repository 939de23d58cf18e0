/*
 * Code-behind for a scanning window that focuses the scan box when opened. Each non-empty entry
 * confirmed with Return goes to InventurVM.ScannerInputReturnKeyPressed, and the box is then
 * cleared. F1 opens a manual page through Process.Start, and the grid's selection is copied into
 * the view model after every layout pass. The button closes the window with DialogResult true.
 */
using Entities;
using System;
using System.Windows;
using System.Windows.Input;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for Inventur.xaml
    /// </summary>
    public partial class Inventur : Window
    {
        public Inventur()
        {
            InitializeComponent();
            ScanInp.Focus();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
            Close();
        }

        /// <summary>
        /// The hard cast assumes the DataContext is an InventurVM; any other type throws
        /// InvalidCastException on Return. Return is marked handled even when the box is empty.
        /// </summary>
        private void ScanInp_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                e.Handled = true;
                if (ScanInp.Text != string.Empty)
                {
                    ((InventurVM)this.DataContext).ScannerInputReturnKeyPressed(ScanInp.Text);

                    ScanInp.Text = string.Empty;
                }
                
            }
            if (e.Key == Key.F1)
            {
                System.Diagnostics.Process.Start(@"http://handbuch.example/doku.php?id=inventur");
            }
        }

        /// <summary>
        /// LayoutUpdated fires often, so the selection stays current without a selection event. An
        /// empty selection is passed as null, not as an empty list, and any exception is swallowed.
        /// </summary>
        private void GridExemplare_LayoutUpdated(object sender, EventArgs e)
        {
            try
            {
                InventurVM vm = this.DataContext as InventurVM;
                if (vm != null)
                {
                    if (GridExemplare.SelectedItems.Count > 0)
                    {
                        vm.ListExemplareSelected = GridExemplare.SelectedItems;
                    }
                    else
                    {
                        vm.ListExemplareSelected = null;
                    }
                }
            }
            catch (Exception)
            {
              
            }
           
        }
    }
}
