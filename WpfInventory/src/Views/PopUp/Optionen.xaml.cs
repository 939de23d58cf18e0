/*
 * The options window. OK saves the application settings and sets DialogResult to true. Cancel sets
 * it to false and closes the window. F1 asks the view model for help.
 */
using System.Windows;
using System.Windows.Input;
using WpfInventory.Helpers;
using WpfInventory.Properties;
using WpfInventory.Views;

namespace WpfInventory.Views.PopUp
{
	/// <summary>
	/// Interaktionslogik für Optionen.xaml
	/// </summary>
	public partial class Optionen : Window
	{
		public Optionen()
		{
			InitializeComponent();
		}
		/// <summary>
		/// Settings are saved before DialogResult is set; for a window opened with ShowDialog,
		/// setting DialogResult also closes it.
		/// </summary>
		private void Button_Click(object sender, RoutedEventArgs e)
		{
			WpfInventory.Properties.Settings.Default.Save();
			DialogResult = true;
		}
		private void Button_Click_1(object sender, RoutedEventArgs e)
		{
			DialogResult = false;
			Close();
		}

        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
			if (e.Key == Key.F1)
			{
				// The DataContext must be an OptionenVM; any other type throws here, and a null
				// one fails on the next line.
				OptionenVM owvm = (OptionenVM)this.DataContext;
				owvm.HilfeRequestCalled();
			}
				
        }
    }
}
