using System.Windows;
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

        // The person grid accepts people dragged from the navigator; the view model decides.
        private void dataGridPerson_DragOver(object sender, DragEventArgs e)
        {
            ((GruppenVM)this.DataContext).listboxdragover(sender, e);
        }

        private void dataGridPerson_Drop(object sender, DragEventArgs e)
        {
            ((GruppenVM)this.DataContext).listboxdrop(sender, e);
        }

    }
}
