/*
 * Holds the state of the password-change dialog for one user. Three PasswordBox commands copy the
 * old password and the two new entries into fields, and PWChangeExec checks them against each
 * other and against the user's stored password. A passing check sets validationSuc and switches
 * the button text to "Speichern", and editing either new entry clears validationSuc again. The
 * LogInChanges window closes with true only while validationSuc is set; LogInVM.ChangePW then
 * reads _PWNew and stores it through the data service.
 */
using System.Windows.Controls;
using System.Windows.Input;
using InventoryBibliothek;
using InterfacesService;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    public class LogInChangesVM : ObservableObject
    {
        /// <summary>
        /// Supplies the title and the stored password that the old entry is compared with; a null
        /// user throws in the constructor.
        /// </summary>
        private Users _aktuellerUser;

        private string _PWOld;
        /// <summary>
        /// Public so that LogInVM.ChangePW can read the accepted new password after the dialog
        /// closes with true.
        /// </summary>
        public string _PWNew;
        private string _PWNew2;
        public bool validationSuc;

        string errorMsg;
        public string ErrorMsg
        {
            get { return errorMsg; }
            set
            {
                errorMsg = value;
                base.RaisePropertyChanged(nameof(ErrorMsg));
            }
        }

        string execButtonText;
        public string ExecButtonText
        {
            get { return execButtonText; }
            set
            {
                execButtonText = value;
                base.RaisePropertyChanged(nameof(ExecButtonText));
            }
        }

        string titel;
        public string Titel
        {
            get { return titel; }
            set
            {
                titel = value;
                base.RaisePropertyChanged(nameof(Titel));
            }
        }


        /// <summary>
        /// All three password fields start as empty strings, so PWChangeExec compares strings and
        /// reports empty input instead of meeting null.
        /// </summary>
        public LogInChangesVM(Users aktuellerUser)
        {
            this._aktuellerUser = aktuellerUser;
            Titel = _aktuellerUser.username;
            this._PWNew = string.Empty;
            this._PWNew2 = string.Empty;
            this._PWOld = string.Empty;
            ExecButtonText = "Prüfen";
        }

        /// <summary>
        /// Anmeldungen an Events der COmmands führen hier aus
        /// </summary>
        public override void AnmeldenAnCommands()
        {
        }

        /// <summary>
        /// Command für Auswählen des PWNews
        /// </summary>
        public ICommand PWNewCommand
        {
            // Each read of the property builds a new RelayCommand, and canPW always allows
            // execution.
            get { return new RelayCommand(PWNewC, canPW); }
        }

        /// <summary>
        /// Ausführung password abschicken
        /// </summary>
        /// <param name="obj">empfängerobjekt.</param>
        private void PWNewC(object obj)
        {
            // The command parameter must be a PasswordBox; any other object makes the cast give
            // null, and the Password access throws.
            _PWNew = (obj as PasswordBox).Password;
            // Any edit of a new entry withdraws an earlier successful check, so the window cannot
            // close on a value that was not checked.
            validationSuc = false;
        }

        /// <summary>
        /// Kann Anzeigen ausgeführt werden?
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        /// <returns> kann ausgeführt werden = true.</returns>
        private bool canPW(object obj)
        {
            return true;
        }

        /// <summary>
        /// Command für Auswählen des PWNewsn
        /// </summary>
        public ICommand PWNew2Command
        {
            get { return new RelayCommand(PWNew2C, canPW); }
        }

        /// <summary>
        /// Ausführung password abschicken
        /// </summary>
        /// <param name="obj">empfängerobjekt.</param>
        private void PWNew2C(object obj)
        {
            _PWNew2 = (obj as PasswordBox).Password;
            validationSuc = false;
        }

        /// <summary>
        /// Command für Auswählen des PWOld
        /// </summary>
        public ICommand PWOldCommand
        {
            get { return new RelayCommand(PWOldC, canPW); }
        }

        /// <summary>
        /// Ausführung password senden
        /// </summary>
        /// <param name="obj">empfängerobjekt.</param>
        private void PWOldC(object obj)
        {
            // Unlike the new entries, editing the old password leaves validationSuc as it is.
            _PWOld = (obj as PasswordBox).Password;
        }

        /// <summary>
        /// Command für Auswählen des AcceptPw
        /// </summary>
        public ICommand PWChangeExecCommand
        {
            get { return new RelayCommand(PWChangeExec, canPW); }
        }

        /// <summary>
        /// Prüft die eingegebenen Passwörter
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        private void PWChangeExec(object obj)
        {
            // All four checks run, and each failure overwrites ErrorMsg, so the last failing check
            // is the one shown. For example, new entries "a" and "b" with a wrong old password
            // first set the mismatch text, which is then replaced by "Das Original-Passwort ist
            // falsch!".
            bool error = false;
            if (string.IsNullOrEmpty(this._PWNew2))
            {
                ErrorMsg = "Das Passwort darf nicht leer sein!";
                error = true;
            }

            // This also rejects an empty _PWNew: once _PWNew2 is non-empty, an empty _PWNew
            // differs from it and fails here.
            if (this._PWNew2 != _PWNew)
            {
                ErrorMsg = "Die Passwörter stimmen nicht überein!";
                error = true;
            }

            if (string.IsNullOrEmpty(this._PWOld))
            {
                ErrorMsg = "Das Passwort darf nicht leer sein!";
                error = true;
            }

            if (_PWOld != _aktuellerUser.passwort)
            {
                ErrorMsg = "Das Original-Passwort ist falsch!";
                error = true;
            }

            // This is the only path that sets validationSuc to true, and no branch sets the button
            // text back.
            if (!error)
            {
                ErrorMsg = "Neues Passwort akzeptiert. Drücke speichern für Übernahme.";
                validationSuc = true;
                ExecButtonText = "Speichern";
            }
        }
    }
}
