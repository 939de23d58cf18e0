using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using Unity;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Views;
using WpfInventory.Views.Navig;
using InventoryBibliothek;
using EFDBConnection;
using EFEntities;
using Entities;
using InterfacesService;
using IDialogService = InterfacesService.IDialogService;
using DialogButton = InterfacesService.DialogButton;
using DialogImage = InterfacesService.DialogImage;
using System.Linq;
using System.IO;
using WpfInventory.Helpers;
using Business;
using EFDBConnection.GetData;

namespace WpfInventory
{
    public partial class MainWindowViewModel : ObservableObject
    {
        /// <summary>
        /// Opens the location dialog modally. A non-null sender is cast to Ort and edited; a null
        /// sender creates a new location. Any other sender type throws InvalidCastException at the
        /// cast.
        /// </summary>
        private void ShowViewNeuerOrt(object sender, EventArgs e)
        {
            NeuerOrt view = _container.Resolve<NeuerOrt>();
            NeuerOrtVM vm = _container.Resolve<NeuerOrtVM>();
            view.DataContext = vm;
            // The current function is recorded before the dialog opens, so it is already set while
            // the dialog runs.
            _AktuellerView = InventoryFunktionen.neuerOrt;

            if (sender != null)
            {
                vm.SetOrtModify((Ort)sender);
            }

            // ShowDialog blocks until the dialog closes. The Orte list is rebuilt only when the
            // dialog set DialogResult to true; false or null (cancel, close box) skip it.
            view.ShowDialog();
            if (view.DialogResult == true)
            {
                ShowViewOrte();
            }

            // Runs on every close, saved or not, so BestandVM's location list is always reloaded
            // after the dialog.
            _container.Resolve<BestandVM>().RefreshOrte();
        }

        /// <summary>
        /// Switches the main frame to the "add Lernmittel to package" page for the given package.
        /// It sets no DataContext itself. It relies on InitPaketNewLM having registered the view
        /// and VM instances with the VM already bound, so these Resolve calls return that bound
        /// pair.
        /// </summary>
        private void ShowViewPaketNewLM(Paket pak)
        {
            _AktuellerView = InventoryFunktionen.neuesLmForPaket;
            NeuesLmForPaket view = _container.Resolve<NeuesLmForPaket>();
            NeuesLmForPaketVM vm = _container.Resolve<NeuesLmForPaketVM>();
            // Reloads the selectable Lernmittel before PaketBezug is set and commands are
            // attached. The page therefore opens with a fresh list tied to this package.
            vm.UpdateLMList();
            vm.PaketBezug = pak;
            vm.AnmeldenAnCommands();
            _myBase.FrameMain.Navigate(view);
        }

        /// <summary>
        /// Must run before ShowViewPaketNewLM. RegisterInstance makes every later Resolve of
        /// NeuesLmForPaket and NeuesLmForPaketVM return this one pair, whose DataContext is already
        /// bound here.
        /// </summary>
        private void InitPaketNewLM()
        {
            NeuesLmForPaket view = _container.Resolve<NeuesLmForPaket>();
            NeuesLmForPaketVM vm = _container.Resolve<NeuesLmForPaketVM>();
            view.DataContext = vm;
            _container.RegisterInstance<NeuesLmForPaket>(view);
            _container.RegisterInstance<NeuesLmForPaketVM>(vm);
        }

        #region Properties

        /// <summary>
        /// Like the other notifying properties below, it raises PropertyChanged with a literal
        /// string. Renaming the property without changing the string breaks its bindings.
        /// </summary>
        public string WindowTitle
        {
            get { return _WindowTitle; }
            set 
            { 
                _WindowTitle = value;
                RaisePropertyChanged("WindowTitle");
            }
        }

        /// <summary>
        /// Row height of the message frame. MessageView_WantToShowMessages sets it to Auto so the
        /// row takes the height of its content.
        /// </summary>
        public GridLength heightFrameMessages
        {
            get { return _heightFrameMessages; }
            set 
            { 
                _heightFrameMessages = value;
                RaisePropertyChanged("heightFrameMessages");
            }
        }

        /// <summary>
        /// Changing the school also updates the static ConfigurationDatabase.aktuelleSchule, which
        /// other code reads directly. In mandant mode it also switches both database connections,
        /// then reloads the school years.
        /// </summary>
        public Schule aktuelleSchule
        {
            get { return _aktuelleSchule; }
            set
            {
                _aktuelleSchule = value;
                ConfigurationDatabase.aktuelleSchule = _aktuelleSchule;

                // Only in mandant mode (startupDB equals constMandantFlag) do the connection
                // strings follow the school. In any other mode they stay as they are and only
                // InitSchuljahr runs.
                if (_configurationDatabase.startupDB == constMandantFlag)
                {
                    // The null-conditional means that assigning a null school sets all four
                    // connection strings to null rather than throwing.
                    _configurationDatabase.ConnectionStrASVDBLogin = _aktuelleSchule?.ConnectionStrASVDBLogin;
                    ModelDBASV.myConnection = _aktuelleSchule?.ConnectionStrASVDBLogin;
                    _configurationDatabase.ConnectionStrInventoryDBLogin = _aktuelleSchule?.ConnectionStrInventoryDBLogin;
                    ModelDBInventory.myConnection = _aktuelleSchule?.ConnectionStrInventoryDBLogin;

                    // The Lernmittel refresh must come after both connections are switched, so it
                    // reads from the new school's inventory database.
                    _container.Resolve<BestandVM>().RefreshListLernmittel();
                    SetMainWindowHeaderText();
                }
                // Runs in both modes, so the school-year list always matches the school just set.
                InitSchuljahr();
            }
        }

        /// <summary>
        /// A null value is ignored entirely: the field, the static configuration and the dependent
        /// VMs keep the previous year, and no notification is raised.
        /// </summary>
        public Schuljahr aktuellesSchuljahr
        {
            get { return _aktuellesSchuljahr; }
            set
            {
                if (value != null)
                {
                    _aktuellesSchuljahr = value;
                    ConfigurationDatabase.aktuellesSchuljahr = _aktuellesSchuljahr;

                    CommandsVM vmc = _container.Resolve<CommandsVM>();
                    vmc.aktuellesSchuljahr = aktuellesSchuljahr;

                    IPrintService reporting = _container.Resolve<IPrintService>();
                    // The print service receives only the year's Id, not the object.
                    reporting.AktuellesSchuljahr = aktuellesSchuljahr.Id;

                    #region rufe jetzt die Eventoberflaeche(Navigator ...)auf, um sie vollständig initial zu halten
                    // The navigator is rebuilt on every non-null assignment, even when the same
                    // year is set again. This can be costly.
                    InitNavigator();
                    #endregion

                    // Notification is raised last, so bindings react only after the configuration,
                    // CommandsVM, the print service and the navigator are all updated.
                    base.RaisePropertyChanged("aktuellesSchuljahr");
                }
            }
        }

        public ObservableCollection<Schule> listSchulen
        {
            get { return _listSchulen; }
            set
            {
                _listSchulen = value;
                RaisePropertyChanged("listSchulen");
            }
        }

        public Visibility SchuljahrVisible
        {
            get { return _SchuljahrVisible; }
            set { _SchuljahrVisible = value;
                RaisePropertyChanged("SchuljahrVisible");
            }
        }

        public Visibility SchuleVisible
        {
            get { return _SchuleVisible; }
            set
            {
                _SchuleVisible = value;
                RaisePropertyChanged("SchuleVisible");
            }
        }

        public ObservableCollection<Schuljahr> listSchuljahr
        {
            get { return _listSchuljahr; }
            set
            {
                _listSchuljahr = value;
                RaisePropertyChanged("listSchuljahr");
            }
        }

        public string SourceFrameMenu
        {
            get { return _SourceFrameMenu; }
            set
            {
                _SourceFrameMenu = value;
                RaisePropertyChanged("SourceFrameMenu");
            }
        }

        public string SourceFrameNavigator
        {
            get { return _SourceFrameNavigator; }
            set { _SourceFrameNavigator = value;
                RaisePropertyChanged("SourceFrameNavigator");
            }
        }

        public string SourceFrameFunktionen
        {
            get { return _SourceFrameFunktionen; }
            set { _SourceFrameFunktionen = value; 
                RaisePropertyChanged("SourceFrameFunktionen");
            }
        }

        public string SourceFrameCommands
        {
            get { return _SourceFrameCommands; }
            set { _SourceFrameCommands = value;
                RaisePropertyChanged("SourceFrameCommands");
            }
        }

        /// <summary>
        /// Null assignments are ignored, so the frame keeps its last source. The same applies to
        /// SourceFrame2 and SourceOptionalFrame.
        /// </summary>
        public string SourceFrame1
        {
            get { return _sourceFrame1; }
            set
            {
                if (value != null)
                {
                    _sourceFrame1 = value;
                    RaisePropertyChanged("SourceFrame1");
                }
            }
        }

        public string SourceFrame2
        {
            get { return _sourceFrame2; }
            set
            {
                if (value != null)
                {
                    _sourceFrame2 = value;
                    RaisePropertyChanged("SourceFrame2");
                }
            }
        }

        /// <summary>
        /// Unlike the other frame properties, this one raises no PropertyChanged, so bound targets
        /// do not see later changes.
        /// </summary>
        public string SourceFrameX
        {
            get { return _SourceFrameX; }
            set 
            { 
                _SourceFrameX = value;
            }
        }

        public string SourceOptionalFrame
        {
            get { return _SourceOptionalFrame; }
            set
            {
                if (value != null)
                {
                    _SourceOptionalFrame = value;
                    RaisePropertyChanged("SourceOptionalFrame");
                }
            }
        }

        #endregion

        #region Event Handling

        #region PaketeVM

        /// <summary>
        /// Adds every selected Lernmittel to the package, then refreshes the package view. The
        /// sender is either the NeuesLmForPaketVM or a Lernmittel collection. With a null sender
        /// nothing is added, but the package view is still shown.
        /// </summary>
        void vm_eveNeueLMZuPaketHinzufuegen(object sender, EventArgs e)
        {
            if (sender != null)
            {
                ObservableCollection<Lernmittel> neusListe;
                IPaketeService service = _container.Resolve<IPaketeService>();

                // This is an exact type comparison, not an "is" check. A subclass of
                // NeuesLmForPaketVM would go to the else branch and be cast to a collection.
                if (sender.GetType() == typeof(NeuesLmForPaketVM))
                {
                    neusListe = ((NeuesLmForPaketVM)sender).ListLernmittel;
                }
                else
                {
                    neusListe = (ObservableCollection<Lernmittel>)sender;
                }

                // posi is incremented for every element, selected or not, so the position is the
                // 1-based index in the whole list. Example: with three items where the first and
                // third are selected, they are added at positions 1 and 3.
                int posi = 0;
                foreach (var neusListElement in neusListe)
                {
                    posi += 1;

                    if (neusListElement.isSelected == true)
                    {
                        //fuege jetzt das neue LM(nur reservieren) zum Paket(durch refresh)
                        service.addLMToPaket(neusListElement.Id, ((NeuesLmForPaketVM)sender).PaketBezug.Id, position: posi);
                    }
                }

                // Reloads the package's Lernmittel so the entries just added appear in PaketeVM.
                _container.Resolve<PaketeVM>().GetLernmittelForPaket();
            }
            // Called on both paths, including when sender is null.
            ShowViewPakete();
        }

        #endregion

        /// <summary>
        /// Es handelt sich um einen Scanner-Input(Achtung Kollision mit Tastatur))!!
        /// </summary>
        public void vm_eveScannerInput(object sender, EventArgs e)
        {
            // The lock serializes scanner events, so two scans never interpret and update the
            // booking view at the same time.
            lock (_lockObj)
            {
                // Debounce: a scan within 0.3 s of the last accepted scan is dropped. Example: a
                // scan is accepted at 10:00:00.000; one at .200 is dropped, one at .400 is
                // accepted.
                if (_timestampScanner.AddSeconds(0.3) > DateTime.Now)
                {
                    return;
                }

                // The timestamp is updated before interpretation, so an unrecognized barcode also
                // starts a new 0.3 s window.
                _timestampScanner = DateTime.Now;

                // The sender carries the raw scanned text; a non-string sender throws at the cast.
                // A null result means the text matched no known object.
                InvBase theInvBaseObj = _container.Resolve<IInterpretScannerValue>()
                    .execInterpretScannerValue((string)sender);

                // The booking VM is resolved by the name "VorgBvm", the same registration the
                // Praktikant handlers below use.
                VorgangBuchenVM vorgBvm = _container.Resolve<VorgangBuchenVM>(name: "VorgBvm");

                if (theInvBaseObj == null)
                {
                    //Der Barcode wurde nicht erkannt(erstmal Fehlermeldung)
                    ScanNotSuccessfullUpdateViews(vorgBvm);
                    // With no recognized object, only error state and sound are produced; no
                    // navigation or booking happens.
                    return;
                }
                else
                {
                    //Der Barcode ist korrekt gesetzt. Update Controls
                    ScanSuccessfullUpdateViews(vorgBvm);
                }

                //Der Barcode wurde erkannt, jump zum entsprechende item

                InterfacesService.IPersonenService personService = _container.Resolve<InterfacesService.IPersonenService>();
                ILernmittelService lmService = _container.Resolve<ILernmittelService>();
                VorgangBuchenObj vorgBObj = new VorgangBuchenObj();
                InvBase personObj;
                Entities.Lernmittel lmtelObj;

                //Mal schauen was wir hier nun sehen  
                switch (theInvBaseObj.GetType().ToString())
                {
                    // The switch compares full runtime type names. A type not listed, including a
                    // subclass under another name, matches no case and does nothing after the
                    // success sound. Lernmittel scan: a booking row is added, then the borrower is
                    // looked up as a Schueler by IdLeihnehmer and selected in the navigator.
                    case "Entities.Lernmittel":
                        vorgBObj.InitFromLernmittel(theInvBaseObj);
                        vorgBvm.SetItemToGridListVorgang(vorgBObj);
                        personObj = personService.GetSchuelerById(vorgBObj.IdLeihnehmer);
                        NavigatorNewItemSelected(this, personObj);
                        break;
                    case "Entities.Exemplar":
                        Exemplar scannedExemplar = (Entities.Exemplar)theInvBaseObj;
                        // The Lernmittel is looked up with the scanned exemplar's Id.
                        lmtelObj = lmService.GetLernmittelById(theInvBaseObj.Id);
                        // If the Lernmittel is missing, the scan is logged and reported as a
                        // severe error, then abandoned without a booking row. The success sound
                        // has already played by then.
                        if (lmtelObj == null)
                        {
                            log.Error(
                                "Das LM:" + theInvBaseObj.Id + " existiert nicht, jedoch ein Exemplar dafür!!!(Das sollte nicht sein)");
                            _dialogService.ShowMessage($"Das LM:{theInvBaseObj.Id} existiert nicht, jedoch ein Exemplar dafür!!! (Das sollte nicht sein)",
                                "Schwerer Fehler aufgetreten!", DialogButton.OK, DialogImage.Warning);
                            return;
                        }
                        // The Lernmittel data is applied first and the exemplar data second, so
                        // the row describes this exemplar of that Lernmittel.
                        vorgBObj.InitFromLernmittel(lmtelObj);
                        vorgBObj.InitFromExemplar(scannedExemplar);
                        // The borrower lookup uses the personArt stored on the exemplar, so
                        // student and Praktikant borrowers resolve from their own source.
                        personObj = personService.GetPersonById(vorgBObj.IdLeihnehmer, scannedExemplar.personArt);
                        // The navigator jumps to the borrower only when the "optio" options enable
                        // optARJumpLeihnehmer. The booking row is added in either case.
                        if (_container.Resolve<OptionenObj>("optio").optARJumpLeihnehmer)
                        {
                            NavigatorNewItemSelected(this, personObj);
                        }
                        vorgBvm.SetItemToGridListVorgang(vorgBObj);
                        break;
                    case "Entities.Schueler":
                        vorgBObj.IdLeihnehmer = theInvBaseObj.Id;
                        vorgBObj.personArt = PersonArt.Schueler;
                        // When NavigatorNewItemSelected returns false, the navigator did not take
                        // the selection. The booking VM and the person properties VM are then
                        // pointed at the scanned student directly.
                        if (NavigatorNewItemSelected(this, theInvBaseObj) == false)
                        {
                            vorgBvm.SetSelectedInvBaseObj(theInvBaseObj);

                            PersonPropertiesVM propVm = _container.Resolve<PersonPropertiesVM>();
                            propVm.SetOptionen(_container.Resolve<OptionenObj>("optio"));
                            propVm.SetSelectedPerson((Entities.Person)theInvBaseObj);
                        }
                        // AktuellePerson is filled only when empty, so a second person scan does
                        // not replace the person already being booked.
                        if (vorgBvm.AktuellePerson == null)
                        {
                            vorgBvm.AktuellePerson = theInvBaseObj;
                        }

                        break;
                    // Same handling as the student case, with PersonArt.Praktikant.
                    case "Entities.Praktikant":
                        vorgBObj.IdLeihnehmer = theInvBaseObj.Id;
                        vorgBObj.personArt = PersonArt.Praktikant;
                        if (NavigatorNewItemSelected(this, theInvBaseObj) == false)
                        {
                            vorgBvm.SetSelectedInvBaseObj(theInvBaseObj);
                            PersonPropertiesVM propVm = _container.Resolve<PersonPropertiesVM>();
                            propVm.SetOptionen(_container.Resolve<OptionenObj>("optio"));
                            propVm.SetSelectedPerson((Entities.Person)theInvBaseObj);
                        }
                        if (vorgBvm.AktuellePerson == null)
                        {
                            vorgBvm.AktuellePerson = theInvBaseObj;
                        }
                        break;

                    // Each Lernmittel of the package gets its own booking object and grid row. An
                    // empty package adds nothing.
                    case "Entities.Paket":
                        IPaketeService serv = _container.Resolve<IPaketeService>();
                        List<Lernmittel> pacLm = serv.GetLmOfPaketByPakId(theInvBaseObj.Id);
                        foreach (var paketLernmittel in pacLm)
                        {
                            VorgangBuchenObj vorgBObj2 = new VorgangBuchenObj();
                            vorgBObj2.InitFromLernmittel(paketLernmittel);
                            vorgBvm.SetItemToGridListVorgang(vorgBObj2);
                        }
                        break;
                    // Groups and teachers are only selected in the navigator; no booking row is
                    // created.
                    case "Entities.Gruppe":
                        NavigatorNewItemSelected(this, theInvBaseObj);
                        break;
                    case "Entities.Lehrer":
                        NavigatorNewItemSelected(this, theInvBaseObj);
                        break;
                    // A scanned location is recognized and gets the success feedback, but triggers
                    // nothing else.
                    case "Entities.Ort":
                        break;
                }
            }
        }

        /// <summary>
        /// Called before the type dispatch, so success state and sound occur even when a later
        /// case, such as a missing Lernmittel for an exemplar, aborts the scan.
        /// </summary>
        private void ScanSuccessfullUpdateViews(VorgangBuchenVM vm)
        {
            vm.SetScanresultToSuccess();
            ISoundService playSound = _container.Resolve<InterfacesService.ISoundService>();
            playSound.PlaySuccessSound();
        }

        private void ScanNotSuccessfullUpdateViews(VorgangBuchenVM vm)
        {
            vm.SetScanresultToError();
            ISoundService playSound = _container.Resolve<InterfacesService.ISoundService>();
            playSound.PlayErrorSound();
        }

        /// <summary>
        /// The sender is the backup path. The bar is preset to 100 steps, then the import service
        /// drives it through SetProgressBarValue per step and SetProgressBarMaxValue when it knows
        /// the real total. Neither outcome restarts the app here; the message only asks the user to
        /// restart.
        /// </summary>
        private void RestoreFullDBASV(object sender, EventArgs e)
        {
            Commands theCommands = _container.Resolve<Commands>(name:"SBCommands");
            theCommands.ProgressBarSetStartValues(100);

            string sicherungPfad = (string)sender;
            IImportService service = _container.Resolve<IImportService>();
            if (service.BestandsdatenRuecksicherungASV(sicherungPfad, SetProgressBarValue, SetProgressBarMaxValue) == true)
            {
                _dialogService.ShowMessage("Vorgang abgeschlossen.\n Bitte App neu starten", "Import abgeschlossen.", DialogButton.OK, DialogImage.Error);
            }
            else
            {
                _dialogService.ShowMessage("Vorgang fehlerhaft.\n Bitte App neu starten", "Import nicht abgeschlossen.", DialogButton.OK, DialogImage.Error);
            }
        }

        /// <summary>
        /// Same flow as RestoreFullDBASV, but calls BestandsdatenRuecksicherung with the path from
        /// the sender.
        /// </summary>
        private void RestoreFullDB(object sender, EventArgs e)
        {
            Commands theCommands = _container.Resolve<Commands>(name:"SBCommands");
            theCommands.ProgressBarSetStartValues(100);

            string sicherungPfad = (string) sender;
            IImportService service = _container.Resolve<IImportService>();
            if (service.BestandsdatenRuecksicherung(sicherungPfad, SetProgressBarValue, SetProgressBarMaxValue) == true)
            {
                _dialogService.ShowMessage("Vorgang abgeschlossen.\n Bitte App neu starten", "Import abgeschlossen.",
                    DialogButton.OK, DialogImage.Error);
            }
            else
            {
                _dialogService.ShowMessage("Vorgang fehlerhaft.\n Bitte App neu starten", "Import nicht abgeschlossen.",
                    DialogButton.OK, DialogImage.Error);
            }
        }

        /// <summary>
        /// Lists the backups stored in the database in a fixed 520×235 dialog and restores the one
        /// chosen. Confirming always ends with eveRestartInventory; cancelling only shows a
        /// message.
        /// </summary>
        private void RestoreFullDBfromDB(object sender, EventArgs e)
        {
            IImportService service = _container.Resolve<IImportService>();

            DatensichDB vb = _container.Resolve<WpfInventory.Views.DatensichDB>();
            DatensichDBVM vm = _container.Resolve<WpfInventory.Views.DatensichDBVM>();
            vb.DataContext = vm;
            vb.Height = 235;
            vb.Width = 520;
            List<string> listsicherungen = service.GetAllDatasavesFromDB();
            vm.SetData(listsicherungen);
            bool? result = vb.ShowDialog();
            if (result == true)
            {
                // SelectedVersion is the id of the backup chosen in the dialog, passed unchanged
                // to the restore call.
                int selectedSicherID = vm.SelectedVersion;

                //Hole das angeforderte Packet in einem Stueck aus der Datenbank

                if (service.BestandsdatenRuecksicherungFromDB(selectedSicherID, SetProgressBarValue, SetProgressBarMaxValue) == true)
                {
                    _dialogService.ShowMessage("Vorgang abgeschlossen.\n Bitte App neu starten", "Import abgeschlossen.",
                        DialogButton.OK, DialogImage.Error);
                }
                else
                {
                    _dialogService.ShowMessage("Vorgang fehlerhaft.\n Bitte App neu starten",
                        "Import nicht abgeschlossen.", DialogButton.OK, DialogImage.Error);
                }

                // The restart runs after both success and failure, right after the user closes the
                // message.
                eveRestartInventory(null, null);
            }
            else
            {
                _dialogService.ShowMessage("Vorgang abgebrochen...", "", DialogButton.OK, DialogImage.Error);
            }
        }

        /// <summary>
        /// Advances the bar by one step. The shared _counterProgressBar is incremented and its
        /// absolute value passed on, so the count continues from the last SetProgressBarMaxValue
        /// reset. Any exception is swallowed, so a progress-bar failure never propagates into the
        /// running import or backup.
        /// </summary>
        private void SetProgressBarValue()
        {
            try
            {
                Commands theCommands = _container.Resolve<Commands>(name: "SBCommands");
                _counterProgressBar++;
                theCommands.ProgressBarMakeOneStep(_counterProgressBar);
            }
            catch (Exception)
            {
                //nothing
            }
        }

        /// <summary>
        /// Resetting the counter to 0 before setting the maximum restarts each phase from zero.
        /// Example: a maximum of 50 followed by 50 SetProgressBarValue calls moves the bar through
        /// 1..50.
        /// </summary>
        private void SetProgressBarMaxValue(double maxval)
        {
            _counterProgressBar = 0;
            Commands theCommands = _container.Resolve<Commands>(name: "SBCommands");
            theCommands.ProgressBarSetStartValues(maxval);
        }

        /// <summary>
        /// Hooks the log-book service to the status bar. The delegate captures the Commands
        /// instance resolved here. MerkerStatusbar remembers the last maximum, so the bar is reset
        /// only when the maximum changes. Example: (10,1),(10,2) reset once; a following (20,1)
        /// resets again. curr is passed as an absolute step.
        /// </summary>
        public void InitServiceStatusBar()
        {
            Commands theCommands = _container.Resolve<Commands>(name: "SBCommands");
            ILogbuchService service = _container.Resolve<ILogbuchService>();
            service.PushStatusBar = delegate(int max, int curr)
            {
                if (MerkerStatusbar != max)
                {
                    MerkerStatusbar = max;
                    theCommands.ProgressBarSetStartValues(max);
                }
                theCommands.ProgressBarMakeOneStep(curr);
            };
        }

        /// <summary>
        /// The sender is the target folder. Its existence is checked first, so a missing folder
        /// yields the "Pfad nicht gefunden" message without calling the backup service.
        /// </summary>
        private void vm3_eveSaveFullDB(object sender, EventArgs e)
        {
            string SicherungsPfad = (string)sender;
            IImportService service = _container.Resolve<IImportService>();
            if (Directory.Exists(SicherungsPfad))
            {
                if (service.BestandsdatenSicherung(SicherungsPfad, SetProgressBarValue, SetProgressBarMaxValue))
                {
                    _dialogService.ShowMessage("Sicherung wurder erfolgreich erstellt.", "Vorgang abgeschlossen.", DialogButton.OK,
                        DialogImage.Error);
                }
                else
                {
                    _dialogService.ShowMessage("Vorgang fehlerhaft.\n Bitte Prozess wiederholen", "Sicherung nicht erfolgreich.", DialogButton.OK, DialogImage.Error);
                }
            }
            else
            {
                _dialogService.ShowMessage("Vorgang fehlerhaft.\n Bitte Prozess wiederholen", "Pfad nicht gefunden.", DialogButton.OK, DialogImage.Error);
            }
        }

        /// <summary>
        /// Runs the ISBN lookup without UI output. Then every file directly in folderPicturesLM (no
        /// subfolders) is written to the image table. Directory.GetFiles throws
        /// DirectoryNotFoundException when that folder is absent.
        /// </summary>
        private void IsbnSuchlaufSilent()
        {
            _container.Resolve<BestandVM>().ISBNSuchlaufWCF(isSilent:true);

            //Alle vorhandenen Bilder aus dem Ordner lesen und in die Imagetable schreiben. Wichtig fuer die Appstart
            IPictureProvider pictureProvider = _container.Resolve<IPictureProvider>();
            foreach (string file in Directory.GetFiles(_configurationDatabase.folderPicturesLM))
            {
                pictureProvider.SaveImageLernmittelToDBsingleton(file);
            }
        }

        /// <summary>
        /// Same picture import as IsbnSuchlaufSilent, but after the visible lookup
        /// ExecInetLookupAlle.
        /// </summary>
        private void vm3_eveIsbnSuchlauf(object sender, EventArgs e)
        {
            _container.Resolve<BestandVM>().ExecInetLookupAlle();

            IPictureProvider pictureProvider = _container.Resolve<IPictureProvider>();
            foreach (string file in Directory.GetFiles(_configurationDatabase.folderPicturesLM))
            {
                pictureProvider.SaveImageLernmittelToDBsingleton(file);
            }
        }


        /// <summary>
        /// Hier werden die Personen vom einen zum anderen 'Must' konvertiert
        /// </summary>
        private void evePersonAufPerson(Object sender, EventArgs e)
        {
            try
            {
                // Marks the transfer function as current before anything is built, so it is set
                // even if building fails.
                _AktuellerView = InventoryFunktionen.transferVorgang;

                VorgangPersonToPersonVM vm = _container.Resolve<VorgangPersonToPersonVM>();

                InitNavigatorEF initNavigatorEF = _container.Resolve<InitNavigatorEF>();

                // The structure is loaded by two separate calls, one per navigator. Each call
                // drives the progress bar, and SetProgressBarMaxValue resets the counter at the
                // start of each.
                List<MetaKlasse> fullStructure = initNavigatorEF.GetStructure(aktuelleSchule, aktuellesSchuljahr,
                    _configurationDatabase.LizenzValide, SetProgressBarValue, SetProgressBarMaxValue);

                List<MetaKlasse> fullStructure2 = initNavigatorEF.GetStructure(aktuelleSchule, aktuellesSchuljahr,
                    _configurationDatabase.LizenzValide, SetProgressBarValue, SetProgressBarMaxValue);

                // The two navigators are separate named registrations, "1" and "2". Ident tells
                // source and destination apart.
                trvNavigatorVM trvVmOne = _container.Resolve<trvNavigatorVM>(name: "1");
                trvVmOne.Ident = "tvSource";
                trvNavigatorVM trvVmTwo = _container.Resolve<trvNavigatorVM>(name: "2");
                trvVmTwo.Ident = "tvDestinaton";

                trvVmOne.InitNavigatorWithSchuljahr(fullStructure.ToArray());
                trvVmTwo.InitNavigatorWithSchuljahr(fullStructure2.ToArray());
                
                //Für Zwecke des View aufteilen der Navigators in Abgeber und Empfaenger
                trvVmOne.NavigatorNewItemSelected += vm.SourceItemSelected;
                // Item and person selections in the first tree go to the source handlers, and
                // those in the second go to the destination handlers of the same VM.
                trvVmTwo.NavigatorNewItemSelected += vm.DestinationItemSelected;

                //Für den Schülerdatenabgleich benötigen wir die Source und Destination Personen
                trvVmOne.NavigatorNewPersonSelected += vm.SourcePersonSelected;
                trvVmTwo.NavigatorNewPersonSelected += vm.DestinationPersonSelected;

                VorgangPersonToPerson vb2 = _container.Resolve<VorgangPersonToPerson>();
                //Binde den VM an den View(x2)
                vb2.NavigatorSource.DataContext = trvVmOne;
                // Each navigator control inside the dialog gets its own tree VM; the dialog itself
                // is bound to the transfer VM below.
                vb2.NavigatorDestinaton.DataContext = trvVmTwo;
                //für den Einstand des VM benötigen wir die 2 Data der Navigatoren
                vm.SetNavigatorData(trvVmOne,trvVmTwo);

                //Binde den Code an den View
                vb2.DataContext = vm;
                // ShowDialog blocks, so the unsubscriptions below run only after the dialog
                // closes.
                vb2.ShowDialog();

                // Detaching stops later selections in these navigator VMs from reaching this
                // transfer VM after the dialog has closed.
                trvVmOne.NavigatorNewItemSelected -= vm.SourceItemSelected;
                trvVmTwo.NavigatorNewItemSelected -= vm.DestinationItemSelected;

                //Für den Schüerdatenabgleich benötigen wir die Source und Destination Personen
                trvVmOne.NavigatorNewPersonSelected -= vm.SourcePersonSelected;
                trvVmTwo.NavigatorNewPersonSelected -= vm.DestinationPersonSelected;
            }
            catch (Exception exp)
            {
                // Any failure while building or showing the dialog is logged and swallowed; the
                // user sees no message.
                log.Error(exp);
            }
        }

        void eveTriggerStatusBarValue(object sender, System.EventArgs e)
        {
            // Forwards the event to the shared counter, so event-driven steps and callback-driven
            // steps advance the same count.
            SetProgressBarValue();
        }      

        void eveSetMaxValStatusBar(object sender, EventArgs e)
        {
            // The sender must be a boxed int; any other type throws at the unboxing cast.
            int maxval = (int)sender;
            SetProgressBarMaxValue(maxval);
        }

        private void Vm_eveVorgangMahnwesenFinished(object sender, EventArgs e)
        {
            // Returns to the Mahnwesen view once a reminder run has finished.
            ShowViewMahnwesen();
        }

        private void vm_eveMahnwesenCloseVorgang(object sender, EventArgs e)
        {
            // The sender must be the list of reminder entries chosen for closing.
            List<MahnwesenObj> theChoosen2CloseItems = (List<MahnwesenObj>) sender;
            ShowViewMahnwesenCloseVorgang(theChoosen2CloseItems);
        }

        private void MessageView_WantToShowMessages(object sender, EventArgs e)
        {
            // Auto makes the message row take the height of its content; until then it keeps its
            // current height.
            heightFrameMessages = new GridLength(1, GridUnitType.Auto);
        }

        private void PaketNeedNeuesLM(object sender, EventArgs e)
        {
            //Holen uns das Paket, welches wir fuer den Zuordnungsvorgang eines neuen LM brauchen
            Paket theChoosenPaket = (Paket) sender;
            //rufe jetzt die NeuzuordnungFuer Paket - View auf
            ShowViewPaketNewLM(theChoosenPaket);
        }

        void eventPersonProperties_JumpToPerson(object sender, PersonEventArgs e)
        {
            // Only selects the person in the person properties VM; the navigator is not moved.
            _container.Resolve<PersonPropertiesVM>().SetSelectedPerson(e.person);
        }

        void eventPersonProperties_ExemplarSelected(object sender, EventArgs e)
        {
            //Springe zum uebergebenen LM-Exemplar, wenn es nicht im View ist, wird view erzeugt.
            LernmittelExemplareEventArgs arg = (LernmittelExemplareEventArgs)(object)e;

            // ShowViewBestand returns the Bestand VM. The exemplar is selected only if the
            // Lernmittel could be selected first.
            BestandVM vm3 = ShowViewBestand();
            if (vm3.SelectLernmittel(arg))
            {
                vm3.SelectExemplar(arg.aktuellesExemplar);
                if (arg.aktuellesLernmittel != null)
                {
                    // Clears hasChanges after selecting, so the flag does not stay set after the
                    // jump.
                    arg.aktuellesLernmittel.hasChanges = false;
                }
            }
        }

        void eventPersonProperties_PraktikantCreated(object sender, EventArgs e)
        {
            // Uses the default, unnamed navigator VM registration, not the named "1" or "2"
            // instances from the transfer dialog.
            Schueler neuerPraktikant = (Schueler)sender;
            _container.Resolve<trvNavigatorVM>().SetNewPraktikant(neuerPraktikant);
            // The new Praktikant is added to the navigator and selected in the booking VM in that
            // order.
            _container.Resolve<VorgangBuchenVM>(name: "VorgBvm").SetSelectedInvBaseObj(neuerPraktikant);
        }

        void eventPersonProperties_NewPraktikantChoosen(object sender, EventArgs e)
        {
            Schueler praktikant = (Schueler)sender;
            // Clears the booking selection so no earlier person stays selected while the new
            // Praktikant is chosen.
            _container.Resolve<VorgangBuchenVM>(name: "VorgBvm").SetSelectedInvBaseObj(null);
        }

        void eventPersonProperties_PraktikantDeleted(object sender, EventArgs e)
        {
            Schueler loeschPraktikant = (Schueler)sender;
            // Removes the Praktikant from the default navigator VM's tree.
            _container.Resolve<trvNavigatorVM>().DeletePraktikant(loeschPraktikant);
        }

        void eventPersonOfGroupSelected(object sender, EventArgs e)
        {
            PersonPropertiesVM vm = _container.Resolve<PersonPropertiesVM>();
            // Options are applied before the booking is passed on, so SetNewBuchung runs with the
            // current "optio" settings.
            vm.SetOptionen(_container.Resolve<OptionenObj>("optio"));
            vm.SetNewBuchung(sender, e);
        }

        void eventNewPersonToGroupAdded(object sender, WpfInventory.Helpers.GruppePersonEventArgs e)
        {
            // Inserts the added person under the group in the default navigator's tree.
            _container.Resolve<trvNavigatorVM>().SetNewPersonToGroup(e.aktKlaGrup, e.aktPerson);
        }

        private void LizenzValidierung(object sender, ConfigurationDatabase e)
        {
            // The flag is copied before the header is rebuilt, so the header shows the new license
            // state.
            _configurationDatabase.LizenzValide = e.LizenzValide;
            SetMainWindowHeaderText();
            if (e.LizenzValide)
            {
                //Neuen Datensatz als aktuell verwenden.
                if (listSchuljahr.Count > 0)
                {
                    // Assigning the first school year runs the full aktuellesSchuljahr setter,
                    // including navigator initialization. An empty list skips this.
                    aktuellesSchuljahr = listSchuljahr[0];
                }

                _dialogService.ShowMessage("Freischaltung erfolgreich!", 
                    "Lizenzierung abgeschlossen.",
                        DialogButton.OK, DialogImage.Error);
            }
            else
            {
                _dialogService.ShowMessage("Freischaltung nicht erfolgreich!. ", "Fehler bei Lizenzierung",
                    DialogButton.OK, DialogImage.Error);
            }
        }

        void eventStarteveHilfe(object sender, EventArgs e)
        {
            // Forwards the help request to HilfeRequestCalled.
            this.HilfeRequestCalled();
        }
        #endregion
    }

}
