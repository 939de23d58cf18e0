using System.Collections.Generic;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using Unity;
using WpfInventory.Views;

namespace WpfInventory
{
    /// <summary>
    /// Tenant log-in (startupDB "mandant"): a user of the start database inventorystart logs in
    /// with the LogInMandant window and gets the schools routed to him, each with the connections of
    /// its ASV and inventory databases.
    /// </summary>
    public class LogInManager
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(LogInManager));
        private readonly IUnityContainer _container;

        public UsersMandanten aktuellerUser { get; private set; }

        /// <summary>
        /// True when the start database could not be read.
        /// </summary>
        public bool connectionError { get; private set; }

        public LogInManager(IUnityContainer container)
        {
            _container = container;
        }

        /// <summary>
        /// Shows the log-in until a user logs in (returns his schools) or cancels (returns null).
        /// "Passwort ändern" closes the window, changes the password and shows the log-in again.
        /// The log-on service reads the start database from cfg.ConnectionStrInventoryStartUpDBLogin.
        /// </summary>
        public List<Schule> StartLogIn(ConfigurationDatabase cfg)
        {
            ILogOnService logOnService = _container.Resolve<ILogOnService>();
            while (true)
            {
                LogInMandantVM vm = _container.Resolve<LogInMandantVM>();
                if (vm.connectionError)
                {
                    log.Error("Keine Verbindung zur Start-Datenbank");
                    connectionError = true;
                    return null;
                }

                bool changePassword = false;
                vm.eveChangePassword += (sender, user) =>
                {
                    changePassword = true;
                    ChangePassword(logOnService, user);
                };
                LogInMandant dlg = new LogInMandant();
                dlg.DataContext = vm;
                if (dlg.ShowDialog() == true)
                {
                    aktuellerUser = vm.selectedUser;
                    log.Info("Mandant angemeldet: " + aktuellerUser.username);
                    return logOnService.GetRoutedSchulen(aktuellerUser);
                }
                if (!changePassword)
                {
                    return null;
                }
            }
        }

        private void ChangePassword(ILogOnService logOnService, UsersMandanten user)
        {
            LogInChanges dlg = new LogInChanges();
            LogInChangesVM vm = new LogInChangesVM(user);
            dlg.DataContext = vm;
            if (dlg.ShowDialog() == true)
            {
                user.passwort = vm._PWNew;
                // The start database keeps the password encrypted (it is decrypted when read).
                logOnService.SaveUpdateUser(new UsersMandanten { id = user.id, username = user.username, passwort = InvEncryption.secEncryptString(vm._PWNew) });
                log.Info("Neues Passwort für Mandant-User " + user.username);
            }
        }
    }
}
