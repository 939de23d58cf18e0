using System.Windows;
namespace WpfInventory.Views
{
    /// <summary>
    /// Interaction logic for Mahnwesen.xaml
    /// </summary>
    public partial class Mahnwesen : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Code-behind only loads the XAML.
        /// </summary>
        public Mahnwesen()
        {
            InitializeComponent();
        }
    }
}
