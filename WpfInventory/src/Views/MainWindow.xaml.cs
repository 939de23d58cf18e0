using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using WpfInventory.BarcodeScanning;

namespace WpfInventory.Views
{
    /// <summary>
    /// Main window: menu, function bar, navigator, main view, person properties, messages and the
    /// status bar (SBCommands). MainWindowViewModel navigates the frames. Input from a
    /// keyboard-wedge barcode scanner is passed to the view model's vm_eveScannerInput; while a
    /// text field has the focus the field takes the input itself (the booking view's scan field).
    /// </summary>
    public partial class MainWindow : Window
    {
        private readonly KeyboardWedgeScanner _scanner = new KeyboardWedgeScanner();

        public MainWindow()
        {
            InitializeComponent();
        }

        private static bool IsTextField(object source)
        {
            return source is TextBoxBase || source is PasswordBox;
        }

        private void Window_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            if (IsTextField(e.OriginalSource) || string.IsNullOrEmpty(e.Text) || char.IsControl(e.Text[0]))
            {
                return;
            }
            _scanner.AddText(e.Text, e.Timestamp);
        }

        private void Window_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Return || IsTextField(e.OriginalSource))
            {
                return;
            }
            string code = _scanner.Complete(e.Timestamp);
            if (code != null && DataContext is MainWindowViewModel vm)
            {
                e.Handled = true;
                vm.vm_eveScannerInput(code, EventArgs.Empty);
            }
        }
    }
}
