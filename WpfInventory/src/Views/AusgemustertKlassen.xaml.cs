/*
 * Code-behind for a window that lists one class's items: it opens topmost and centred, hands the
 * grid selection to AusgemustertKlassenVM on each layout pass, closes on its button and sends F1
 * to the view model's help request.
 */
using ExtendedGrid.ExtendedGridControl;
using log4net;
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
namespace WpfInventory.Views
{
   /// <summary>
   /// Interaction logic for AusgemustertKlassen.xaml
   /// </summary>
   public partial class AusgemustertKlassen : Window
   {
      private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

      public AusgemustertKlassen()
      {
         Topmost = true;
         WindowStartupLocation = WindowStartupLocation.CenterScreen;

         InitializeComponent();      
        }

      private void GridAusgemustert_Sorting(object sender, DataGridSortingEventArgs e)
      {}

      private void GridAusgemustert_ColumnDisplayIndexChanged(object sender, DataGridColumnEventArgs e)
      {}

      private void GridAusgemustert_LayoutUpdated(object sender, EventArgs e)
      {
         try
         {
            AusgemustertKlassenVM amAusgemustert = this.DataContext as AusgemustertKlassenVM;
            if (null != amAusgemustert)
            {
               // Passes the grid's selection only when rows are selected, otherwise null, which
               // ExecVerschenken checks before using it as a fallback selection.
               if (GridAusgemustert.SelectedItems.Count > 0)
               {
                  amAusgemustert.ListExemplareSelected = GridAusgemustert.SelectedItems;
               }
               else
               {
                  amAusgemustert.ListExemplareSelected = null;
               }
            }
         }
         catch (Exception ex)
         {
            // Logged and not rethrown, so a failure here does not escape the layout event.
            log.Error(ex);
         }
      }

      private void Button_Click(object sender, RoutedEventArgs e)
      {
         // Closes without a result; the work on the items runs in the view model's command, not
         // here.
         Close();
      }

      private void Window_KeyUp(object sender, KeyEventArgs e)
      {
         if (e.Key == Key.F1)
         {
            AusgemustertKlassenVM amAusgemustert = this.DataContext as AusgemustertKlassenVM;

            amAusgemustert.HilfeRequestCalled();
         }
      }
   }
}
