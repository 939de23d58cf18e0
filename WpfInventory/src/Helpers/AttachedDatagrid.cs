/*
 * Attaches an ICommand to a DataGrid. On each selection change, the selected row's InvBase item
 * has its isSelected toggled, the command runs with that item, and the rows are refreshed.
 * SelectionCommandChanged hooks the SelectionChanged handler when the property is set, and
 * dg_SelectedItemChanged does the work at selection time.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using InventoryBibliothek;

namespace WpfInventory.Helpers
{
    public class AttachedDatagrid
    {
        /// <summary>
        /// Registered under the name SelectionCheckCommand, so XAML and the Get/Set accessors use
        /// that name while code uses this field. The default is null, and each change calls
        /// SelectionCommandChanged.
        /// </summary>
        public static readonly DependencyProperty SelctionAuswahlCheckProperty =
            DependencyProperty.RegisterAttached("SelectionCheckCommand",
                typeof(ICommand), typeof(AttachedDatagrid),
            new UIPropertyMetadata(null,
            new PropertyChangedCallback(SelectionCommandChanged)));

        public static ICommand GetSelectionCheckCommand(DependencyObject obj)
        {
            return (ICommand)obj.GetValue(SelctionAuswahlCheckProperty);
        }

        public static void SetSelectionCheckCommand(DependencyObject obj, ICommand value)
        {
            obj.SetValue(SelctionAuswahlCheckProperty, value);
        }

        private static void SelectionCommandChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var dg = sender as DataGrid;
            // Only a DataGrid gets the handler; setting the property on any other element has no
            // effect.
            if (dg != null)
            {
                dg.SelectionChanged += dg_SelectedItemChanged;
            }
        }

        private static void dg_SelectedItemChanged(object sender, SelectionChangedEventArgs args)
        {
            var dg = sender as DataGrid;
            // SelectedIndex is -1 when nothing is selected, so clearing the selection neither
            // toggles nor runs the command. Rows must be InvBase items or the cast throws, and the
            // command is read at event time, so whichever command is set then is the one that
            // runs.
            if (dg.SelectedIndex >= 0)
            {
                ((InvBase)dg.Items[dg.SelectedIndex]).isSelected = !((InvBase)dg.Items[dg.SelectedIndex]).isSelected;
                (dg.GetValue(SelctionAuswahlCheckProperty) as ICommand).Execute(dg.SelectedItem);
                // Refresh redraws rows so the check follows isSelected and what the command
                // changed, neither of which raises a change notice of its own.
                dg.Items.Refresh();
            }
        }

    }
}
