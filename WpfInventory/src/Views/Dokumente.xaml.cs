/*
 * Code-behind for the document list control; the constructor loads its XAML layout through
 * InitializeComponent.
 */
using Entities;
using InventoryBibliothek;
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for Dokumente.xaml
    /// </summary>
    public partial class Dokumente : UserControl
    {
        public Dokumente()
        {
            InitializeComponent();
        }
        private void timerelapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
        }

    }
}
