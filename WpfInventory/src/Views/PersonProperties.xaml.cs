/*
 * Page code-behind that passes grid focus on as the gotTheFocus event. It does not raise the event
 * while its PersonPropertiesVM is in new-person mode.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    public partial class PersonProperties : Page
    {
        public event EventHandler gotTheFocus;
        public PersonProperties()
        {
            InitializeComponent();
        }
        private void Grid_GotFocus(object sender, RoutedEventArgs e)
        {
            // Expects the DataContext to be a PersonPropertiesVM. Any other DataContext makes the
            // as-cast null and the property access fail.
            if ((this.DataContext as PersonPropertiesVM).ModusNewPersonCreated == false)
            {
                if (gotTheFocus != null)
                {
                    gotTheFocus(this, System.EventArgs.Empty);

                }
            }

        }
    }
}
