/*
 * Login window whose DataContext is a LogInMandantVM holding the selected user and the entered
 * password; it closes with true only when the entry matches the user's stored password and is not
 * empty.
 */
namespace WpfInventory.Views
{
    using System.Windows;
    using InventoryBibliothek;

    /// <summary>
    /// Interaktionslogik für LogInMandant.xaml
    /// </summary>
    public partial class LogInMandant : Window
    {
        private int counterlog;

        /// <summary>
        /// Initializes a new instance of the <see cref="LogInMandant"/> class.
        /// </summary>
        public LogInMandant()
        {
            this.InitializeComponent();
            this.PWEnter.Focus();
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Each failing check writes ErrorMsg on the view model and returns, which leaves the
            // dialog open; the order of the checks decides which message appears.
            LogInMandantVM vm = this.DataContext as LogInMandantVM;
            if (vm.selectedUser == null)
            {
                vm.ErrorMsg = "Bitte Benutzer auswählen!";
                return;
            }
            else if (vm.enteredPasswort == null)
            {
                vm.ErrorMsg = "Passwort erforderlich!";
                return;
            }

            if (vm.selectedUser.passwort != vm.enteredPasswort)
            {
                vm.ErrorMsg = "Passwort falsch!";
                return;
            }

            // This is reached only after the match above, so it rejects an empty entry for a user
            // whose stored password is empty.
            if (string.IsNullOrEmpty(vm.enteredPasswort))
            {
                vm.ErrorMsg = "Passwort leer!";
                return;
            }

            this.DialogResult = true;
        }

        // Click-Routinen der Buttons
        private void Button_Click_Cancel(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }

    }
}
