/*
 * Code-behind for a user control that only loads its XAML-defined layout.
 */
using System.Windows.Controls;


namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für Messages.xaml
    /// </summary>
    public partial class Messages : UserControl
    {
        public Messages()
        {
            InitializeComponent();
        }
    }
}
