/*
 * Window for retiring copies by scanner: it opens centered and topmost, its button only closes it,
 * and F1 asks the AusgemustertSkriptVM data context for help.
 */
using System.Windows;
using System.Windows.Input;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für AusgemustertSkript.xaml
    /// </summary>
    public partial class AusgemustertSkript : Window
    {
        public AusgemustertSkript()
        {
            Topmost = true;
            WindowStartupLocation = WindowStartupLocation.CenterScreen;
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The help topic is fixed inside the view model, whatever string is passed here.
        /// </summary>
        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F1)
            {
                AusgemustertSkriptVM parent = this.DataContext as AusgemustertSkriptVM;
                parent.HilfeRequestCalled("AusgemustertSkript");
            }
        }
    }
}
