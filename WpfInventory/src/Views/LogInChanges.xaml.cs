namespace WpfInventory.Views
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaktionslogik für LogInChanges.xaml
    /// </summary>
    public partial class LogInChanges : Window
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="LogInChanges"/> class.
        /// </summary>
        public LogInChanges()
        {
            this.InitializeComponent();
        }

        // Click-Routinen der Buttons
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if ((this.DataContext as LogInChangesVM).validationSuc)
            {
                this.DialogResult = true;
            }
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }
    }
}
