using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für Logbuch.xaml: the log book of the person chosen in the navigator; DataContext LogbuchVM.
    /// </summary>
    public partial class Logbuch : UserControl
    {
        public Logbuch()
        {
            InitializeComponent();
        }
    }
}
