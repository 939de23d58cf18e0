using System.Windows;

namespace WpfInventory.Views
{
    /// <summary>
    /// Interaktionslogik für SplashView.xaml: a wait window that the callers Show before a long
    /// run and Close after it.
    /// </summary>
    public partial class SplashView : Window
    {
        public SplashView()
        {
            InitializeComponent();
        }
    }
}
