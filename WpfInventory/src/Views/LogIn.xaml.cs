namespace WpfInventory.Views
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;

    /// <summary>
    /// Interaktionslogik für LogIn.xaml
    /// </summary>
    public partial class LogIn : Window
    {
        private int counterlog;
        /// <summary>
        /// Initializes a new instance of the <see cref="LogIn"/> class.
        /// </summary>
        public LogIn()
        {
            this.InitializeComponent();
            this.pwbox.Focus();
        }

        // Click-Routinen der Buttons
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }

        private void Button_Click_Cancel(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }

        private void Grid_AccessKeyPressed(object sender, AccessKeyPressedEventArgs e)
        {
        }

        private void Grid_KeyDown(object sender, KeyEventArgs e)
        {
        }

        /// <summary>
        /// Checken auf Druck der Tastenfolge "INV"
        /// </summary>
        /// <param name="sender">Übergeber</param>
        /// <param name="e">Parameter des Events.</param>
        private void Label_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.I && this.counterlog == 0)
            {
                this.counterlog = 1;
            }

            if (e.Key == Key.N && this.counterlog == 1)
            {
                this.counterlog = 2;
            }

            if (e.Key == Key.V && this.counterlog == 2)
            {
                this.counterlog = 0;
            }

            if (this.counterlog == 6)
            {
                this.counterlog = 0;
            }
        }
    }
}
