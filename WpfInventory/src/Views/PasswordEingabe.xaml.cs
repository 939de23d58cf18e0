/*
 * Modal password prompt that puts the focus in the password box on opening. Pressing Return or the
 * confirm button closes it with DialogResult true, and the other button closes it with false.
 */
using System;
using System.Windows;
using System.Windows.Input;

namespace WpfInventory.Views
{
    public partial class PasswordEingabe : Window
    {
        public PasswordEingabe()
        {
            InitializeComponent();
            // Focus is set right after InitializeComponent so the user can type immediately.
            this.tbxPassword.Focus();
        }

        /// <summary>
        /// Only the Return key confirms. In WPF, setting DialogResult throws unless the window was
        /// opened with ShowDialog.
        /// </summary>
        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                DialogResult = true;
                Close();
            }
        }
        /// <summary>
        /// Hiermit wird das WPF Fenster geschloßen.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Button_Click(Object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }
        private void Button_Click_1(Object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }
    }
}
