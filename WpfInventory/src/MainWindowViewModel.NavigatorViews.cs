/*
 * Wires the main window's three frames to their views and view models through the Unity container,
 * and passes navigator selections on to those view models. Each feature has an Init method and a
 * ShowView method. The Init method resolves the page and its view model, binds them and registers
 * them as instances, so later Resolve calls return those same configured objects. The ShowView
 * method records the view in _AktuellerView, subscribes commands and navigates FrameMain.
 * NavigatorNewItemSelected reads _AktuellerView to decide which view models get the new tree
 * selection, so the view must be switched before selections arrive.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EFDBConnection.GetData;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using Unity;
using Unity.Resolution;
using WpfInventory.Common;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Views;
using WpfInventory.Views.Navig;

namespace WpfInventory {
    public partial class MainWindowViewModel : ObservableObject {

        /// <summary>
        /// Asks ConnectionFactory for a connection string and reports splash progress while it
        /// does. The exact result "Download update" starts the update download and then closes the
        /// resolved MainWindow. Any other result, including that one, is returned to the caller
        /// unchanged after the splash progress call.
        /// </summary>
        private string CheckDBConnection() {
            IConfigurationService _configurationService = _container.Resolve<IConfigurationService>();
            var conFac = new ConnectionFactory(_configurationService, _configurationDatabase);
            string connection = conFac.TryGetConnection(CountSplashProgressBar);

            if (connection == "Download update") {
                IInventoryServerLookup _serverLookup = null;
                Lizenzierung _lizenzierung = new Lizenzierung(_configurationService, _serverLookup, _configurationDatabase);
                List<String> connections = new List<string>();
                // This single message is the only entry in the list passed to
                // DownloadInventoryUpdate.
                connections.Add("Inventory benötigt ein Update um wieder zu funktionieren.");

                DownloadInventoryUpdate(_lizenzierung, connections);

                // Closing happens after the download call returns, so the update path runs before
                // the window goes away.
                MainWindow mainWindowView = _container.Resolve<MainWindow>();
                mainWindowView.Close();
            }

            CountSplashProgressBar(32, "");

            return connection;
        }

        /// <summary>
        /// Raised once on entry to InitNavigator and once on exit. After a call that completes, it
        /// has grown by two. An exception thrown inside InitNavigatorStart leaves it odd.
        /// </summary>
        private int preventNavDoubleInit { get; set; }
        /// <summary>
        /// Starts the navigator only when the needed selection exists. With the Navigator host
        /// program, both aktuelleSchule and aktuellesSchuljahr must be set. Any other host only
        /// needs aktuellesSchuljahr. Otherwise it just logs and the navigator frame stays
        /// unchanged.
        /// </summary>
        private void InitNavigator() {
            preventNavDoubleInit++;
            if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.Navigator) {
                if (aktuelleSchule != null && aktuellesSchuljahr != null) {
                    this.InitNavigatorStart();
                } else {
                    ObservableObject.log.Info("Kein Navigatorstart. aktuelleSchule oder Schuljahr null");
                }
            } else { 
                if (aktuellesSchuljahr != null) {
                    this.InitNavigatorStart();
                } else {
                    ObservableObject.log.Info("Kein Navigatorstart. Not ASV");
                }
                
            }
            preventNavDoubleInit++;
        }

        /// <summary>
        /// Loads the class structure for the current school and school year, passing the licence
        /// flag and two progress-bar callbacks so the loader can drive the status bar. It then
        /// fills the tree view model and shows the Navigator page. This relies on
        /// InitNavigatorCreate having registered both objects; otherwise Resolve would hand back
        /// fresh instances with no DataContext link.
        /// </summary>
        private void InitNavigatorStart() {
            CountSplashProgressBar(46, "Lade Klassenstruktur...");
            ObservableObject.log.Info("Init Navigator started." + ConfigurationDatabase.GetSVPrg().ToString());

            InitNavigatorEF initNavigatorEF = _container.Resolve<InitNavigatorEF>();
            List<Entities.MetaKlasse> klassen = initNavigatorEF.GetStructure(aktuelleSchule, aktuellesSchuljahr,	_configurationDatabase.LizenzValide, SetProgressBarValue, SetProgressBarMaxValue);

            CountSplashProgressBar(99, "Lade Klassenstruktur...Fertig");
            trvNavigatorVM _trvNavigatorVM = _container.Resolve<trvNavigatorVM>();
            // The tree view model takes an array, so the loaded list is copied once here.
            _trvNavigatorVM.InitNavigatorWithSchuljahr(klassen.ToArray());
            Navigator m_Navigator = _container.Resolve<Navigator>();

            _myBase.FrameNavigator.Navigate(m_Navigator);
        }
        /// <summary>
        /// Registers the Navigator page and trvNavigatorVM as container instances and binds them.
        /// This lets every later Resolve, including those in InitNavigatorStart, InitSuchen and
        /// NavigatorNewItemSelected, share one tree. A failure is logged and leaves the navigator
        /// unbound.
        /// </summary>
        private void InitNavigatorCreate() {
            try {
                Navigator m_Navigator = _container.Resolve<Navigator>();
                _container.RegisterInstance(m_Navigator);
                trvNavigatorVM _trvNavigatorVM = _container.Resolve<trvNavigatorVM>();
                _container.RegisterInstance(_trvNavigatorVM);
                m_Navigator.DataContext = _trvNavigatorVM;
            } catch (Exception exc) {
                ObservableObject.log.Error(exc);
                return;
            }
        }


        public void KillContainerRegistration(System.Type typVonInstance) {
            ObservableObject.log.Debug("not implemented 98ewtshiawzir");
        }
        private InvBase NavigatorSelectedItem { get; set; }
        /// <summary>
        /// Event-handler entry point that discards the bool result of NavigatorNewItemSelected.
        /// </summary>
        public void NavigatorNewItemSelectedEVE(object sender, InvBase e) {
            NavigatorNewItemSelected(sender, e);
        }
        /// <summary>
        /// Dispatches on the exact runtime type name of sender, so subclasses of these view models
        /// match no branch. The names differ, so at most one branch runs. KlaGrupVM and PersonVM
        /// selections are stored in NavigatorSelectedItem and pushed to the booking and properties
        /// view models, plus whichever feature view model _AktuellerView names. A
        /// MainWindowViewModel sender instead asks the tree to select e and returns that call's
        /// result. Every other path returns true.
        /// </summary>
        private bool NavigatorNewItemSelected(object sender, InvBase e) {
            if (sender.GetType().ToString() == "WpfInventory.Views.Navig.KlaGrupVM") {
                NavigatorSelectedItem = ((KlaGrupVM)sender).KlasseOderGruppe;
                PersonPropertiesVM _personPropertiesVM = _container.Resolve<PersonPropertiesVM>();
                _personPropertiesVM.SetOptionen(_container.Resolve<OptionenObj>("optio"));
                // The class or group selection is cast to MetaKlasse here, so KlasseOderGruppe
                // must hold a MetaKlasse or this throws InvalidCastException.
                _personPropertiesVM.SetSelectedKlasse((MetaKlasse)NavigatorSelectedItem);
                VorgangBuchenVM _vorgangBuchenVM = _container.Resolve<VorgangBuchenVM>("VorgBvm");
                _vorgangBuchenVM.SetSelectedInvBaseObj(NavigatorSelectedItem);

                if (_AktuellerView == InventoryFunktionen.Mahnwesen) {
                    if (NavigatorSelectedItem.GetType() == typeof(Person)) {
                        MahnwesenVM _mahnwesenVM = _container.Resolve<MahnwesenVM>();
                        _mahnwesenVM.SetSelectedPerson((Person)NavigatorSelectedItem);
                    } else { 
                        MahnwesenVM _mahnwesenVM = _container.Resolve<MahnwesenVM>();
                        _mahnwesenVM.SetSelectedPerson(null);
                        _mahnwesenVM.SetSelectedKlasse((MetaKlasse)NavigatorSelectedItem);
                    }
                }

                // The print-list database view model is updated either when it is the current view
                // or when _aktViewDLM is set, so it can follow selections while another view is
                // active.
                if (_AktuellerView == InventoryFunktionen.DrucklistenDB || _aktViewDLM != null) {
                    DrucklistenDbVM _drucklistenDbVM = _container.Resolve<DrucklistenDbVM>();
                    _drucklistenDbVM.SetSelectedKlasse((MetaKlasse)NavigatorSelectedItem);
                }
                if (_AktuellerView == InventoryFunktionen.Drucklisten) {
                    if (NavigatorSelectedItem.GetType() == typeof(InvBase)) {
                        DrucklistenVM _drucklistenVM = _container.Resolve<DrucklistenVM>();
                        _drucklistenVM.SetNewPerson(NavigatorSelectedItem);
                    }
                }
            }
            // A person selection always updates the booking and properties view models. Mahnwesen,
            // Logbuch, Drucklisten, DrucklistenDB and Dokumente each get the person only while
            // that view is current.
            if (sender.GetType().ToString() == "WpfInventory.Views.Navig.PersonVM") {
                NavigatorSelectedItem = ((PersonVM)sender).objPerson;
                VorgangBuchenVM _vorgangBuchenVM = _container.Resolve<VorgangBuchenVM>("VorgBvm");
                _vorgangBuchenVM.SetSelectedInvBaseObj(NavigatorSelectedItem);
                PersonPropertiesVM _personPropertiesVM = _container.Resolve<PersonPropertiesVM>();
                _personPropertiesVM.SetOptionen(_container.Resolve<OptionenObj>("optio"));
                _personPropertiesVM.SetSelectedPerson((Person)NavigatorSelectedItem);
                if (_AktuellerView == InventoryFunktionen.Mahnwesen) {
                    MahnwesenVM _mahnwesenVM = _container.Resolve<MahnwesenVM>();
                    _mahnwesenVM.SetSelectedPerson((Person)NavigatorSelectedItem);
                }
                if (_AktuellerView == InventoryFunktionen.Logbuch) {
                    LogbuchVM _logbuchVM = _container.Resolve<LogbuchVM>();
                    _logbuchVM.SetNewPerson(NavigatorSelectedItem);
                }
                if (_AktuellerView == InventoryFunktionen.Drucklisten) {
                    DrucklistenVM _drucklistenVM = _container.Resolve<DrucklistenVM>();
                    _drucklistenVM.SetNewPerson(NavigatorSelectedItem);
                }
                if (_AktuellerView == InventoryFunktionen.DrucklistenDB || _aktViewDLM != null) {
                    DrucklistenDbVM _drucklistenDbVM = _container.Resolve<DrucklistenDbVM>();
                    // The enclosing class is read from the PersonVM's Parent, which must be a
                    // KlaGrupVM or the cast throws. The print list then receives both the person
                    // and the class.
                    MetaKlasse klasse = ((KlaGrupVM)((PersonVM)sender).Parent).KlasseOderGruppe;
                    _drucklistenDbVM.SetNewPerson(NavigatorSelectedItem, klasse);
                }
                if (_AktuellerView == InventoryFunktionen.Dokumente) {
                    DokumenteVM _dokumenteVM = _container.Resolve<DokumenteVM>();
                    _dokumenteVM.SetSelectedPerson((Person)NavigatorSelectedItem);
                }
            }

            // The request comes from this view model itself, so it is forwarded to the tree, which
            // selects the item and reports success.
            if (sender.GetType().ToString() == "WpfInventory.MainWindowViewModel")
				return _container.Resolve<trvNavigatorVM>().SelectItemFromOutside(e, new System.EventArgs());

			// A learning-material selection is only recorded; no view model is notified here.
			if (sender.GetType().ToString() == "WpfInventory.Views.Navig.LernmittelVM") {
                NavigatorSelectedItem = ((LernmittelVM)sender).Lernmittel;
            }

            return true;

        }
        /// <summary>
        /// Builds the function bar. It hands FunktionenVM one delegate per ShowView method, so its
        /// buttons switch the main frame through this class. The bar's DataContext is bound before
        /// it is shown in FrameFunktionen. Exceptions are logged at debug level and leave the bar
        /// unshown.
        /// </summary>
        private void InitFunktionen() {
            try {
                Funktionen _funktionen = _container.Resolve<Funktionen>();
                FunktionenVM _funktionenVM = _container.Resolve<FunktionenVM>();
                _funktionenVM.Optionen = _container.Resolve<OptionenObj>("optio");
                _funktionenVM.AnmeldenAnCommands();
                _funktionenVM.actShowBestand = this.ShowViewBestand;
                _funktionenVM.actShowAusgabe = this.ShowViewBuchenVergabe;
                _funktionenVM.actShowGruppen = this.ShowViewGruppen;
                _funktionenVM.actShowLogbuch = this.ShowViewLogbuch;
                _funktionenVM.actShowDrucklisten = this.ShowViewDrucklisten;
                _funktionenVM.actShowMahnwesen = this.ShowViewMahnwesen;
                _funktionenVM.actShowBestandExempVerk = this.ShowViewBestandExempVerk;
                _funktionenVM.actShowAusgemustert = this.ShowViewAusgemustert;
                _funktionenVM.actShowPakete = this.ShowViewPakete;
                _funktionenVM.actShowSuchen = this.ShowViewSuchen;
                _funktionenVM.actShowOrte = this.ShowViewOrte;
                _funktionenVM.actShowDokumente = this.ShowViewDokumente;
                _funktionen.DataContext = _funktionenVM;
                _myBase.FrameFunktionen.Navigate(_funktionen);
            }
            catch (System.Exception exc) {
                ObservableObject.log.Debug(exc);
            }
        }

        /// <summary>
        /// Shows the stock view and returns its view model. Navigation and command subscription
        /// happen before ExemplareGetAndMap loads the data, and the view model is returned after
        /// that load finishes.
        /// </summary>
        private BestandVM ShowViewBestand() {
            _AktuellerView = InventoryFunktionen.Bestand;
            Bestand bestand = _container.Resolve<Bestand>();
            BestandVM bestandVM = _container.Resolve<BestandVM>();
            _myBase.FrameMain.Navigate(bestand);
            bestandVM.AnmeldenAnCommands();
            FunktionenVM funktionenVM = _container.Resolve<FunktionenVM>();
            funktionenVM.SetColorToButton(4);
            bestandVM.ExemplareGetAndMap();
            return bestandVM;
        }
        /// <summary>
        /// Binds the registered Bestand page and BestandVM and reads both data-grid configurations.
        /// It gives the view model its host page and forwards the view model's status-bar events to
        /// this class's handlers. InitSuchen resolves BestandVM, so it needs this to run first to
        /// share the same instance.
        /// </summary>
        private void InitBestand() {
            Bestand bestand = _container.Resolve<Bestand>();
            _container.RegisterInstance(bestand);
            BestandVM bestandVM = _container.Resolve<BestandVM>();
            _container.RegisterInstance(bestandVM);
            bestand.DataContext = bestandVM;
            bestand.DataGrid_ReadConfigExemplare();
            bestand.DataGrid_ReadConfigBestand();
            bestandVM._myHoster = bestand;
            bestandVM.eveSetMaxValStatusBar += this.eveSetMaxValStatusBar;
            bestandVM.eveTriggerStatusBarValue += this.eveTriggerStatusBarValue;
        }

        /// <summary>
        /// Only a current user holding a role whose roleident equals UserRole.ADMIN gets the
        /// retired-items view. With no such role, or no current user, nothing changes and null is
        /// returned. The view is refreshed before it is bound and shown.
        /// </summary>
        private AusgemustertVM ShowViewAusgemustert() {
            OptionenObj _selOpt = _container.Resolve<OptionenObj>("optio");
            Users aktuellerUser = _selOpt.aktuellerUser;
            // The null-conditional yields null when aktuellerUser is null, which takes the denied
            // path.
            UserRole userRoles = aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault();
            if (userRoles != null) {
                _AktuellerView = InventoryFunktionen.Ausgemustert;
                Ausgemustert _ausgemustert = _container.Resolve<Ausgemustert>();
                AusgemustertVM _ausgemustertVM = _container.Resolve<AusgemustertVM>();
                _ausgemustertVM.RefreshView();
                _ausgemustert.DataContext = _ausgemustertVM;
                _myBase.FrameMain.Navigate(_ausgemustert);
                _ausgemustertVM.AnmeldenAnCommands();
                FunktionenVM funktionenVM = _container.Resolve<FunktionenVM>();
                funktionenVM.SetColorToButton(11);
                return _ausgemustertVM;
            }
            return null;
        }

        private void ShowViewSuchen() {
            _AktuellerView = InventoryFunktionen.Suchen;
            Suchen suchen = _container.Resolve<Suchen>();
            SuchenVM _suchenVM = _container.Resolve<SuchenVM>();
            _suchenVM.AnmeldenAnCommands();
            _myBase.FrameMain.Navigate(suchen);
            FunktionenVM funktionenVM = _container.Resolve<FunktionenVM>();
            funktionenVM.SetColorToButton(2);
        }
        /// <summary>
        /// Connects the search view model to two search sources: the navigator tree's
        /// SucheNavigator and BestandVM's SearchLernmittel. Both are resolved here, so they should
        /// already be registered instances for the search to use the live tree and stock data.
        /// </summary>
        private void InitSuchen() {
            BestandVM bestandVM = _container.Resolve<BestandVM>();
            trvNavigatorVM navigVM = _container.Resolve<trvNavigatorVM>();
            Suchen suchenVM = _container.Resolve<Suchen>();
            _container.RegisterInstance(suchenVM);
            SuchenVM _suchenVM = _container.Resolve<SuchenVM>();
            _container.RegisterInstance(_suchenVM);
            suchenVM.DataContext = _suchenVM;
            _suchenVM.GetSearchResultsNavig = navigVM.SucheNavigator;
            _suchenVM.GetSearchResultsBesta = bestandVM.SearchLernmittel;
        }


        /// <summary>
        /// Shows the log for whichever person the properties view model currently holds. This way
        /// switching to the log keeps the last navigator selection, and later person selections
        /// reach it through NavigatorNewItemSelected.
        /// </summary>
        private void ShowViewLogbuch() {
            _AktuellerView = InventoryFunktionen.Logbuch;
            Logbuch _logbuch = _container.Resolve<Logbuch>();
            LogbuchVM _logbuchVM = _container.Resolve<LogbuchVM>();
            PersonPropertiesVM _personPropertiesVM = _container.Resolve<PersonPropertiesVM>();
            _personPropertiesVM.SetOptionen(_container.Resolve<OptionenObj>("optio"));
            _logbuchVM.AnmeldenAnCommands();
            _logbuchVM.SetNewPerson(_personPropertiesVM.AktuellesPersObjekt);
            _myBase.FrameMain.Navigate(_logbuch);
        }
        private void InitLogbuch() {
            Logbuch _logbuch = _container.Resolve<Logbuch>();
            _container.RegisterInstance(_logbuch);
            LogbuchVM _logbuchVM = _container.Resolve<LogbuchVM>();
            _container.RegisterInstance(_logbuchVM);
            _logbuch.DataContext = _logbuchVM;
        }
        private void ShowViewGruppen() {
            _AktuellerView = InventoryFunktionen.Gruppen;
            Gruppen _gruppen = _container.Resolve<Gruppen>();
            GruppenVM _gruppenVM = _container.Resolve<GruppenVM>();
            _gruppenVM.AnmeldenAnCommands();
            _gruppenVM.InitGruppenWithValues();
            _myBase.FrameMain.Navigate(_gruppen);
        }
        /// <summary>
        /// Binds the group page to a resolved GruppenVM. ShowViewGruppen fills its values each time
        /// it is shown.
        /// </summary>
        private void InitGruppen() {
            Gruppen _gruppen = _container.Resolve<Gruppen>();
            _container.RegisterInstance(_gruppen);
            GruppenVM _gruppenVM = _container.Resolve<GruppenVM>();
            _gruppen.DataContext = _gruppenVM;
        }

        /// <summary>
        /// Shows the messages page in its own frame and sets that frame's row to a one-pixel
        /// GridLength before navigating. It then registers the page and view model as instances.
        /// </summary>
        private void ShowViewMessages() {
            Messages _messages = _container.Resolve<Messages>();
            MessagesVM _messagesVM = _container.Resolve<MessagesVM>();
            this.heightFrameMessages = new System.Windows.GridLength(1.0);
            _myBase.FrameMessages.Navigate(_messages);
            _container.RegisterInstance(_messages);
            _container.RegisterInstance(_messagesVM);
        }
        private void InitMessages() {
            Messages _messages = _container.Resolve<Messages>();
            _container.RegisterInstance(_messages);
            MessagesVM _messagesVM = _container.Resolve<MessagesVM>();
            _container.RegisterInstance(_messagesVM);
            _messages.DataContext = _messagesVM;
        }

        /// <summary>
        /// Uses the same named registrations "VorgB" and "VorgBvm" as NavigatorNewItemSelected.
        /// That makes the page shown here and the view model receiving selections the same objects.
        /// The DataContext is rebound on every call.
        /// </summary>
        private void ShowViewBuchenVergabe() {
            _AktuellerView = InventoryFunktionen.BuchungenVergaben;
            VorgangBuchen vorgangBuchen = _container.Resolve<VorgangBuchen>("VorgB");
            VorgangBuchenVM _vorgBVM = _container.Resolve<VorgangBuchenVM>("VorgBvm");
            vorgangBuchen.DataContext = _vorgBVM;
            _vorgBVM.AnmeldenAnCommands();
            _myBase.FrameMain.Navigate(vorgangBuchen);
        }
        /// <summary>
        /// Also sets _AktuellerView to the booking view, so after initialisation, selections are
        /// routed as if that view were current until another view is shown.
        /// </summary>
        private void InitBuchenVergabe() {
            _AktuellerView = InventoryFunktionen.BuchungenVergaben;
            VorgangBuchen vorgangBuchen = _container.Resolve<VorgangBuchen>("VorgB");
            VorgangBuchenVM _vbVM = _container.Resolve<VorgangBuchenVM>("VorgBvm");
            vorgangBuchen.DataContext = _vbVM;
            vorgangBuchen.DataGrid_ReadConfig();
        }

        /// <summary>
        /// Loads all packages before subscribing commands and showing the page. Each call reloads
        /// the list.
        /// </summary>
        private void ShowViewPakete() {
            _AktuellerView = InventoryFunktionen.Pakete;
            Pakete pakete = _container.Resolve<Pakete>();
            PaketeVM paketeVM = _container.Resolve<PaketeVM>();
            paketeVM.GetPaketAlle();
            paketeVM.AnmeldenAnCommands();
            _myBase.FrameMain.Navigate(pakete);
        }
        private void InitPakete() {
            Pakete paket = _container.Resolve<Pakete>();
            PaketeVM paketeVM = _container.Resolve<PaketeVM>();
            paket.DataContext = paketeVM;
            _container.RegisterInstance(paket);
            _container.RegisterInstance(paketeVM);
        }

        /// <summary>
        /// Subscribes commands, then reloads all locations, before the page is shown.
        /// </summary>
        private void ShowViewOrte() {
            _AktuellerView = InventoryFunktionen.Orte;
            Orte ort = _container.Resolve<Orte>();
            OrteVM orteVM = _container.Resolve<OrteVM>();
            orteVM.AnmeldenAnCommands();
            orteVM.GetOrteAlle();
            _myBase.FrameMain.Navigate(ort);
        }
        private void InitOrte() {
            Orte ort = _container.Resolve<Orte>();
            OrteVM orteVM = _container.Resolve<OrteVM>();
            ort.DataContext = orteVM;
            _container.RegisterInstance(ort);
            _container.RegisterInstance(orteVM);
        }

        private void ShowViewDrucklisten() {
            _AktuellerView = InventoryFunktionen.Drucklisten;
            Drucklisten drucklisten = _container.Resolve<Drucklisten>();
            DrucklistenVM drucklistenVM = _container.Resolve<DrucklistenVM>();
            drucklistenVM.AnmeldenAnCommands();
            _myBase.FrameMain.Navigate(drucklisten);
        }
        /// <summary>
        /// Registers the print-list page and view model so ShowViewDrucklisten and
        /// NavigatorNewItemSelected resolve the same pair.
        /// </summary>
        private void InitDrucklisten() {
            Drucklisten drucklisten = _container.Resolve<Drucklisten>();
            DrucklistenVM drucklistenVM = _container.Resolve<DrucklistenVM>();
            drucklisten.DataContext = drucklistenVM;
            _container.RegisterInstance(drucklisten);
            _container.RegisterInstance(drucklistenVM);
        }
        private void InitDokumente() {
            Dokumente dokumente = _container.Resolve<Dokumente>();
            DokumenteVM dokumenteVM = _container.Resolve<DokumenteVM>();
            dokumente.DataContext = dokumenteVM;
            _container.RegisterInstance(dokumente);
            _container.RegisterInstance(dokumenteVM);
        }
        /// <summary>
        /// The documents view opens only for a user with a role whose roleident equals
        /// enuRoles.allowMahnwesen cast to int.
        /// </summary>
        private void ShowViewDokumente() {
            _AktuellerView = InventoryFunktionen.Dokumente;
            Users aktuellerUser = _container.Resolve<OptionenObj>("optio")?.aktuellerUser;
            UserRole userRoles = aktuellerUser?.rollen.Where(r => r.roleident == (int)enuRoles.allowMahnwesen).FirstOrDefault();
            if (userRoles != null) {
                _AktuellerView = InventoryFunktionen.Dokumente;
                Dokumente dokumente = _container.Resolve<Dokumente>();
                DokumenteVM dokumenteVM = _container.Resolve<DokumenteVM>();
                dokumenteVM.AnmeldenAnCommands();
                if (NavigatorSelectedItem != null) {
                    // The type-name check matches only these four exact runtime types. Any other
                    // selection, such as a class or group, opens the documents view without a
                    // selected person.
                    if (NavigatorSelectedItem.GetType().ToString() == "Entities.Schueler"
                        || NavigatorSelectedItem.GetType().ToString() == "Entities.Praktikant"
                        || NavigatorSelectedItem.GetType().ToString() == "Entities.Lehrer"
                        || NavigatorSelectedItem.GetType().ToString() == "Entities.Person") {
                        dokumenteVM.SetSelectedPerson((Person)NavigatorSelectedItem);
                    }
                }
                _myBase.FrameMain.Navigate(dokumente);
            }
        }
        /// <summary>
        /// Adapter with an event-handler signature that opens the options view.
        /// </summary>
        private void ShowViewOptionen(object sender, System.EventArgs e) {
            ShowViewOptionen();
        }
    }
}
