/*
 * Chooses the service implementations for the configured school administration program, then tests
 * the database connection and builds the running program in a fixed order. switchSchulverPRG fills
 * the Unity container with singleton registrations: either the shared EF set or the shared ADO
 * set, plus the data, person and picture services of the chosen program. InitConnection then
 * resolves services, options and the log-in, and builds the menu, the views and the wiring between
 * view models and this class. Two flags keep the menu and the views from being built or wired
 * twice when these start methods run again. ReleaseEventHandlers removes the wiring
 * InitEventHandlers adds, and the enum at the end holds the splash screen positions of the start
 * steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EFDBConnection.GetData;
using InterfacesService;
using InventoryBibliothek;
using Unity;
using Unity.Injection;
using Unity.Lifetime;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Common.Services;
using WpfInventory.Views;
using WpfInventory.Views.Navig;

namespace WpfInventory
{
    /// <summary>
    /// Start of the program: the service registrations per school administration program, the
    /// connection and the set-up of services, options, log-in, views and their events.
    /// </summary>
    public partial class MainWindowViewModel : ObservableObject
    {
        /// <summary>
        /// Set at the end of InitMenu. Both InitConnection and InitAppWithoutDBConnection call
        /// InitMenu, and without this flag the frame would navigate again and every menu event
        /// would get its handler a second time, so it would run twice per click.
        /// </summary>
        private bool _menuInitialised;
        /// <summary>
        /// Set once InitViews and InitEventHandlers have both run. InitConnection skips them while
        /// it is true, and ReleaseEventHandlers does nothing while it is false, so it never
        /// resolves view models that were never wired.
        /// </summary>
        private bool _viewsInitialised;

        #region Register SV specific

        /// <summary>
        /// Registers every service the program resolves, for the school administration program in
        /// ConfigurationDatabase.Schulverwaltung: the EF services (EFDBConnection) for the database hosts, the
        /// ADO services (WpfInventoryCommonServices, over the VB library and a BaseDBData) for the Access hosts.
        /// </summary>
        private void switchSchulverPRG()
        {
            // ToUpper makes the match ignore case: "asv", "Asv" and "ASV" all take the ASV branch.
            switch (ConfigurationDatabase.Schulverwaltung.ToUpper())
            {
                case "SAXSVS":
                    // Each EF branch first registers the shared EF set, then its own person, data
                    // and picture services, which RegisterServicesEF leaves out.
                    RegisterServicesEF();
                    // ContainerControlledLifetimeManager keeps one instance per container. The
                    // InjectionConstructor makes Unity build PersonServiceSax through its
                    // constructor that takes a ConfigurationDatabase.
                    _container.RegisterType<IPersonenService, PersonServiceSax>(new ContainerControlledLifetimeManager(), new InjectionConstructor(typeof(ConfigurationDatabase)));
                    _container.RegisterType<IDataService, DataServiceSax>(new ContainerControlledLifetimeManager());
                    _container.RegisterType<IPictureProvider, PictureProviderEF>(new ContainerControlledLifetimeManager());
                    break;
                case "ASV":
                // ASVDUAL falls through to ASV and gets exactly the same registrations.
                case "ASVDUAL":
                    RegisterServicesEF();
                    _container.RegisterType<IPersonenService, PersonServiceEF>(new ContainerControlledLifetimeManager(), new InjectionConstructor(typeof(ConfigurationDatabase)));
                    _container.RegisterType<IDataService, DataServiceEF>(new ContainerControlledLifetimeManager());
                    _container.RegisterType<IPictureProvider, PictureProviderEF>(new ContainerControlledLifetimeManager());
                    break;
                case "SVP":
                    RegisterServicesEF();
                    _container.RegisterType<IPersonenService, PersonServiceSVP>(new ContainerControlledLifetimeManager(), new InjectionConstructor(typeof(ConfigurationDatabase)));
                    _container.RegisterType<IDataService, DataServiceSVP>(new ContainerControlledLifetimeManager());
                    _container.RegisterType<IPictureProvider, PictureProviderEF>(new ContainerControlledLifetimeManager());
                    break;
                case "SCHILDSQL":
                    RegisterServicesEF();
                    _container.RegisterType<IPersonenService, PersonServiceSchild>(new ContainerControlledLifetimeManager(), new InjectionConstructor(typeof(ConfigurationDatabase)));
                    _container.RegisterType<IDataService, DataServiceSchild>(new ContainerControlledLifetimeManager());
                    // SCHILDSQL is the only EF branch with a picture provider other than
                    // PictureProviderEF.
                    _container.RegisterType<IPictureProvider, PictureProviderSchild>(new ContainerControlledLifetimeManager());
                    break;
                case "STANDALONE":
                // STANDALONE and SPLAN share one branch. The ADO set already registers
                // IPersonenService and IPictureProvider, so only the data service is added here.
                case "SPLAN":
                    RegisterServicesADO();
                    _container.RegisterType<IDataService, DataService>(new ContainerControlledLifetimeManager());
                    break;
                case "SCHILD":
                    RegisterServicesADO();
                    // SCHILD uses the ADO set like STANDALONE, with DataServiceSchildMix as the
                    // only difference.
                    _container.RegisterType<IDataService, DataServiceSchildMix>(new ContainerControlledLifetimeManager());
                    break;
                default:
                    // An unknown value is only logged. The early return also skips the shared
                    // registrations below, so nothing in this method is registered for it.
                    log.Error("switchSchulverPRG: Schulverwaltung unbekannt " + ConfigurationDatabase.Schulverwaltung);
                    return;
            }

            // Services with one implementation for every program.
            _container.RegisterType<ISoundService, SoundServiceEF>(new ContainerControlledLifetimeManager());
            // These registrations run after every known branch and are the same for EF and ADO
            // programs.
            _container.RegisterType<ISuchenService, SuchenServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<ILogService, LogServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IUpdateService, UpdateServiceEF>(new ContainerControlledLifetimeManager());
            // The empty InjectionConstructor selects the parameterless constructor. The qualified
            // name picks the type from EFDBConnection.GetData.
            _container.RegisterType<IInventoryServerLookup, EFDBConnection.GetData.InventoryServerLookup>(new ContainerControlledLifetimeManager(), new InjectionConstructor());
        }

        /// <summary>
        /// Registers the 16 services that every EF program shares, each as a container singleton.
        /// IPersonenService, IDataService and IPictureProvider are left to the calling branch.
        /// </summary>
        private void RegisterServicesEF()
        {
            _container.RegisterType<ILernmittelService, LernmittelServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<ILendingService, LendingServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPrintService, PrintServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IImportService, ImportServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPaketeService, PaketeServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IGruppenService, GruppenServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IOrteService, OrteServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IMahnService, MahnServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<ILogbuchService, LoggingServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IExcelService, ExcelServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IDokumentenService, DokumentenServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPraktikantenService, PraktikantenServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IOptionenService, OptionenServiceEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IInitNavigator, InitNavigatorEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IInterpretScannerValue, InterpretScannerValueEF>(new ContainerControlledLifetimeManager());
            _container.RegisterType<ILogOnService, LogOnServiceEF>(new ContainerControlledLifetimeManager());
        }

        /// <summary>
        /// The ADO services share one BaseDBData: its Plausibilitaet works through the data adapter
        /// GetAdapter chooses for the program. Options come later (SetOptionenToServiceObjects); until
        /// then only the storage path from the settings is known.
        /// </summary>
        private void RegisterServicesADO()
        {
            // At this point the options object holds only the storage path mapping from the user
            // settings.
            var optionen = new OptionenObj() { optSpeicherpfadMapping = Properties.Settings.Default.optSpeicherpfadMapping };
            // The BaseDBData receives the database configuration and these partial options.
            var baseDB = new BaseDBData(_configurationDatabase, optionen);
            // GetAdapter is called on the same instance, so the plausibility checks run through
            // the adapter this BaseDBData picks for the program. Its progress is reported through
            // the two progress bar callbacks.
            baseDB.SetPlausi(optionen, _configurationDatabase, baseDB.GetAdapter(), SetProgressBarValue, SetProgressBarMaxValue);
            // From now on every Resolve<BaseDBData> returns this one object.
            _container.RegisterInstance<BaseDBData>(baseDB);
            // SCHILD resolved its ConfigurationService before this registration, with a BaseDBData of
            // its own; it works on the shared one from here on.
            if (_container.Resolve<IConfigurationService>() is ConfigurationService configService)
            {
                // The pattern match fails for any other IConfigurationService implementation, and
                // then nothing is changed.
                configService.b = baseDB;
            }

            // Registers the ADO set of 18 singletons. Unlike the EF set, it also covers
            // IPersonenService and IPictureProvider.
            _container.RegisterType<ILernmittelService, LernmittelService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<ILendingService, LendingService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPrintService, PrintService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IImportService, ImportService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPaketeService, PaketeService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IGruppenService, GruppenService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IOrteService, OrteService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IMahnService, MahnService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<ILogbuchService, LogbuchService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IExcelService, ExcelService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IDokumentenService, DokumentenService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPraktikantenService, PraktikantenService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IOptionenService, OptionenService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPersonenService, PersonService>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IPictureProvider, PictureProvider>(new ContainerControlledLifetimeManager());
            // The qualified name picks the InitNavigator from WpfInventory.Common.Services.
            _container.RegisterType<IInitNavigator, WpfInventory.Common.Services.InitNavigator>(new ContainerControlledLifetimeManager());
            _container.RegisterType<IInterpretScannerValue, InterpretScannerValue>(new ContainerControlledLifetimeManager());
            _container.RegisterType<ILogOnService, LogOnService>(new ContainerControlledLifetimeManager());
        }

        #endregion

        #region Connection and start

        /// <summary>
        /// Tests the connections and, when they answer, sets up services, options, the user, the
        /// views and their events. Without a connection the database configuration is offered; the
        /// result is then that of its new connection. Returns false when the log-in is cancelled or
        /// no connection is made; the program then runs without the database.
        /// </summary>
        private bool InitConnection()
        {
            // The update download of the connection check closes the main window.
            _myBase = _container.Resolve<MainWindow>();
            // An empty or null result means every connection answered. Any other text describes
            // the failure, and the text "Download update" marks the update case.
            string connection = CheckDBConnection();
            _appConnectedToDB = string.IsNullOrEmpty(connection);
            if (!_appConnectedToDB)
            {
                // Tracing the return below: for "Download update" the && stops and the method
                // returns false without offering the configuration. For any other message it
                // returns the result of InitAppWithoutDBConnection.
                log.Warn("Keine Verbindung zur Datenbank: " + connection);
                // After an update download the main window is closed and the program ends.
                return connection != "Download update" && InitAppWithoutDBConnection();
            }

            // The order matters. Services come first, then container instances, then the loaded
            // options, which are then handed to the services. InitLogIn resolves the named
            // OptionenObj "optio" and IDataService, so it runs only after these steps.
            InitServices();
            ContainerRegisterInstances();
            InitOptionen();
            SetOptionenToServiceObjects();
            InitServiceStatusBar();

            if (!InitLogIn())
            {
                // A cancelled log-in closes the program through the same handler the menu's close
                // entry uses, here with a null sender and null arguments.
                eveCloseInventory(null, null);
                return false;
            }

            // The menu comes before the views, and InitMenu returns at once when it is already
            // built.
            InitMenu();
            if (!_viewsInitialised)
            {
                InitViews();
                InitEventHandlers();
                _viewsInitialised = true;
                // The first view is shown only on the first set-up. A later successful start
                // leaves the current view as it is.
                ShowViewBuchenVergabe();
            }
            return true;
        }

        /// <summary>
        /// Without a database only the menu runs, and the database configuration is opened (its
        /// menu entry needs a user of the database); its OK tries the connection again. Returns
        /// true when that connection is made.
        /// </summary>
        private bool InitAppWithoutDBConnection()
        {
            // The connected path is skipped, so the dialog service and the main window are
            // resolved here before the menu and the configuration view need them.
            _dialogService = _container.Resolve<IDialogService>();
            _myBase = _container.Resolve<MainWindow>();
            InitMenu();
            // The title tells the user that the program runs without a database.
            WindowTitle = InventoryName + " - keine Verbindung zur Datenbank";
            // The configuration view's result becomes the result of InitConnection.
            return ShowViewDBConfig();
        }

        /// <summary>
        /// Log-in of a program user (est_users); the roles of this user gate the functions. Without an
        /// active log-on password the Administrator is used. Returns false when the log-in is cancelled.
        /// </summary>
        private bool InitLogIn()
        {
            OptionenObj optionen = _container.Resolve<OptionenObj>("optio");
            IDataService dataService = _container.Resolve<IDataService>();
            List<Users> users = dataService.GetAllUsers();
            // Without any users the log-in is skipped and the start goes on: the method returns
            // true and leaves aktuellerUser unchanged.
            if (users == null || users.Count == 0)
            {
                log.Warn("Keine Benutzer in der Datenbank");
                return true;
            }

            if (!optionen.optLogOnPasswordAktiv)
            {
                // With users ["Lehrer", "Administrator"] the Administrator is chosen. With
                // ["Lehrer", "Gast"] there is no Administrator, so "Lehrer", the first one, is
                // used.
                optionen.aktuellerUser = users.FirstOrDefault(u => u.username == "Administrator") ?? users[0];
                return true;
            }

            // Loops until the password is right or the dialog is cancelled. Each wrong attempt
            // shows a warning, then a new dialog with a new view model.
            while (true)
            {
                LogIn dlg = new LogIn();
                LogInVM vm = new LogInVM(users, dataService, optionen);
                dlg.DataContext = vm;
                // ShowDialog returns a nullable bool, so both false and null (the window simply
                // closed) end the log-in with false.
                if (dlg.ShowDialog() != true)
                {
                    return false;
                }
                // PwCorrectEingegeben is read only after the dialog closes with true, and only
                // then does its user become aktuellerUser.
                if (vm.PwCorrectEingegeben)
                {
                    optionen.aktuellerUser = vm.aktuellerUser;
                    log.Info("Angemeldet: " + vm.aktuellerUser.username);
                    return true;
                }
                _dialogService.ShowMessage("Das Passwort ist falsch.", "Anmeldung", DialogButton.OK, DialogImage.Warning);
            }
        }

        private void InitMenu()
        {
            if (_menuInitialised) return;
            // The menu view and its view model are resolved from the container and joined here
            // through DataContext.
            InventoryMenu menu = _container.Resolve<InventoryMenu>();
            InventoryMenuVM vm = _container.Resolve<InventoryMenuVM>();
            menu.DataContext = vm;
            // Every menu command reaches this class through an event of the menu view model,
            // subscribed once, guarded by _menuInitialised.
            vm.eveLizenzValidierung += new EventHandler<ConfigurationDatabase>(LizenzValidierung);
            vm.eveShowOptionen += new EventHandler(ShowViewOptionen);
            vm.eveShowDBConfig += new EventHandler(ShowViewDBConfig);
            vm.eveRestoreFullDB += new EventHandler(RestoreFullDB);
            vm.eveRestoreFullDBfromDB += new EventHandler(RestoreFullDBfromDB);
            vm.eveRestoreFullDBASV += new EventHandler(RestoreFullDBASV);
            vm.eveSaveFullDB += new EventHandler(vm3_eveSaveFullDB);
            vm.eveIsbnSuchlauf += new EventHandler(vm3_eveIsbnSuchlauf);
            vm.eveStartHilfe += new EventHandler(eventStarteveHilfe);
            vm.eveShowInventur += new EventHandler(eventShowInventur);
            vm.eveShowBestandUpdate += new EventHandler(eveShowBestandUpdate);
            vm.eveCloseInventory += new EventHandler(eveCloseInventory);
            vm.eveRestartInventory += new EventHandler(eveRestartInventory);
            vm.eveMobilPhoneExport += new EventHandler(eveMobilPhoneExport);
            vm.eveMobilPhoneImport += new EventHandler(eveMobilPhoneImport);
            vm.eveSVPLernmittelImportieren += new EventHandler(eveSVPLernmittelImportieren);
            // the menu's sender names the menu, not a list: from the menu the manager lists every template
            vm.eveStartDrucklistenManager += (s, e) => ShowDrucklistenManager(string.Empty, e);
            vm.evePersonAufPerson += new EventHandler(evePersonAufPerson);
            // The menu is shown in the main window's menu frame, so _myBase must be resolved
            // before this point.
            _myBase.FrameMenu.Navigate(menu);
            // The flag is set only after all subscriptions and the navigation have finished.
            _menuInitialised = true;
        }

        /// <summary>
        /// Creates the views once and registers them with their view models; the order follows what
        /// each Init needs (InitSuchen after InitBestand and InitNavigatorCreate).
        /// </summary>
        private void InitViews()
        {
            // The navigator is created before the other views. The summary above gives
            // InitSuchen's dependency on it and on InitBestand.
            InitNavigatorCreate();
            InitFunktionen();
            InitBestand();
            InitSuchen();
            InitLogbuch();
            InitGruppen();
            InitMessages();
            // The messages view is shown while the other views are still being created.
            // InitConnection later switches to the booking view.
            ShowViewMessages();
            InitBuchenVergabe();
            InitPakete();
            InitOrte();
            InitDrucklisten();
            InitDokumente();
            InitMahnwesen();
            InitBestandExempVerk();
            InitPaketNewLM();

            // The person properties pane is built here, outside the Init methods, and it receives
            // the same named options instance "optio" that the log-in uses.
            PersonProperties personProperties = _container.Resolve<PersonProperties>();
            PersonPropertiesVM personPropertiesVM = _container.Resolve<PersonPropertiesVM>();
            personPropertiesVM.SetOptionen(_container.Resolve<OptionenObj>("optio"));
            personProperties.DataContext = personPropertiesVM;
            _myBase.FramePersonProperties.Navigate(personProperties);
        }

        /// <summary>
        /// Events of the view models to their handlers (the menu's are wired in InitMenu, the print
        /// manager's in InitDrucklistenManager, the stock view's status bar in InitBestand).
        /// </summary>
        private void InitEventHandlers()
        {
            // Print list events go to the print and design handlers and to the print list manager.
            var drucklistenVM = _container.Resolve<DrucklistenVM>();
            drucklistenVM.evePrintDruckliste += new EventHandler(PrintDruckliste);
            drucklistenVM.eveDesignDruckliste += new EventHandler(DesignDruckliste);
            drucklistenVM.eveStartDrucklistenManager += new EventHandler(ShowDrucklistenManager);

            var gruppenVM = _container.Resolve<GruppenVM>();
            gruppenVM.ShowNeueGruppeAnlegen += ShowViewNeueGruppe;
            gruppenVM.eveEditGruppe += ShowViewNeueGruppe;
            gruppenVM.evePersonOfGroupSelected += eventPersonOfGroupSelected;
            gruppenVM.eveAddNewPersonToGroup += eventNewPersonToGroupAdded;

            var paketeVM = _container.Resolve<PaketeVM>();
            paketeVM.ShowNeuesPaketAnlegen += ShowViewNeuesPaket;
            paketeVM.eveNewLmForPaket += PaketNeedNeuesLM;
            paketeVM.eveLernmittelSelected += eventLernmittelSelected;
            // NeuesLmForPaketVM is only wired here, with no local variable. ReleaseEventHandlers
            // resolves it again to remove the handler.
            _container.Resolve<NeuesLmForPaketVM>().eveNeueLMZuPaketAdd += vm_eveNeueLMZuPaketHinzufuegen;

            var orteVM = _container.Resolve<OrteVM>();
            orteVM.eveShowNeuerOrtErfassen += ShowViewNeuerOrt;
            orteVM.eveLernmittelSelected += eventLernmittelSelected;

            var personPropertiesVM = _container.Resolve<PersonPropertiesVM>();
            var navigatorVM = _container.Resolve<trvNavigatorVM>();
            var mahnwesenVM = _container.Resolve<MahnwesenVM>();
            mahnwesenVM.eveMahnwesenCloseVorgang += vm_eveMahnwesenCloseVorgang;
            mahnwesenVM.eveMahnMail += eventShowMahnMail;
            mahnwesenVM.eveConfigEmailText += eventConfigEmailText;
            mahnwesenVM.eveStartDrucklistenManager += ShowDrucklistenManager;
            // A person change made in the dunning view refreshes the bookings shown in the person
            // properties pane.
            mahnwesenVM.PersonRefresh += personPropertiesVM.SetNewBuchung;
            // One closing dialog view model for every dunning run, so its event stays wired.
            var closeVM = _container.Resolve<MahnwesenVorgangCloseVM>();
            // After RegisterInstance, every later Resolve returns this same object.
            // ReleaseEventHandlers relies on that to remove the handler from the instance that
            // received it.
            _container.RegisterInstance(closeVM);
            closeVM.eveVorgangMahnwesenFinished += Vm_eveVorgangMahnwesenFinished;

            _container.Resolve<MessagesVM>().WantToShowMessages += MessageView_WantToShowMessages;

            personPropertiesVM.ExemplarSelected += eventPersonProperties_ExemplarSelected;
            personPropertiesVM.NewPraktikantChoosen += eventPersonProperties_NewPraktikantChoosen;
            personPropertiesVM.NewPraktikantCreated += eventPersonProperties_PraktikantCreated;
            personPropertiesVM.PraktikantDeleted += eventPersonProperties_PraktikantDeleted;
            // The lending list from the person pane is passed straight to the navigator.
            personPropertiesVM.SendListOfLending += navigatorVM.ReceiveListOfLernmittel;

            navigatorVM.NavigatorNewItemSelected += NavigatorNewItemSelectedEVE;
            // Copies selected in the navigator, the logbook, the search and the person pane all go
            // to the same handler.
            navigatorVM.NavigatorNewExemplarSelected += eventPersonProperties_ExemplarSelected;

            _container.Resolve<LogbuchVM>().ExemplarSelected += eventPersonProperties_ExemplarSelected;

            var suchenVM = _container.Resolve<SuchenVM>();
            // A person found by the search is selected in the navigator tree.
            suchenVM.PersonSelected += navigatorVM.SelectItemFromOutsideEVE;
            suchenVM.LernmittelSelected += eventLernmittelSelected;
            suchenVM.ExemplarSelected += eventPersonProperties_ExemplarSelected;

            _container.Resolve<BestandVM>().eveNeueExemplare += ShowViewNeueExemplare;
            _container.Resolve<BestandVM>().eveExemplareVerkauft += ShowViewExemplareVerkauft;
            // The booking view model is a named registration, "VorgBvm", and has to be resolved by
            // that name wherever it is used.
            _container.Resolve<VorgangBuchenVM>("VorgBvm").eveScannerInput += vm_eveScannerInput;
        }

        /// <summary>
        /// Counterpart of InitEventHandlers for the destructor (menu and print lists are released
        /// there).
        /// </summary>
        private void ReleaseEventHandlers()
        {
            // Returns early if the views were never wired, for example after a cancelled log-in or
            // a start without a database.
            if (!_viewsInitialised) return;

            // Each -= mirrors a += in InitEventHandlers. It removes the handler only if Resolve
            // hands back the instance that received it.
            var gruppenVM = _container.Resolve<GruppenVM>();
            gruppenVM.ShowNeueGruppeAnlegen -= ShowViewNeueGruppe;
            gruppenVM.eveEditGruppe -= ShowViewNeueGruppe;
            gruppenVM.evePersonOfGroupSelected -= eventPersonOfGroupSelected;
            gruppenVM.eveAddNewPersonToGroup -= eventNewPersonToGroupAdded;

            var paketeVM = _container.Resolve<PaketeVM>();
            paketeVM.ShowNeuesPaketAnlegen -= ShowViewNeuesPaket;
            paketeVM.eveNewLmForPaket -= PaketNeedNeuesLM;
            paketeVM.eveLernmittelSelected -= eventLernmittelSelected;
            _container.Resolve<NeuesLmForPaketVM>().eveNeueLMZuPaketAdd -= vm_eveNeueLMZuPaketHinzufuegen;

            var orteVM = _container.Resolve<OrteVM>();
            orteVM.eveShowNeuerOrtErfassen -= ShowViewNeuerOrt;
            orteVM.eveLernmittelSelected -= eventLernmittelSelected;

            var personPropertiesVM = _container.Resolve<PersonPropertiesVM>();
            var navigatorVM = _container.Resolve<trvNavigatorVM>();
            var mahnwesenVM = _container.Resolve<MahnwesenVM>();
            mahnwesenVM.eveMahnwesenCloseVorgang -= vm_eveMahnwesenCloseVorgang;
            mahnwesenVM.eveMahnMail -= eventShowMahnMail;
            mahnwesenVM.eveConfigEmailText -= eventConfigEmailText;
            mahnwesenVM.eveStartDrucklistenManager -= ShowDrucklistenManager;
            mahnwesenVM.PersonRefresh -= personPropertiesVM.SetNewBuchung;
            _container.Resolve<MahnwesenVorgangCloseVM>().eveVorgangMahnwesenFinished -= Vm_eveVorgangMahnwesenFinished;

            _container.Resolve<MessagesVM>().WantToShowMessages -= MessageView_WantToShowMessages;

            personPropertiesVM.ExemplarSelected -= eventPersonProperties_ExemplarSelected;
            personPropertiesVM.NewPraktikantChoosen -= eventPersonProperties_NewPraktikantChoosen;
            personPropertiesVM.NewPraktikantCreated -= eventPersonProperties_PraktikantCreated;
            personPropertiesVM.PraktikantDeleted -= eventPersonProperties_PraktikantDeleted;
            personPropertiesVM.SendListOfLending -= navigatorVM.ReceiveListOfLernmittel;

            navigatorVM.NavigatorNewItemSelected -= NavigatorNewItemSelectedEVE;
            navigatorVM.NavigatorNewExemplarSelected -= eventPersonProperties_ExemplarSelected;

            _container.Resolve<LogbuchVM>().ExemplarSelected -= eventPersonProperties_ExemplarSelected;

            var suchenVM = _container.Resolve<SuchenVM>();
            suchenVM.PersonSelected -= navigatorVM.SelectItemFromOutsideEVE;
            suchenVM.LernmittelSelected -= eventLernmittelSelected;
            suchenVM.ExemplarSelected -= eventPersonProperties_ExemplarSelected;

            _container.Resolve<BestandVM>().eveNeueExemplare -= ShowViewNeueExemplare;
            _container.Resolve<BestandVM>().eveExemplareVerkauft -= ShowViewExemplareVerkauft;
            _container.Resolve<VorgangBuchenVM>("VorgBvm").eveScannerInput -= vm_eveScannerInput;
            // From the print list view model, only the manager event is released here. The summary
            // above says its print and design handlers are released in the destructor.
            _container.Resolve<DrucklistenVM>().eveStartDrucklistenManager -= ShowDrucklistenManager;
        }

        /// <summary>
        /// Moves the splash screen's bar to the given step (scale 0..50) with the given text.
        /// </summary>
        private void CountSplashProgressBar(int zaehlerstand, string text)
        {
            // The splash view is resolved anew for each step, and the bar position comes from the
            // caller, such as the values of SplashVorgaenge.
            _container.Resolve<SplashView2>().ProgressBarMakeOneStep(zaehlerstand, text);
        }

        #endregion
    }
}

namespace WpfInventory.Views
{
    public partial class Funktionen
    {
        /// <summary>
        /// Steps of the start shown on the splash screen (its bar runs from 0 to 50; the connection
        /// test reports 16..35 itself, the navigator 46).
        /// </summary>
        public enum SplashVorgaenge
        {
            /// <summary>
            /// The values rise in start order on the 0..50 bar. Nothing here uses 16..35, which the
            /// summary above leaves to the connection test, or 46, which it gives the navigator.
            /// </summary>
            InitSplashViewAfterMaintenanceMode = 2,
            RegisterConatiners = 5,
            RegisterSVspecific = 8,
            TryConnectDB = 12,
            ConnectionEstablished = 36,
            DBInitEnvironment = 40,
            InitDruckenViewModel = 47,
            InitUserRechte = 48,
            ReloadISBNData = 49,
        }
    }
}
