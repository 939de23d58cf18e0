using System.Windows.Controls;


namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for Gruppen.xaml
    /// </summary>
    public partial class Gruppen : UserControl
    {
        /// <summary>
        /// Code-behind for the Gruppen view; it does no more than load the XAML.
        /// </summary>
        public Gruppen()
        {
            InitializeComponent();

        }

    }
}
