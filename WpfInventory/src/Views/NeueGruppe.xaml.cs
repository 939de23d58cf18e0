/*
 * Dialog window for a new group. OK and Cancel only set DialogResult, which closes a modally shown
 * window. F1 opens a help page through Process.Start.
 */
using System.Windows;
using System.Windows.Input;
using System.Diagnostics;

namespace WpfInventory.Views
{
    public partial class NeueGruppe : Window
    {
        public NeueGruppe()
        {
            InitializeComponent();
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
        }

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F1)
            {
                Process.Start("http://hilfe.example/doku.php?id=gruppen");
            }
        }
    }
}
