/*
 * Backs the options view. Each bindable property keeps a private copy of a setting, and its setter
 * pushes the new value into the OptionenObj held in _optionen and, for most properties, into
 * Properties.Settings.Default. Getters read only those private copies, so the view shows what was
 * last assigned through the properties. Commands open or upload the Inventory.log file beside the
 * executing assembly, start a mobile export through a CommandsVM resolved from the Unity
 * container, and copy the mail password out of a PasswordBox. The login-password switch and
 * enableLogin depend on whether the current user in _optionen holds the administrator role.
 */
using CommonMethods;
using WpfInventory.Common.Infrastructure;
using InterfacesService;
using InventoryBibliothek;
using InvClient;
using ServerEntities;
using System;
using System.Linq;
using System.Windows.Input;
using System.IO;
using System.Reflection;
using Unity;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    /// <summary>
    /// View model for the options page. Bound properties follow one of two setter shapes: guarded
    /// ones only act when the value really changes, and unguarded ones store, write through and
    /// notify on every assignment, even of an equal value.
    /// </summary>
    public class OptionenVM : ObservableObject
    {

        /// <summary>
        /// Injected through the constructor and stored here; the code shown never calls it.
        /// </summary>
        private readonly IDialogService _dialogService;

        /// <summary>
        /// Shared options object that most setters and SendFileToBriririo dereference without a
        /// null check. It must point to an object before any of them run, otherwise they throw a
        /// NullReferenceException.
        /// </summary>
        private OptionenObj _optionen;
        /// <summary>
        /// Used as a service locator: MainWindowViewModel, CommandsVM and IConfigurationService are
        /// resolved from it at the moment they are needed, not in the constructor.
        /// </summary>
        private readonly IUnityContainer _container;

        #region Variablen


        /// <summary>
        /// The private copies are what the getters return. The other two stores, _optionen and the
        /// settings, are only written, never read back here.
        /// </summary>
        private bool _optARDeleteSoldExemplar;
        private bool _optARSetMarkierungInventur;
        private bool _optSearchForUpdates;
        private bool _optARZeigeMsgFalscherBesitzer;
        /// <summary>
        /// Holds the login password as typed. Only the copy in the settings passes through
        /// InvEncryption.secEncryptString.
        /// </summary>
        private string _PasswortAnmeldung;
        private bool _optHandyAppActive;
        private bool _optLogOnPasswordAktiv;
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
        /// <summary>
        /// The day, year and reminder counts are plain ints. The setters do no range checks, so
        /// zero and negative values pass through to _optionen and the settings as they are.
        /// </summary>
        private int _mwTageRDatZukunft;
        private int _abschLaufzeitJahre;
        private string _mwadPostausgangsserver
            ;
        private bool _mwAktivFeature;
        private string _mwEMailtext1;
        private string _mwEMailtext2;
        private string _mwEMailtext3;
        private string _mwEMailtext4;
        private string _mwMailadresse;
        /// <summary>
        /// Plain-text mail password taken from the PasswordBox. As with _PasswortAnmeldung, only
        /// the settings copy goes through secEncryptString.
        /// </summary>
        private string _mwPasswort;
        private string _mwPort;
        private bool _mwPreisLManzeigen;
        private bool _mwAbschreibungVerwenden;
        private bool _mwSendEMailBack;
        private string _mwPreisMahnung;
        private int _mwTageMahnung;
        private int _mwTageMail;
        #endregion

        /// <summary>
        /// Only stores the two dependencies. Nothing is loaded into the backing fields here, so the
        /// properties hold default values until something assigns them.
        /// </summary>
        public OptionenVM(IDialogService dialogs, IUnityContainer cont)
        {
            _dialogService = dialogs;
            _container = cont;
        }

        /// <summary>
        /// Intentionally empty override: this view model registers no commands when the base class
        /// asks for them.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
        }
        /// <summary>
        /// Resolves the main window view model from the container on each call and asks it to open
        /// the help for the topic key "optionen".
        /// </summary>
        public void HilfeRequestCalled()
        {
            MainWindowViewModel viewModel = _container.Resolve<MainWindowViewModel>();
            viewModel.HilfeSendToBrowser("optionen");
        }

        /// <summary>
        /// A new command object is built on every read of the property. The parameter is expected
        /// to be the PasswordBox itself, because WPF's PasswordBox.Password is not a dependency
        /// property and so cannot be data-bound.
        /// </summary>
        public ICommand PasswordChangedCommand
        {
            get { return new RelayCommand<object>(ExecChangePassword); }
        }
        private void ExecChangePassword(object obj)
        {
            // A parameter that is not a PasswordBox throws InvalidCastException, and null throws
            // NullReferenceException. Assigning through the mwPasswort property, not the field,
            // makes the write-through and encryption happen.
            this.mwPasswort =( (PasswordBox)obj).Password;
        }

        /// <summary>
        /// Bound mouse-enter hook: it can always execute and does nothing when run.
        /// </summary>
        public ICommand MouseEnterCommand
        {
            get { return new DelegateCommand<object>(ExecMouseEnter, canExecMouseEnter); }
        }

        private bool canExecMouseEnter(object obj)
        {
            return true;
        }

        private void ExecMouseEnter(object obj)
        {
        }

        /// <summary>
        /// Opens the log file in Notepad. The file sits beside the executing assembly, so the path
        /// follows wherever the program is installed.
        /// </summary>
        public ICommand cmdShowProtokolle
        {
            get { return new RelayCommand(ExecShowProtokolle); }
        }
        private void ExecShowProtokolle(object obj)
        {
            try
            {
                // If the assembly is at D:\Prog\WpfInventory.exe, the argument becomes
                // D:\Prog\Inventory.log. Any exception from starting the process, for example
                // Notepad not being found, is logged and not rethrown.
                System.Diagnostics.Process.Start("Notepad.exe", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\Inventory.log");
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }
        /// <summary>
        /// Runs the same upload as SendFileToBriririo with no extra checks.
        /// </summary>
        public ICommand cmdSendProtokolle
        {
            get { return new RelayCommand(ExecSendProtokolle); }
        }
        private void ExecSendProtokolle(object obj)
        {
            SendFileToBriririo();
        }
        /// <summary>
        /// Reads the whole log file into memory and hands the bytes, the options object and a
        /// generated file name to InvWCFSrvCommunication for upload. Every exception ends in a log
        /// entry; nothing reaches the caller.
        /// </summary>
        public void SendFileToBriririo()
        {
            string quelldateiname = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\Inventory.log";
            try
            {
                try
                {
                    // Before the file is read, and only if it exists, a marker block with school
                    // name, place and email is written through log. If the file is missing, the
                    // FileStream below throws FileNotFoundException, which the inner catch
                    // reports.
                    if (File.Exists(quelldateiname))
                    {
                        log.Info("***********************************************************************");
                        log.Info("Schulname:" + _optionen.Schulname ?? "");
                        log.Info("Schulort:" + _optionen.Ort ?? "");
                        log.Info("Schulemail:" + _optionen.Email ?? "");
                        log.Info("***********************************************************************");
                    }
                    // FileShare.ReadWrite lets the file be opened while other handles still have
                    // it open for writing, so the upload does not fail on a log that is in use.
                    using (FileStream stream = new FileStream(quelldateiname, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        // The buffer is sized to the length at open time. Bytes appended after
                        // that are not included in this upload.
                        Byte[] DateiByte = new Byte[stream.Length];
                        // Größe der Datei 
                        Int32 SizeNVelopFile = (Int32)stream.Length;
                        Int32 gelesen = 0;
                        // Read may return fewer bytes than requested, so the loop keeps reading at
                        // offset gelesen. For a 10000-byte file, a first read of 4096 leaves 5904
                        // to read at offset 4096. A return of 0 ends the loop early, and any
                        // unread part of the buffer stays zero.
                        while (SizeNVelopFile > 0)
                        {
                            Int32 count = stream.Read(DateiByte, gelesen, SizeNVelopFile);
                            if (count == 0)
                                break;

                            gelesen += count;
                            SizeNVelopFile -= count;
                        }
                        SizeNVelopFile = DateiByte.Length;

                        // The PIN from the configuration service and the school name identify this
                        // client to the server. TransferIdent "FehlerProtokoll" labels the kind of
                        // transfer.
                        IConfigurationService _myConfigurationService = _container.Resolve<IConfigurationService>();
                        ClientIdentification ci = new ClientIdentification();
                        ci.SchulName = _optionen.Schulname;
                        ci.pincodeeingabe = _myConfigurationService.GetPinCode();
                        ci.TransferIdent = "FehlerProtokoll";
                        InvWCFSrvCommunication wcfServer = new InvWCFSrvCommunication(ci);
                        // The file name joins the cleaned school name, short date, a space, long
                        // time and "Fehlerprot.txt". A time of 14:05:09 becomes 14-05-09, and date
                        // separators such as "." or "/" become "-" or are dropped, depending on
                        // the culture's format.
                        wcfServer.SendFehlerprotokollToElnonix(DateiByte, _optionen, removeSonder(ci.SchulName) + removeSonder(DateTime.Now.ToShortDateString()) + " " + removeSonder(DateTime.Now.ToLongTimeString()) + "Fehlerprot.txt");
                    }
                }
                catch (FileNotFoundException fex)
                {
                    log.Error(fex.Message);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }
        /// <summary>
        /// Replaces ":" and "." with "-" and drops "/", "\" and "%". This keeps the name usable as
        /// a file name. A null argument throws a NullReferenceException, which the outer catch in
        /// SendFileToBriririo logs.
        /// </summary>
        private string removeSonder(string schulName)
        {
            return schulName.Replace(":", "-"
                                    ).Replace(".", "-"
                                    ).Replace("/", ""
                                    ).Replace(@"\", ""
                                    ).Replace("%", "");
        }

        /// <summary>
        /// Delegates to the CommandsVM resolved from the container and calls its EDExportCommand
        /// with a null parameter, so the export runs the same way as when it is started from there.
        /// </summary>
        public ICommand cmdCreateMobilExport
        {
            get { return new RelayCommand(ExecCreateExport); }
        }
        private void ExecCreateExport(object obj)
        {
            CommandsVM commVM = _container.Resolve<CommandsVM>();
            commVM.EDExportCommand(null);
        }



        /// <summary>
        /// Guarded setter: equal assignments do nothing. A changed value goes to the field, raises
        /// the notification, then goes to Settings.Default and _optionen, in that order.
        /// </summary>
        public bool optARDeleteSoldExemplar
        {
            get { return _optARDeleteSoldExemplar; }
            set
            {
                if (_optARDeleteSoldExemplar != value)
                {
                    _optARDeleteSoldExemplar = value;
                    RaisePropertyChanged("optARDeleteSoldExemplar");
                    WpfInventory.Properties.Settings.Default
                        .optARDeleteSoldExemplar = _optARDeleteSoldExemplar;
                    _optionen.optARDeleteSoldExemplar = _optARDeleteSoldExemplar;
                }
            }
        }

        /// <summary>
        /// Guarded like optARDeleteSoldExemplar; the setting key and the OptionenObj member use the
        /// same name as the property.
        /// </summary>
        public bool optARSetMarkierungInventur
        {
            get { return _optARSetMarkierungInventur; }
            set
            {
                if (value != _optARSetMarkierungInventur)
                {
                    _optARSetMarkierungInventur = value;
                    RaisePropertyChanged("optARSetMarkierungInventur");
                    WpfInventory.Properties.Settings.Default
                         .optARSetMarkierungInventur = _optARSetMarkierungInventur;
                    _optionen.optARSetMarkierungInventur = _optARSetMarkierungInventur;
                }
            }
        }
        /// <summary>
        /// Unguarded: every assignment, even of the current value, raises PropertyChanged and
        /// rewrites both the settings and _optionen.
        /// </summary>
        public bool optSearchForUpdates
        {
            get { return _optSearchForUpdates; }
            set
            {
                _optSearchForUpdates = value;
                RaisePropertyChanged("optSearchForUpdates");
                WpfInventory.Properties.Settings.Default.optSearchForUpdates = _optSearchForUpdates;
                _optionen.optSearchForUpdates = _optSearchForUpdates;
            }
        }
        /// <summary>
        /// Guarded setter, so a bound control setting the same value again causes no notification
        /// or write.
        /// </summary>
        public bool optARZeigeMsgFalscherBesitzer
        {
            get { return _optARZeigeMsgFalscherBesitzer; }
            set
            {
                if (value != _optARZeigeMsgFalscherBesitzer)
                {
                    _optARZeigeMsgFalscherBesitzer = value;
                    RaisePropertyChanged("optARZeigeMsgFalscherBesitzer");
                    WpfInventory.Properties.Settings.Default
                        .optARZeigeMsgFalscherBesitzer = _optARZeigeMsgFalscherBesitzer;
                    _optionen.optARZeigeMsgFalscherBesitzer = _optARZeigeMsgFalscherBesitzer;
                }
            }
        }
        /// <summary>
        /// The field and _optionen receive the password as given, while the settings key
        /// optLogOnPasswort gets the secEncryptString result. A null value is passed to
        /// secEncryptString as it is.
        /// </summary>
        public string PasswortAnmeldung
        {
            get { return _PasswortAnmeldung; }
            set
            {
                _PasswortAnmeldung = value;
                _optionen.PasswortAnmeldung = value;
                WpfInventory.Properties.Settings.Default.optLogOnPasswort = InventoryBibliothek.InvEncryption.secEncryptString(_PasswortAnmeldung);
                RaisePropertyChanged("PasswortAnmeldung");
            }
        }
        /// <summary>
        /// Reading optHandyAppActive here returns the field that was just assigned, so the settings
        /// receive the new value.
        /// </summary>
        public bool optHandyAppActive
        {
            get { return _optHandyAppActive; }
            set
            {
                _optionen.optHandyAppActive = value;
                _optHandyAppActive = value;
                WpfInventory.Properties.Settings.Default.optHandyAppActive = optHandyAppActive;
                _optionen.optHandyAppActive = _optHandyAppActive;
                RaisePropertyChanged("optHandyAppActive");
            }
        }

        /// <summary>
        /// The value is applied only if the current user has a role whose roleident equals
        /// Rollen.Administrator. If aktuellerUser is null, the ?. yields null, the comparison is
        /// false and nothing changes.
        /// </summary>
        public bool optLogOnPasswordAktiv
        {
            get { return _optLogOnPasswordAktiv; }
            set
            {
                if (_optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)Common.Constant.Rollen.Administrator).FirstOrDefault() != null)
                {
                    _optionen.optLogOnPasswordAktiv = value;
                    _optLogOnPasswordAktiv = value;
                    WpfInventory.Properties.Settings.Default.optLogOnPasswordAktiv = optLogOnPasswordAktiv;
                    _optionen.optLogOnPasswordAktiv = _optLogOnPasswordAktiv;
                }
                // Raised even when the change was refused, so a bound checkbox re-reads the old
                // value and visibly switches back for a non-administrator.
                RaisePropertyChanged("optLogOnPasswordAktiv");
            }
        }
        /// <summary>
        /// The getter recomputes the administrator check on every read and ignores _enableLogin.
        /// Assigning any value only raises the notification, which makes bindings query the check
        /// again.
        /// </summary>
        public bool enableLogin
        {
            get
                {
                    if (_optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)Common.Constant.Rollen.Administrator).FirstOrDefault() != null)
                        return true;
                    else
                        return false;
                }
            set { _enableLogin = value;
                RaisePropertyChanged("enableLogin");
            }
        }

        /// <summary>
        /// The value is stored under differently named keys: optWriteProtInfo in the settings and
        /// optShowInfoProtokoll in _optionen.
        /// </summary>
        public bool InfoProtChecked
        {
            get { return _InfoProtChecked; }
            set
            {
                if (value != _InfoProtChecked)
                {
                    _InfoProtChecked = value;
                    RaisePropertyChanged("InfoProtChecked");
                    WpfInventory.Properties.Settings.Default.optWriteProtInfo = _InfoProtChecked;
                    _optionen.optShowInfoProtokoll = _InfoProtChecked;
                }
            }
        }
        /// <summary>
        /// Only a path that names an existing directory reaches the settings. Any other path, for
        /// example a typo, clears the field to an empty string and leaves the settings value
        /// unchanged. _optionen is not updated by this property.
        /// </summary>
        public string SpeicherpfadMapping
        {
            get { return _SpeicherpfadMapping; }
            set
            {
                _SpeicherpfadMapping = value;
                if (Directory.Exists(value))
                    WpfInventory.Properties.Settings.Default.optSpeicherpfadMapping = _SpeicherpfadMapping;
                else
                    _SpeicherpfadMapping = string.Empty;
                RaisePropertyChanged("SpeicherpfadMapping");
            }
        }
        /// <summary>
        /// The school address properties down to Fax share one unguarded pattern: store, write to
        /// _optionen and to the settings key prefixed "ow", then notify.
        /// </summary>
        public string Schulname
        {
            get { return _Schulname; }
            set
            {
                _Schulname = value;
                WpfInventory.Properties.Settings.Default.owSchulname = Schulname;
                _optionen.Schulname = Schulname;
                RaisePropertyChanged("Schulname");
            }
        }
        public string Strasse
        {
            get { return _Strasse; }
            set
            {
                _Strasse = value;
                _optionen.Strasse = value;
                WpfInventory.Properties.Settings.Default.owStrasse = Strasse;

                RaisePropertyChanged("Strasse");
            }
        }
        public string Hausnr
        {
            get { return _Hausnr; }
            set
            {
                _Hausnr = value;
                _optionen.Hausnr = value;
                WpfInventory.Properties.Settings.Default.owHausnummer = Hausnr;
                RaisePropertyChanged("Hausnr");
            }
        }
        public string PLZ
        {
            get { return _PLZ; }
            set
            {
                _PLZ = value;
                _optionen.PLZ = value;
                WpfInventory.Properties.Settings.Default.owPLZ = PLZ;
                RaisePropertyChanged("PLZ");
            }
        }
        public string Ort
        {
            get { return _Ort; }
            set
            {
                _Ort = value;
                _optionen.Ort = value;
                WpfInventory.Properties.Settings.Default.owOrt = Ort;
                RaisePropertyChanged("Ort");
            }
        }
        public string Telefon
        {
            get { return _Telefon; }
            set
            {
                _Telefon = value;
                _optionen.Telefon = value;
                WpfInventory.Properties.Settings.Default.owTelefon = Telefon;
                RaisePropertyChanged("Telefon");
            }
        }
        public string Url
        {
            get { return _Url; }
            set
            {
                _Url = value;
                _optionen.Url = value;
                WpfInventory.Properties.Settings.Default.owUrl = _Url;
                RaisePropertyChanged("Url");
            }
        }
        /// <summary>
        /// The backing field is _Emai. The settings key is owEMail and the OptionenObj member is
        /// Email.
        /// </summary>
        public string Email
        {
            get { return _Emai; }
            set
            {
                _Emai = value;
                _optionen.Email = value;
                WpfInventory.Properties.Settings.Default.owEMail = Email;
                RaisePropertyChanged("Email");
            }
        }
        public string Fax
        {
            get { return _Fax; }
            set
            {
                _Fax = value;
                _optionen.Fax = value;
                WpfInventory.Properties.Settings.Default.owFax = Fax;
                RaisePropertyChanged("Fax");
            }
        }


        /// <summary>
        /// Unguarded int setter; it copies the value to _optionen and the settings without any
        /// range check.
        /// </summary>
        public int mwTageRDatZukunft
        {
            get { return _mwTageRDatZukunft; }
            set
            {
                _mwTageRDatZukunft = value;
                _optionen.mwTageRDatZukunft = value;
                WpfInventory.Properties.Settings.Default.mwTageRDatZukunft = value;
                RaisePropertyChanged("mwTageRDatZukunft");
            }
        }
        /// <summary>
        /// Unlike its neighbours, this setter writes only to _optionen, so the value is not kept in
        /// Settings.Default.
        /// </summary>
        public int AbschLaufzeitJahre
        {
            get { return _abschLaufzeitJahre; }
            set
            {
                _abschLaufzeitJahre = value;
                _optionen.abschLaufzeitJahre = value;
                RaisePropertyChanged("AbschLaufzeitJahre");
            }
        }

        public string mwadPostausgangsserver
        {
            get
            {
                return _mwadPostausgangsserver;
            }
            set
            {
                _mwadPostausgangsserver = value;
                _optionen.mwadPostausgangsserver = value;
                WpfInventory.Properties.Settings.Default.mwadPostausgangsserver = mwadPostausgangsserver;

                RaisePropertyChanged("mwadPostausgangsserver");
            }
        }
        public bool mwAktivFeature
        {
            get { return _mwAktivFeature; }
            set
            {
                _mwAktivFeature = value;
                _optionen.mwAktivFeature = value;
                WpfInventory.Properties.Settings.Default.mwAktivFeature = mwAktivFeature;

                RaisePropertyChanged("mwAktivFeature");
            }
        }

        /// <summary>
        /// An empty or null text is replaced with a German default by assigning through the setter.
        /// That assignment also writes the default to _optionen and the settings and raises
        /// PropertyChanged, all from inside a getter.
        /// </summary>
        public string mwEMailtext1
        {
            get
            {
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
                WpfInventory.Properties.Settings.Default.mwEMailtext1 = mwEMailtext1;

                RaisePropertyChanged("mwEMailtext1");
            }
        }
        /// <summary>
        /// Same fallback as mwEMailtext1, with a closing-greeting default. Setting an empty string
        /// makes the next read restore that default.
        /// </summary>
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
                WpfInventory.Properties.Settings.Default.mwEMailtext2 = mwEMailtext2;
                RaisePropertyChanged("mwEMailtext2");
            }
        }
        /// <summary>
        /// Same fallback, with a salutation default used for the female form of address.
        /// </summary>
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
                WpfInventory.Properties.Settings.Default.mwEMailtext3 = mwEMailtext3;
                RaisePropertyChanged("mwEMailtext3");
            }
        }
        /// <summary>
        /// Same fallback, with a salutation default used for the male form of address.
        /// </summary>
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
                WpfInventory.Properties.Settings.Default.mwEMailtext4 = mwEMailtext4;

                RaisePropertyChanged("mwEMailtext4");
            }
        }
        public string mwMailadresse
        {
            get { return _mwMailadresse; }
            set
            {
                _mwMailadresse = value;
                _optionen.mwMailadresse = value;
                WpfInventory.Properties.Settings.Default.mwMailadresse = mwMailadresse;

                RaisePropertyChanged("mwMailadresse");
            }
        }

        /// <summary>
        /// Fed by ExecChangePassword. The settings store the secEncryptString result, while the
        /// field and _optionen keep the plain value.
        /// </summary>
        public string mwPasswort
        {
            get { return _mwPasswort; }
            set
            {
                _mwPasswort = value;
                _optionen.mwPasswort = value;
                WpfInventory.Properties.Settings.Default.mwPasswort = InventoryBibliothek.InvEncryption.secEncryptString(_mwPasswort);

                RaisePropertyChanged("mwPasswort");
            }

        }

        /// <summary>
        /// The port is kept as text. No parsing or range check happens here, so any string is
        /// passed on unchanged.
        /// </summary>
        public string mwPort
        {
            get { return _mwPort; }
            set
            {
                _mwPort = value;
                _optionen.mwPort = value;
                WpfInventory.Properties.Settings.Default.mwPort = mwPort;

                RaisePropertyChanged("mwPort");
            }
        }
        public bool mwPreisLManzeigen
        {
            get { return _mwPreisLManzeigen; }
            set
            {
                _mwPreisLManzeigen = value;
                _optionen.mwPreisLManzeigen = value;
                WpfInventory.Properties.Settings.Default.mwPreisLManzeigen = mwPreisLManzeigen;

                RaisePropertyChanged("mwPreisLManzeigen");
            }
        }
        public bool mwAbschreibungVerwenden
        {
            get { return _mwAbschreibungVerwenden; }
            set
            {
                _mwAbschreibungVerwenden = value;
                _optionen.mwAbschreibungVerwenden = value;
                WpfInventory.Properties.Settings.Default.mwAbschreibungVerwenden = mwAbschreibungVerwenden;
                RaisePropertyChanged("mwAbschreibungVerwenden");
            }
        }
        /// <summary>
        /// Unguarded bool setter; it writes the raw value to _optionen and the settings and then
        /// notifies.
        /// </summary>
        public bool mwSendEMailBack
        {
            get
            {
                return _mwSendEMailBack;
            }
            set
            {
                _mwSendEMailBack = value;
                _optionen.mwSendEMailBack = value;
                WpfInventory.Properties.Settings.Default.mwSendEMailBack = value;
                RaisePropertyChanged("mwSendEMailBack");
            }
        }
        /// <summary>
        /// The reminder price is kept as text and is not parsed or validated before it is stored.
        /// </summary>
        public string mwPreisMahnung
        {
            get { return _mwPreisMahnung; }
            set
            {
                _mwPreisMahnung = value;
                _optionen.mwPreisMahnung = value;
                WpfInventory.Properties.Settings.Default
                    .mwPreisMahnung = mwPreisMahnung;

                RaisePropertyChanged("mwPreisMahnung");
            }
        }
        /// <summary>
        /// Unguarded int setter with no check for zero or negative day counts.
        /// </summary>
        public int mwTageMahnung
        {
            get { return _mwTageMahnung; }
            set
            {
                _mwTageMahnung = value;
                _optionen.mwTageMahnung = value;
                WpfInventory.Properties.Settings.Default
                    .mwTageMahnung = mwTageMahnung;
                RaisePropertyChanged("mwTageMahnung");
            }
        }

        /// <summary>
        /// Same pattern as mwTageMahnung. The value is copied as given to _optionen and the
        /// settings key mwTageMail.
        /// </summary>
        public int mwTageMail
        {
            get { return _mwTageMail; }
            set
            {
                _mwTageMail = value;
                _optionen.mwTageMail = value;
                WpfInventory.Properties.Settings.Default
                    .mwTageMail = mwTageMail;
                RaisePropertyChanged("mwTageMail");
            }
        }
    }
}
