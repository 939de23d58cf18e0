/*
 * Dialog window for adding copies. OK and Cancel set DialogResult, which closes the modal dialog,
 * and F1 asks the bound NeueExemplareVM's commands for the help topic NeueExemplare.
 */
using System.Windows;
using System.Windows.Input;

namespace WpfInventory.Views
{
    public partial class NeueExemplare : Window
    {
        public NeueExemplare()
        {
            InitializeComponent();

            tbxzusatzexe.Focus();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
            this.DialogResult = true;
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
            this.DialogResult = false;
            this.Close();
        }

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            // The cast fails unless DataContext is a NeueExemplareVM.
            if (e.Key == Key.F1)
            {
                ((NeueExemplareVM)this.DataContext)._commands.HilfeRequestCalled("NeueExemplare");
            }
        }
    }
}
