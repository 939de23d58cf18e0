/*
 * Dialog that lists retirement candidates from an AusgemustertExemplarVM data context in
 * GridAusgemustert. One button inverts every row's isSelected flag, and two others close the
 * dialog with DialogResult false or true. F1 requests help, and each grid layout pass pushes the
 * current multi-selection into the view model.
 */
using ExtendedGrid.ExtendedGridControl;
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Input;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für AusgemustertExemplar.xaml
    /// </summary>
    public partial class AusgemustertExemplar : Window
    {
        private static readonly log4net.ILog log =
                    log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);


        public AusgemustertExemplar()
        {
            // Opens centered on screen and stays above other windows.
            Topmost = true;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            InitializeComponent();
            
            
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            AusgemustertExemplarVM parent = this.DataContext as AusgemustertExemplarVM;
            // Inverts rather than sets the flag: selected rows become unselected, so pressing
            // twice restores the original choice.
            foreach(Entities.Exemplar element in parent.ListLernmittel)
            {
                InventoryBibliothek.InvBase baseExt;
                baseExt = element;

                baseExt.isSelected = !baseExt.isSelected;
            }

            // Clearing and reassigning ItemsSource makes the grid rebuild its rows so the changed
            // flags are shown.
            GridAusgemustert.ItemsSource = null;
            GridAusgemustert.ItemsSource = parent.ListLernmittel;
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        private void Button_Click_2(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F1)
            {
                AusgemustertExemplarVM parent = this.DataContext as AusgemustertExemplarVM;
                parent.HilfeRequestCalled("AusgemustertExemplar");
            }
        }

        private void GridAusgemustert_LayoutUpdated(object sender, EventArgs e)
        {
            try
            {
                AusgemustertExemplarVM parent = this.DataContext as AusgemustertExemplarVM;
                if (parent != null)
                {
                    // Runs on every layout pass; an empty selection is stored as null, so readers
                    // of ListExemplareSelected test for null rather than for a Count of zero.
                    if (GridAusgemustert.SelectedItems.Count > 0)
                        parent.ListExemplareSelected = GridAusgemustert.SelectedItems;
                    else
                        parent.ListExemplareSelected = null;

                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }
    }
}
