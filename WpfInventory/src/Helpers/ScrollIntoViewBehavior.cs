/*
 * Attached to a DataGrid, this behavior scrolls the selected item into view when the selection
 * changes while the mouse pointer is outside the grid, for example when code sets the selection.
 * MouseEnter and MouseLeave keep a flag so that selections made with the pointer over the grid
 * cause no jump. The scroll itself is queued on the Dispatcher instead of running inside the
 * SelectionChanged handler.
 */
using System;
using System.Windows.Controls;
using System.Windows.Interactivity;
using System.Windows.Threading;

namespace WpfInventory.Helpers
{
    public class ScrollIntoViewBehavior : Behavior<DataGrid>
    {
        /// <summary>
        /// True while the pointer is over the grid: MouseEnter sets it and MouseLeave clears it. It
        /// starts false, so selections count as external until the mouse first enters.
        /// </summary>
        private bool mouseDownBlock;

        public delegate void NextPrimeDelegate(DataGrid x);

        protected override void OnAttached()
        {
            base.OnAttached();
            this.AssociatedObject.SelectionChanged += AssociatedObject_SelectionChanged;
            this.AssociatedObject.MouseEnter += AssociatedObject_MouseEnter;
            this.AssociatedObject.MouseLeave += AssociatedObject_MouseLeave;


        }

        void AssociatedObject_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            mouseDownBlock = true;
        }

        void AssociatedObject_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            mouseDownBlock = false;
        }

        void AssociatedObject_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!mouseDownBlock)
            {
                if (sender is DataGrid)
                {
                    DataGrid gr = sender as DataGrid;
                    // Posted at Normal priority, the scroll runs after this handler returns.
                    // DoWork checks SelectedItem again because the selection may change before the
                    // call runs.
                    if (gr.SelectedItem != null)
                        this.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new NextPrimeDelegate(DoWork), gr);
                }
            }
        }

        /// <summary>
        /// scrollen um zu aktueller Position zu springen
        /// </summary>
        private void DoWork(DataGrid grid)
        {
            if (grid != null)
            {
                if (grid.SelectedItem != null)
                {
                    // Any exception from layout or scrolling is swallowed, so a failed scroll
                    // leaves the view unchanged.
                    try
                    {

                        // Forces a layout pass so that ScrollIntoView works on current rows.
                        grid.UpdateLayout();
                        grid.ScrollIntoView(grid.SelectedItem);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            this.AssociatedObject.SelectionChanged -= AssociatedObject_SelectionChanged;
        }
    }
}
