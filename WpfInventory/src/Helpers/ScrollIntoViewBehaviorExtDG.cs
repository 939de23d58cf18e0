/*
 * Gives the ExtendedDataGrid control the same selection-following scroll as
 * ScrollIntoViewBehavior. A selection change made while the pointer is outside the grid queues a
 * dispatcher call that scrolls the selected item into view. MouseEnter and MouseLeave keep a flag
 * that suppresses this while the pointer is over the grid. Unlike the DataGrid version, DoWork has
 * no try/catch, so any exception from UpdateLayout or ScrollIntoView reaches the dispatcher.
 */
using ExtendedGrid.ExtendedGridControl;
using System.Windows.Controls;
using System.Windows.Interactivity;
using System.Windows.Threading;

namespace WpfInventory.Helpers
{
    public class ScrollIntoViewBehaviorExtDG : Behavior<ExtendedDataGrid>
    {
        /// <summary>
        /// True between MouseEnter and MouseLeave, and false at start.
        /// </summary>
        private bool mouseDownBlock;

        public delegate void NextPrimeDelegate(ExtendedDataGrid x);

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
                if (sender is ExtendedDataGrid)
                {
                    ExtendedDataGrid gr = sender as ExtendedDataGrid;
                    // The grid is passed as the delegate argument, so DoWork gets it without
                    // keeping state. The queued call runs after this handler returns.
                    if (gr.SelectedItem != null)
                        this.Dispatcher.BeginInvoke(DispatcherPriority.Normal, new NextPrimeDelegate(DoWork), gr);
                }
            }
        }

        /// <summary>
        /// scrollen um zu aktueller Position zu springen
        /// </summary>
        private void DoWork(ExtendedDataGrid grid)
        {
            // The second check covers a selection cleared between queuing and running. Layout is
            // updated before scrolling so that the rows are current.
            if (grid != null && grid.SelectedItem != null)
            {
                grid.UpdateLayout();
                grid.ScrollIntoView(grid.SelectedItem);
            }
        }

        protected override void OnDetaching()
        {
            base.OnDetaching();
            this.AssociatedObject.SelectionChanged -= AssociatedObject_SelectionChanged;
        }
    }
}
