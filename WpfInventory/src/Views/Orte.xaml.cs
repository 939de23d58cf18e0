using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für Orte.xaml: locations and the Lernmittel stored there; DataContext OrteVM.
    /// </summary>
    public partial class Orte : UserControl
    {
        public Orte()
        {
            InitializeComponent();
        }
    }
}
