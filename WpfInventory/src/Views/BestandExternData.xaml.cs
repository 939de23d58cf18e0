/*
 * Code-behind for a user control; the only thing it does is load its XAML markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für BestandExternData.xaml
    /// </summary>
    public partial class BestandExternData : UserControl
    {
        public BestandExternData()
        {
            InitializeComponent();
        }
    }
}
