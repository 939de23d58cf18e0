/*
 * Backs the options dialog as a view model that mirrors one options object into bindable
 * properties and writes each edit straight back. SetOptionen must be called first, because it
 * stores the options object that every setter and several getters dereference, and it fills the
 * backing fields mostly without notifications. After that, each setter updates its field and the
 * options object and, for most properties, the matching Settings.Default entry, which the dialog's
 * confirm button persists by calling Settings.Default.Save. The commands resolve their
 * collaborators from the Unity container when they run, to open or send the log file, check for
 * updates, start a mobile export and fill in default mail server values. Both password properties
 * keep plain text in the options object and encrypted text in Settings.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using InventoryBibliothek;
using InterfacesService;
using Entities;
using EFEntities;
using Business;
using WpfInventory.Common.Infrastructure;
using Unity;
using WpfInventory.Common;
using System.Threading;
using RelayCommand = WpfInventory.Common.Infrastructure.RelayCommand;
using DelegateCommand = WpfInventory.Common.Infrastructure.DelegateCommand;
using WpfInventory.Properties;
using Settings = WpfInventory.Properties.Settings;
using Npgsql;
using log4net;
using System.Windows.Controls.Primitives;
using InventoryDBLib;
using DialogResult = InterfacesService.DialogResponse;

namespace WpfInventory.Views.PopUp
{
    /// <summary>
    /// RaisePropertyChanged, Dispatcher and log are used here without being declared in this class,
    /// so they come from the ObservableObject base, which also declares the AnmeldenAnCommands hook
    /// overridden below.
    /// </summary>
    public class OptionenVM : ObservableObject
    {
        #region Deklarationen

        /// <summary>
        /// Used for the overwrite confirmation in ExeccmdDefaultMahnmail and for the error message
        /// in ExecCheckupdate.
        /// </summary>
        readonly IDialogService _dialogService;
        /// <summary>
        /// Null until SetOptionen runs; the setters, the enableLogin getter and the mail text
        /// getters all dereference it, so any binding that reads or writes before that throws a
        /// NullReferenceException.
        /// </summary>
        OptionenObj _optionen;
        /// <summary>
        /// Used as a service locator: the help, update, export and send paths each resolve what
        /// they need when they run, not when the view model is built.
        /// </summary>
        readonly IUnityContainer _container;
        private bool _optARDeleteSoldExemplar;
        private bool _optARSetMarkierungInventur;       
        private bool _optSearchForUpdates;
        private bool _optARZeigeMsgFalscherBesitzer;
        /// <summary>
        /// Holds the decrypted logon password as plain text for display; the encrypted form stays
        /// in Settings.optLogOnPasswort.
        /// </summary>
        private string _PasswortAnmeldung;
        private bool _optHandyAppActive;
        private bool _optLogOnPasswordAktiv;
        private bool _optDialogPrintOptions;
        private bool _optCreatePrintPDF;        
        private bool _enableLogin;
        private bool _InfoProtChecked;
        private string _SpeicherpfadMapping;
        private string _Schulname;
        private string _Strasse;
        private string _Hausnr;
        private string _PLZ;
        private string _Ort;
        private string _Telefon;
        private string _Url;
        private string _Emai;
        private string _Fax;
        private int _mwTageRDatZukunft;
        private int _abschLaufzeitJahre;
        private string _mwadPostausgangsserver;
        private bool _mwAktivFeature;
        private string _mwEMailtext1;
        private string _mwEMailtext2;
        private string _mwEMailtext3;
        private string _mwEMailtext4;
        private string _mwMailadresse;
        /// <summary>
        /// Holds the decrypted mail password; Settings.mwPasswort keeps the encrypted form.
        /// </summary>
        private string _mwPasswort;
        private string _mwPort;
        private bool _mwPreisLManzeigen;
        private bool _mwAbschreibungVerwenden;
        private string _mwRechnungsnummerPraefix;
        private int _mwRechnungsnummerLfdNr;
        private bool _mwSendEMailBack;
        private string _mwPreisMahnung;
        private int _mwTageMahnung;
        private int _mwTageMail;

        #endregion

        /// <summary>
        /// Stores the dialog service and container only; SetOptionen must run before any property
        /// setter, since every setter writes through to the options object.
        /// </summary>
        public OptionenVM(IDialogService dialogs, IUnityContainer cont)
        {
            // The constructor reads nothing from the container and touches no options, so building
            // the view model has no side effects on Settings.
            _dialogService = dialogs;
            _container = cont;
        }

        /// <summary>
        /// Copies the options into backing fields directly, so no change notification fires and
        /// nothing is written back to Settings during loading. Email, Fax and the two print flags
        /// go through their setters instead and are written back to Settings and the options object
        /// here.
        /// </summary>
        public void SetOptionen(OptionenObj u_option)
        {
            // Stored first because the Email, Fax and print-flag setters called further down
            // assign to this object and would otherwise dereference null.
            _optionen = u_option;
            _Schulname = _optionen.Schulname;
            _Strasse = _optionen.Strasse;
            _Hausnr = _optionen.Hausnr;
            _PLZ = _optionen.PLZ;
            _Ort = _optionen.Ort;
            _Telefon = _optionen.Telefon;
            Email = _optionen.Email;
            Fax = _optionen.Fax;
            _Url = _optionen.Url;
            // The logon password is read from the encrypted application settings, not from the
            // options object, and is decrypted for display.
            _PasswortAnmeldung = InvEncryption.secDecryptString(Settings.Default.optLogOnPasswort);
            _optLogOnPasswordAktiv = _optionen.optLogOnPasswordAktiv;
            _optHandyAppActive = _optionen.optHandyAppActive;
            _SpeicherpfadMapping = _optionen.optSpeicherpfadMapping;
            _InfoProtChecked = _optionen.optShowInfoProtokoll;
            _mwadPostausgangsserver = _optionen.mwadPostausgangsserver;
            _mwAktivFeature = _optionen.mwAktivFeature;
            _mwEMailtext1 = _optionen.mwEMailtext1;
            _mwEMailtext2 = _optionen.mwEMailtext2;
            _mwEMailtext3 = _optionen.mwEMailtext3;
            _mwEMailtext4 = _optionen.mwEMailtext4;
            _mwMailadresse = _optionen.mwMailadresse;
            // The mail password also comes from Settings and is decrypted; the options object's
            // own value is not read here.
            _mwPasswort = InvEncryption.secDecryptString(Settings.Default.mwPasswort);
            _mwPort = _optionen.mwPort;
            _mwPreisLManzeigen = _optionen.mwPreisLManzeigen;
            _mwPreisMahnung = _optionen.mwPreisMahnung;
            _mwTageMahnung = _optionen.mwTageMahnung;
            _mwTageMail = _optionen.mwTageMail;
            _mwTageRDatZukunft = _optionen.mwTageRDatZukunft;
            _abschLaufzeitJahre = _optionen.abschLaufzeitJahre;
            
            // A missing value for sending a copy back counts as false.
            _mwSendEMailBack = (_optionen.mwSendEMailBack.HasValue) ? _optionen.mwSendEMailBack.Value : false;
            _ = _optionen.mwAbschreibungVerwenden;
            _mwAbschreibungVerwenden = _optionen.mwAbschreibungVerwenden;
            // A null prefix falls back to a placeholder text; an empty string is kept as it is.
            _mwRechnungsnummerPraefix = (_optionen.mwRechnungsnummerPraefix != null) ? _optionen.mwRechnungsnummerPraefix : "Schulkuerzel :";
            // Zero is treated as unset and becomes 1, so the running number shown is never 0.
            _mwRechnungsnummerLfdNr = (_optionen.mwRechnungsnummerLfdNr != 0) ? _optionen.mwRechnungsnummerLfdNr : (1);

            _optARDeleteSoldExemplar = _optionen.optARDeleteSoldExemplar;
            _optARZeigeMsgFalscherBesitzer = _optionen.optARZeigeMsgFalscherBesitzer;
            _optARSetMarkierungInventur = _optionen.optARSetMarkierungInventur;
            _optSearchForUpdates = _optionen.optSearchForUpdates;
            optDialogPrintOptions = _optionen.optShowPrintDialog;
            optCreatePrintPDF = _optionen.optCreatePrintPDF;
        }
      

        /// <summary>
        /// Left empty; this class exposes its commands as properties that build a new command
        /// object on each read, not by registering them here.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
           
        }

        #region Calls

        /// <summary>
        /// Called from the dialog's F1 key handler in code-behind, which casts its DataContext to
        /// this type. Passes the topic key "optionen" to the main window view model's help method.
        /// </summary>
        public void HilfeRequestCalled()
        {
            MainWindowViewModel MW = _container.Resolve<MainWindowViewModel>();
            MW.HilfeSendToBrowser("optionen");
        }

        #endregion

        #region Commands

        public ICommand PasswordChangedCommand
        {
            get
            {
                // A new command object is built on every read of the property.
                return new Common.Infrastructure.RelayCommand<object>(o => ExecChangePassword(o));
            }
        }

        private void ExecChangePassword(object obj)
        {
            // The bound parameter must be a PasswordBox; any other object throws an invalid cast.
            // The password is passed in here because PasswordBox.Password cannot be data-bound.
            this.mwPasswort = ((PasswordBox)obj).Password;                     
        }

        public ICommand MouseEnterCommand
        {
            get
            {
                return new Common.Infrastructure.DelegateCommand<object>(ExecMouseEnter, canExecMouseEnter);
            }
        }

        bool canExecMouseEnter(object obj)
        {
            return true;
        }

        void ExecMouseEnter(object obj)
        {
        }

        public ICommand cmdShowProtokolle
        {
            get
            {
                // As with the other command properties, each read returns a new RelayCommand
                // instance.
                return new RelayCommand(ExecShowProtokolle);
            }
        }

        private void ExecShowProtokolle(object obj)
        {
            try
            {
                // Opens the log file that sits next to the executing assembly in Notepad; a
                // failure to start the process is only logged.
                System.Diagnostics.Process.Start("Notepad.exe", (Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\Inventory.log"));
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// The command only starts the send; the work runs on a separate thread created in the send
        /// method below, so the command returns at once.
        /// </summary>
        public ICommand cmdSendProtokolle
        {
            get
            {
                return new RelayCommand(ExecSendProtokolle);
            }
        }

        private void ExecSendProtokolle(object obj)
        {
            SendFileToElnonix();
        }

        public ICommand cmdCheckUpdates
        {
            get
            {
                return new RelayCommand(ExeccmdCheckUpdates);
            }
        }

        private void ExeccmdCheckUpdates(object obj)
        {
            ExecCheckupdate();
        }

        public ICommand cmdSetDefaultMahnmail
        {
            get
            {
                return new RelayCommand(ExeccmdDefaultMahnmail);
            }
        }

        private void ExeccmdDefaultMahnmail(object obj)
        {
            // Asks first, because confirming replaces all four mail server fields with fixed
            // defaults.
            DialogResult result = _dialogService.ShowMessage("Die Standard-Werte von Elnonix verwenden?\n" , "Vorhandene Werte überschreiben?", DialogButton.YesNo, DialogImage.Warning);
            // Any answer other than Yes leaves all four fields unchanged.
            if (result == DialogResult.Yes)
            {
                // Each assignment goes through its property setter, so the value reaches the
                // options object, Settings and the UI. The password setter encrypts the value
                // before it stores it in Settings.
                mwMailadresse = "mahnwesen@mailservice.example";
                mwadPostausgangsserver = "smtp.strato.de";
                mwPort = "587";
                mwPasswort = "<SMTP_PASSWORD>";
            }
        }

        void ExecCheckupdate()
        {                 
            // The main window view model is resolved by the registration name "MWVM", unlike in
            // HilfeRequestCalled, which resolves it without a name.
            MainWindowViewModel vm = _container.Resolve<MainWindowViewModel>("MWVM");
            // The licensing object is built from the configuration service, the server lookup and
            // the main view model's _configurationDatabase, and is then passed to the update
            // download along with a null second argument.
            IConfigurationService serviceconfig = _container.Resolve<IConfigurationService>();
            IInventoryServerLookup serverLookup = null;
            serverLookup = _container.Resolve<IInventoryServerLookup>();
            Lizenzierung l = new Lizenzierung(serviceconfig, serverLookup, vm._configurationDatabase);
            try
            {
                // Exceptions from the update download are shown to the user as a message and are
                // not logged.
                vm.DownloadInventoryUpdate(l, null);
            }
            catch (Exception ex)
            {
                // Only ex.Message reaches the user, and the stack trace is dropped.
                _dialogService.ShowMessage(ex.Message, "CfUpdate #987563467", DialogButton.Ok, DialogImage.Information);

            }
        }

        /// <summary>
        /// Sending runs on a new background thread so the dialog stays responsive. The catch covers
        /// only thread creation and start; exceptions inside ExecSendFiles are not caught here.
        /// </summary>
        public void SendFileToElnonix()
        {
            try
            {
                // The thread is created with default settings, so it is a foreground thread, and a
                // send in progress can keep the process running after the window is closed.
                Thread thread = new Thread(ExecSendFiles);
                thread.Start();                
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

       void ExecSendFiles()
        {
            // Services are resolved on the worker thread at send time, not captured when the
            // command is invoked.
            ILogService l = _container.Resolve<ILogService>();
            IConfigurationService c= _container.Resolve<IConfigurationService>();
            InfoMsg im = new InfoMsg("Mit dem senden wurde begonnen...", enumErrorIcons.INFORMATION);
            IInfoMsgRepository serviceMessages = _container.Resolve<IInfoMsgRepository>();
            // This runs on the background thread, so the info message is posted through the
            // dispatcher before the blocking send starts.
            Dispatcher.Invoke(() =>
            {
                serviceMessages.SetInfoMessage(im);
            });        
            // Passes the live options object, so the edits made in this dialog are what gets sent.
            l.SendFileToElnonix(_optionen,c);      
        }

        private string removeSonder(string schulName)
        {
            // Example: "St. Marien: A/B" becomes "St- Marien- AB".
            return schulName.Replace(":", "-").Replace(".", "-").Replace("/", "").Replace("\\", "").Replace("%", "");
        }

        public ICommand cmdCreateMobilExport
        {
            get
            {
                return new RelayCommand(ExecCreateExport);
            }
        }

        private void ExecCreateExport(object obj)
        {
            // The export itself lives in CommandsVM; this view model only forwards the request
            // with a null parameter, and the container's registration decides whether that
            // instance is shared.
            CommandsVM _command = _container.Resolve<CommandsVM>();
            _command.EDExportCommand(null);
        }

        #endregion

        #region Properties

        /// <summary>
        /// The check-in option setters below write the value to both Settings and the options
        /// object, and only when the value actually changes.
        /// </summary>
        public bool optARDeleteSoldExemplar
        {
            get { return _optARDeleteSoldExemplar; }
            set
            {
                // Comparing first avoids a redundant notification and Settings write when a
                // binding pushes back the value it already holds.
                if (_optARDeleteSoldExemplar != value)
                {
                    _optARDeleteSoldExemplar = value;
                    RaisePropertyChanged("optARDeleteSoldExemplar");
                    Settings.Default.optARDeleteSoldExemplar = _optARDeleteSoldExemplar;
                    _optionen.optARDeleteSoldExemplar = _optARDeleteSoldExemplar;
                }
            }
        }

      

        public bool optARSetMarkierungInventur
        {
            get { return _optARSetMarkierungInventur; }
            set
            {
                if (value != _optARSetMarkierungInventur)
                {
                    _optARSetMarkierungInventur = value;
                    RaisePropertyChanged("optARSetMarkierungInventur");
                    Settings.Default.optARSetMarkierungInventur = _optARSetMarkierungInventur;
                    _optionen.optARSetMarkierungInventur = _optARSetMarkierungInventur;
                }
            }
        }

        /// <summary>
        /// Unlike its neighbours, this setter has no equality check, so it notifies and writes on
        /// every assignment.
        /// </summary>
        public bool optSearchForUpdates
        {
            get { return _optSearchForUpdates; }
            set
            {
                _optSearchForUpdates = value;
                RaisePropertyChanged("optSearchForUpdates");
                  Settings.Default.optSearchForUpdates = _optSearchForUpdates;
                 _optionen.optSearchForUpdates = _optSearchForUpdates;
            }
        }


        public bool optARZeigeMsgFalscherBesitzer
        {
            get { return _optARZeigeMsgFalscherBesitzer; }
            set
            {
                // Here Settings and the options object are written before the notification, the
                // reverse of the order in the two setters above.
                if (value != _optARZeigeMsgFalscherBesitzer)
                {
                    _optARZeigeMsgFalscherBesitzer = value;
                    Settings.Default.optARZeigeMsgFalscherBesitzer = _optARZeigeMsgFalscherBesitzer;
                    _optionen.optARZeigeMsgFalscherBesitzer = _optARZeigeMsgFalscherBesitzer;
                              
                    RaisePropertyChanged("optARZeigeMsgFalscherBesitzer");
                }
            }
        }

        /// <summary>
        /// Stores the plain text in the options object and the encrypted text in Settings.
        /// </summary>
        public string PasswortAnmeldung
        {
            get { return _PasswortAnmeldung; }
            set
            {
                // There is no equality check, so each assignment re-encrypts the value and
                // rewrites Settings.optLogOnPasswort, even when the text is unchanged.
                _PasswortAnmeldung = value;
                _optionen.PasswortAnmeldung = value;
                Settings.Default.optLogOnPasswort = InvEncryption.secEncryptString(_PasswortAnmeldung);
                RaisePropertyChanged("PasswortAnmeldung");
            }
        }

        public bool optHandyAppActive
        {
            get { return _optHandyAppActive; }
            set
            {
                _optionen.optHandyAppActive = value;
                _optHandyAppActive = value;
                // Reads through the getter after the field was updated, so Settings receives the
                // new value.
                Settings.Default.optHandyAppActive = optHandyAppActive;
                RaisePropertyChanged("optHandyAppActive");
            }
        }

        /// <summary>
        /// A non-admin or a missing user cannot change the value. Notification still fires, so a
        /// bound checkbox snaps back to the stored value.
        /// </summary>
        public bool optLogOnPasswordAktiv
        {
            get { return _optLogOnPasswordAktiv; }
            set
            {               
                    // A user counts as admin if any of their roles has roleident ADMIN. A null
                    // aktuellerUser makes the ?. chain yield null, so the check fails and nothing
                    // is stored.
                    if (_optionen.aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null)
                    {
                        _optionen.optLogOnPasswordAktiv = value;
                        _optLogOnPasswordAktiv = value;
                        Settings.Default.optLogOnPasswordAktiv = optLogOnPasswordAktiv;
                    }
                RaisePropertyChanged("optLogOnPasswordAktiv");
            }
        }

        public bool optDialogPrintOptions
        {
            get { return _optDialogPrintOptions; }
            set
            {
                // The same flag has different names: optShowPrintDialog in the options object,
                // optDialogPrintOptions here and in Settings.
                _optionen.optShowPrintDialog = value;
                _optDialogPrintOptions = value;
                Settings.Default.optDialogPrintOptions = _optDialogPrintOptions;
                RaisePropertyChanged("optDialogPrintOptions");
            }
        }

        public bool optCreatePrintPDF
        {
            get { return _optCreatePrintPDF; }
            set
            {
                _optionen.optCreatePrintPDF = value;
                _optCreatePrintPDF = value;
                Settings.Default.optCreatePrintPDF = _optCreatePrintPDF;
                RaisePropertyChanged("optCreatePrintPDF");
            }
        }
        
        /// <summary>
        /// Derived from the admin role on every read; the setter's stored value is never read back,
        /// and the setter only raises a refresh.
        /// </summary>
        public bool enableLogin
        {
            get
            {
                // Uses the same admin test as the optLogOnPasswordAktiv setter; FirstOrDefault
                // returns null when no role matches, which maps to false.
                if (_optionen.aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null)
                    return true;
                else
                    return false;
                
            }
            set
            {
                _enableLogin = value;
                RaisePropertyChanged("enableLogin");
            }
        }

        public bool InfoProtChecked
        {
            get { return _InfoProtChecked; }
            set
            {          
                if (value != _InfoProtChecked)
                {
                    _InfoProtChecked = value;
                    RaisePropertyChanged("InfoProtChecked");
                    // The Settings key for this flag is optWriteProtInfo, while the options object
                    // stores it as optShowInfoProtokoll.
                    Settings.Default.optWriteProtInfo = _InfoProtChecked;
                    _optionen.optShowInfoProtokoll = _InfoProtChecked;
                }
            }
        }

        /// <summary>
        /// A path that does not exist clears the field and leaves the previous Settings value
        /// untouched; an existing path is saved.
        /// </summary>
        public string SpeicherpfadMapping
        {
            get => this._SpeicherpfadMapping;
            set
            {
                _SpeicherpfadMapping = value;
                // Directory.Exists returns false for null, empty text and paths that name a file,
                // so clearing the box or entering a file path also ends as string.Empty without
                // touching Settings.
                if (System.IO.Directory.Exists(value))
                {
                    Settings.Default.optSpeicherpfadMapping = _SpeicherpfadMapping;
                }
                else
                _SpeicherpfadMapping = string.Empty;
                RaisePropertyChanged(nameof(SpeicherpfadMapping));
            }
        }

        /// <summary>
        /// The address setters from here to Fax share one pattern: each assignment, equal or not,
        /// updates the field, the options object and the matching ow-prefixed Settings key, and
        /// then notifies.
        /// </summary>
        public string Schulname
        {
            get => this._Schulname;
            set
            {
                _Schulname = value;
                Settings.Default.owSchulname = Schulname;
                _optionen.Schulname = Schulname;
                RaisePropertyChanged(nameof(Schulname));
            }
        }

        public string Strasse
        {
            get => this._Strasse;
            set
            {
                _Strasse = value;
                _optionen.Strasse = value;
                Settings.Default.owStrasse = Strasse;
                RaisePropertyChanged(nameof(Strasse));
            }
        }

        public string Hausnr
        {
            get => this._Hausnr;
            set
            {
                _Hausnr = value;
                _optionen.Hausnr = value;
                Settings.Default.owHausnummer = Hausnr;
                RaisePropertyChanged(nameof(Hausnr));
            }
        }

        public string PLZ
        {
            get => this._PLZ;
            set
            {
                _PLZ = value;
                _optionen.PLZ = value;
                Settings.Default.owPLZ = PLZ;
                RaisePropertyChanged(nameof(PLZ));
            }
        }

        public string Ort
        {
            get => this._Ort;
            set
            {
                _Ort = value;
                _optionen.Ort = value;
                Settings.Default.owOrt = Ort;
                RaisePropertyChanged(nameof(Ort));
            }
        }

        public string Telefon
        {
            get => this._Telefon;
            set
            {
                _Telefon = value;
                _optionen.Telefon = value;
                Settings.Default.owTelefon = Telefon;
                RaisePropertyChanged(nameof(Telefon));
            }
        }

        public string Url
        {
            get => this._Url;
            set
            {
                _Url = value;
                _optionen.Url = value;
                Settings.Default.owUrl = _Url;
                RaisePropertyChanged(nameof(Url));
            }
        }

        public string Email
        {
            get => this._Emai;
            set
            {
                _Emai = value;
                _optionen.Email = value;
                Settings.Default.owEMail = Email;
                RaisePropertyChanged(nameof(Email));
            }
        }

        public string Fax
        {
            get => this._Fax;
            set
            {
                _Fax = value;
                _optionen.Fax = value;
                Settings.Default.owFax = Fax;
                RaisePropertyChanged(nameof(Fax));
            }
        }

        #region Mahnwesen Optionen
        /// <summary>
        /// The dunning properties below follow the same write-through order: field, options object,
        /// Settings, then notification, with no equality check.
        /// </summary>
        public int mwTageRDatZukunft
        {
            get { return _mwTageRDatZukunft; }
            set
            {
                _mwTageRDatZukunft = value;
                _optionen.mwTageRDatZukunft = value;
                Settings.Default.mwTageRDatZukunft = value;
                RaisePropertyChanged(nameof(mwTageRDatZukunft));
            }
        }
        /// <summary>
        /// This value goes only to the options object and is never written to Settings.
        /// </summary>
        public int AbschLaufzeitJahre
        {
            get { return _abschLaufzeitJahre; }
            set
            {
                _abschLaufzeitJahre = value;
                _optionen.abschLaufzeitJahre = value;
                RaisePropertyChanged(nameof(AbschLaufzeitJahre));
            }
        }

        public string mwadPostausgangsserver
        {
            get { return this._mwadPostausgangsserver; }
            set
            {
                _mwadPostausgangsserver = value;
                _optionen.mwadPostausgangsserver = value;
                Settings.Default.mwadPostausgangsserver = mwadPostausgangsserver;
                RaisePropertyChanged(nameof(mwadPostausgangsserver));
            }
        }

        public bool mwAktivFeature
        {
            get => this._mwAktivFeature;
            set
            {
                _mwAktivFeature = value;
                _optionen.mwAktivFeature = value;
                Settings.Default.mwAktivFeature = mwAktivFeature;
                RaisePropertyChanged(nameof(mwAktivFeature));
            }
        }

        /// <summary>
        /// When empty, the getter assigns a default through the setter, so simply reading the
        /// property writes to Settings and raises a notification. The same pattern is used in
        /// mwEMailtext2 to mwEMailtext4.
        /// </summary>
        public string mwEMailtext1
        {
            get
            {
                // Trace for an empty assignment: the setter stores an empty string, then reads
                // this getter to fill Settings. The getter sees empty text and calls the setter
                // again with the default, which stores the default everywhere and returns it. The
                // outer setter then writes that default to Settings, so all three end up holding
                // the default. Because the nested setter sets the field before reading back, the
                // recursion stops after one level.
                if (string.IsNullOrEmpty(_mwEMailtext1))
                {
                    mwEMailtext1 = "Die Abgabefrist Ihrer geliehenen Lernmittel ist abgelaufen. \nBitte geben Sie nachfolgend aufgeführte Lernmittel zurück:";
                }

                return _mwEMailtext1;
            }
            set
            {
                _mwEMailtext1 = value;
                _optionen.mwEMailtext1 = value;
                Settings.Default.mwEMailtext1 = mwEMailtext1;
                RaisePropertyChanged(nameof(mwEMailtext1));
            }
        }

        public string mwEMailtext2
        {
            get
            {
                if (string.IsNullOrEmpty(_mwEMailtext2))
                {
                    mwEMailtext2 = "\nMit freundlichen Grüßen\nIhre Lernmittelverwaltung";
                }
                return _mwEMailtext2;
            }
            set
            {
                _mwEMailtext2 = value;
                _optionen.mwEMailtext2 = value;
                Settings.Default.mwEMailtext2 = mwEMailtext2;
                RaisePropertyChanged(nameof(mwEMailtext2));
            }
        }

        public string mwEMailtext3
        {
            get
            {
                if (string.IsNullOrEmpty(_mwEMailtext3))
                {
                    mwEMailtext3 = "\nSehr geehrte Frau,";
                }
                return _mwEMailtext3;
            }
            set
            {
                _mwEMailtext3 = value;
                _optionen.mwEMailtext3 = value;
                Settings.Default.mwEMailtext3 = mwEMailtext3;
                RaisePropertyChanged(nameof(mwEMailtext3));
            }
        }

        public string mwEMailtext4
        {
            get
            {
                if (string.IsNullOrEmpty(_mwEMailtext4))
                {
                    mwEMailtext4 = "\nSehr geehrter Herr,";
                }
                return _mwEMailtext4;
            }
            set
            {
                _mwEMailtext4 = value;
                _optionen.mwEMailtext4 = value;
                Settings.Default.mwEMailtext4 = mwEMailtext4;
                RaisePropertyChanged(nameof(mwEMailtext4));
            }
        }

        public string mwMailadresse
        {
            get { return this._mwMailadresse; }
            set
            {
               _mwMailadresse = value;
                _optionen.mwMailadresse = value;
                Settings.Default.mwMailadresse = mwMailadresse;
                RaisePropertyChanged(nameof(mwMailadresse));
            }
        }

        /// <summary>
        /// Stores the plain text in the options object and the encrypted text in Settings, the same
        /// as the logon password.
        /// </summary>
        public string mwPasswort
        {
            get { return this._mwPasswort; }
            set
            {
                this._mwPasswort = value;
                _optionen.mwPasswort = value;
                Settings.Default.mwPasswort = InvEncryption.secEncryptString(_mwPasswort);
                RaisePropertyChanged(nameof(mwPasswort));
               

            }
        }

        /// <summary>
        /// The port stays text; nothing is parsed here, so any string reaches the options object
        /// and Settings as typed.
        /// </summary>
        public string mwPort
        {
            get { return this._mwPort; }
            set
            {
                _mwPort = value;
                _optionen.mwPort = value;
                Settings.Default.mwPort = mwPort;
                RaisePropertyChanged(nameof(mwPort));
            }
        }
        public bool mwPreisLManzeigen
        {
            get
            {
                return this._mwPreisLManzeigen;
            }
            set
            {
                _mwPreisLManzeigen = value;
                _optionen.mwPreisLManzeigen = value;
                Settings.Default.mwPreisLManzeigen = mwPreisLManzeigen;
                RaisePropertyChanged(nameof(mwPreisLManzeigen));
            }
        }

        public bool mwAbschreibungVerwenden
        {
            get
            {
                return this._mwAbschreibungVerwenden;
            }
            set
            {
                _mwAbschreibungVerwenden = value;
                _optionen.mwAbschreibungVerwenden = value;
                Settings.Default.mwAbschreibungVerwenden = mwAbschreibungVerwenden;
                RaisePropertyChanged(nameof(mwAbschreibungVerwenden));
            }
        }

        /// <summary>
        /// Null assigned here is stored as null. The placeholder fallback is applied only when
        /// loading in SetOptionen.
        /// </summary>
        public string mwRechnungsnummerPraefix
        {
            get => this._mwRechnungsnummerPraefix;
            set
            {
                _mwRechnungsnummerPraefix = value;
                _optionen.mwRechnungsnummerPraefix = value;
                Settings.Default.mwRechnungsnummerPraefix = mwRechnungsnummerPraefix;
                RaisePropertyChanged(nameof(mwRechnungsnummerPraefix));
            }
        }

        /// <summary>
        /// Setting 0 here keeps 0; the substitution with 1 happens only when loading in
        /// SetOptionen.
        /// </summary>
        public int mwRechnungsnummerLfdNr
        {
            get => this._mwRechnungsnummerLfdNr;
            set
            {
                this._mwRechnungsnummerLfdNr = value;
                _optionen.mwRechnungsnummerLfdNr = value;
                Settings.Default.mwRechnungsnummerLfdNr = mwRechnungsnummerLfdNr;
                RaisePropertyChanged(nameof(mwRechnungsnummerLfdNr));
            }
        }

        /// <summary>
        /// The options object's field is nullable, as the HasValue check in SetOptionen shows.
        /// After any assignment through this setter it holds a definite true or false.
        /// </summary>
        public bool mwSendEMailBack
        {
            get { return this._mwSendEMailBack; }
            set
            {
                this._mwSendEMailBack = value;
                this._optionen.mwSendEMailBack = value;
                Settings.Default.mwSendEMailBack = value;
                RaisePropertyChanged(nameof(mwSendEMailBack));
            }
        }

        /// <summary>
        /// The dunning fee is kept as text; no number format is checked before it is stored.
        /// </summary>
        public string mwPreisMahnung
        {
            get { return this._mwPreisMahnung; }
            set
            {
                _mwPreisMahnung = value;
                _optionen.mwPreisMahnung = value;
                Settings.Default.mwPreisMahnung = mwPreisMahnung;
                RaisePropertyChanged(nameof(mwPreisMahnung));
            }
        }

        /// <summary>
        /// Any int, including zero or a negative value, is stored as given in the options object
        /// and in Settings.
        /// </summary>
        public int mwTageMahnung
        {
            get { return this._mwTageMahnung; }
            set
            {
                _mwTageMahnung = value;
                _optionen.mwTageMahnung = value;
                Settings.Default.mwTageMahnung = mwTageMahnung;
                RaisePropertyChanged(nameof(mwTageMahnung));
            }
        }

        /// <summary>
        /// Like mwTageMahnung, it accepts any int unchanged; no range is enforced here.
        /// </summary>
        public int mwTageMail
        {
            get { return this._mwTageMail; }
            set
            {
                _mwTageMail = value;
                _optionen.mwTageMail = value;
                Settings.Default.mwTageMail = mwTageMail;
                RaisePropertyChanged(nameof(mwTageMail));
            }
        }
      
        #endregion

        #endregion

       
    }
}
