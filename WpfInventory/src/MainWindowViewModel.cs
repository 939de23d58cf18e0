/*
 * Sets up the main window's view model at startup and persists its state later. The constructor
 * either applies a configuration file left on local disc and restarts the process, or initialises
 * the database configuration normally. It then registers the Unity services that match the
 * configured school administration value and resolves the startup database mode, including a
 * mandant login that takes its connection strings from the first returned school. Finally it tests
 * the connection and runs the initialisation steps in a fixed order while the splash progress bar
 * advances. A dispatcher timer saves grid and booking configuration, and the finalizer writes
 * settings and unhooks menu events.
 */
using System;
using System.Collections.ObjectModel;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Threading;
using Business;
using EFDBConnection.GetData;
using InterfacesService;
using InventoryBibliothek;
using Unity;
using Unity.Lifetime;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Common.Services;
using WpfInventory.Views;
using WpfInventory.Views.PopUp;
using Application = System.Windows.Application;
using Schule = InventoryBibliothek.Schule;

namespace WpfInventory
{
    public partial class MainWindowViewModel : ObservableObject
    {
        private IDialogService _dialogService;
        /// <summary>
        /// Container handed in by the caller; every service, view model and view here is registered
        /// into or resolved from it, so the registrations in the constructor must come before any
        /// Resolve that depends on them.
        /// </summary>
        private readonly IUnityContainer _container;
        private MainWindow _myBase;
        private InventoryFunktionen _AktuellerView;
        #region Constants

        /// <summary>
        /// Active configuration: either the object read from the local settings file or a fresh
        /// instance filled by InitConfigurationDataBaseConnection, later registered as a container
        /// instance and given the login connection strings.
        /// </summary>
        public ConfigurationDatabase _configurationDatabase;

        bool debugModus = false;
        bool demoModus = false;

        /// <summary>
        /// Version der Inverntoryanwendung
        /// </summary>
        private const string InventoryVersion = "2026";
        /// <summary>
        /// Produktbezeichnung
        /// </summary>
        private const string InventoryName = "Inventory " + InventoryVersion + " ";

        /// <summary>
        /// Betriebsmodus (Normalbetrieb/Mandant) Normalbetrieb
        /// </summary>
        private const string constMandantFlag = "mandant";

        #endregion Constants

        #region Properities

        private bool _appConnectedToDB;
        /// <summary>
        /// True only when the configuration came from the local settings file; checked at the end
        /// of the constructor to delete those files.
        /// </summary>
        private bool _merkerLoadConfigFromFile;

        /// <summary>
        /// Started in the constructor with a ten-minute interval; its tick handler saves the
        /// booking and grid configuration.
        /// </summary>
        private DispatcherTimer saveTimer;

        /// <summary>
        /// Filled from the LogInManager only in mandant startup mode; otherwise it keeps its
        /// default value.
        /// </summary>
        public UsersMandanten aktuellerUser { get { return _aktuellerUser; } set { _aktuellerUser = value; } }
        private UsersMandanten _aktuellerUser;

        private Optionen _dlgOptionen;
        private bool isInitDrucklistenManager;
        private bool DrucklistenManageisClosed;
        private DateTime _VonBestandVerkaufteExemplare;
        private DateTime _BisBestandVerkaufteExemplare;

        private string _WindowTitle;

        private GridLength _heightFrameMessages;
        private Schule _aktuelleSchule;

        private Schuljahr _aktuellesSchuljahr;
        private bool _FilterActive;
        private ObservableCollection<Schule> _listSchulen;

        private ObservableCollection<Schuljahr> _listSchuljahr;

        private string _SourceFrameMenu;
        private string _SourceFrameNavigator;
        private string _SourceFrameFunktionen;
        private string _SourceFrameCommands;

        private string _sourceFrame1;
        private string _sourceFrame2;
        private string _SourceFrameX;
        private System.Windows.Visibility _SchuljahrVisible = System.Windows.Visibility.Hidden;
        private System.Windows.Visibility _SchuleVisible = System.Windows.Visibility.Hidden;
        private string _merkerScannerText = string.Empty;
        private DateTime _timestampScanner = DateTime.Now;
        private readonly object _lockObj = new object();
        private string _SourceOptionalFrame;
        private bool filteravailable = true;
        private string _btnFilterContent = "Filter";

        // Zähler für Instanzvariable _counterProgressBar im Organsier/Filtermodus
        private int _counterProgressBar;


        // Zähler der Statusbar-Steps
        private int MerkerStatusbar;

        /// <summary>
        /// TreeViewItems vollständig gefüllt
        /// </summary>
        private bool allTVitemsLoaded;

        #endregion Properities

        /// <summary>
        /// Every step sits inside one try whose catch only logs, so a failure at any point ends
        /// initialisation early and leaves the object partly set up instead of throwing to the
        /// container.
        /// </summary>
        public MainWindowViewModel(IUnityContainer u_container)
        {
            try
            {
                loger.Info("Application started:" + DateTime.Now.ToString());

                _container = u_container;

#region Splashscreen-Progress

                // First splash step; each later CountSplashProgressBar call passes the next
                // SplashVorgaenge value and an optional status text.
                CountSplashProgressBar((int)Funktionen.SplashVorgaenge.InitSplashViewAfterMaintenanceMode, "");
#endregion

                // The timer is created before the configuration is loaded, so it is already
                // running on both the file branch and the normal branch.
                saveTimer = new DispatcherTimer();
                saveTimer.Tick += new EventHandler(saveTimer_Tick);
                saveTimer.Interval = TimeSpan.FromMilliseconds(600000);  // 10 Minuten
                saveTimer.Start();

                // Konfiguration laden
                ConfigurationDatabase SettingsFromFile = helpers.SettingsFromLocalDiscRead();

                // A non-null result means a settings file is present on disc; this branch applies
                // it, restarts and returns without registering any services.
                if (SettingsFromFile != null )
                {
                    _merkerLoadConfigFromFile = true;
                    _configurationDatabase = SettingsFromFile;

                    // The static Schulverwaltung value set here is what the registration switch
                    // below reads.
                    ConfigurationDatabase.Schulverwaltung = SettingsFromFile.SV;
                    Properties.Settings.Default.startupDB = SettingsFromFile.startupDB;
                    SaveConfig(SettingsFromFile);

                    UpdateInventory updini = new UpdateInventory();
                    updini.ReloadAfterInventoryUpdate(_configurationDatabase);
                    // The local settings files are deleted before a restart is requested and the
                    // running application is shut down.
                    helpers.SettingsFromLocalDiscDeleteFiles();
                    System.Windows.Forms.Application.Restart();
                    log.Info("Close Inventory after update");

                    System.Windows.Application.Current.Shutdown();
                    _container.Resolve<MainWindow>().Close();
                    return;
                }
                else
                {
                    _merkerLoadConfigFromFile = false;
                    // Normal start: a new configuration object is filled by
                    // InitConfigurationDataBaseConnection.
                    _configurationDatabase = new ConfigurationDatabase();

                    InitConfigurationDataBaseConnection();
                }

                // Registered as an instance, so every later Resolve<ConfigurationDatabase> returns
                // this same object.
                _container.RegisterInstance(_configurationDatabase);

#region RegisterType

                CountSplashProgressBar((int)Funktionen.SplashVorgaenge.RegisterConatiners, "Register Containers");

                // ToUpper makes the match case-insensitive, e.g. "asvdual" selects the ASVDUAL
                // case. SAXSVS, ASV, ASVDUAL, SVP and SCHILDSQL register the EF service variants;
                // STANDALONE, SPLAN and SCHILD register the plain ones.
                switch (ConfigurationDatabase.Schulverwaltung.ToUpper())
                {
                    case "SAXSVS":
                        // ContainerControlledLifetimeManager keeps one instance per container, so
                        // the object configured by the Resolve call below is the one every later
                        // caller receives.
                        _container.RegisterType<IConfigurationService, ConfigurationServiceEF>(new ContainerControlledLifetimeManager());

                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogServiceEF>(new ContainerControlledLifetimeManager());

                        // Resolving here builds the configuration service singleton and gives it
                        // the configuration and the container before anything else uses it.
                        _container.Resolve<IConfigurationService>().SetConfigurationDatabase(_configurationDatabase, _container);

                        break;

                    case "ASV":
                        _container.RegisterType<IConfigurationService, ConfigurationServiceEF>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogServiceEF>(new ContainerControlledLifetimeManager());
                        _container.Resolve<IConfigurationService>().SetConfigurationDatabase(_configurationDatabase, _container);

                        break;

                    case "ASVDUAL":

                        _container.RegisterType<IConfigurationService, ConfigurationServiceEF>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogServiceEF>(new ContainerControlledLifetimeManager());
                        _container.Resolve<IConfigurationService>().SetConfigurationDatabase(_configurationDatabase, _container);

                        break;

                    case "SVP":
                        _container.RegisterType<IConfigurationService, ConfigurationServiceEF>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogServiceEF>(new ContainerControlledLifetimeManager());
                        _container.Resolve<IConfigurationService>().SetConfigurationDatabase(_configurationDatabase, _container);

                        break;

                    // STANDALONE and SPLAN only register the three services and do not call
                    // SetConfigurationDatabase at this point.
                    case "STANDALONE":
                        _container.RegisterType<IConfigurationService, ConfigurationService>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogService>(new ContainerControlledLifetimeManager());
                        break;

                    case "SPLAN":
                        _container.RegisterType<IConfigurationService, ConfigurationService>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogService>(new ContainerControlledLifetimeManager());
                        break;

                    case "SCHILD":
                        _container.RegisterType<IConfigurationService, ConfigurationService>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogService>(new ContainerControlledLifetimeManager());

                        // SCHILD casts to the concrete ConfigurationService and also registers it
                        // as an instance, so both the interface and the concrete type resolve to
                        // the same singleton.
                        var configService = (ConfigurationService)_container.Resolve<IConfigurationService>();
                        _container.RegisterInstance(configService);

                        configService.SetConfigurationDatabase(_configurationDatabase, _container);

                        break;

                    case "SCHILDSQL":
                        _container.RegisterType<IConfigurationService, ConfigurationServiceEF>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IInfoMsgRepository, InfoMsgRepository>(new ContainerControlledLifetimeManager());
                        _container.RegisterType<IDialogService, ModalDialogServiceEF>(new ContainerControlledLifetimeManager());
                        _container.Resolve<IConfigurationService>().SetConfigurationDatabase(_configurationDatabase, _container);
                        break;

                    // Any other value logs an error, shows a warning, closes the application and
                    // returns before the remaining steps.
                    default:
                            log.Error("Configuration ungültig!\n #ljksdf987354u");
                            _dialogService.ShowMessage("Die Konfigurationsdatei enthält Fehler.\n Das Programm wird beendet...", "Schulverwaltung unbekannt", DialogButton.OK, DialogImage.Warning);
                            eveCloseInventory(null, null);
                            return;
                }

                #endregion

                #region SV specific

                CountSplashProgressBar((int)Funktionen.SplashVorgaenge.RegisterSVspecific, "Register SV specific");

                switchSchulverPRG();

                #endregion

                if (_configurationDatabase == null) { loger.Info("_configurationDatabase is null"); }
                // An empty startupDB falls back to "inventory", the mode that needs no extra login
                // step.
                if (string.IsNullOrEmpty(_configurationDatabase.startupDB))
                {
                    _configurationDatabase.startupDB = "inventory";
                }

                switch (_configurationDatabase.startupDB)
                {
                    case "inventory":
                        {
                            break;
                        }
                    case constMandantFlag:
                        {
                            // Mandant mode: builds a connection string to the inventorystart
                            // database from the pg* settings, e.g. port 5432, server "localhost"
                            // and user "u" give
                            // "Port=5432;Database=inventorystart;Server=localhost;User
                            // Id=u;Password=" followed by the stored password.
                            _configurationDatabase.ConnectionStrInventoryStartUpDBLogin = "Port=" + _configurationDatabase.pgPortInv + ";Database=inventorystart;Server=" + _configurationDatabase.pgServerInv +
                                                                                          ";User Id=" + _configurationDatabase.pgUserInv + ";Password=" + _configurationDatabase.pgPasswortInv;

                            var l = new LogInManager(_container);
                            loger.Info("LogInManager mandant");
                            // StartLogIn returns the schools for the logged-in mandant, or null
                            // when the login did not produce a list.
                            var SchulenMandanten = l.StartLogIn(_configurationDatabase);
                            if (SchulenMandanten == null)
                            {
                                // A null list with connectionError set starts the application
                                // without a database connection and leaves the switch; a null list
                                // without a connection error requests shutdown.
                                if (l.connectionError)
                                {
                                    InitAppWithoutDBConnection();
                                    break;
                                }
                                else
                                {
                                    Application.Current.Shutdown();
                                }
                            }

                            listSchulen = new ObservableCollection<Schule>(SchulenMandanten);

                            // With at least one school, its login connection strings are used for
                            // both databases; with none, the base strings ConnectionStrASV and
                            // ConnectionStrInventory are copied and a warning is shown.
                            if (listSchulen.Count > 0)
                            {
                                _configurationDatabase.ConnectionStrASVDBLogin = listSchulen[0].ConnectionStrASVDBLogin;
                                _configurationDatabase.ConnectionStrInventoryDBLogin = listSchulen[0].ConnectionStrInventoryDBLogin;
                            }
                            else
                            {
                                _configurationDatabase.ConnectionStrASVDBLogin = _configurationDatabase.ConnectionStrASV;
                                _configurationDatabase.ConnectionStrInventoryDBLogin = _configurationDatabase.ConnectionStrInventory;
                                _dialogService.ShowMessage("Keine Schulkonfiguration Mandant gefunden.", "Standardzugang wird verwendet.", DialogButton.OK, DialogImage.Warning);
                            }

                            // The user chosen during login becomes the current user.
                            aktuellerUser = l.aktuellerUser;

                            break;
                        }
                    // A startupDB other than "inventory" or the mandant flag shows an error
                    // message and triggers closing.
                    default:
                        _dialogService.ShowMessage("Die Konfigurationsdatei ist unvollständig.\nDas Programm wird beendet...", "StartupDB Fehler", DialogButton.OK, DialogImage.Warning);
                        eveCloseInventory(null, null);
                        break;
                }

                CountSplashProgressBar((int)Funktionen.SplashVorgaenge.TryConnectDB, "Teste Verbindung");

                // Only a successful connection test runs the initialisation chain. SQL scripts run
                // before the update check and the environment setup, and depreciation is
                // initialised from the "optio" options before the licence and schools are loaded.
                if (InitConnection())
                {
                    CountSplashProgressBar((int)Funktionen.SplashVorgaenge.ConnectionEstablished, "Verbindung hergestellt");

                    ILernmittelService lernService = _container.Resolve<ILernmittelService>();
                    lernService.ExecuteSQLSkripts();

                    log.Info("Conection established");


                    IUpdateService _updateInventory = _container.Resolve<IUpdateService>();
                    _updateInventory.CheckUpdates();

                    CountSplashProgressBar((int)Funktionen.SplashVorgaenge.DBInitEnvironment, "");

                    InitEnvironment();

                    OptionenObj _opts = _container.Resolve<InventoryBibliothek.OptionenObj>("optio");
                    // The depreciation calculation takes the runtime in years and the flag for
                    // using the mean-value method from the named options object.
                    InventoryBibliothek.ExemplarAbschreibung.Initialize(_opts.abschLaufzeitJahre, true, _opts.mwAbschreibungVerwenden);
                    InitLizenz();

                    InitSchulen();

                    CountSplashProgressBar((int)Funktionen.SplashVorgaenge.InitDruckenViewModel, "");

                    InitDrucklistenDB();

                    CountSplashProgressBar((int)Funktionen.SplashVorgaenge.InitUserRechte, "");

                    SetMainWindowHeaderText();

                    CountSplashProgressBar((int)Funktionen.SplashVorgaenge.ReloadISBNData, "");

                    ReloadISBNData();
                }
                else
                {
                    // Without a connection only the SV-specific setup is repeated, and the
                    // database-dependent steps are skipped.
                    switchSchulverPRG();
                }

                // When the splash view has WriteLogFile set, all five connection strings are
                // logged at error level with their passwords masked before the splash closes.
                SplashView2 sp = _container.Resolve<SplashView2>();

                if (sp.WriteLogFile)
                {
                    log.Error(MaskPassword(_configurationDatabase.ConnectionStrInventoryStartUpDBLogin));
                    log.Error(MaskPassword(_configurationDatabase.ConnectionStrASVDBLogin));
                    log.Error(MaskPassword(_configurationDatabase.ConnectionStrInventoryDBLogin));
                    log.Error(MaskPassword(_configurationDatabase.ConnectionStrASV));
                    log.Error(MaskPassword(_configurationDatabase.ConnectionStrInventory));
                }

                sp.Close();

                preventNavDoubleInit += 1;

                // Own try block, so an error in the progress bar, the booking view model or the
                // log handling is only logged, and the settings-file cleanup below still runs.
                try
                {
                    var vm1 = _container.Resolve<Commands>();
                    // The Commands progress bar is given a start value of 1 and advanced by one
                    // step.
                    vm1.ProgressBarSetStartValues(1);
                    vm1.ProgressBarMakeOneStep(1);
                    // The result is discarded; the call only makes the container build or fetch
                    // the "VorgBvm" view model at this point.
                    _ = _container.Resolve<VorgangBuchenVM>("VorgBvm");

                    ILogService _logService;
                    _logService = _container.Resolve<ILogService>();

                    // When CheckLogFileSize reports true, the user is asked to send the usage
                    // statistics: OK sends the log file using the "optio" options and the
                    // configuration service, and Cancel deletes the log file.
                    if (_logService.CheckLogFileSize())
                    {
                        if (_dialogService.ShowMessage("Statistik zum Umgang mit Inventory an Elnonix senden?", "Nutzer-Statistik senden?",
                            DialogButton.OKCancel, DialogImage.Info) == DialogResponse.OK)
                        {
                            OptionenObj _opt = _container.Resolve<InventoryBibliothek.OptionenObj>("optio");
                            IConfigurationService _cService = _container.Resolve<IConfigurationService>();
                            _logService.SendFileToElnonix(_opt, _cService);
                        }
                        else
                        {
                            _logService.DeleteLogFile();
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

                // Removes the local settings files when the configuration was loaded from them.
                if (_merkerLoadConfigFromFile) { helpers.SettingsFromLocalDiscDeleteFiles(); }
            }
            catch (Exception ex)
            {
                // Outer catch for the whole constructor; the exception is logged with a prefix and
                // not rethrown.
                log.Error("MainWindowViewModel:", ex);
            }
        }

        /// <summary>
        /// Runs the silent ISBN search only when optISBNReload is set and the stored date plus 30
        /// days lies before today, i.e. from day D+31 onward for a stored day D. The flag is
        /// cleared, the date reset and the settings saved before the search, so a failed search is
        /// not repeated at the next start; exceptions are swallowed.
        /// </summary>
        private void ReloadISBNData()
        {

            if (Properties.Settings.Default.optISBNReload)
            {
                DateTime Datum = Properties.Settings.Default.optISBNReloadDat;
                Datum = Datum.AddDays(30);
                if (Datum.Date < DateTime.Now.Date)
                {
                    try
                    {
                        Properties.Settings.Default.optISBNReload = false;
                        Properties.Settings.Default.optISBNReloadDat = DateTime.Now;
                        Properties.Settings.Default.Save();

                        IsbnSuchlaufSilent();
                    }
                    catch (Exception ex)
                    {
                    }

                }
            }
        }

        /// <summary>
        /// Finalizer: deletes the log file or logs the shutdown, writes the options and the ids of
        /// the current school and school year to user settings for reselection, saves them, and
        /// then unsubscribes the event handlers. Any exception is logged.
        /// </summary>
        ~MainWindowViewModel()
        {
            try
            {
                ILogService _logService;
                _logService = _container.Resolve<ILogService>();
                if (_logService.LogToDelete)
                {
                    _logService.DeleteLogFile();
                }
                else
                {
                    log.Info("Shut down Inventory");
                }


                WriteOptionenToProperties();

                // Only non-null selections overwrite the stored ids; otherwise the previous
                // ReSelect values remain.
                if (_aktuelleSchule != null)
                {
                    Properties.Settings.Default.ReSelectSchule = _aktuelleSchule.Id;
                }

                if (_aktuellesSchuljahr != null)
                {
                    Properties.Settings.Default.ReSelectSchuljahr = _aktuellesSchuljahr.Id;
                }

                // Saved after both ids are set, so they are written in one call.
                Properties.Settings.Default.Save();

                ReleaseEventHandlers();

                // Release Eventhandler
                // des InventoryMenu 
                var vm = _container.Resolve<InventoryMenuVM>();
                // Removal with a new delegate works because delegates with the same target and
                // method compare equal, so each line detaches the handler subscribed for that
                // event.
                vm.eveLizenzValidierung -= new EventHandler<ConfigurationDatabase>(LizenzValidierung);
                vm.eveShowOptionen -= new EventHandler(ShowViewOptionen);
                vm.eveShowDBConfig -= new EventHandler(ShowViewDBConfig);

                vm.eveRestoreFullDB -= new EventHandler(RestoreFullDB);
                vm.eveRestoreFullDBfromDB -= new EventHandler(RestoreFullDBfromDB);

                vm.eveSaveFullDB -= new EventHandler(vm3_eveSaveFullDB);

                vm.eveIsbnSuchlauf -= new EventHandler(vm3_eveIsbnSuchlauf);

                vm.eveStartHilfe -= new EventHandler(eventStarteveHilfe);

                vm.eveShowInventur -= new EventHandler(eventShowInventur);

                vm.eveShowBestandUpdate -= new EventHandler(eveShowBestandUpdate);

                vm.eveCloseInventory -= new EventHandler(eveCloseInventory);

                vm.eveMobilPhoneExport -= new EventHandler(eveMobilPhoneExport);

                vm.eveMobilPhoneImport -= new EventHandler(eveMobilPhoneImport);

                vm.eveSVPLernmittelImportieren -= new EventHandler(eveSVPLernmittelImportieren);

                //Weitere Eventhandler
                // Druckliste
                var vm4 = _container.Resolve<DrucklistenVM>();
                // Detaches the print and design handlers of the print-list view model in the same
                // way.
                vm4.evePrintDruckliste -= new EventHandler(PrintDruckliste);
                vm4.eveDesignDruckliste -= new EventHandler(DesignDruckliste);

                ///DrucklistenDb
                var vm6 = _container.Resolve<DrucklistenDbVM>();
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

    
        /// <summary>
        /// Stops the timer, then saves the "VorgB" booking configuration followed by the Bestand
        /// view model's configuration for the Bestand and Exemplar grids; any exception is logged.
        /// </summary>
        private void saveTimer_Tick(object sender, EventArgs e)
        {
            try
            {
                saveTimer.Stop();

                _container.Resolve<VorgangBuchen>("VorgB").SaveConfiginDB();

                //VM für den Grid DataGridBestand speichern
                var VMBestand = _container.Resolve<Bestand>();

                VMBestand.SaveConfiginDBGridBestand();
                VMBestand.SaveConfiginDBGridExemplar();
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Case-insensitively replaces the value of each password or pwd key up to the next
        /// semicolon and keeps the key's own spelling, e.g. "Server=x;pwd = abc;Port=5432" becomes
        /// "Server=x;pwd=***;Port=5432". Null or empty input is returned unchanged.
        /// </summary>
        private static string MaskPassword(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                return connectionString;
            }
            return Regex.Replace(connectionString, @"(?i)(password|pwd)\s*=\s*[^;]*", "$1=***");
        }
    }
}
