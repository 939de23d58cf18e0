/*
 * Code-behind for a window that lists one person's copies: it opens topmost and centred, hands the
 * grid selection to AusgemustertPersonVM on each layout pass, closes on its button and sends F1 to
 * the view model's help request.
 */
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ExtendedGrid.ExtendedGridControl;
using log4net;

namespace WpfInventory.Views
{
   /// <summary>
   /// Interaction logic for AusgemustertPerson.xaml
   /// </summary>
   public partial class AusgemustertPerson : Window
   {
      private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

      public AusgemustertPerson()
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
            AusgemustertPersonVM amAusgemustert = this.DataContext as AusgemustertPersonVM;
            if (null != amAusgemustert)
            {
               // Passes the grid's selection only when rows are selected, otherwise null, which
               // ExecAusmustern checks before using it as a fallback.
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
         // Closes without a result; the work on the copies runs in the view model's command.
         Close();
      }

      private void Window_KeyUp(object sender, KeyEventArgs e)
      {
         if (e.Key == Key.F1)
         {
            AusgemustertPersonVM amAusgemustert = this.DataContext as AusgemustertPersonVM;

            amAusgemustert.HilfeRequestCalled("AusgemustertPerson");
         }
      }
   }
}
