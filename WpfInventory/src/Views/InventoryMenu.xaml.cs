using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für InventoryMenu.xaml: the main menu; its entries run the commands of
    /// InventoryMenuVM, which is set as DataContext.
    /// </summary>
    public partial class InventoryMenu : UserControl
    {
        public InventoryMenu()
        {
            InitializeComponent();
        }
    }
}
