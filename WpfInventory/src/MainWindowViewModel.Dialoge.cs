/*
 * Opens the main window's dialogs and pages. Each one resolves a view and its view model from the
 * shared Unity container, sets the view model as DataContext, and then shows it modally, shows it
 * without blocking, or navigates the main frame to it. Modal dialogs answer through DialogResult,
 * and only a true result saves options, groups, packages or the database configuration and
 * refreshes the affected list. The print-list manager keeps its window in _aktViewDLM and hooks
 * its view model's events once, guarded by isInitDrucklistenManager. Printing reads the current
 * navigator item to pick the person or class a list is printed for.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Interop;

using InterfacesService;
using Business;
using Unity;
using WpfInventory.Common.Infrastructure;
using InventoryBibliothek;
using WpfInventory.Helpers;
using WpfInventory.Views;
using WpfInventory.Views.Navig;
using WpfInventory.Views.PopUp;
using Entities;
using EFEntities;
using EFDBConnection;


namespace WpfInventory
{
    public partial class MainWindowViewModel : ObservableObject
    {
        #region Methoden zur Sicht auf das Menu


        private void ShowViewOptionen()
        {
            _dlgOptionen = _container.Resolve<Optionen>();
            // The named options object goes to the view model through SetOptionen, and the same o
            // is saved after a true result, so the dialog's edits are expected to land on o
            // itself.
            OptionenObj o = _container.Resolve<OptionenObj>("optio");
            OptionenVM vm = _container.Resolve<OptionenVM>();
            vm.SetOptionen(o);
            _dlgOptionen.DataContext = vm;
            _AktuellerView = InventoryFunktionen.OPTIONEN;
            // Only a true result saves anything. On any other result the options stay unsaved and
            // the services and settings are left as they were.
            if (_dlgOptionen.ShowDialog().Value)
            {               
                // Before saving, the login password is overwritten with the decrypted value from
                // the application settings, so the saved object carries the stored password rather
                // than whatever the dialog left in PasswortAnmeldung.
                o.PasswortAnmeldung = InvEncryption.secDecryptString(WpfInventory.Properties.Settings.Default.optLogOnPasswort);
                _container.Resolve<IOptionenService>().SaveOptionen(o);

                // Runs after the save, so the service objects and then the application settings
                // get the options that were just stored.
                SetOptionenToServiceObjects();
                WriteOptionenToProperties();
            }
        }

        #endregion

        #region Methode öffnen der Drucklisten

        /// <summary>
        /// zeigt UserView - ShowDrucklistenManager wir über das Event eveSelectDrucklistenManager aufgerufen.
        /// </summary>
        private void ShowDrucklistenManager(object sender, EventArgs e)
        {
            IInfoMsgRepository info = _container.Resolve<IInfoMsgRepository>();
            trvNavigatorVM vmNavi = _container.Resolve<trvNavigatorVM>();

            //Die Liste Drucklisten erstellen: wenn keine Person im Navigator, Standard Person (1. Schüler in der 1. Klasse)
            if (vmNavi.aktuellesItem == null)
            {
                try
                {
                    // With no current navigator item, the first child of the third top node
                    // becomes the default person and that top node, cast to KlaGrupVM, becomes the
                    // class. A missing node, an empty child list or a failed cast throws, and the
                    // catch shows the error message and skips the manager.
                    Views.Navig.TreeViewItemVM vmTRvKlassen = vmNavi.TopNode[2];
                    PersonVM vm = (Views.Navig.PersonVM)vmNavi.TopNode[2].Children[0];
                    vmNavi.aktuellesItem = vm.objPerson;
                    vmNavi.aktuellePerson = vm.objPerson;
                    vmNavi.aktuelleKlasse = ((KlaGrupVM)vmTRvKlassen).KlasseOderGruppe;
                }
                catch
                {
                    info.SetInfoMessage(new InfoMsg("Bitte im Navigator Bezugs-Person auswählen. Die Daten dieser Person, werden für die Darstellung verwendet", enumErrorIcons.Fehler));
                    return;
                }
            }

            // sender.ToString() is the variant. An empty string lists all print lists, while any
            // other text asks InitDrucklistenManager for just that one list.
            InitDrucklistenManager(sender.ToString());// kommt der String aus dem Radial-Menü, wird nur eine Druckliste gesucht.
        }

        /// <summary>
        ///Aufgerufen von ShowDrucklistenManager.
        ///1. Erstellung der Liste der verfügbaren Drucklisten aus der DB.
        ///2. Zuweisung der ViewModel-Liste an die View-Liste. Dieser Vorgang dauert recht lange.
        ///   daher wird "View wird geladen" angezeigt, um zu signalisieren, dass dieses Fenster erstellt wird.
        /// </summary>
        /// <param name="variante"></param>
        private void InitDrucklistenManager(string variante)
        {
            // Whether or not a variant is given, an already loaded manager window is closed before
            // a new one is shown, so _aktViewDLM points to at most one open window. Errors while
            // closing are ignored.
            if (_aktViewDLM?.IsLoaded == true && !string.IsNullOrEmpty(variante))
            {
                try
                {
                    _aktViewDLM.Close();
                }
                catch (Exception) { }
            }
            else if (_aktViewDLM?.IsLoaded == true && string.IsNullOrEmpty(variante))
            {
                try
                {
                    _aktViewDLM.Close();
                }
                catch (Exception) { }
            }
            // A window is resolved on each call, and the view model gets the current navigator
            // item and class before it becomes the DataContext.
            DrucklistenDB ddb = _container.Resolve<DrucklistenDB>();
            DrucklistenDbVM vm = _container.Resolve<DrucklistenDbVM>();
            trvNavigatorVM vmNavi = _container.Resolve<trvNavigatorVM>();
            InvBase inv = vmNavi.aktuellesItem;
            vm.SetNewPerson(inv, vmNavi.aktuelleKlasse);
            ddb.DataContext = vm;
            _aktViewDLM = ddb;
            _aktViewDLM.Show();


            // On the first call only, the view model is registered as the container's
            // DrucklistenDbVM instance and its events are hooked up. With Unity, later Resolve
            // calls return that registered instance, so hooking the events again would run each
            // handler twice.
            if (isInitDrucklistenManager == false)
            {
                _container.RegisterInstance<DrucklistenDbVM>(vm);
                vm.eveCopyBu_Druckliste += new EventHandler(eveBu_Druckliste);
                vm.eveCopyBu_DrucklisteExport += new EventHandler(eveBu_DrucklisteExport);
                vm.eveEndeDrucklistenManager += Vm_eveEndeDrucklistenManager;
                isInitDrucklistenManager = true;
            }
            // Only the exact empty string takes the all-lists path and clears
            // varianteNurEineDruckliste. Any other value loads just the list it names.
            if (variante == "")
            {
                vm.varianteNurEineDruckliste = string.Empty;
                vm.getDataDrucklisten();
            }
            else
            {
                vm.getDataDrucklisten(variante);
            }
        }
        /// <summary>
        /// Holds the manager window currently shown. It is replaced by each InitDrucklistenManager
        /// call and set to null when the view model signals the end.
        /// </summary>
        public DrucklistenDB _aktViewDLM { get; set; }

        private void Ddb_Closing(object sender, CancelEventArgs e)
        {

        }

        /// <summary>
        /// Handles the view model's end event. It marks the manager as closed and drops the window
        /// reference, so the next InitDrucklistenManager finds nothing loaded to close.
        /// </summary>
        private void Vm_eveEndeDrucklistenManager(object sender, EventArgs e)
        {
            this.DrucklistenManageisClosed = true;

            _aktViewDLM = null;
        }

        #endregion

        #region Methode öffnen des Konfigurationsmanagers für die Datenbank

        /// <summary>
        /// Event-handler form of the configuration dialog; the bool result of the parameterless
        /// overload is discarded here.
        /// </summary>
        private void ShowViewDBConfig(object sender, EventArgs e)
        {
            ShowViewDBConfig();
        }

        #endregion

        #region Methoden zur Sicht auf Einzelansichten
        /// <summary>
        /// View zur Auswahl von Lernmitteln und Paketen wird angezeigt.
        /// </summary>
        /// <returns></returns>
        private List<Lernmittel> ShowViewSelectLernmittel()
        {
            // Returns a new list of the entries marked isSelected only on a true dialog result. A
            // cancelled or otherwise closed dialog returns null, so callers have to check for
            // null.
            _AktuellerView = InventoryFunktionen.SELECTLMORPAK;

            SelectLernmittel dlg = _container.Resolve<SelectLernmittel>();
            SelectLernmittelVM vm = _container.Resolve<SelectLernmittelVM>();
            dlg.DataContext = vm;
            dlg.ShowDialog();
            if (dlg.DialogResult.HasValue)
            {
                if (dlg.DialogResult.Value)
                {
                    return new List<Lernmittel>(vm.ListLernmittel.Where(s => s.isSelected == true).ToList());
                }
            }
            return null;
        }

       
        private List<Exemplar> ShowViewSelectExemplare(Person person)
        {
            return null;

        }

        /// <summary>
        /// View zur Auswahl von Lernmitteln und Paketen wird angezeigt.
        /// </summary>
        private List<Paket> ShowViewSelectPakete()
        {
            _AktuellerView = InventoryFunktionen.SELECTPAKETE;
            SelectPakete dlg = _container.Resolve<SelectPakete>();
            SelectPaketeVM vm = _container.Resolve<SelectPaketeVM>();
            dlg.DataContext = vm;
            dlg.ShowDialog();
            if (dlg.DialogResult.HasValue)
            {
                if (dlg.DialogResult.Value)
                {
                    // An empty package list returns null, the same as a cancelled dialog, instead
                    // of an empty list.
                    if (vm.ListPakete.Count == 0) return null;
                    return new List<Paket>(vm.ListPakete.Where(s => s.isSelected == true));
                }
            }
            return null;
        }
        #endregion

        #region Methoden for ConfigurationManager
        /// <summary>
        /// Returns true only when the dialog was confirmed, no restart was needed and
        /// InitConnection succeeded. Every other path returns false, including the paths that close
        /// the application.
        /// </summary>
        private bool ShowViewDBConfig()
        {
            _AktuellerView = InventoryFunktionen.CONFIGDB;
            ConfigDB dlg = _container.Resolve<ConfigDB>();
            ConfigDBVM vm = _container.Resolve<ConfigDBVM>();


            vm.SetOptionen(_container.Resolve<OptionenObj>("optio"));
            // vm.config receives _configurationDatabase.copy(), and that edited config is what
            // SaveConfig persists after confirmation.
            vm.config = _configurationDatabase.copy();
            // The previous program and dual flag are captured before the dialog, so a change made
            // in it can be detected afterwards and force a restart.
            string oldSV = ConfigurationDatabase.Schulverwaltung;
            bool oldIsDual = ConfigurationDatabase.pgASVDualflag;

            dlg.DataContext = vm;
            dlg.MapConfigToDP();

            // Subscribed only for the dialog's lifetime and removed right after ShowDialog, so the
            // handler does not pile up when the view model is reused on a later call.
            vm.CreateNewASVInventDB += vm_CreateNewASVInventDB;


          
            dlg.ShowDialog();
            
            
            vm.CreateNewASVInventDB -= vm_CreateNewASVInventDB;
            // Copies the static Schulverwaltung value, which the dialog may have changed, into the
            // instance configuration whatever the dialog result.
            _configurationDatabase.SV = ConfigurationDatabase.Schulverwaltung;

            // In demo mode the edited config is overwritten with fixed connection values and the
            // program is set. oldSV becomes "demo", so the program comparison below always differs
            // and a confirmed dialog takes the restart path.
            if(vm.isDemoConnection) //Connenction String für Webdemo
            {
                vm.config.getConstrFromAppConfig = false;
                vm.config.ConnectionStrASV = "Port=6000;Database=asv;Server=demo-db.example;User Id=demo_user;Password=<DEMO_PASSWORD>";
                vm.config.ConnectionStrInventory= "Port=6000;Database=asv;Server=demo-db.example;User Id=demo_user;Password=<DEMO_PASSWORD>";
                vm.config.Datenbank = "asv";
                vm.config.Benutzer= "demo_user";
                vm.config.Port = 6000;
                vm.config.Server= "demo-db.example";
                vm.config.Passwort= "<DEMO_PASSWORD>";
                vm.config.SV= "ASV";
                ConfigurationDatabase.Schulverwaltung = "ASV";
                oldSV = "demo";
            }
            
            
            if (dlg.DialogResult.HasValue)
            {
                if (dlg.DialogResult.Value)
                {
                    // For this program, Netzwerkpfad is cut down to its folder by lowercasing it
                    // and removing the file name. For example, "C:\Data\Inventory.mdb" becomes
                    // "c:\data\". A folder that doesn't exist returns false before anything is
                    // saved.
                    if ("SPLAN" == ConfigurationDatabase.Schulverwaltung.ToUpper())
                    {
                        string pathsplan = vm.config.Netzwerkpfad;
                        pathsplan = pathsplan.ToLower().Replace("inventory.mdb", "");
                        if (!Directory.Exists(pathsplan))
                        {
                            return false;
                        }

                        vm.config.Netzwerkpfad = pathsplan;

                    }





                    GetConfigurationFromStrings();
                    // Opened without a database the options were never loaded: the saved ones stay.
                    if (_container.IsRegistered<OptionenObj>("optio")) WriteOptionenToProperties();

                    SaveConfig(vm.config);
                    try
                    {
                        // Only SchildSQL keeps its connection data in the registry; every other
                        // program removes those keys. Written after SaveConfig, so the keys get the
                        // edited settings and the strings built from them. Registry errors are ignored.
                        if (ConfigurationDatabase.Schulverwaltung == "SchildSQL")
                        {
                            EditRegistry.SetKey("SchulverwaltungPRG", ConfigurationDatabase.Schulverwaltung);
                            EditRegistry.SetKey("InitViaAppConfig", _configurationDatabase.getConstrFromAppConfig);
                            EditRegistry.SetKey("InvDBConnection", _configurationDatabase.ConnectionStrInventory);
                            EditRegistry.SetKey("SVPDBConnection", _configurationDatabase.ConnectionStrASV);
                        }
                        else
                        {
                            EditRegistry.DeleteKey("SchulverwaltungPRG");
                            EditRegistry.DeleteKey("InitViaAppConfig");
                            EditRegistry.DeleteKey("InvDBConnection");
                            EditRegistry.DeleteKey("SVPDBConnection");
                        }
                    }
                    catch (Exception) { }
                    // The header text is refreshed before the restart check, so it already shows
                    // the new settings even if the application is closed next.
                    SetMainWindowHeaderText();

                    // A restart is forced when the program changed (compared case-insensitively),
                    // when the new program is SCHILD in any casing, or when the dual flag flipped.
                    // For example, an old value of "ASV" and a new value of "asv" count as
                    // unchanged.
                    if (oldSV.ToUpper() != ConfigurationDatabase.Schulverwaltung.ToUpper()
                        ||  "SCHILD" == ConfigurationDatabase.Schulverwaltung.ToUpper()
                        || oldIsDual !=ConfigurationDatabase.pgASVDualflag )//zwischen SchILD und anderen immer einen Neustart durchführen
                    {
                        try
                        {
                            IDialogService _dialogService = _container.Resolve<IDialogService>();
                            // When both database files exist, the user is told and the application
                            // closes after the try. When a file is missing and the old program was
                            // SCHILD, only an invalid-path message appears and nothing closes.
                            // Otherwise the application closes at once, and an exception is logged
                            // and returns false without closing.
                            if (File.Exists(vm.config.NetzwerkpfadInventory) && File.Exists(vm.config.NetzwerkpfadSchild))
                            {
                                _dialogService.ShowMessage(
                                    "Inventory wird beendet, um die Datenbank zu wechseln.",
                                    "Inventory wird beendet.\nBitte neu starten.",
                                    DialogButton.OK,
                                    DialogImage.Information
                                    );
                            }
                            else if (oldSV.ToUpper() == "SCHILD")
                            {
                                _dialogService.ShowMessage(
                                    "Der Pfad zur Datenbank ist ungültig!",
                                    "Pfad ungültig.",
                                    DialogButton.OK,
                                    DialogImage.Information
                                    );

                                return false;
                            }
                            else
                            {
                                _dialogService.ShowMessage(
                                    "Inventory wird beendet, um die Datenbank zu wechseln.",
                                    "Inventory wird beendet.\nBitte neu starten.",
                                    DialogButton.OK,
                                    DialogImage.Information
                                    );
                                eveCloseInventory(null, null);
                                return false;
                            }
                        }
                        catch (Exception ex) { log.Error(ex); return false; }

                        // Reached only from the branch where both database files exist.
                        eveCloseInventory(null, null);
                        return false;
                    }

                    // The connection is reopened only when no restart was needed, and a failed
                    // InitConnection falls through to false. An error while handing the options to
                    // the configuration service is logged, and the method still returns true.
                    if (InitConnection())
                    {
                        try
                        {
                            IConfigurationService configservice = _container.Resolve<IConfigurationService>();
                            OptionenObj o = _container.Resolve<OptionenObj>("optio");
                            configservice.SetConfigurationOptionen(o);
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
                        return true;
                    }
                }
            }
            return false;
        }

        #endregion

        #region Methoden zur Aktionen und Navigation




        /// <summary>
        /// Drucklisten
        /// 1.  Methode EInDruckDruckliste() der Druckliste ausführen
        /// 2.  Die Bindung zur DB herstellen über ServiceDruck.
        ///     In dieser Klasse auch die PrintEngine initialisieren.
        /// </summary>
        private void PrintDruckliste(object sender, EventArgs e)
        {
            // Loads the print list's layout into dlv.Druckliste, then chooses the print arguments
            // from the list's category, its Id and the current navigator item. sender must be a
            // DrucklistenVorschau, or the cast throws.
            trvNavigatorVM vmNavi = _container.Resolve<trvNavigatorVM>();

            IPrintService printService = _container.Resolve<IPrintService>();
            DrucklistenVorschau dlv = (DrucklistenVorschau)sender;
           
                // Outside demo mode, the layout comes from the first active BU_Druckliste row
                // whose file name matches case-insensitively and whose description is ListnLabel.
                // If no row matches, dlv.Druckliste keeps its previous value. In demo mode the
                // file is read relative to the application's startup folder, and the read throws
                // if the file is missing.
                if (ConfigurationDatabase.GetSVPrg() != helpers.HostProgramm.demo)  //so gehts im Demo nicht. Im Demo hat man einen anderen Pfad zum Content-Ordner
                {
                    using (ModelDBInventory modelD = new ModelDBInventory())
                    {
                        est_Druckliste druckliste = 
                            modelD.BU_Druckliste.Where(s => s.filename.ToLower() == dlv.FileName.ToLower() && s.beschreibung == "ListnLabel" && s.aktiv == true).FirstOrDefault();
                        if(druckliste != null)
                        {
                            dlv.Druckliste= druckliste?.fileobj;
                        }
                    }
                }
                else
                {
                    dlv.Druckliste = File.ReadAllBytes(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, dlv.RelativPath));
                }
            
            
            InvBase item = vmNavi.aktuellesItem;
           
            // Automatic lists get the current item with no class, and the listed Ids print with
            // neither person nor class. Only the remaining lists need something selected in the
            // navigator.
            if (dlv.Kategorie == enumDrucklisteKategorie.automatisch)
            {
                printService.PrintDruckliste(dlv, item, null);          // Verwendung einer automatischen Druckliste
            }
            else if (dlv.Id == 4 || dlv.Id == 8||dlv.Id == 10 )
            {
                printService.PrintDruckliste(dlv, null, null);       //Liste offene Medien für alle Klassen kumuliert
            }
            else if (dlv.Id == 14 || dlv.Id == 26)
            {
                printService.PrintDruckliste(dlv, null, null);
            }
            else if (dlv.Id == 11 || dlv.Id == 15 || dlv.Id == 18 
                || dlv.Id == 19 || dlv.Id == 20 || dlv.Id == 22 
                || dlv.Id == 23 || dlv.Id == 24|| dlv.Id == 30
                || dlv.Id == 31 || dlv.Id == 34)
            {
                printService.PrintDruckliste(dlv, null, null);         // Liste: Barcodeetiketten offene Medien
            }
            else if (item != null)
            {

                // Types are compared exactly, so only Klasse and Gruppe are printed as their own
                // class. Any other item is cast to Person, and that cast throws if the item is not
                // a Person.
                if (item.GetType() == typeof(Klasse) || item.GetType() == typeof(Gruppe))
                {
                    printService.PrintDruckliste(dlv, item, (MetaKlasse)item);
                }
                else
                {
                    switch (((Person)item).personArt)
                    {
                        case PersonArt.LEHRER:
                            Lehrer l = (Lehrer)item;
                            printService.PrintDruckliste(dlv, l, null);
                            break;
                        case PersonArt.SCHUELER:
                            Schueler s = (Schueler)item;
                            // For students and interns, the class is looked up in the navigator
                            // through KlassenKZ and passed along with the person.
                            MetaKlasse k = vmNavi.GetKlasseOrGruppeByID(s.KlassenKZ);
                            printService.PrintDruckliste(dlv, s, k);
                            break;
                        case PersonArt.PRAKTIKANT:
                            Praktikant p = (Praktikant)item;
                            MetaKlasse k1 = vmNavi.GetKlasseOrGruppeByID(p.KlassenKZ);
                            printService.PrintDruckliste(dlv, p, k1);
                            break;
                        case PersonArt.UNBEKANNT:
                            _dialogService.ShowMessage(
                        "Diese Person ist unbekannt!", "Person auswählen!", DialogButton.OK, DialogImage.Error);
                            break;
                    }
                }

            }
            else
            {
                _dialogService.ShowMessage(
                    "Sie haben im Navigator nichts ausgewählt!", "Person auswählen!", DialogButton.OK, DialogImage.Error);
            

            }
        }
        private void DesignDruckliste(object sender, EventArgs e)
        {
            // Designing needs the devadm role, and a null current user also ends in the error
            // message. With the role, the same PrintDruckliste path runs, so designing and
            // printing share layout loading and argument choice.
            Users user = _container.Resolve<OptionenObj>("optio").aktuellerUser;
            UserRole userrole = user?.rollen.Where(r => r.roleident == (int)eRoles.devadm).FirstOrDefault();
            if (userrole != null) PrintDruckliste(sender, e);
            else _dialogService.ShowMessage(
                "Sie haben nicht das Recht den Designer zu benutzen!", "Wenden Sie sich an Ihren Administrator!", DialogButton.OK, DialogImage.Error);
        }

            #endregion

        #region Methoden für Mahnwesen aufrufen und vorbereiten

        private void ShowViewMahnwesen()
        {

            Users user = _container.Resolve<OptionenObj>("optio").aktuellerUser;
            // The page opens only for users with the maha role. Without it, nothing happens and no
            // message is shown.
            UserRole userrole = user?.rollen.Where(r => r.roleident == (int)eRoles.maha)?.FirstOrDefault();
            if (userrole != null)
            {


                _AktuellerView = InventoryFunktionen.MAHNWESEN;
                Mahnwesen dlg = _container.Resolve<Mahnwesen>();
                MahnwesenVM vm = _container.Resolve<MahnwesenVM>();
                vm.AnmeldenAnCommands();
                if (NavigatorSelectedItem != null)
                {
                    // Type names are compared as full strings, so only these four exact types hand
                    // the person to the view model. Any other selected type is ignored.
                    if (NavigatorSelectedItem.GetType().ToString() == "Entities.Schueler" ||
                        NavigatorSelectedItem.GetType().ToString() == "Entities.Lehrer" ||
                        NavigatorSelectedItem.GetType().ToString() == "Entities.Praktikant" ||
                        NavigatorSelectedItem.GetType().ToString() == "Entities.Person"
                        )
                    {
                        vm.SetSelectedPerson((Person)NavigatorSelectedItem);
                    }
                }
                // Navigates the main frame instead of opening a window. InitMahnwesen has to run
                // first so that Resolve returns the registered view whose DataContext it set.
                _myBase.FrameMain.Navigate(dlg);
            }
        }
        private void InitMahnwesen()
        {
            // Registers the page and its view model as container instances and connects them, so
            // later Resolve calls in ShowViewMahnwesen get this same pair.
            Mahnwesen dlg = _container.Resolve<Mahnwesen>();
            _container.RegisterInstance<Mahnwesen>(dlg);
            MahnwesenVM vm = _container.Resolve<MahnwesenVM>();
            _container.RegisterInstance<MahnwesenVM>(vm);
            dlg.DataContext = vm;


        }
        #endregion

        #region Methoden Bestand der verkauften Lernmittel

        private void ShowViewBestandExempVerk()
        {

            Users user = _container.Resolve<OptionenObj>("optio").aktuellerUser;
            // Guarded by the same maha role as the Mahnwesen page, and it also does nothing
            // without that role.
            UserRole userrole = user?.rollen.Where(r => r.roleident == (int)eRoles.maha)?.FirstOrDefault();
            if (userrole != null)
            {


                _AktuellerView = InventoryFunktionen.BESTANDEXEMPLARE;
                BestandExempVerk dlg = _container.Resolve<BestandExempVerk>();
                BestandExempVerkVM vm = _container.Resolve<BestandExempVerkVM>();
                vm.AnmeldenAnCommands();

                _myBase.FrameMain.Navigate(dlg);
            }

        }

        private void InitBestandExempVerk()
        {
            BestandExempVerk dlg = _container.Resolve<BestandExempVerk>();
            _container.RegisterInstance<BestandExempVerk>(dlg);
            BestandExempVerkVM vm = _container.Resolve<BestandExempVerkVM>();
            _container.RegisterInstance<BestandExempVerkVM>(vm);
            // Besides registering the pair, this routes person selection from the page to the
            // navigator and starts the print-list manager from the view model.
            // ShowDrucklistenManager then takes the event sender's ToString() as the variant.
            trvNavigatorVM vmNavi = _container.Resolve<trvNavigatorVM>();
            dlg.SendSelectPerson += new EventHandler(vmNavi.SelectPersonViaExemplarFromOutside);
            vm.eveStartDrucklistenManager += new EventHandler(ShowDrucklistenManager);

            dlg.DataContext = vm;


        }

        #endregion

        #region Methoden für MahnwesenCLose aufrufen und vorbereiten

        private void ShowViewMahnwesenCloseVorgang(List<MahnwesenObj> listMahnObjs)
        {
            InitMahnwesenCloseVorgang();
            MahnwesenVorgangClose dlg = _container.Resolve<MahnwesenVorgangClose>();
            MahnwesenVorgangCloseVM vm = _container.Resolve<MahnwesenVorgangCloseVM>();
            dlg.DataContext = vm;
            vm.AnmeldenAnCommands();
            // The processes to close are handed over after the view model subscribes to its
            // commands. The dialog result is not read afterwards.
            vm.SetListVorgangToClose(listMahnObjs);
            dlg.Title = "Verbuchungsart";
            dlg.ShowDialog();

        }

        private void InitMahnwesenCloseVorgang()
        {
            // muss nicht initialisiert werden
        }

        #endregion

        #region create new Group and Parcel
        private void ShowViewNeueGruppe(object sender, EventArgs e)
        {
            _AktuellerView = InventoryFunktionen.MWNEUEGRUPPE;
            NeueGruppe dlg = _container.Resolve<NeueGruppe>();
            NeueGruppeVM vm = _container.Resolve<NeueGruppeVM>();
            dlg.DataContext = vm;
            // sender must be a GruppenVM, or the cast throws. A current group is handed over for
            // editing, while a null group starts a new one.
            if (((GruppenVM)sender).aktuelleGruppe != null)
            {
                vm.SetEditableGruppe(((GruppenVM)sender).aktuelleGruppe);
            }
            dlg.ShowDialog();
            if (dlg.DialogResult.HasValue)
            {
                if (dlg.DialogResult.Value)
                {
                    Gruppe neueGruppe = vm.NeueGruppe;
                    IGruppenService gs = _container.Resolve<IGruppenService>();
                    // A null or empty Id means a new group, which is inserted and added to the
                    // navigator. Otherwise the existing group is updated, and in both cases the
                    // groups view is shown again.
                    if (string.IsNullOrEmpty(neueGruppe.Id))
                    {
                        gs.InsertGruppe(neueGruppe);
                        _container.Resolve<trvNavigatorVM>().SetNewGroupToNavi(neueGruppe);
                    }
                    else
                    {
                        gs.UpdateGruppe(neueGruppe);
                    }
                    ShowViewGruppen();
                }
            }
        }

        private void ShowViewNeueExemplare(object sender, EventArgs e)
        {
            _AktuellerView = InventoryFunktionen.BESTANDEXEMPLARE2;
            NeueExemplare dlg = _container.Resolve<NeueExemplare>();
            NeueExemplareVM vm = _container.Resolve<NeueExemplareVM>();
            // e must be ExemplareListEventArgs, or the cast throws. After the dialog closes,
            // whatever its result, the stock view model reloads its copies.
            ExemplareListEventArgs args = (ExemplareListEventArgs)e;

            vm.SetAnzahlExemplare(args.ListExemplare, args.aktuellesLernmittel);

            dlg.DataContext = vm;
            dlg.ShowDialog();
            BestandVM vmBest = _container.Resolve<BestandVM>();
            vmBest.ExemplareGetAndMap();
        }
        /// <summary>
        /// Anzeige des Auswahldialogs für den Zeitraum der zu anzuzeigenden verkaufteen Lernmittel.
        /// </summary>
        /// <param name="sender">BestandExemparreVM</param>
        /// <param name="e">LernmittelListEventArgs</param>
        private void ShowViewExemplareVerkauft(object sender, EventArgs e)
        {
            _AktuellerView = InventoryFunktionen.BESTANDEXEMPLARE3;
            BestandVerkaufteExemplare dlg = _container.Resolve<BestandVerkaufteExemplare>();
            BestandVerkaufteExemplareVM vm = _container.Resolve<BestandVerkaufteExemplareVM>();
            LernmittelListEventArgs args = (LernmittelListEventArgs)e;
            dlg.DataContext = vm;
            // DateTime.MinValue means no range has been chosen yet. After the first use, the last
            // from and to dates are offered again, and they are stored back whatever the dialog
            // result.
            if (_VonBestandVerkaufteExemplare != DateTime.MinValue)//merkt sich den verwendeten Bereich.
            {
                vm.selectedDate = _VonBestandVerkaufteExemplare;
                vm.selectedDateBis = _BisBestandVerkaufteExemplare;
            }
            dlg.ShowDialog();
            _VonBestandVerkaufteExemplare = vm.selectedDate;
            _BisBestandVerkaufteExemplare = vm.selectedDateBis;
        }

        private void ShowViewNeuesPaket(object sender, EventArgs e)
        {
            _AktuellerView = InventoryFunktionen.MWNEUEPAKET;
            NeuesPaket dlg = _container.Resolve<NeuesPaket>();
            NeuesPaketVM vm = _container.Resolve<NeuesPaketVM>();
            dlg.DataContext = vm;
            // A non-null sender is the Paket to edit, and null starts a new package. On
            // confirmation the package is saved or updated, the package list is reloaded and the
            // packages view is shown.
            if (sender != null)
            {
                vm.SetEditablePaket((Paket)sender);
            }
            dlg.ShowDialog();
            if (dlg.DialogResult.HasValue)
            {
                if (dlg.DialogResult.Value)
                {
                    _container.Resolve<IPaketeService>().SaveUpdatePaket(vm.NeuesPaket);

                    _container.Resolve<PaketeVM>().GetPaketAlle();
                    ShowViewPakete();
                }
            }
        }
        #endregion


    }
}
