/*
 * Binds a stock grid and a copies grid to a BestandVM taken from DataContext and keeps their
 * column layout across sessions. Layout events hand each grid's current item view, and the copies
 * grid's selection, to the view model. After a header drag, the next mouse leave writes every
 * column's display index, width and header text through the view model's config service, under
 * "Bestand01" or "Exemplare01". The DataGrid_ReadConfig methods read these entries back and match
 * them to columns by header text.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Entities;
using ExtendedGrid.ExtendedGridControl;

#endregion

namespace WpfInventory.Views;

/// <summary>
///     Interaction logic for Bestand.xaml
/// </summary>
public partial class Bestand : UserControl
{
    /// <summary>
    /// InitializeComponent must run first because it creates both grids; column information then
    /// comes from application settings.
    /// </summary>
    public Bestand()
    {
        InitializeComponent();
        GridBestand.Theme = ExtendedDataGrid.Themes.Aero;
        GridExemplare.Theme = ExtendedDataGrid.Themes.Aero;

        GridBestand.SetColumnInformation(WpfInventory.Properties.Settings.Default.coGrBestaBestand);
        GridExemplare.SetColumnInformation(WpfInventory.Properties.Settings.Default.coGrBestaExemplare);
    }

    /// <summary>
    /// Starts true and is set again by each sort, so the next layout pass hands the stock grid's
    /// view to the view model once; the flag is cleared after each hand-over.
    /// </summary>
    private bool sortGridBestand = true;

    private void GridBestand_LayoutUpdated(object sender, EventArgs e)
    {
        try
        {
            if (sortGridBestand)
            {
                var vm = DataContext as BestandVM;
                if (vm != null)
                {
                    // Items reflects the current column sort, so the view model gets the rows in
                    // displayed order.
                    vm.ListLernmittelSorted = GridBestand.Items;
                    // Cleared before Refresh so later layout passes, including any the refresh
                    // causes, skip this block until the next sort.
                    sortGridBestand = false;
                    GridBestand.Items.Refresh();
                }
            }
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// Unlike the stock grid, this one has no guard flag, so every layout pass updates the view
    /// model's items and selection.
    /// </summary>
    private void GridExemplare_LayoutUpdated(object sender, EventArgs e)
    {
        try
        {
            // das läuft immer irgendwie
            var vm = DataContext as BestandVM;
            if (vm != null)
            {
                vm.ListExemplareSorted = GridExemplare.Items;
                // An empty selection reaches the view model as null, not as an empty list.
                if (GridExemplare.SelectedItems.Count > 0)
                    vm.ListExemplareSelected = GridExemplare.SelectedItems;
                else
                    vm.ListExemplareSelected = null;
            }
        }
        catch (Exception)
        {
        }
    }

    public void UpdateBestandGrid()
    {
        try
        {
            // The handler reads neither argument, so nulls are fine; it acts only while
            // sortGridBestand is true.
            GridBestand_LayoutUpdated(null, null);
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// Passing true makes the call do nothing.
    /// </summary>
    public void UPDateGrids(bool noRefresh)
    {
        try
        {
            if (!noRefresh)
            {
                GridBestand.Items.Refresh();
                GridExemplare.Items.Refresh();
            }
        }
        catch (Exception)
        {
        }
    }

    private void Grid_SizeChanged(object sender, SizeChangedEventArgs e)
    {
        UPDateGrids(false);
    }

    private void GridBestand_Sorting(object sender, DataGridSortingEventArgs e)
    {
        sortGridBestand = true;
    }

    /// <summary>
    /// Set when a header drag ends and consumed on MouseLeave, so several drags lead to one save.
    /// </summary>
    private bool _merkerColumnDragBestand;

    private void GridBestand_ColumnHeaderDragCompleted(object sender,
        System.Windows.Controls.Primitives.DragCompletedEventArgs e)
    {
        _merkerColumnDragBestand = true;
    }

    public void SaveConfiginDBGridBestand()
    {
        try
        {
            // One entry per column, for example a column headed "Titel" shown third at width 120
            // becomes ident 2, ident2 120, value "Titel".
            List<InvConfigListe> listSave = new List<InvConfigListe>();
            foreach (var item in GridBestand.Columns)
            {
                var di = item.DisplayIndex;
                InvConfigListe newItem = new InvConfigListe();
                newItem.ident = di;
                var width = item.Width.Value;
                newItem.ident2 = width;
                newItem.identgruppe = "Bestand01";
                newItem.value = item.Header.ToString();
                listSave.Add(newItem);
            }

            var vm = DataContext as BestandVM;
            // The list is built in any case but is sent only when DataContext is a BestandVM.
            if (vm != null)
                vm._configservice.SetConfigParameter(listSave);
        }
        catch (Exception)
        {
        }
    }

    private void GridBestand_MouseLeave(object sender, MouseEventArgs e)
    {
        if (_merkerColumnDragBestand)
        {
            SaveConfiginDBGridBestand();
            _merkerColumnDragBestand = false;
        }
    }

    public void DataGrid_ReadConfigBestand()
    {
        try
        {
            var vm = DataContext as BestandVM;
            if (vm != null)
            {
                var list = vm._configservice.GetConfigParameter("Bestand01");
                if (list != null)
                {
                    foreach (var item in list)
                    {
                        // On duplicate headers only the first column matches; stored entries
                        // without a matching header are skipped.
                        var foundItem = GridBestand.Columns
                            .Where(s => s.Header.ToString() == item.value).FirstOrDefault();
                        if (foundItem != null)
                        {
                            // Stored widths below 15 become 80, so 10 is restored as 80 while 120
                            // stays 120.
                            if (item.ident2 < 15)
                                foundItem.Width = 80;
                            else
                                foundItem.Width = item.ident2;
                            // A negative index leaves the column where it is.
                            if (item.ident >= 0)
                                foundItem.DisplayIndex = item.ident;
                        }
                    }

                    GridBestand.UpdateLayout();
                }
            }
        }
        catch (Exception)
        {
        }
    }

    public void DataGrid_ReadConfigExemplare()
    {
        try
        {
            var vm = DataContext as BestandVM;
            if (vm != null)
            {
                var list = vm._configservice.GetConfigParameter("Exemplare01");
                if (list != null)
                {
                    foreach (var item in list)
                    {
                        var foundItem = GridExemplare.Columns
                            .Where(s => s.Header.ToString() == item.value).FirstOrDefault();
                        if (foundItem != null)
                        {
                            if (item.ident2 < 15)
                                foundItem.Width = 80;
                            else
                                foundItem.Width = item.ident2;
                            if (item.ident >= 0)
                                foundItem.DisplayIndex = item.ident;
                        }
                    }

                    GridExemplare.UpdateLayout();
                }
            }
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// Writes the same fields as SaveConfiginDBGridBestand under "Exemplare01", the group
    /// DataGrid_ReadConfigExemplare reads.
    /// </summary>
    public void SaveConfiginDBGridExemplar()
    {
        try
        {
            List<InvConfigListe> listSave = new List<InvConfigListe>();
            foreach (var item in GridExemplare.Columns)
            {
                var di = item.DisplayIndex;
                InvConfigListe newItem = new InvConfigListe();
                newItem.ident = di;
                var width = item.Width.Value;
                newItem.ident2 = width;
                newItem.identgruppe = "Exemplare01";
                newItem.value = item.Header.ToString();
                listSave.Add(newItem);
            }

            var vm = DataContext as BestandVM;
            if (vm != null)
                vm._configservice.SetConfigParameter(listSave);
        }
        catch (Exception)
        {
        }
    }

    private bool _merkerColumnDragExemplare;

    private void GridExemplare_ColumnHeaderDragCompleted(object sender,
        System.Windows.Controls.Primitives.DragCompletedEventArgs e)
    {
        _merkerColumnDragExemplare = true;
    }

    private void GridExemplare_MouseLeave(object sender, MouseEventArgs e)
    {
        if (_merkerColumnDragExemplare)
        {
            SaveConfiginDBGridExemplar();
            _merkerColumnDragExemplare = false;
        }
    }
}
