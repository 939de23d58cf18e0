/*
 * A window that only loads its XAML and closes itself when Image_MouseLeave handles a MouseLeave
 * event.
 */
using System.Windows;
using System.Windows.Input;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for DrucklistenEinzelview.xaml
    /// </summary>
    public partial class DrucklistenEinzelview : Window
    {
        public DrucklistenEinzelview()
        {
            InitializeComponent();
        }

        private void Image_MouseLeave(object sender, MouseEventArgs e)
        {
             Close();
        }
    }
}
