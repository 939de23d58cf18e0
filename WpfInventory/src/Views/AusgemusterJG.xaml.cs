/*
 * Modal yes/no dialog: one button closes it with DialogResult true, the other with false, so the
 * caller's ShowDialog returns the choice made.
 */
using System.Windows;

namespace WpfInventory.Views
{
    public partial class AusgemusterJG : System.Windows.Window
    {
        public AusgemusterJG()
        {
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
            this.Close();
        }

        private void Button_Click1(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }
    }
}
