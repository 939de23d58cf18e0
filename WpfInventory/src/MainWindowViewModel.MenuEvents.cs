/*
 * Handles the main window's menu commands, and each handler follows the same pattern: resolve a
 * view and its view model from the Unity container, wire them together, show the dialog modally,
 * and act on the dialog result. Handlers that open a feature also record it in _AktuellerView. The
 * help methods later read that value to choose which online help page to open. The tree-view
 * filter keeps two flags shared with the rest of the class: filteravailable blocks a second filter
 * dialog while one is open, and allTVitemsLoaded makes sure the full person list is loaded only
 * once. Option dialogs save their changes and then call WriteOptionenToProperties and
 * SetOptionenToServiceObjects, so the rest of the window sees the new values.
 */
using InterfacesService;
using InventoryBibliothek;
using log4net;
using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Input;
using Unity;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Views;
using WpfInventory.Views.Navig;
using OpenFileDialog = Microsoft.Win32.OpenFileDialog;
#pragma warning disable

namespace WpfInventory
{
    public partial class MainWindowViewModel : Common.Infrastructure.ObservableObject
    {
        /// <summary>
        /// Class logger, named after the declaring type found through reflection.
        /// </summary>
        private static readonly ILog loger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        #region Filter

        /// <summary>
        /// befehlt, ob die Filterbutton sichtbar/ausgelednet sein müssen
        /// </summary>
        public bool FilterActive { get => _FilterActive; set { _FilterActive = value; RaisePropertyChanged("FilterActive"); } }

        /// <summary>
        /// Command auf Filter auslösen
        /// </summary>
        public ICommand CmdFilterTreeView { get { return new RelayCommand(FilterTreeView, canFilterTreeView); } }

        /// <summary>
        /// Shows the filter dialog, then either applies the chosen filter to the navigator tree or
        /// resets it. When the dialog closes, vmNavig.DoTreeViewChanged always runs so the tree
        /// shows the new state.
        /// </summary>
        private void FilterTreeView(object obj)
        {
            // Guard flag: it is cleared while the dialog is open and set again at the end, so a
            // second command call in the meantime does nothing.
            if (filteravailable)
            {
                filteravailable = false;
                Views.Navig.NavigSuche window = _container.Resolve<Views.Navig.NavigSuche>();
                Views.Navig.NavigSucheVM vmSuche = _container.Resolve<Views.Navig.NavigSucheVM>();
                Views.Navig.trvNavigatorVM vmNavig = _container.Resolve<Views.Navig.trvNavigatorVM>();

                // The dialog height depends on the configured school administration type, compared
                // in upper case. For example, "asv" becomes "ASV" and gives 360; any other value
                // gives 500.
                switch (ConfigurationDatabase.Schulverwaltung.ToUpper())
                {
                    case "SVP":
                    case "ASV":
                    case "ASVDUAL":
                        window.Height = 360;
                        break;
                    default:
                        window.Height = 500;
                        break;
                }
                // The first time the filter opens, the navigator loads every person (argument
                // true). Later openings skip this because allTVitemsLoaded stays true. The button
                // text shows a wait message during the load.
                if (!allTVitemsLoaded)
                {
                    allTVitemsLoaded = true;
                    btnFilterContent = "Bitte warten";
                    // Dispatcher.Invoke runs the delegate synchronously on the dispatcher thread,
                    // so the button text is reset only after the load has finished.
                    this.Dispatcher.Invoke(new Action(() =>
                    {
                        vmNavig.ReadAllPersonsWithLM(true);
                    }));
                    btnFilterContent = "Filter";
                };
                window.DataContext = vmSuche;
                window.ShowDialog();


                // The filter object is built even on cancel, but it is filled and passed to
                // FilterNavigator only when the dialog returns true.
                objFilterNavigator MyFilter = new objFilterNavigator();
                if (window.DialogResult == true)
                {
                    FilterActive = true;
                    // The tree is reloaded without the full load (argument false) before the
                    // filter runs. Every option from the search view model is then copied into
                    // MyFilter one by one.
                    vmNavig.ReadAllPersonsWithLM(false);
                    vmNavig.FilterActive = true;
                    MyFilter.Abgaenger = vmSuche.Abgaenger;
                    MyFilter.OhneGirls = vmSuche.OhneGirls;
                    MyFilter.OhneJungs = vmSuche.OhneJungs;
                    MyFilter.SchuelerMitLM = vmSuche.SchuelerMitLM;
                    MyFilter.SchuelerMitLMold = vmSuche.SchuelerMitLMold;
                    MyFilter.SchuelerOhneLM = vmSuche.SchuelerOhneLM;
                    MyFilter.MitMahnproblem = vmSuche.ShowMahnproblem;
                    MyFilter.ShowLMverkauft = vmSuche.ShowLMverkauft;
                    MyFilter.Sid_Abgnger = vmSuche.Sid_Abgnger;
                    MyFilter.Sid_Abschluss = vmSuche.Sid_Abschluss;
                    MyFilter.Sid_Aktiv = vmSuche.Sid_Aktiv;
                    MyFilter.Sid_Beurlaubt = vmSuche.Sid_Beurlaubt;
                    MyFilter.Sid_Extern = vmSuche.Sid_Extern;
                    MyFilter.Sid_Neuaufnahme = vmSuche.Sid_Neuaufnahme;
                    MyFilter.Sid_Warteliste = vmSuche.Sid_Warteliste;
                    MyFilter.ShowLMverkauftNB = vmSuche.ShowLMverkauftNB;
                    MyFilter.ShowLMverkauftBez = vmSuche.ShowLMverkauftBez;
                    vmNavig.FilterNavigator(MyFilter);
                }
                else
                {
                    // Cancel clears the filter state in the window and the navigator, and removes
                    // the saved search settings from vmSuche.
                    FilterActive = false;
                    vmNavig.FilterActive = false;
                    vmSuche.RemoveSettings();
                    // If the dialog asked for a reload, the full load (argument true) runs again
                    // with a wait text on the button; otherwise the lighter reload (false) runs.
                    if (window.Reloaditems)
                    {
                        btnFilterContent = "...Bitte warten...";
                        this.Dispatcher.Invoke(new Action(() =>
                        {
                            vmNavig.ReadAllPersonsWithLM(true);
                        }));
                        btnFilterContent = "Filter";
                    }
                    else
                    {
                        vmNavig.ReadAllPersonsWithLM(false);
                    }
                    vmNavig.FilterActive = false;
                }
                //Methode auslösen die den Filter setzt und versteckt bzw. ausblendet
                vmNavig.DoTreeViewChanged();
                filteravailable = true;
            }
        }

        /// <summary>
        /// Always true, so the filter command is never disabled; the filteravailable flag takes the
        /// place of CanExecute.
        /// </summary>
        private bool canFilterTreeView(object obj)
        {
            return true;
        }

        /// <summary>
        /// Caption of the filter button, changed to a wait text during the long loads in
        /// FilterTreeView.
        /// </summary>
        public string btnFilterContent { get => _btnFilterContent; set { _btnFilterContent = value; RaisePropertyChanged("btnFilterContent"); } }
        #endregion
        
        /// <summary>
        /// Opens the inventory dialog. It subscribes the dialog's print-list-manager request to
        /// ShowDrucklistenManager before the dialog is shown. InventoryFunktionen.Inventur has no
        /// case in HilfeBezugDefinieren, so help from here opens the "Allgemein" page.
        /// </summary>
        private void eventShowInventur(object sender, System.EventArgs e)
        {
            _AktuellerView = InventoryFunktionen.Inventur;

            Views.Inventur dlg = _container.Resolve<Views.Inventur>();

            Views.InventurVM vm = _container.Resolve<Views.InventurVM>();
            vm.eveStartDrucklistenManager += ShowDrucklistenManager;

            dlg.DataContext = vm;
            dlg.ShowDialog();

            if (dlg.DialogResult.HasValue)
            {
                bool dlgresult = dlg.DialogResult.Value;
            }
        }

        /// <summary>
        /// Edits the reminder mail options. The dialog and its view model get the same OptionenObj
        /// registered under the name "optio".
        /// </summary>
        private void eventConfigEmailText(object sender, EventArgs e)
        {
            OptionenObj optionen = _container.Resolve<OptionenObj>("optio");

            MahnConfig dlg = new MahnConfig();
            MahnConfigVM vm = new MahnConfigVM();
            vm.SetOptionen(optionen);
            dlg.SetOptionen(optionen);
            dlg.DataContext = vm;
            dlg.ShowDialog();
            // GetValueOrDefault treats a null DialogResult as false, so only OK saves. The e-mail
            // flag is copied back, saved through the options service, and then pushed to the
            // properties and service objects.
            if (dlg.DialogResult.GetValueOrDefault())
            {
                optionen.mwSendEMailBack = vm.mwEMailanmich;
                IOptionenService opservice = _container.Resolve<IOptionenService>();
                opservice.SaveOptionen(optionen);

                WriteOptionenToProperties(); SetOptionenToServiceObjects();
            }
        }

        /// <summary>
        /// Opens the reminder mail dialog for the class currently chosen in the person view model.
        /// Any exception is shown to the user in a message box.
        /// </summary>
        private void eventShowMahnMail(object sender, System.EventArgs e)
        {
            try
            {
                _AktuellerView = InventoryFunktionen.MahnMail;

                Views.MahnMail dlg = _container.Resolve<Views.MahnMail>();
                Views.MahnMailVM vm = _container.Resolve<Views.MahnMailVM>();
                Views.PersonPropertiesVM vmperson = _container.Resolve<Views.PersonPropertiesVM>();
                OptionenObj opObj = _container.Resolve<OptionenObj>("optio");

                // A class must be selected; if none is, the user gets a hint and no dialog opens.
                if (vmperson.AktuellesObjektKlasse != null)
                {
                    vm.SetAktuelleKlasse(vmperson.AktuellesObjektKlasse);

                    vm.SetOptionen(opObj);
                    dlg.DataContext = vm;
                    dlg.ShowDialog();

                    // Options are reloaded only when the dialog returns true; both null and false
                    // skip it.
                    if (dlg.DialogResult != null)
                    {
                        if ((bool)dlg.DialogResult)
                        {
                            WriteOptionenToProperties(); SetOptionenToServiceObjects();
                        }
                    }
                }
                else
                {
                    _dialogService.ShowMessage("Keine Klasse im Navigator gewählt", "Bitte Klasse auswählen!", DialogButton.OK, DialogImage.Information);
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowMessage(ex.Message, "Fehler aufgetreten!", DialogButton.OK, DialogImage.Information);
            }
        }

        /// <summary>
        /// Opens the stock update dialog and gives it a new list built by ToList from the current
        /// teaching materials of BestandVM. On OK, BestandVM reloads its list so the main view
        /// shows the updated stock.
        /// </summary>
        private void eveShowBestandUpdate(object sender, System.EventArgs e)
        {
            _AktuellerView = InventoryFunktionen.Bestandupdate;

            Views.BestandUpdate dlg = _container.Resolve <Views.BestandUpdate>();
            Views.BestandUpdateVM vm = _container.Resolve<Views.BestandUpdateVM>();
            Views.BestandVM vmBest = _container.Resolve<Views.BestandVM>();
            vm.SetBestandsdaten(vmBest.ListLernmittel.ToList());
            dlg.DataContext = vm;
            dlg.ShowDialog();

            if (dlg.DialogResult != null)
            {
                if ((bool)dlg.DialogResult)
                {
                    vmBest.RefreshListLernmittel();
                }
            }
        }

        /// <summary>
        /// Saves the user settings before shutdown so that changes are not lost. It then ends the
        /// WPF application and closes the main window.
        /// </summary>
        private void eveCloseInventory(object sender, System.EventArgs e)
        {
            log.Info("Shutting down...");
            Properties.Settings.Default.Save();
            System.Windows.Application.Current.Shutdown();
            _container.Resolve<MainWindow>().Close();
        }

        /// <summary>
        /// Saves settings, then uses WinForms Application.Restart to start a new instance before
        /// the current WPF application is shut down.
        /// </summary>
        private void eveRestartInventory(object sender, System.EventArgs e)
        {
            log.Info("Restart Inventory...");
            Properties.Settings.Default.Save();
            System.Windows.Forms.Application.Restart();
            System.Windows.Application.Current.Shutdown();
            _container.Resolve<MainWindow>().Close();
        }
                
        /// <summary>
        /// Runs the export command of CommandsVM directly, with no command parameter.
        /// </summary>
        private void eveMobilPhoneExport(object sender, System.EventArgs e)
        {
            Views.CommandsVM vm = _container.Resolve<Views.CommandsVM>();
            vm.EDExportCommand(null);
        }

        /// <summary>
        /// Lets the user pick one print list file (default name "Druckliste", extension ".lst") and
        /// adds it to the database through the configuration service. The boolean result decides
        /// which message is shown.
        /// </summary>
        public void eveBu_Druckliste(object sender, System.EventArgs e)
        {

            #region Datei für Explorer festlegen
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.FileName = "Druckliste";
            dlg.DefaultExt = ".lst";
            //Result gibt Auswasl des OK Buttons wieder
            var result = dlg.ShowDialog();
            #endregion Datei für Explorer festlegen


            // The WPF dialog returns a nullable bool; only true means a file was chosen, and both
            // false and null count as cancel.
            if (result == true)
            {
                // Open document
                string filename = dlg.FileName;
                IConfigurationService service = _container.Resolve<IConfigurationService>();
                bool result1 = service.CreateDrucklistenDataAddOneFile(filename);
                if (result1 == true)
                {
                    _dialogService.ShowMessage("Die Druckliste wurde in die Datenbank übernommen.", "Vorgang erfolgreich", DialogButton.OK, DialogImage.Information);
                }
                else
                {
                    _dialogService.ShowMessage("Die Druckliste wurde NICHT in die Datenbank übernommen.", "Vorgang nicht erfolgreich", DialogButton.OK, DialogImage.Information);
                }
            }
            else
            {
                _dialogService.ShowMessage("Der Vorgang wurde abgebrochen.", "Der Vorgang wurde abgebrochen", DialogButton.OK, DialogImage.Information);

            }
        }

        /// <summary>
        /// Lets the user pick a folder and exports all print lists into it through the
        /// configuration service. If the folder dialog is cancelled, nothing happens and no message
        /// is shown.
        /// </summary>
        public void eveBu_DrucklisteExport(object sender, System.EventArgs e)
        {
            string path = "";
            FolderBrowserDialog dlg = new FolderBrowserDialog();
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                path = dlg.SelectedPath;
                IConfigurationService service = _container.Resolve<IConfigurationService>();
                bool result = service.CreateDrucklistenDataExport(path);
                if (result == true)
                {
                    _dialogService.ShowMessage("Die Drucklisten wurden exportiert.", "Vorgang erfolgreich", DialogButton.OK, DialogImage.Information);
                }
                else
                {
                    _dialogService.ShowMessage("Die Drucklisten wurden NICHT exportiert.", "Vorgang nicht erfolgreich", DialogButton.OK, DialogImage.Information);
                }
            }
        }
        
        /// <summary>
        /// Passes the import of teaching materials straight to the import service, with no dialog
        /// or result handling here.
        /// </summary>
        private void eveSVPLernmittelImportieren(object sender, EventArgs e)
        {
            IImportService setimport = _container.Resolve<IImportService>();
            setimport.ImportLernmittelSVP();
        }

        /// <summary>
        /// Reads an external data file through CommandsVM, passing no command parameter.
        /// </summary>
        private void eveMobilPhoneImport(object sender, System.EventArgs e)
        {
            Views.CommandsVM vm = _container.Resolve<Views.CommandsVM>();
            vm.ReadExterneDatenFile(null);
        }

        #region Events implementieren
        /// <summary>
        /// wird immer aufgerufen, wenn im BestandsView ein Lernmittel selektiert ist
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void eventExecAuswahlLernmittelGetroffen(object sender, EventArgs e)
        {

        }

        //wird immer ausgelöst, wenn im Treeview ein Eintrag selektiert wird
        void eventLernmittelSelected(object sender, Helpers.LernmittelExemplareEventArgs e)
        {
            // Passes the selected teaching material to BestandVM, with this view model as the
            // sender, before switching the main area to the stock view.
            Views.BestandVM vmbe = _container.Resolve<Views.BestandVM>();
            vmbe.SelectLernmittel(this, e);
            //set the view to show
            ShowViewBestand();
        }

        void vm_CreateNewASVInventDB(object sender, System.EventArgs e)
        {
        }


        #endregion Events implementieren
        
        /// <summary>
        /// Kills every running process named "hh" so that an old help window does not stay open
        /// next to the new page.
        /// </summary>
        private void HilfeKillInstances()
        {
            foreach (Process p in Process.GetProcessesByName("hh"))
            {
                p.Kill();
            }
        }

        /// <summary>
        /// Maps the currently active feature to a help topic and opens it. For example,
        /// Personensuche gives "suchen".
        /// </summary>
        public void HilfeRequestCalled()
        {
            HilfeKillInstances();
            string hilfeURL = HilfeBezugDefinieren(_AktuellerView);
            HilfeSendToBrowser(hilfeURL);
        }
        /// <summary>
        /// Closes old help windows like the parameterless overload, then opens help with a fixed
        /// topic string.
        /// </summary>
        public void HilfeRequestCalled(string bezug)
        {
            HilfeKillInstances();
            bezug = "ausgemustert";
            HilfeSendToBrowser(bezug);
        }

        /// <summary>
        /// Builds the help address from a topic and opens it through Process.Start, which hands the
        /// URL to the shell. Failures are only logged, never shown to the user.
        /// </summary>
        public void HilfeSendToBrowser(string hilfeURL)
        {
            try
            {
                // On the downloads view the topic is always replaced with "dokumente", whatever
                // was passed in. The topic "config" is renamed to "datenbankverbindung".
                if (_AktuellerView == InventoryFunktionen.DownloadundDokumente)
                {
                    hilfeURL = "dokumente";
                }
                if (hilfeURL == "config")
                {
                    hilfeURL = "datenbankverbindung";
                }
                // An empty or null topic opens the help start page; any other topic is appended as
                // the page id query value.
                if (String.IsNullOrEmpty(hilfeURL))
                {
                    //Browser starten
                    System.Diagnostics.Process.Start("https://help.example");
                }
                else
                {
                    //Browser starten
                    System.Diagnostics.Process.Start("https://help.example/doku.php?id=" + hilfeURL);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Maps a feature to a help page name; any value without a case falls back to "Allgemein".
        /// Some features share a page: PaketePaketieren and ImportExport both give "gruppen", and
        /// Verkaufteexemplare and Einbuchen both give "verkaufteexemplare".
        /// </summary>
        private string HilfeBezugDefinieren(InventoryFunktionen hilfeURL)
        {
            string hURL = "Allgemein";
            switch (hilfeURL)
            {
                case InventoryFunktionen.Start:
                    hURL = "Allgemein";
                    break;
                case InventoryFunktionen.ExemplarHistory:
                    hURL = "logbuch";
                    break;
                case InventoryFunktionen.Exemplarverwaltung:
                    hURL = "bestand";
                    break;
                case InventoryFunktionen.Pakete:
                    hURL = "pakete";
                    break;
                case InventoryFunktionen.PaketePaketieren:
                    hURL = "gruppen";
                    break;
                case InventoryFunktionen.Personensuche:
                    hURL = "suchen";
                    break;
                case InventoryFunktionen.Mahnung:
                    hURL = "mahnwesen";
                    break;
                case InventoryFunktionen.MausAusleihen:
                    hURL = "ausgabemaus";
                    break;
                case InventoryFunktionen.DruckenDateiAusgabe:
                    hURL = "drucken";
                    break;
                case InventoryFunktionen.ImportExport:
                    hURL = "gruppen";
                    break;
                case InventoryFunktionen.NEUExemplare:
                    hURL = "neueexemplare";
                    break;
                case InventoryFunktionen.Optionenverwalten:
                    hURL = "optionen";
                    break;
                case InventoryFunktionen.Ortsverwaltung:
                    hURL = "orte";
                    break;
                case InventoryFunktionen.Ausgemustert:
                    hURL = "ausgemustert";
                    break;
                case InventoryFunktionen.Verkaufteexemplare:
                    hURL = "verkaufteexemplare";
                    break;
                case InventoryFunktionen.Einbuchen:
                    hURL = "verkaufteexemplare";
                    break;
            }
            return hURL;
        }

    }
}
