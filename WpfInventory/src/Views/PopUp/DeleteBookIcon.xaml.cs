/*
 * A confirmation window whose three buttons close it with a DialogResult: the first gives false,
 * and the other two both give true.
 */
using System.Windows;

namespace WpfInventory.Views.PopUp
{
    /// <summary>
    /// Interaktionslogik für DeleteBookIcon.xaml
    /// </summary>
    public partial class DeleteBookIcon : Window
    {
        public DeleteBookIcon()
        {
            InitializeComponent();
        }
        /// <summary>
        /// false tells the ShowDialog caller that the user declined.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }
        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Gives the same true as Button_Click_1, so the caller cannot tell these two apart from
        /// DialogResult alone.
        /// </summary>
        private void Button_Click_2(object sender, RoutedEventArgs e)
        {
            DialogResult = true;            
            Close();
        }
    }
}
