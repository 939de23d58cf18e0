using System.Collections.ObjectModel;
using InventoryBibliothek;
using WpfInventory.Common.Infrastructure;
using System.Collections.Generic;
using InterfacesService;
using System.Windows.Input;
using System.Windows.Controls;
using System.Linq;
using System.Windows;

namespace WpfInventory.Views
{
    public class LogInVM : ObservableObject
    {
        private readonly IDataService _dataservice;
        private readonly OptionenObj _optionen;

        private ObservableCollection<Users> _listUsers;

        private Users _aktuellerUser;
        private string aktuellesPasswort = string.Empty;
        public bool PasswortEingegeben = false;
        private bool _PwCorrectEingegeben = false;
        private bool _pwOverride;

        public LogInVM(List<Users> li, IDataService ds, OptionenObj optio)
        {
            this._dataservice = ds;
            this.listUsers = new ObservableCollection<Users>(li);
            this.aktuellerUser = listUsers[0];
            this._optionen = optio;
        }


        /// <summary>
        /// liefer true für sichtbar admin.
        /// </summary>
        /// <returns>admin</returns>
        public Visibility visAdmin
        {
            get
            {
                Users admin = listUsers.Where(s => s.username == "Administrator").FirstOrDefault();
                if (admin != null)
                {
                    if (admin.passwort == "admin")
                    {
                        return Visibility.Visible;
                    }

                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        /// <summary>
        /// Liefere True für sichtbar User
        /// </summary>
        /// <returns> user</returns>
        public Visibility visUser
        {
            get
            {
                Users admin = listUsers.Where(s => s.username == "User").FirstOrDefault();
                if (admin != null)
                {
                    if (admin.passwort == "user")
                    {
                        return Visibility.Visible;
                    }

                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        public Visibility visSUser
        {
            get
            {
                Users admin = listUsers.Where(s => s.username == "Superuser").FirstOrDefault();
                if (admin != null)
                {
                    if (admin.passwort == "user")
                    {
                        return Visibility.Visible;
                    }

                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }
            }
        }

        public ObservableCollection<Users> listUsers
        {
            get
            {
                return this._listUsers;
            }

            set
            {
                this._listUsers = value;
                this.RaisePropertyChanged(nameof(listUsers));
            }
        }

        public Users aktuellerUser
        {
            get
            {
                return this._aktuellerUser;
            }

            set
            {
                this._aktuellerUser = value;
                this.RaisePropertyChanged(nameof(aktuellerUser));
            }
        }

        /// <summary>
        /// Anmeldungen an Events der THemengruppen-Commands führen hier aus
        /// </summary>
        public override void AnmeldenAnCommands()
        {
        }

        /// <summary>
        /// Command zum Abbrechen der Anmeldung
        /// </summary>
        public ICommand AbbruchCommand
        {
            get
            {
                return new RelayCommand(Cancel, canCancel);
            }
        }

        /// <summary>
        /// Kann Anzeigen ausgeführt werden?
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        /// <returns> kann ausgeführt werden = true.</returns>
        private bool canCancel(object obj)
        {
            return true;
        }

        /// <summary>
        /// Ausführung des Abbruchs.
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        private void Cancel(object obj)
        {
        }

        /// <summary>
        /// Command zum Bestätigen der Anmeldung
        /// </summary>
        public ICommand OkCommand
        {
            get
            {
                return new RelayCommand(Ok, canOk);
            }
        }

        /// <summary>
        /// Ausführung der Bestätigung.
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        private void Ok(object obj)
        {

        }

        /// <summary>
        /// Kann Anzeigen ausgeführt werden?
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        /// <returns> kann ausgeführt werden = true.</returns>
        private bool canOk(object obj)
        {
            return PasswortEingegeben;
        }

        /// <summary>
        /// Command zum Wechseln des Benutzers
        /// </summary>
        public ICommand ChangeUserCommand
        {
            get
            {
                return new RelayCommand(ChangeUser, canChangeUser);
            }
        }

        /// <summary>
        /// Kann Anzeigen ausgeführt werden?
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        /// <returns> kann ausgeführt werden = true.</returns>
        private bool canChangeUser(object obj)
        {
            return false;
        }

        /// <summary>
        /// Ausführung des Benutzerwechsels.
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        private void ChangeUser(object obj)
        {

        }

        /// <summary>
        /// Command zum Ändern des Passworts
        /// </summary>
        public ICommand ChangePWCommand
        {
            get
            {
                return new RelayCommand(ChangePW, canChangePW);
            }
        }

        /// <summary>
        /// Öffnet den Dialog zum Ändern des Passworts und speichert das neue Passwort.
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        private void ChangePW(object obj)
        {
            LogInChanges ct = new LogInChanges();
            LogInChangesVM ctvm = new LogInChangesVM(aktuellerUser);
            ct.DataContext = ctvm;
            if (ct.ShowDialog() is true)
            {
                this._aktuellerUser.passwort = ctvm._PWNew;
                this._dataservice.SetUserPasswort(this._aktuellerUser);
                log.Info("Neues Passwort für User:" + this._aktuellerUser.username + "gesetzt!!");
            }

            this.RaisePropertyChanged(nameof(visAdmin));
            this.RaisePropertyChanged(nameof(visUser));
            this.RaisePropertyChanged(nameof(visSUser));
        }

        /// <summary>
        /// Kann Anzeigen ausgeführt werden?
        /// </summary>
        /// <param name="obj">übergebenes obj.</param>
        /// <returns> kann ausgeführt werden = true.</returns>
        private bool canChangePW(object obj)
        {
            return true;
        }

        /// <summary>
        /// Command, wenn das Passwort eingegeben wird
        /// </summary>
        public ICommand PasswordChangedCommand
        {
            get
            {
                return new RelayCommand<object>(ExecChangePassword);
            }
        }

        public bool PwCorrectEingegeben
        {
            get
            {
                return this._PwCorrectEingegeben;
            }

            set
            {
                this._PwCorrectEingegeben = value;
            }
        }

        public bool PwOverride
        {
            get
            {
                return this._pwOverride;
            }

            set
            {
                this._pwOverride = value;
            }
        }

        /// <summary>
        ///     Übernimmt das eingegebene Passwort und prüft es
        /// </summary>
        /// <param name="obj">übergebenes okObj</param>
        private void ExecChangePassword(object obj)
        {
            this.aktuellesPasswort = (obj as PasswordBox).Password;
            this.PasswortEingegeben = true;
            if (this.aktuellerUser.passwort == this.aktuellesPasswort)
            {
                this.PwCorrectEingegeben = true;
                log.Info("Passworteingabe erfolgreich für User:" + aktuellerUser.username);
            }
            else
            {
                this.PwCorrectEingegeben = false;
            }

            this.RaisePropertyChanged(nameof(visAdmin));
            this.RaisePropertyChanged(nameof(visUser));
            this.RaisePropertyChanged(nameof(visSUser));
        }
    }
}
