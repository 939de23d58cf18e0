using System.Windows;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für DrucklistenDB.xaml: the print list manager window, shown
    /// non-modally; DataContext DrucklistenDbVM.
    /// </summary>
    public partial class DrucklistenDB : Window
    {
        public DrucklistenDB()
        {
            InitializeComponent();
        }
    }
}
