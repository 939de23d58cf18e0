/*
 * Code-behind for a modal dialog. Confirm sets DialogResult to true and cancel sets it to false,
 * which closes a window shown with ShowDialog, and F1 opens an online help page through
 * Process.Start.
 */
using System.Diagnostics;

using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;


using InventoryDBLib;
using InventoryBibliothek;


namespace WpfInventory.Views
{
	public partial class VorgangPersonToPerson : Window
	{
		public VorgangPersonToPerson()
		{
			this.InitializeComponent();
			

		}

		private void Button_Click(object sender, RoutedEventArgs e)
		{
			VorgangPersonToPersonVM vm = (VorgangPersonToPersonVM)DataContext;

			this.DialogResult = true;
			return;
		}



		private void Button_Click_Cancel(object sender, RoutedEventArgs e)
		{
			this.DialogResult = false;
			return;
		}

		private void Window_KeyUp(object sender, KeyEventArgs e)
		{
			if (e.Key == Key.F1)
			{
				Process.Start("http://dratania.de/doku.php?id=personaufperson");
			}
		}

		private void Button_Click_LmTauschCommand(object sender, RoutedEventArgs e)
		{

		}
	}
}
