/*
 * Drives the print-list screen: it loads the available print-list previews from the print service,
 * pulls up to five recently used entries to the top, and binds the main menu buttons to actions on
 * the selected entry. Printing and opening the designer are not done here; the selected preview is
 * passed as the sender of events that listeners handle. Each print of an entry outside the five
 * stored favourites pushes it to the front of a persisted settings list and reloads the list.
 * AnmeldenAnCommands must run, directly or through SetNewPerson, before the buttons and the list
 * are filled.
 */
using WpfInventory.Common.Infrastructure;
using Entities;
using InventoryBibliothek;
using InventoryDBLib;
using InterfacesService;
using log4net;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Windows.Input;
using WpfInventory.Properties;
using Settings = WpfInventory.Properties.Settings;

namespace WpfInventory.Views
{
    /// <summary>
    /// Viewmodel for calling and printing lists
    /// </summary>
    public class DrucklistenVM : ObservableObject
    {
        private readonly IPrintService _printService;
        private readonly CommandsVM _commands;

        private InvBase _aktPerson;

        private readonly IPictureProvider servicePictureProvider;

        #region privateMembers

        /// <summary>
        /// Counts download progress callbacks for the handbook download; it is only ever
        /// incremented.
        /// </summary>
        private int counterDL;
        /// <summary>
        /// Currently selected preview; the print and designer commands are enabled only while it is
        /// non-null.
        /// </summary>
        private DrucklistenVorschau _aktuellesObjekt;
        private ObservableCollection<DrucklistenVorschau> _listPersonen;
        private ObservableCollection<DrucklistenVorschau> _listFunktionen;
        private ObservableCollection<DrucklistenVorschau> _listLernmittel;
        /// <summary>
        /// Target folder for the downloaded designer handbook, under the machine-wide application
        /// data folder.
        /// </summary>
        private string savePathDL = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\Elnonix";

        #endregion privateMembers

        #region Construction

        public DrucklistenVM(CommandsVM commands, IPictureProvider pp, IPrintService u_printService)
        {
            _commands = commands;
            _printService = u_printService;
            this.servicePictureProvider = pp;
        }

        /// <summary>
        /// Rebuilds listFunktionen from the database and moves entries whose FileName matches one
        /// of the five favourite settings to positions 0 to 4.
        /// </summary>
        public void InitDrucklisten()
        {
            try
            {
                List<DrucklistenVorschau> tempList = this._printService.GetDrucklistenIconsDB();

                // A null result leaves the previous list in place instead of clearing it.
                if (tempList != null)
                {
                    this.listFunktionen = new ObservableCollection<DrucklistenVorschau>(tempList);
                    int i = 0;
                    // Example: tempList [A, B, C] with optDL1 equal to C; at i = 2 the item is
                    // moved from index 2 to 0, giving [C, A, B]. The loop walks tempList while
                    // moving items in listFunktionen, so i is the item's original index, not its
                    // current one.
                    foreach (var item in tempList)
                    {
                        if (item.FileName == Settings.Default.optDL1)
                        {
                            this.listFunktionen.Move(i, 0);
                        }

                        if (item.FileName == Settings.Default.optDL2)
                        {
                            this.listFunktionen.Move(i, 1);
                        }

                        if (item.FileName == Settings.Default.optDL3)
                        {
                            this.listFunktionen.Move(i, 2);
                        }

                        if (item.FileName == Settings.Default.optDL4)
                        {
                            this.listFunktionen.Move(i, 3);
                        }

                        if (item.FileName == Settings.Default.optDL5)
                        {
                            this.listFunktionen.Move(i, 4);
                        }

                        i++;
                    }
                }
            }
            catch (Exception e)
            {
                log.Error(e);
            }
        }

        /// <summary>
        /// True when the item's FileName equals any of the five favourite settings; any exception
        /// is logged and reported as false, so the caller then treats the item as new.
        /// </summary>
        private bool CheckTop5(DrucklistenVorschau item)
        {
            try
            {
                if (item.FileName == Settings.Default.optDL1 || item.FileName == Settings.Default.optDL2 || item.FileName == Settings.Default.optDL3 || item.FileName == Settings.Default.optDL4 || item.FileName == Settings.Default.optDL5)
                {
                    return true;
                }
            }
            catch (Exception e)
            {
                log.Error(e);
            }

            return false;
        }

        /// <summary>
        /// Rebinds the main menu for this view: clears the context menu, wires buttons 1 to 5 to
        /// this view model's actions and their can-execute checks, then reloads the print lists.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
            _commands.CleanupContextMenue();
            _commands.InitButton1(ExecShowLists, canExecShowFolderPrintLists, WpfInventory.Views.Resource1.printOpenPrintLists, "", false);
            _commands.InitButton2(ExecDLLL, canExecDLLL, "DesignerHandbuch Download", "", false);
            _commands.InitButton3(ExecDesigner, canExecDesigner, "Designer", "", false);
            _commands.InitButton4(ExecPrinter, canExecPrinter, "Drucken", "", false);
            _commands.InitButton5(ExecManager, canExecManager, "Drucklisten Manager", "", false);
            // Buttons 6 to 9 get no action, no can-execute delegate and no caption in this view.
            _commands.InitButton6(null, null, null, "", false);
            _commands.InitButton7(null, null, null, "", false);
            _commands.InitButton8(null, null, null, "", false);
            _commands.InitButton9(null, null, null, "", false);

            InitDrucklisten();
        }

        private bool canExecManager()
        {
            return true;
        }

        /// <summary>
        /// Raises the manager event only if someone subscribed; the sender is an empty string, not
        /// a preview.
        /// </summary>
        private void ExecManager()
        {
            if (eveStartDrucklistenManager != null)
            {
                EventArgs e = new EventArgs();
                eveStartDrucklistenManager(string.Empty, e);
            }
        }

        private bool canExecDLLL()
        {
            return true;
        }

        /// <summary>
        /// Opens the designer handbook PDF if it is already on disk; otherwise creates the folder
        /// (a no-op if it exists) and starts an asynchronous download whose completion handler
        /// opens the file.
        /// </summary>
        private void ExecDLLL()
        {
            try
            {
                if (!File.Exists(savePathDL + "\\combit-listlabel-designer-handbuch.pdf"))
                {
                    Directory.CreateDirectory(savePathDL);

                    using (var client = new WebClient())
                    {
                        // Handlers are attached before DownloadFileAsync starts so no callback is
                        // missed.
                        client.DownloadProgressChanged += Client_DownloadProgressChanged;
                        client.DownloadFileCompleted += Client_DownloadFileCompleted;

                        Uri myURI = new Uri("https://downloads.example/files/combit-listlabel-designer-handbuch.pdf");
                        client.DownloadFileAsync(myURI, savePathDL + "\\combit-listlabel-designer-handbuch.pdf");
                    }
                }
                else
                {
                    Process.Start(savePathDL + "\\combit-listlabel-designer-handbuch.pdf");
                }
            }
            catch (Exception e)
            {
                log.Error(e);
            }
        }

        private void Client_DownloadFileCompleted(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
        {
            // This handler runs even when the download failed or was cancelled; in that case the
            // incomplete file is removed and nothing is opened.
            if (e.Error != null || e.Cancelled)
            {
                if (e.Error != null)
                {
                    log.Error(e.Error);
                }

                try
                {
                    File.Delete(savePathDL + "\\combit-listlabel-designer-handbuch.pdf");
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }

                return;
            }

            // Only reached on a successful, uncancelled download, so the complete file is opened.
            Process.Start(savePathDL + "\\combit-listlabel-designer-handbuch.pdf");
        }

        private void Client_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            counterDL++;
        }

        /// <summary>
        /// Stores the given object and re-registers the menu buttons, which also reloads the list.
        /// </summary>
        public void SetNewPerson(InvBase u_aktPerson)
        {
            this._aktPerson = u_aktPerson;

            // aktualisiere die Buttons im Hauptmenue
            this.AnmeldenAnCommands();
        }

        #endregion Construction

        #region public properties

        /// <summary>
        ///PropertyChanged
        /// </summary>
        public DrucklistenVorschau aktuellesObjekt
        {
            get
            {
                return _aktuellesObjekt;
            }

            set
            {
                _aktuellesObjekt = value;
                RaisePropertyChanged("aktuellesObjekt");
            }
        }

        /// <summary>
        ///PropertyChanged
        /// </summary>
        public ObservableCollection<DrucklistenVorschau> listPersonen
        {
            get
            {
                return _listPersonen;
            }

            set
            {
                _listPersonen = value;
                RaisePropertyChanged("listPersonen");
            }
        }

        /// <summary>
        ///PropertyChanged
        /// </summary>
        public ObservableCollection<DrucklistenVorschau> listFunktionen
        {
            get
            {
                return _listFunktionen;
            }

            set
            {
                _listFunktionen = value;
                RaisePropertyChanged("listFunktionen");
            }
        }

        /// <summary>
        ///PropertyChanged
        /// </summary>
        public ObservableCollection<DrucklistenVorschau> listLernmittel
        {
            get
            {
                return _listLernmittel;
            }

            set
            {
                _listLernmittel = value;
                RaisePropertyChanged("listLernmittel");
            }
        }

        /// <summary>
        /// Eventhandling, print list
        /// </summary>
        public event EventHandler evePrintDruckliste;

        /// <summary>
        /// Eventhandling, open designer
        /// </summary>
        public event EventHandler eveDesignDruckliste;

        /// <summary>
        /// Eventhandling, open lists manager
        /// </summary>
        public event EventHandler eveStartDrucklistenManager;

        /// <summary>
        /// Set by ExecPrinter (false) and ExecDesigner (true) and copied onto the preview on every
        /// print, so a later double-click reuses whichever of the two ran last.
        /// </summary>
        private bool printWithDesigner;

        public ICommand cmdLeftDoubleClickCommand
        {
            get
            {
                // A new RelayCommand is created on every read of the property.
                return new RelayCommand(DoubleClickOnPrintVorschau);
            }
        }

        /// <summary>
        /// Command, print selected list
        /// </summary>
        /// <param name="obj"></param>
        private void DoubleClickOnPrintVorschau(object obj)
        {
            // Nothing happens without a subscriber or a selection; after the print event the
            // entry's favourite position is updated.
            if (evePrintDruckliste != null && _aktuellesObjekt != null)
            {
                _aktuellesObjekt.printWithDesigner = printWithDesigner;
                evePrintDruckliste(_aktuellesObjekt, EventArgs.Empty);

                this.SortPriorityOrder();
            }
        }

        /// <summary>
        /// Moves the just-printed entry into favourite slot 1, shifting the others down, persists
        /// the settings and reloads the list; entries already among the five are left where they
        /// are.
        /// </summary>
        private void SortPriorityOrder()
        {
            if (this.CheckTop5(_aktuellesObjekt))
            {
                return;
            }
            // Example: favourites A, B, C, D, E and printing F gives F, A, B, C, D; E is dropped.
            Settings.Default.optDL5 = Settings.Default.optDL4;
            Settings.Default.optDL4 = Settings.Default.optDL3;
            Settings.Default.optDL3 = Settings.Default.optDL2;
            Settings.Default.optDL2 = Settings.Default.optDL1;
            Settings.Default.optDL1 = _aktuellesObjekt.FileName;
            Settings.Default.Save();

            // Reloading applies the new favourite order to listFunktionen immediately.
            InitDrucklisten();
        }

        /// <summary>
        /// Only InventoryPrintJobs.eNone triggers printing; every other job value does nothing.
        /// </summary>
        public void ExecLernmittelAfterNeeds(List<Lernmittel> sender, InventoryPrintJobs aktuellerInventoryPrintJob)
        {
            switch (aktuellerInventoryPrintJob)
            {
                case InventoryPrintJobs.eNone:
                    this._printService.PrintLernmittel(sender);
                    break;
            }
        }

        /// <summary>
        /// can execute command
        /// </summary>
        /// <returns></returns>
        private bool canExecPrinter()
        {
            // Printing needs a selected preview; this keeps button 4 disabled otherwise.
            if (_aktuellesObjekt != null)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Command, execute printing
        /// </summary>
        private void ExecPrinter()
        {
            try
            {
                // Resets the designer flag so the shared print path prints without the designer.
                this.printWithDesigner = false;
                DoubleClickOnPrintVorschau(null);
            }
            catch (Exception e)

            {
                log.Error(e);
            }
        }

        /// <summary>
        /// Command, execute designer
        /// </summary>
        private void ExecDesigner()
        {
            try
            {
                // The flag is set before the null checks, so it stays true for later double-clicks
                // even if no event was raised.
                this.printWithDesigner = true;
                if (eveDesignDruckliste != null && _aktuellesObjekt != null)
                {
                    _aktuellesObjekt.printWithDesigner = true;
                    eveDesignDruckliste(_aktuellesObjekt, EventArgs.Empty);
                }
            }
            catch (Exception e)

            {
                log.Error(e);
            }
        }

        /// <summary>
        /// can execute opening the folder with print lists
        /// </summary>
        /// <returns></returns>
        private bool canExecShowFolderPrintLists()
        {
            return true;
        }

        /// <summary>
        /// can execute designer
        /// </summary>
        /// <returns></returns>
        private bool canExecDesigner()
        {
            if (_aktuellesObjekt != null)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Command, execute folder with print lists
        /// </summary>
        private void ExecShowLists()
        {
            // Opening the explorer is left entirely to the print service.
            _printService.OpenExplorer(1);
        }

        #endregion public properties

        #region BARCODE_PRINTER

        /// <summary>
        /// Command, execute barcode printer
        /// </summary>
        /// <returns></returns>
        public ICommand cmdLernmittelausgabe
        {
            get
            {
                return new RelayCommand(ExecLernmittelausgabe, canExecLernmittelausgabe);
            }
        }

        /// <summary>
        /// can execute barcode printer
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        private bool canExecLernmittelausgabe(object obj)
        {
            return true;
        }

        /// <summary>
        /// Execute barcode printer
        /// </summary>
        /// <param name="obj"></param>
        private void ExecLernmittelausgabe(object obj)
        {
            // Printing the scanner template is delegated to the print service; the command is
            // always enabled.
            _printService.PrintLernmittelScannerVorlage();
        }

        #endregion BARCODE_PRINTER
    }
}
