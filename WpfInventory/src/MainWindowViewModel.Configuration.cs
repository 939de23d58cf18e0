/*
 * Sets up the Unity container and the database connection settings for the main window view model.
 * InitConfigurationDataBaseConnection fills the shared _configurationDatabase from the registry
 * and from application Settings, then picks the connection data in one of three ways: named
 * entries via GetConfigurationFromAppconfig, fixed names for MDF, or strings built by
 * GetConfigurationFromStringsDual, which also hands them to the static myConnection fields of the
 * ModelDB classes. SaveConfig writes an edited configuration to Settings, copies it into
 * _configurationDatabase and runs a similar selection again. InitServices and
 * ContainerRegisterInstances resolve services and view models and register each resolved object as
 * an instance, so later resolutions return that same object. ContainerRegisterInstances passes the
 * _configurationDatabase object to the configuration service.
 */
using System;
using System.Windows;
using System.Windows.Threading;
using EFDBConnection;
using InterfacesService;
using InventoryBibliothek;
using Unity;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Properties;
using WpfInventory.Views;

namespace WpfInventory
{
    /// <summary>
    /// MainWindowViewModel is a class that represents View Model for the MainWindow
    /// </summary>
    public partial class MainWindowViewModel : ObservableObject
    {
        /// <summary>
        /// Resolves the status bar view and its view model, connects the lending and
        /// learning-material services to the status bar progress bar, and pins the services and
        /// view models below as container instances.
        /// </summary>
        private void ContainerRegisterInstances()
        {
            // Resolved under the registration name "SBCommands". Both progress callbacks below
            // capture this exact object, so their updates go to this status bar and not to a newly
            // resolved one.
            Commands SBCommands = _container.Resolve<Commands>("SBCommands");
            CommandsVM _commandsVM = _container.Resolve<CommandsVM>();
            // The view model is set as the DataContext before it is registered, so later
            // resolutions of CommandsVM return the instance that is bound to this status bar.
            SBCommands.DataContext = _commandsVM;
            _container.RegisterInstance<CommandsVM>(_commandsVM);

            var lendingService = _container.Resolve<ILendingService>();
            // p1 is the start value for the progress bar and p2 is a step. The bar is reset only
            // when p1 differs from the last value kept in MerkerStatusbar. For example, the calls
            // (10,a), (10,b), (20,c) reset the bar with 10, make two steps, then reset it with 20
            // and make one more step.
            lendingService.PushStatusBar = (p1, p2) =>
            {
                if (MerkerStatusbar != p1)
                {
                    MerkerStatusbar = p1;
                    SBCommands.ProgressBarSetStartValues(p1);
                }
                SBCommands.ProgressBarMakeOneStep(p2);
            };
            _container.RegisterInstance<ILendingService>(lendingService);

            var lernmittelService = _container.Resolve<ILernmittelService>();
            // Uses the same logic as the lending callback and the same MerkerStatusbar field. If
            // the two services alternate with different p1 values, each call resets the bar.
            lernmittelService.PushStatusBar = (p1, p2) =>
            {
                if (MerkerStatusbar != p1)
                {
                    MerkerStatusbar = p1;
                    SBCommands.ProgressBarSetStartValues(p1);
                }
                SBCommands.ProgressBarMakeOneStep(p2);
            };
            _container.RegisterInstance<ILernmittelService>(lernmittelService);
            var lernmittelService0 = _container.Resolve<ILernmittelService>();
            _container.RegisterInstance<ILernmittelService>(lernmittelService0);

            var gruppenService = _container.Resolve<IGruppenService>();
            _container.RegisterInstance<IGruppenService>(gruppenService);
            var paketeService = _container.Resolve<IPaketeService>();
            _container.RegisterInstance<IPaketeService>(paketeService);
            var logbuchVM = _container.Resolve<LogbuchVM>();
            _container.RegisterInstance<LogbuchVM>(logbuchVM);

            var drucklistenVM = _container.Resolve<DrucklistenVM>();
            _container.RegisterInstance<DrucklistenVM>(drucklistenVM);
            var gruppenVM = _container.Resolve<GruppenVM>();
            _container.RegisterInstance<GruppenVM>(gruppenVM);
            var paketeVM = _container.Resolve<PaketeVM>();
            _container.RegisterInstance<PaketeVM>(paketeVM);
            var logbuchVM1 = _container.Resolve<LogbuchVM>();
            _container.RegisterInstance<LogbuchVM>(logbuchVM1);
            var orteVM = _container.Resolve<OrteVM>();
            _container.RegisterInstance<OrteVM>(orteVM);
            var mahnwesenVM = _container.Resolve<MahnwesenVM>();
            _container.RegisterInstance<MahnwesenVM>(mahnwesenVM);
            var suchenVM = _container.Resolve<SuchenVM>();
            _container.RegisterInstance<SuchenVM>(suchenVM);
            var printService = _container.Resolve<IPrintService>();
            _container.RegisterInstance<IPrintService>(printService);
            // The configuration service gets the same _configurationDatabase object together with
            // the container. It therefore sees whatever the configuration methods have put into
            // that object.
            IConfigurationService confService = _container.Resolve<IConfigurationService>();
            confService.SetConfigurationDatabase(_configurationDatabase, _container);
            var svpUtil = _container.Resolve<IPrintService>();
            _container.RegisterInstance<IPrintService>(svpUtil);
        }

        private void InitConfigurationDataBaseConnection()
        {
            // The flag is first taken from Settings. If the registry already holds a host program,
            // the else branch below replaces it with the value stored in the registry.
            _configurationDatabase.getConstrFromAppConfig = Settings.Default.conInitViaAppConfig;
            // An exception from any step in this block is logged, and the remaining assignments
            // are skipped. The connection selection after the catch still runs, using whatever
            // fields were set before the exception. Possible sources include the registry read,
            // bool.Parse, decryption and Convert.ToInt32.
            try
            {

                string valueName = "SchulverwaltungPRG";
                string valueName1 = "InitViaAppConfig";
                // A null or empty result means the registry has no stored host program, so the
                // values come from Settings.
                var SchulverwaltungReg = EditRegistry.ReadKey(valueName);

                if (string.IsNullOrEmpty(SchulverwaltungReg))
                {
                    ConfigurationDatabase.Schulverwaltung = Settings.Default.conSchulverwaltung;
                    _configurationDatabase.SV = Settings.Default.conSchulverwaltung;

                    // The host program and the flag are written to the registry only when Settings
                    // names "SchildSQL". After that, later starts read both values from the
                    // registry branch. Any other value is taken from Settings again on each start.
                    if (ConfigurationDatabase.Schulverwaltung=="SchildSQL")
                    {
                        EditRegistry.SetKey(valueName, ConfigurationDatabase.Schulverwaltung);
                        EditRegistry.SetKey(valueName1, _configurationDatabase.getConstrFromAppConfig);
                    }
                }
                else
                {
                    ConfigurationDatabase.Schulverwaltung = SchulverwaltungReg;
                    _configurationDatabase.SV = SchulverwaltungReg;
                    var getConst = EditRegistry.ReadKey(valueName1);
                    // bool.Parse accepts "True" or "False" in any letter case. Any other text
                    // throws a FormatException, which the catch below logs.
                    bool setConst = bool.Parse(getConst);
                    _configurationDatabase.getConstrFromAppConfig = setConst;
                }


                // pgASVDualflag and Schulverwaltung are static on ConfigurationDatabase, not
                // fields of the instance. GetConfigurationFromStringsDual reads the dual flag from
                // there.
                ConfigurationDatabase.pgASVDualflag = Settings.Default.pgASVDualflag;

                _configurationDatabase.Benutzer = Settings.Default.conUser;
                _configurationDatabase.Datenbank = Settings.Default.conDB;
                // Passwords are kept encrypted in Settings and are decrypted here. SaveConfig
                // encrypts them again with secEncryptString before storing them.
                _configurationDatabase.Passwort = InvEncryption.secDecryptString(Settings.Default.conPW);
                // Convert.ToInt32 returns 0 for a null string and throws for text that is not a
                // number. A port of 0 makes the MSSQL branch of GetConfigurationFromStringsDual
                // leave the port out of Data Source.
                _configurationDatabase.Port = Convert.ToInt32(Settings.Default.conPort);
                _configurationDatabase.Server = Settings.Default.conHost;
                _configurationDatabase.pgDBNameInv = Settings.Default.pgDBNameInv;
                _configurationDatabase.pgPasswortInv = InvEncryption.secDecryptString(Settings.Default.pgPasswortInv);
                _configurationDatabase.pgPortInv = Settings.Default.pgPortInv;
                _configurationDatabase.pgServerInv = Settings.Default.pgServerInv;
                _configurationDatabase.pgUserInv = Settings.Default.pgUserInv;

                _configurationDatabase.isAPIASV = Settings.Default.isAPIASV;
                _configurationDatabase.isAPIASVEnc = Settings.Default.isAPIASVEnc;
                _configurationDatabase.APIToken = Settings.Default.APIToken;
                _configurationDatabase.APIURI = Settings.Default.APIURI;

                _configurationDatabase.Schema = Settings.Default.conSchema;
                _configurationDatabase.Multiserver = Settings.Default.conMultiserver;
                _configurationDatabase.blFileCopy = Settings.Default.conblFileCopy;
                // This lock flag is set to false on every initialization instead of being read
                // from Settings, although SaveConfig writes it there.
                _configurationDatabase.optLockDBConfig = false;
                // The inventory database name is lowercased here. SaveConfig also stores and
                // applies it in lower case.
                _configurationDatabase.conASVInventoryDBName = Settings.Default.conASVInventoryDBName.ToLower();

                _configurationDatabase.Netzwerkpfad = Settings.Default.conInventoryDBPath;
                _configurationDatabase.NetzwerkpfadInventory = Settings.Default.conNetzwerkpfadInventory;
                _configurationDatabase.NetzwerkpfadSchild = Settings.Default.conNetzwerkpfadSchild;
                _configurationDatabase.startupDB = Settings.Default.startupDB;

            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            // Order of the checks: the app.config flag wins over everything else. Otherwise MDF
            // gets fixed names, and every other host program gets connection strings assembled
            // from the fields loaded above.
            if(_configurationDatabase.getConstrFromAppConfig)
            {
                GetConfigurationFromAppconfig();
            }
            else if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.MDF)
            {
                _configurationDatabase.ConnectionStrInventory = "InventoryMDF";
                _configurationDatabase.ConnectionStrASV = "ConnectionSVMDF";
            }
            else
            {
                GetConfigurationFromStrings();
            }

            log.Info("Configuration finished.");
        }

        #region Configuration
        /// <summary>
        /// Puts fixed names for each host program into the two connection fields instead of
        /// assembling strings from the loaded fields. For an unknown host program it logs a
        /// warning, shows a stop dialog through _dialogService and returns with both fields
        /// unchanged.
        /// </summary>
        private void GetConfigurationFromAppconfig()
        {
            if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.Postgre)
            {
                _configurationDatabase.ConnectionStrInventory = "InventoryDBpg";
                _configurationDatabase.ConnectionStrASV = "ConnectionSVpg";
            } 
            else if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.MDF)
            {
                _configurationDatabase.ConnectionStrInventory = "InventoryMDF";
                _configurationDatabase.ConnectionStrASV = "ConnectionSVMDF";
            } 
            else if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.MSSQL)
            {
                _configurationDatabase.ConnectionStrInventory = "InventoryMSSQL";
                _configurationDatabase.ConnectionStrASV = "ConnectionSVMSSQL";
            }
            else
            {
                log.Warn("GetConfigurationFromAppconfig #9456wjrt");
                _dialogService.ShowMessage("GetConfigurationFromAppconfig\n Das Programm wird beendet...",
                                           "Schulverwaltung unbekannt",
                                           DialogButton.OK,
                                           DialogImage.Stop);
            }


        }

        /// <summary>
        /// Shared entry point used by both InitConfigurationDataBaseConnection and SaveConfig. All
        /// work happens in the Dual variant.
        /// </summary>
        private void GetConfigurationFromStrings()
        {
            GetConfigurationFromStringsDual();
        }

        /// <summary>
        /// Builds the inventory and school-administration connection strings from the fields on
        /// _configurationDatabase in one of three formats, then assigns them to the static
        /// connections of the models. Both of its callers must fill the fields before calling it.
        /// </summary>
        private void GetConfigurationFromStringsDual()
        {
            ConfigurationDatabase db = _configurationDatabase;

            if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.MSSQL)
            {
                // For MSSQL, the port is added to the server as "server,port" only when one is
                // set. For example, pgServerInv "srv" with pgPortInv "1433" gives Data
                // Source=srv,1433, while a Port of 0 leaves svserver as the bare server name.
                var svserver = db.Server;
                var invserver = db.pgServerInv;
                if(!string.IsNullOrEmpty(db.pgPortInv)) invserver = invserver + "," + db.pgPortInv;
                if (db.Port != 0) svserver = svserver + "," + db.Port.ToString();

                _configurationDatabase.ConnectionStrInventory = "Initial Catalog=" +
                                                                 db.pgDBNameInv +
                                                                ";Data Source=" +
                                                                 invserver +  
                                                                ";User Id=" +
                                                                 db.pgUserInv +
                                                                ";Password=" +
                                                                 db.pgPasswortInv;
                _configurationDatabase.ConnectionStrASV = "Initial Catalog=" + db.Datenbank +
                                                                ";Data Source=" + svserver +                                                                        
                                                                ";User Id=" + db.Benutzer +
                                                                ";Password=" + db.Passwort;
                // Only the MSSQL format also sets the connection of ModelDBSchild. It gets the
                // same string as the ASV model.
                ModelDBSchild.myConnection = _configurationDatabase.ConnectionStrASV;
            }
            else
            if (ConfigurationDatabase.pgASVDualflag == true)
            {
                _configurationDatabase.ConnectionStrInventory = "Port=" +
                                                                db.pgPortInv + 
                                                                ";Database=" +
                                                                db.pgDBNameInv +
                                                                ";Server=" +
                                                                db.pgServerInv +
                                                                ";User Id=" +
                                                                db.pgUserInv +
                                                                ";Password=" +
                                                                db.pgPasswortInv;
                _configurationDatabase.ConnectionStrASV = "Port=" + db.Port.ToString() +
                                                            ";Database=" + db.Datenbank +
                                                            ";Server=" + db.Server +
                                                            ";User Id=" + db.Benutzer +
                                                            ";Password=" + db.Passwort;
            }
            else
            {
                // Without the dual flag, both databases share one server, port and set of
                // credentials and differ only in the database name. The inventory side uses
                // conASVInventoryDBName, which SaveConfig replaces with "inventory" when it is
                // empty.
                _configurationDatabase.ConnectionStrInventory =  "Port=" + db.Port.ToString() +
                                                             ";Database=" + db.conASVInventoryDBName +
                                                             ";Server=" + db.Server +                                                                        
                                                              ";User Id=" + db.Benutzer +
                                                              ";Password=" + db.Passwort;
                _configurationDatabase.ConnectionStrASV = "Port=" + db.Port.ToString() + ";Database=" + db.Datenbank +
                                                                ";Server=" + db.Server +
                                                                ";User Id=" + db.Benutzer +
                                                                ";Password=" + db.Passwort;
            }

            // These assignments run after all three branches, so the inventory and ASV models
            // always receive the strings built above.
            ModelDBInventory.myConnection = _configurationDatabase.ConnectionStrInventory;
            ModelDBASV.myConnection = _configurationDatabase.ConnectionStrASV;
    }

        /// <summary>
        /// Saves the edited settings and makes them active for the running session without a
        /// restart. Passwords are written to Settings encrypted but kept as plain text in
        /// _configurationDatabase. Settings.Save runs only after every setting has been assigned.
        /// </summary>
        private void SaveConfig(ConfigurationDatabase configurationDatabase)
        {
            //-----Alle Login - Benutzer - Einstellungen werden in Settings gespeichert.

            Settings.Default.conUser = configurationDatabase.Benutzer;
            Settings.Default.conDB = configurationDatabase.Datenbank;
            Settings.Default.conPW = InvEncryption.secEncryptString(configurationDatabase.Passwort);
            Settings.Default.conPort = configurationDatabase.Port.ToString();
            Settings.Default.conHost = configurationDatabase.Server;
            Settings.Default.conSchema = configurationDatabase.Schema;

            Settings.Default.pgDBNameInv = configurationDatabase.pgDBNameInv;
            Settings.Default.pgPasswortInv = InvEncryption.secEncryptString(configurationDatabase.pgPasswortInv);
            Settings.Default.pgPortInv = configurationDatabase.pgPortInv;
            Settings.Default.pgServerInv = configurationDatabase.pgServerInv;
            Settings.Default.pgUserInv = configurationDatabase.pgUserInv;
            Settings.Default.pgASVDualflag = ConfigurationDatabase.pgASVDualflag;

            //API
            Settings.Default.isAPIASV = configurationDatabase.isAPIASV;
            Settings.Default.isAPIASVEnc = configurationDatabase.isAPIASVEnc;
            Settings.Default.APIURI = configurationDatabase.APIURI;
            Settings.Default.APIToken = configurationDatabase.APIToken;
            Settings.Default.conInventoryDBPath = configurationDatabase.Netzwerkpfad;

            Settings.Default.conSchulverwaltung = ConfigurationDatabase.Schulverwaltung;

            Settings.Default.conMultiserver = configurationDatabase.Multiserver;

            Settings.Default.conblFileCopy = configurationDatabase.blFileCopy;
            Settings.Default.optLockDBConfig = configurationDatabase.optLockDBConfig;
            Settings.Default.optLockDBPw = InvEncryption.secEncryptString(configurationDatabase.optLockDBPw);


            // An empty inventory database name becomes "inventory" in both Settings and the live
            // configuration. Any other name is lowercased in both places.
            if(configurationDatabase.conASVInventoryDBName != string.Empty)
            {
                Settings.Default.conASVInventoryDBName = configurationDatabase.conASVInventoryDBName.ToLower();
                _configurationDatabase.conASVInventoryDBName = Settings.Default.conASVInventoryDBName.ToLower();
            }
            else
            {
                Settings.Default.conASVInventoryDBName = "inventory";
                _configurationDatabase.conASVInventoryDBName = Settings.Default.conASVInventoryDBName;
            }

            Settings.Default.conNetzwerkpfadInventory = configurationDatabase.NetzwerkpfadInventory;
            Settings.Default.conNetzwerkpfadSchild = configurationDatabase.NetzwerkpfadSchild;
            Settings.Default.conInitViaAppConfig = configurationDatabase.getConstrFromAppConfig;
            // Persists every Settings value assigned above in one write. Anything assigned after
            // this line would be kept only in memory.
            Settings.Default.Save();

            _configurationDatabase.Benutzer = configurationDatabase.Benutzer;
            _configurationDatabase.Datenbank = configurationDatabase.Datenbank;
            _configurationDatabase.Passwort = configurationDatabase.Passwort;
            _configurationDatabase.Port = configurationDatabase.Port;
            _configurationDatabase.Server = configurationDatabase.Server;
            _configurationDatabase.Netzwerkpfad = configurationDatabase.Netzwerkpfad;

            _configurationDatabase.pgDBNameInv = configurationDatabase.pgDBNameInv; 
            _configurationDatabase.pgPasswortInv = configurationDatabase.pgPasswortInv;
            _configurationDatabase.pgPortInv = configurationDatabase.pgPortInv;
            _configurationDatabase.pgServerInv = configurationDatabase.pgServerInv;
            _configurationDatabase.pgUserInv = configurationDatabase.pgUserInv;

            
            _configurationDatabase.isAPIASV = configurationDatabase.isAPIASV;
            _configurationDatabase.isAPIASVEnc = configurationDatabase.isAPIASVEnc;
            _configurationDatabase.APIURI = configurationDatabase.APIURI;
            _configurationDatabase.APIToken = configurationDatabase.APIToken;

            _configurationDatabase.Schema = configurationDatabase.Schema;
            _configurationDatabase.Multiserver = configurationDatabase.Multiserver;

            _configurationDatabase.blFileCopy = configurationDatabase.blFileCopy;
            _configurationDatabase.optLockDBConfig = configurationDatabase.optLockDBConfig;
            _configurationDatabase.optLockDBPw = configurationDatabase.optLockDBPw;

            // Repeats the rule from the block above for the live object: an empty name becomes
            // "inventory" and any other name is lowercased.
            _configurationDatabase.conASVInventoryDBName = configurationDatabase.conASVInventoryDBName == string.Empty ? "inventory" : configurationDatabase.conASVInventoryDBName.ToLower();

            // Null network paths are stored as "" in the live configuration, while Settings
            // received the value exactly as it was passed in.
            _configurationDatabase.NetzwerkpfadInventory = configurationDatabase.NetzwerkpfadInventory == null ? "":configurationDatabase.NetzwerkpfadInventory;
            _configurationDatabase.NetzwerkpfadSchild = configurationDatabase.NetzwerkpfadSchild == null ? "" : configurationDatabase.NetzwerkpfadSchild;

            // Read back from Settings, which was set from
            // configurationDatabase.getConstrFromAppConfig just before the save.
            _configurationDatabase.getConstrFromAppConfig = Settings.Default.conInitViaAppConfig;
            ConfigurationDatabase db = _configurationDatabase;

            
            // Unlike the start-up selection, MSSQL is handled separately here. It writes the
            // connection strings currently held in _configurationDatabase to the registry keys
            // InvDBConnection and SVPDBConnection. GetConfigurationFromStrings is not called for
            // it.
            if (_configurationDatabase.getConstrFromAppConfig)
            {
                GetConfigurationFromAppconfig();
            }
            else
            if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.MDF)
            {
                _configurationDatabase.ConnectionStrInventory = "InventoryMDF";
                _configurationDatabase.ConnectionStrASV = "ConnectionSVMDF";
            }
            else
            if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.MSSQL)
            {
                EditRegistry.SetKey("InvDBConnection", _configurationDatabase.ConnectionStrInventory);
                EditRegistry.SetKey("SVPDBConnection", _configurationDatabase.ConnectionStrASV);
            }
            else
            {
            // The strings are built from the saved fields as at the start, and the models take them.
            GetConfigurationFromStrings();
            }

        }
        #endregion

        /// <summary>
        /// Wires the print service's list-selection callbacks to this class's own view methods,
        /// resolves and registers the services, and gives the data and person services the
        /// container. _dialogService is assigned here, and GetConfigurationFromAppconfig calls it
        /// for an unknown host program.
        /// </summary>
        private void InitServices()
        {

            IPrintService printService = _container.Resolve<IPrintService>();
            // The print service gets delegates to the selection views for learning materials,
            // packages and copies, so it can ask the user for a list when printing.
            printService.funcGetLernmittelDruckliste = ShowViewSelectLernmittel;
            printService.funcGetPaketeDruckliste = ShowViewSelectPakete;
            printService.funcGetListExemplareDruck = ShowViewSelectExemplare;

            
            
            IImportService importService = _container.Resolve<IImportService>();
            _container.RegisterInstance<IImportService>(importService);

            IDataService dataService = _container.Resolve<IDataService>();
            // The container is handed to the data service before it is registered, so the
            // registered instance already holds the container.
            dataService.SetContainer(_container);

            _container.RegisterInstance<IDataService>(dataService);

            IPersonenService personenService = _container.Resolve<IPersonenService>();
            // The container is handed to the person service the same way, before its instance is
            // registered.
            personenService.SetContainer(_container);
            _container.RegisterInstance<IPersonenService>(personenService);

            _dialogService = _container.Resolve<IDialogService>();

            var paketeService = _container.Resolve<IPaketeService>();
            _container.RegisterInstance<IPaketeService>(paketeService);

            var initNavigator = _container.Resolve<IInitNavigator>();
            _container.RegisterInstance<IInitNavigator>(initNavigator);

            IExcelService excelService = _container.Resolve<IExcelService>();
            _container.RegisterInstance<IExcelService>(excelService);

            // The main window is resolved last, after the registrations above. Any of those types
            // that it gets from the container are the registered instances.
            _myBase = _container.Resolve<MainWindow>();

        }
    }
}
