/*
 * Lets a TreeView run a bound ICommand when certain navigation items are selected. Setting the
 * attached SelectionCommand property reads the tree's trvNavigatorVM Ident and subscribes one of
 * three SelectedItemChanged handlers, whose bodies are identical. Each handler runs the command
 * for KlaGrupVM, PersonVM and LernmittelVM items and ignores all others. Two static flags, shared
 * by every tree wired here, let a PersonVM selection suppress the next KlaGrupVM command while
 * _ModusVergabe is on.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Views.Navig;

namespace WpfInventory.Helpers
{
    public class treeViewAttached
    {

        /// <summary>
        /// Set from outside this class. While it is false, every KlaGrupVM selection runs the
        /// command regardless of _jumpOverFlag.
        /// </summary>
        public static bool _ModusVergabe = false;
        /// <summary>
        /// Set by a PersonVM selection and cleared by the next KlaGrupVM selection in any wired
        /// tree.
        /// </summary>
        private static bool _jumpOverFlag = false;
        /// <summary>
        /// The default is null; setting a command calls SelectionCommandChanged, which does the
        /// wiring.
        /// </summary>
        public static readonly DependencyProperty SelectionCommandProperty =
            DependencyProperty.RegisterAttached("SelectionCommand",
            typeof(ICommand), typeof(treeViewAttached),
            new UIPropertyMetadata(null,
            new PropertyChangedCallback(SelectionCommandChanged)));

        public static ICommand GetSelectionCommand(DependencyObject obj)
        {
            return (ICommand)obj.GetValue(SelectionCommandProperty);
        }

        public static void SetSelectionCommand(DependencyObject obj, ICommand value)
        {
            obj.SetValue(SelectionCommandProperty, value);
        }


        private static void SelectionCommandChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var tv = sender as TreeView;

            // The DataContext must already be a trvNavigatorVM when the property is set, or this
            // line throws. An Ident other than the three cases below subscribes nothing.
            string id = (tv.DataContext as trvNavigatorVM).Ident;

            switch (id)
            {
                case "tvBasis":
                    tv.SelectedItemChanged += new RoutedPropertyChangedEventHandler<object>(tv_SelectedItemChanged);
                    break;
                case "tvSource":
                    tv.SelectedItemChanged += new RoutedPropertyChangedEventHandler<object>(tv_SelectedItemChangedSource);
                    break;
                case "tvDestinaton":
                    tv.SelectedItemChanged += new RoutedPropertyChangedEventHandler<object>(tv_SelectedItemChangedDestination);
                    break;

            }
        }

        private static void tv_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Marking the routed event handled stops it from bubbling up to parent elements.
            e.Handled = true;
            var tv = sender as TreeView;
            if (tv != null)
            {
                // Items are recognised by ToString, which gives the full type name unless a type
                // overrides it. A null SelectedItem, as after the tree is cleared, matches no
                // case.
                if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.KlaGrupVM")
                {
                    // Trace with _ModusVergabe true: selecting a PersonVM runs the command and
                    // sets the flag. The next KlaGrupVM selection then skips the command and
                    // clears the flag, and a further KlaGrupVM selection runs it again.
                    if (!_jumpOverFlag || !_ModusVergabe) (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    _jumpOverFlag = false;
                }
                else
                {
                    if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.PersonVM")
                    {
                        _jumpOverFlag = true;
                        (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    }
                    else
                    {
                        if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.LernmittelVM")
                            (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    }
                }
            }
        }
        /// <summary>
        /// Same steps as tv_SelectedItemChanged, for the tree whose Ident is tvSource; it reads and
        /// writes the same static flags.
        /// </summary>
        private static void tv_SelectedItemChangedSource(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            e.Handled = true;
            var tv = sender as TreeView;
            if (tv != null)
            {
                if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.KlaGrupVM")
                {
                    if (!_jumpOverFlag || !_ModusVergabe) (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    _jumpOverFlag = false;
                }
                else
                {
                    if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.PersonVM")
                    {
                        _jumpOverFlag = true;
                        (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    }
                    else
                    {
                        if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.LernmittelVM")
                            (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    }
                }
            }
        }
        /// <summary>
        /// Same steps again, for the tree whose Ident is tvDestinaton.
        /// </summary>
        private static void tv_SelectedItemChangedDestination(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            e.Handled = true;
            var tv = sender as TreeView;
            if (tv != null)
            {
                if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.KlaGrupVM")
                {
                    if (!_jumpOverFlag || !_ModusVergabe) (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    _jumpOverFlag = false;
                }
                else
                {
                    if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.PersonVM")
                    {
                        _jumpOverFlag = true;
                        (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    }
                    else
                    {
                        if (tv.SelectedItem?.ToString() == "WpfInventory.Views.Navig.LernmittelVM")
                            (tv.GetValue(SelectionCommandProperty) as ICommand).Execute(tv.SelectedItem);
                    }
                }
            }
        }
    }
}
