using System.Windows;

namespace WpfInventory.Views.Import
{
    /// <summary>
    /// Interaktionslogik für SaxSVSImport.xaml: choice of the year group for the SaxSVS import;
    /// the view model is SaxSVSImportVM (in SaxSVSImportView.xaml.cs). OK returns true.
    /// </summary>
    public partial class SaxSVSImport : Window
    {
        public SaxSVSImport()
        {
            InitializeComponent();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
    }
}
