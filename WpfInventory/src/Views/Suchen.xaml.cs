using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für Suchen.xaml: search for persons, Lernmittel and copies; DataContext SuchenVM.
    /// </summary>
    public partial class Suchen : UserControl
    {
        public Suchen()
        {
            InitializeComponent();
        }
    }
}
