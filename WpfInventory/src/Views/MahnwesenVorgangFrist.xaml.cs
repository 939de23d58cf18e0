using System.Windows;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für MahnwesenVorgangFrist.xaml: the new deadline is bound to
    /// MahnwesenVorgangFristVM.aktuellesDatum; OK returns true, Abbrechen false.
    /// </summary>
    public partial class MahnwesenVorgangFrist : Window
    {
        public MahnwesenVorgangFrist()
        {
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
    }
}
