/*
 * Code-behind for a modal confirm/cancel window: its two button handlers set DialogResult to true
 * or false and close it, which ShowDialog returns to the caller.
 */
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;


namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for DatensichDB.xaml
    /// </summary>
    public partial class DatensichDB : Window
    {
        public DatensichDB()
        {
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
            this.Close();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }
    }
}
