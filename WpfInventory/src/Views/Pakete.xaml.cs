using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für Pakete.xaml: packages and their Lernmittel; DataContext PaketeVM.
    /// </summary>
    public partial class Pakete : UserControl
    {
        public Pakete()
        {
            InitializeComponent();
        }
    }
}
