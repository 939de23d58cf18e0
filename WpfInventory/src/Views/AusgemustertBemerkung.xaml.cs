/*
 * Code-behind for a dialog that collects a justification text: its button confirms the dialog and
 * F1 forwards a help request to its view model.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace WpfInventory.Views
{
   /// <summary>
   /// Interaction logic for AusgemustertBemerkung.xaml
   /// </summary>
   public partial class AusgemustertBemerkung : Window
   {
      public AusgemustertBemerkung()
      {
         InitializeComponent();
      }

      private void Button_Click(object sender, RoutedEventArgs e)
      {
         // Setting DialogResult closes a window opened with ShowDialog and makes that call return
         // true.
         DialogResult = true;
      }

      private void Window_KeyUp(object sender, KeyEventArgs e)
      {
         if (e.Key == Key.F1)
         {
            AusgemustertBemerkungVM amAusgemustertBemerkung = this.DataContext as AusgemustertBemerkungVM;

            amAusgemustertBemerkung.HilfeRequestCalled("AusgemustertBemerkung");
         }
      }
   }
}
