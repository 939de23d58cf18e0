/*
 * Backs a login view that offers the active users from ILogOnService, with the first one
 * preselected. A null result sets connectionError for the caller to check. An exception is only
 * logged and leaves that flag false. The password is copied from the PasswordBox passed as command
 * parameter. Asking for a password change raises eveChangePassword with the selected user for the
 * view to handle.
 */
using System;
using System.Collections.ObjectModel;
using System.Data.Entity;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Business;
using Entities;
using EFDBConnection;
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using WpfInventory.Common.Infrastructure;
using ExtendedGrid;

namespace WpfInventory.Views
{
    //--- neu 12.02.09 einwilligungsprozess
    public class LogInMandantVM : ObservableObject
    {
        readonly ILogOnService LogOnService;

        public event EventHandler<UsersMandanten> eveChangePassword;

        public bool connectionError = false;

        private ObservableCollection<UsersMandanten> _listUsers;

        /// <summary>
        /// These setters raise no PropertyChanged, so a bound view only sees the value present when
        /// it reads it.
        /// </summary>
        public ObservableCollection<UsersMandanten> listUsers
        {
            get { return _listUsers; }
            set { _listUsers = value; }
        }

        private UsersMandanten _selectedUser;

        public UsersMandanten selectedUser
        {
            get { return _selectedUser; }
            set { _selectedUser = value; }
        }

        public LogInMandantVM(ILogOnService los)
        {
            try
            {
                this.LogOnService = los;
                var getusers = LogOnService.GetAktivUsers();
               if (getusers == null)
                {
                    connectionError = true;
                }
               else
                {
                    listUsers = new ObservableCollection<UsersMandanten>(getusers);
                    // With an empty user list nothing is selected, and PWChangePWCommand stays
                    // disabled.
                    if (listUsers.Count > 0)
                    {
                        selectedUser = listUsers[0];
                    }
                }               
               
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

        }

        #region CommandPassword
        public override void AnmeldenAnCommands()
        {

        }
        public ICommand PWCommand
        {
            get
            {

                return new RelayCommand(PWInput, canPWInput);

            }

        }

        private bool canPWInput(object obj)
        {

            return true;

        }
        private void PWInput(object obj)
        {
            // Expects the command parameter to be the PasswordBox itself, since its Password
            // property is read directly here rather than bound.
            enteredPasswort = ((PasswordBox)obj).Password;
        }
        #endregion

        #region CommandPasswordNew
        public ICommand PWChangePWCommand
        {
            get
            {

                return new RelayCommand(PWNewC, canPW);

            }

        }
        private void PWNewC(object obj)
        {
            // The handler receives this view model as sender and the selected user; canPW keeps
            // the user from being null.
            eveChangePassword((this), selectedUser);

        }
        private bool canPW(object obj)
        {

            return !(selectedUser == null);

        }
        #endregion

        private string _enteredPasswort;

        public string enteredPasswort
        {
            get { return _enteredPasswort; }
            set { _enteredPasswort = value; }
        }


        private string _ErrorMsg;

        public string ErrorMsg
        {
            get { return _ErrorMsg; }
            set
            {
                _ErrorMsg = value;
                RaisePropertyChanged(nameof(ErrorMsg));
            }
        }



    }
}
