using System.Windows;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für MahnMail.xaml
    /// </summary>
    public partial class MahnMail : Window
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="MahnMail"/> class.
        /// </summary>
        public MahnMail()
        {
            this.InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
    }
}
