namespace WpfInventory.Views
{
    using System.Windows.Controls;

    using ExtendedGrid.ExtendedGridControl;

    using WpfInventory.Properties;

    /// <summary>
    /// Interaction logic for NeuesLmForPaket.xaml
    /// </summary>
    public partial class NeuesLmForPaket : UserControl
	{
		/// <summary>
		/// Grid column layout is restored from the saved user setting coGrPaketLeihe.
		/// </summary>
		public NeuesLmForPaket()
		{
			InitializeComponent();

			// Theme festlegen
			this.GridExemplare.Theme = ExtendedDataGrid.Themes.ExpressionDark;
			this.GridExemplare.SetColumnInformation(Settings.Default.coGrPaketLeihe);
        }

        /// <summary>
        /// Copies the grid selection into each item's isSelected flag, which the view model reads
        /// when adding to the package. Items that leave the selection are unmarked here.
        /// </summary>
        private void GridExemplare_SelectedCellsChanged(object sender, SelectedCellsChangedEventArgs e)
        {
            var selcell = (ExtendedGrid.ExtendedGridControl.ExtendedDataGrid) sender;
            foreach (DataGridCellInfo cell in e.RemovedCells)
            {
                var removed = cell.Item as Entities.Lernmittel;
                if (removed != null)
                {
                    removed.isSelected = false;
                }
            }
            foreach (Entities.Lernmittel item in selcell.SelectedItems)
            {
                item.isSelected = true;
            }
        }
	}
}
