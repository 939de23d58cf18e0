/*
 * Code-behind for a tree view control that starts a drag-and-drop move of the selected item and
 * reports when the tree gains focus. A mouse move with the left button held starts a drag once the
 * pointer has left a 10-unit box around _lastMouseDown. The drag-over and drop handlers only mark
 * their events handled, so this code moves no item itself.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using WpfInventory.Views.Navig;

namespace WpfInventory.Views
{
    public partial class Navigator : UserControl
    {
        public event EventHandler gotTheFocus;
        
        public Navigator()
        {
            this.InitializeComponent();
        }

        private Point _lastMouseDown;

        private TreeViewItemVM draggedItem;
        private TreeViewItemVM _target;

        private void treeView_MouseMove(object sender, MouseEventArgs e)
        {
            // https://stackoverflow.com/questions/19940097/how-can-i-get-a-data-bound-treeview-to-support-drag-n-drop/20017023#20017023 

            try
            {

                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    Point currentPosition = e.GetPosition(this.tvParameters);

                    // Either axis is enough: moving 11 units horizontally and 0 vertically already
                    // starts the drag.
                    if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 10.0) ||
                        (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 10.0))
                    {
                        draggedItem = (TreeViewItemVM)tvParameters.SelectedItem;
                        if (draggedItem != null)
                        {
                            // DoDragDrop blocks until the drag ends; any exception during the
                            // sequence is swallowed by the surrounding catch.
                            DragDrop.DoDragDrop(tvParameters, tvParameters.SelectedItem, DragDropEffects.Move);
                        }
                    }

                }
            }
            catch (Exception)
            {
            }
        }


        
        private void treeView_DragOver(object sender, DragEventArgs e)
        {
            try
            {
                e.Handled = true;
            }
            catch (Exception)
            {
            }
        }

        private void tvParameters_GotFocus(object sender, RoutedEventArgs e)
        {
            // Lets a parent react when the tree inside this control receives focus.
            if(gotTheFocus != null) { gotTheFocus(this, EventArgs.Empty); }
        }

        private void treeView_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
        }




    }
}
