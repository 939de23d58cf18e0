/*
 * Code-behind for a user control that lists retired items: it shows a splash window while the
 * control is built and closes it once loaded, and it keeps the AusgemustertVM view model informed
 * of which grid rows are selected.
 */
using ExtendedGrid.ExtendedGridControl;
using log4net;
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;


namespace WpfInventory.Views
{
   /// <summary>
   /// Interaction logic for Ausgemustert.xaml
   /// </summary>
   public partial class Ausgemustert : UserControl
   {
      private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
      private SplashView waitview;

      public Ausgemustert()
      {
         InitializeComponent();

         // Shown before the control has loaded; UserControl_Loaded closes this same instance.
         waitview = new SplashView();
         waitview.Show();
      }

      private void GridAusgemustert_Sorting(object sender, DataGridSortingEventArgs e)
      {}

      private void GridAusgemustert_ColumnDisplayIndexChanged(object sender, DataGridColumnEventArgs e)
      {}

      /// <summary>
      /// Runs on every layout pass, so the view model's selection stays current; errors are logged
      /// rather than thrown.
      /// </summary>
      private void GridAusgemustert_LayoutUpdated(object sender, EventArgs e)
      {
         try
         {
            AusgemustertVM amAusgemustert = this.DataContext as AusgemustertVM;
            if (null != amAusgemustert)
            {
               if (GridAusgemustert.SelectedItems.Count > 0)
               {
                  amAusgemustert.ListExemplareSelected = GridAusgemustert.SelectedItems;
               }
               else
               {
                  // Null, not an empty list, tells the view model that nothing is selected.
                  amAusgemustert.ListExemplareSelected = null;
               }
            }
         }
         catch (Exception ex)
         {
            log.Error(ex);
         }
      }

      private void UserControl_Loaded(object sender, RoutedEventArgs e)
      {
         waitview.Close();
      }
   }
}
