using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für Funktionen.xaml: the function bar; its buttons run the commands of
    /// FunktionenVM, which InitFunktionen sets as DataContext.
    /// </summary>
    public partial class Funktionen : UserControl
    {
        public Funktionen()
        {
            InitializeComponent();
        }
    }
}
