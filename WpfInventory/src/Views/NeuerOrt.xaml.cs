/*
 * Code-behind for a dialog window whose two buttons end it with DialogResult true or false.
 * Pressing F1 opens the help page for places in the system's default handler.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace WpfInventory.Views
{
	public partial class NeuerOrt : Window
	{
		public NeuerOrt()
		{
			InitializeComponent();
		}

		private void Button_Click(object sender, RoutedEventArgs e)
		{
			e.Handled = true;
			// Setting DialogResult closes a window that was opened with ShowDialog.
			this.DialogResult = true;
		}

		private void Button_Click_1(object sender, RoutedEventArgs e)
		{
			e.Handled = true;
			this.DialogResult = false;
		}

		private void Window_KeyUp(object sender, KeyEventArgs e)
		{
			if (e.Key.ToString() == "F1")
			{
				Process.Start("http://docs.example/doku.php?id=orte");
			}
		}
	}
}
