using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für Drucklisten.xaml: the print lists to choose from; DataContext DrucklistenVM.
    /// </summary>
    public partial class Drucklisten : UserControl
    {
        public Drucklisten()
        {
            InitializeComponent();
        }
    }
}
