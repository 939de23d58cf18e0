/*
 * Lets the user update the stock data of a list of Lernmittel by sending it out to Excel and
 * reading it back, then writes the list to the database. SetBestandsdaten must run first: it
 * normalizes the three price strings, resets BestellNr and hasChanges, fills ListLernmittel and
 * marks items that share an ISBN. The user can export a template of that list, then pick a
 * filled-in file, which ExecImport validates by its header row and applies row by row, matching
 * each row to an item by ISBN or adding a new item. ExecKickToDB makes a backup, hands the list to
 * the Excel service and sets onlyClose, which disables each command that has a CanExecute check.
 * readyToImport, onlyClose, FilePath and ImportDS are the state these steps share.
 */
using Entities;
using ExtendedGrid.ExtendedGridControl;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interactivity;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{

    public class BestandUpdateVM : ObservableObject
    {

        #region Private Member

        /// <summary>
        /// Set only by the constructor. excelService writes the template and runs the database
        /// update, importService makes the backup before that update, and dataService looks up or
        /// creates Schulart and Fach records during an import.
        /// </summary>
        private readonly IExcelService excelService;
        private readonly IDialogService dialogService;
        private readonly IImportService importService;
        private readonly IDataService dataService;
        /// <summary>
        /// The item currently selected. Its PreisListe at the moment of selection is kept in
        /// _preisliste, so a price edit can be detected when the selection moves on.
        /// </summary>
        Entities.Lernmittel _AktuellesItem;
        /// <summary>
        /// Set to true once a file has passed CheckIfExcelValid. From then on canExecKickToDB
        /// allows the save even when no item has hasChanges.
        /// </summary>
        bool readyToImport;
        /// <summary>
        /// Set to true when the save starts. Every command with a CanExecute check then returns
        /// false, so nothing can be imported or saved a second time.
        /// </summary>
        bool onlyClose;
        string _FilePath;
        /// <summary>
        /// Snapshot of the selected item's PreisListe. It is compared in the AktuellesItem setter
        /// when another item is selected.
        /// </summary>
        string _preisliste = "";
        ObservableCollection<Entities.Lernmittel> _ListLernmittel;
        #endregion

        #region Constructor

        /// <summary>
        /// Only stores the services. ListLernmittel stays null until SetBestandsdaten is called.
        /// </summary>
        public BestandUpdateVM(IExcelService ec, IDialogService ds, IImportService iis, IDataService ids)
        {
            importService = iis;
            excelService = ec;
            dialogService = ds;
            dataService = ids;
        }

        public override void AnmeldenAnCommands()
        {
        }

        /// <summary>
        /// Changes the caller's items in place before wrapping them. A null price becomes an empty
        /// string, and only the euro sign is removed from a price, so "12,50 €" becomes "12,50 "
        /// with its trailing space kept. Each item also gets BestellNr "0" and hasChanges false, so
        /// the list starts with nothing marked as changed.
        /// </summary>
        public void SetBestandsdaten(List<Entities.Lernmittel> u_ListLernmittel)
        {
            foreach (var item in u_ListLernmittel)
            {
                if (item.PreisListe != null)
                {
                    
                    if (item.PreisListe.Contains("€"))
                    {
                        item.PreisListe = item.PreisListe.Replace("€", "");
                    }
                }
                else
                {
                    item.PreisListe = string.Empty;
                }

                if (item.PreisSchueler != null)
                {

                    if (item.PreisSchueler.Contains("€"))
                    {
                        item.PreisSchueler = item.PreisSchueler.Replace("€", "");
                    }
                }
                else
                {
                    item.PreisSchueler = string.Empty;
                }

                if (item.PreisSchule != null)
                {

                    if (item.PreisSchule.Contains("€"))
                    {
                        item.PreisSchule = item.PreisSchule.Replace("€", "");
                    }
                }
                else
                {
                    item.PreisSchule = string.Empty;
                }

                // "0" is the baseline that ExecImport compares column 4 of the file against. A row
                // that keeps "0" or leaves the cell empty does not count as a change.
                item.BestellNr ="0";
             
                item.hasChanges = false;
            }
            // The list must be set before CheckRedundantISBN, because that method reads
            // ListLernmittel.
            ListLernmittel = new ObservableCollection<Entities.Lernmittel>(u_ListLernmittel);
            CheckRedundantISBN();
        }

        /// <summary>
        /// Detects edits to PreisListe only. When the selection changes, the item being left is
        /// marked hasChanges if its PreisListe differs from the value captured when it was
        /// selected. For example, an item selected with "10,00" and edited to "11,00" is marked
        /// when another row is selected. Edits to the other prices are not caught here.
        /// </summary>
        public Entities.Lernmittel AktuellesItem
        {
            get { return _AktuellesItem; }
            set
            {
                if (_AktuellesItem != null)
                {
                   

                    if (_AktuellesItem.PreisListe != _preisliste)
                    {
                        _AktuellesItem.hasChanges = true;
                    }
                }

                _AktuellesItem = value;
                // A null selection stores null as the snapshot. The next non-null item then starts
                // a fresh comparison.
                _preisliste = _AktuellesItem?.PreisListe;

                RaisePropertyChanged("AktuellesItem");
            }
        }

        private bool CompareItem()
        {
            return true;
        }
        #endregion

        #region MusterErstellen

        /// <summary>
        /// A new RelayCommand is built on every get. It shares canExecOpenFolder, so the template
        /// export is disabled once the save has started.
        /// </summary>
        public ICommand MusterErstellenCommand
        {
            get { return new RelayCommand(new Action<object>(ExecMusterErstellen), new Predicate<object>(canExecOpenFolder)); }
        }
        
        /// <summary>
        /// Hands the whole current list, including any edits and imported rows, to the Excel
        /// service, which writes the template into the chosen folder. If the dialog is cancelled,
        /// nothing happens. Exceptions are logged and shown.
        /// </summary>
        void ExecMusterErstellen(object obj)
        {
            try
            {
                var dlg = new System.Windows.Forms.FolderBrowserDialog();
                if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    excelService.CreateBestandsDatenUpdateFile(dlg.SelectedPath, ListLernmittel.ToList());
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                dialogService.ShowException(ex);
            }
        }
        #endregion
       
        #region OpenFolder

        public ICommand OpenFolderCommand
        {
            get { return new RelayCommand(new Action<Object>(ExecOpenFolder), new Predicate<object>(canExecOpenFolder)); }
        }

        /// <summary>
        /// True until ExecKickToDB sets onlyClose.
        /// </summary>
        private bool canExecOpenFolder(object obj)
        {
            return (onlyClose == true) ? false : true;
        }

        /// <summary>
        /// Choosing a file here runs ExecImport straight away, so the file is applied without a
        /// separate import step.
        /// </summary>
        void ExecOpenFolder(object obj)
        {
            try
            {
                var dlg = new System.Windows.Forms.OpenFileDialog();

                dlg.CheckFileExists = true;
                // The pattern "*.xls*" matches both .xls and .xlsx files.
                dlg.Filter = "Excel Dateien (*.xlsx, *.xls)|*.xls*|All files (*.*)|*.*";

                if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    FilePath = dlg.FileName;
                    ExecImport(null);
                }
                
            }
            catch (Exception ex)
            {
                log.Error(ex);
                dialogService.ShowException(ex);
            }
        }
        #endregion
        #region ExecKickToDBCommand

        public ICommand ExecKickToDBCommand
        {
            get { return new RelayCommand(new Action<Object>(ExecKickToDB), new Predicate<object>(canExecKickToDB)); }
        }
        
        /// <summary>
        /// After the save has started this is always false. After a valid import it is true. Before
        /// any import it is true only when at least one item has hasChanges, for example after a
        /// PreisListe edit caught by AktuellesItem.
        /// </summary>
        private bool canExecKickToDB(object obj)
        {
            if (onlyClose == false)
            {
                if (readyToImport == false)
                {
                    return ListLernmittel.ToList().Where(x => x.hasChanges == true).FirstOrDefault() != null;
                }
                return true;
            }
            return false;
        }
        /// <summary>
        /// The order is backup first, then onlyClose, then the update. Because onlyClose is set
        /// before StartPreisUpdateDataBase, the commands stay disabled even if the update throws
        /// and the exception dialog is shown.
        /// </summary>
        void ExecKickToDB(object obj)
        {
            try
            {
                importService.BestandsdatenSicherung(null, null);
                onlyClose = true;
                // The NeueLManlegen flag is passed along with the full list, not only the changed
                // items.
                excelService.StartPreisUpdateDataBase(ListLernmittel.ToList(),NeueLManlegen);
                dialogService.ShowMessage("Der Preislistenimport ist abgeschlossen!", "Vorgang abgeschlossen", DialogButton.OK, DialogImage.Message);               
            }
            catch (Exception ex)
            {
                log.Error(ex);
                dialogService.ShowException(ex);
            }
        }
        #endregion
        #region ImportFileCommand

        /// <summary>
        /// Has no CanExecute check and only loads ImportDS through the Excel service. The rows are
        /// applied to ListLernmittel only by ExecImport.
        /// </summary>
        public ICommand ImportFileCommand
        {
            get { return new RelayCommand(new Action<Object>(ExecImportFile)); }
        }

        private void ExecImportFile(object obj)
        {
            try
            {
                if (FilePath != null)
                {
                    ImportDS = excelService.ImportBestandsDatenUpdateFile(FilePath);
                }
                else
                {
                    dialogService.ShowMessage("Sie müssen zuerst eine Importdatei angeben.", "Keine Datei ausgewählt!", DialogButton.OK,
                         DialogImage.Message);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                dialogService.ShowException(ex);
            }
        }
        #endregion
        #region ExecImportCommand

        public ICommand ExecImportCommand
        {
            get { return new RelayCommand(new Action<Object>(ExecImport), new Predicate<object>(canExecImport)); }
        }

        /// <summary>
        /// Enabled only before the save and only once a path has been set. The path is not checked
        /// for existence here; ExecImport does that.
        /// </summary>
        private bool canExecImport(object obj)
        {
            return (onlyClose == true || FilePath == null) ? false : true; 
        }

        /// <summary>
        /// Reads the file into ImportDS and applies it to ListLernmittel. Header row checks come
        /// first, then one update per data row, each in its own try, so a failing row is logged and
        /// the rest still run. A missing file returns early. Every other path, including an invalid
        /// header or an exception, ends with the list rebuilt so that items with hasChanges come
        /// first.
        /// </summary>
        void ExecImport(object obj)
        {
            try
            {
                if (File.Exists(FilePath))
                {
                    ImportDS = ConvertExcelToDataset.ConvertExcelFileToDataset(FilePath);
                }
                else
                {
                    dialogService.ShowMessage("Sie müssen zuerst eine Importdatei angeben.\nErstellen Sie bitte eine Musterdatei, welche Sie re-importieren können.", "Keine Datei ausgewählt!", DialogButton.OK,
                         DialogImage.Message);
                    return;
                }

                // A null DataSet leads to the message asking the user to close Excel.
                if (ImportDS != null)
                {
                    if (ImportDS.Tables.Count > 0)
                    {
                        // Since CheckIfExcelValid reads column index 7, a file that passes has at
                        // least eight columns. All the column-count guards below therefore hold
                        // for such a file.
                        if (CheckIfExcelValid(ImportDS))
                        {
                            readyToImport = true;
                            // Counts rows so that row 0, the header already checked, is skipped.
                            int i = 0;
                            foreach (DataRow dr in ImportDS.Tables[0].Rows)
                            {
                                if (i != 0)
                                {
                                    try
                                    {

                                        string tmpisbn = dr[0].ToString();

                                        // Takes the first item with a matching ISBN. When several
                                        // items share an ISBN, only that first one is updated by
                                        // the row.
                                        Entities.Lernmittel lMittel = ListLernmittel.Where(x => x.ISBN == tmpisbn).FirstOrDefault();
                                        

                                        if (lMittel == null)
                                        {
                                            // An ISBN not found in the list becomes a new item
                                            // built from the row. Its Schulart and Fach are
                                            // matched by name through dataService.
                                            Entities.Lernmittel newLm = new Entities.Lernmittel();
                                            if (dr.Table.Columns.Count > 0)
                                            {
                                                newLm.ISBN = dr[0].ToString();
                                            }
                                            if (dr.Table.Columns.Count > 1)
                                            {
                                                newLm.PreisListe = dr[1].ToString();
                                            }
                                            if (dr.Table.Columns.Count > 2)
                                            {
                                                newLm.PreisSchueler = dr[2].ToString();
                                            }
                                            if (dr.Table.Columns.Count > 3)
                                            {
                                                newLm.PreisSchule = dr[3].ToString();
                                            }
                                            if (dr.Table.Columns.Count > 4)
                                            {
                                                newLm.BestellNr = dr[4].ToString();
                                            }
                                            if (dr.Table.Columns.Count > 5)
                                            {
                                                newLm.Titel1 = dr[5].ToString();
                                            }
                                            if (dr.Table.Columns.Count > 6)
                                            {
                                                var tmpSchulart = dataService.GetSchulartbyBez(dr[6].ToString());
                                                if (tmpSchulart == null)
                                                {
                                                    // A Schulart name not found is created with sort 0
                                                    // and Id "0", handed to SetSchulart, and linked to
                                                    // the new item.
                                                    var newSchulart = new Schulart() { Bezeichnung = dr[6].ToString(), sort = 0,  Id="0" };
                                                    dataService.SetSchulart(newSchulart);
                                                    newLm.aktSchulart = newSchulart;
                                                }
                                                else
                                                {
                                                    newLm.aktSchulart = tmpSchulart;
                                                }

                                            }
                                            if (dr.Table.Columns.Count > 7)
                                            {
                                               var tmpFach= dataService.GetFachbyBez(dr[7].ToString());
                                                if (tmpFach == null)
                                                {
                                                    // A missing Fach is created the same way, with Id
                                                    // "0", saved through SetFach and linked.
                                                    var newFach = new Fach() { Bezeichnung = dr[7].ToString() , Id="0" };
                                                    dataService.SetFach(newFach);
                                                    newLm.aktFach = newFach;
                                                }
                                                else
                                                {
                                                    newLm.aktFach = tmpFach;
                                                }
                                            }

                                            ListLernmittel.Add(newLm);

                                        }
                                        else
                                        {
                                            // An existing item is cleared first, so a flag from a
                                            // PreisListe edit or an earlier import does not carry
                                            // over. This branch itself assigns hasChanges only to
                                            // false.
                                            lMittel.hasChanges = false; 

                                            if (dr.Table.Columns.Count > 4)
                                            {
                                                if (lMittel.BestellNr != dr[4].ToString())
                                                {
                                                    lMittel.BestellNr = dr[4].ToString();

                                                    // At this point lMittel.BestellNr already holds
                                                    // dr[4], so the condition is true when the file's
                                                    // number is empty or "0". For example, an item at
                                                    // "0" whose cell is left empty gets BestellNr "" and
                                                    // hasChanges stays false.
                                                    if (string.IsNullOrEmpty(dr[4].ToString()) || string.IsNullOrEmpty(lMittel.BestellNr) || dr[4].ToString() == "0")
                                                    {
                                                        //Wieder zurückgehen soll kein hasChange ergeben
                                                        lMittel.hasChanges = false;
                                                    }
                                                }
                                            }

                                            if (dr.Table.Columns.Count > 1)
                                            {
                                                if ( lMittel.PreisListe != dr[1].ToString())
                                                {
                                                    lMittel.PreisListe = dr[1].ToString();
                                                }
                                            }

                                            if (dr.Table.Columns.Count > 2)
                                            {
                                                if (lMittel.PreisSchueler != dr[2].ToString())
                                                {
                                                    lMittel.PreisSchueler = dr[2].ToString();
                                                }
                                            }

                                            if (dr.Table.Columns.Count > 3)
                                            {
                                                if (lMittel.PreisSchule != dr[3].ToString())
                                                {
                                                    lMittel.PreisSchule = dr[3].ToString();
                                                }
                                            }

                                            // Unlike the new-item branch, these rename the item's
                                            // own Schulart and Fach objects (each item gets its own
                                            // on load); the save links the item by that name.
                                            if (dr.Table.Columns.Count >= 7)
                                            {
                                                // aktSchulart and aktFach are used without a null
                                                // check. If either is null, the row ends in the
                                                // per-row catch with its earlier assignments already
                                                // applied and without the Remove and Add below.
                                                if (lMittel.aktSchulart.Bezeichnung != dr[6].ToString())
                                                {
                                                    lMittel.aktSchulart.Bezeichnung = dr[6].ToString();
                                                }
                                            }

                                            if (dr.Table.Columns.Count >= 8)
                                            {
                                                if (lMittel.aktFach.Bezeichnung != dr[7].ToString())
                                                {
                                                    lMittel.aktFach.Bezeichnung = dr[7].ToString();
                                                }
                                            }
                                            // Remove then Add moves the item to the end of the
                                            // collection. OrderByDescending at the end is stable,
                                            // so updated items follow untouched ones within each
                                            // hasChanges group. For example, [A, B, C] with only A
                                            // updated becomes [B, C, A].
                                            ListLernmittel.Remove(lMittel);
                                            ListLernmittel.Add(lMittel);
                                            RaisePropertyChanged("ListLernmittel");
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        log.Error(ex);

                                    }


                                }
                                i++;
                            }

                            
                        }
                        else
                        {
                            dialogService.ShowMessage("Die Importdatei ist ungültig.\nErstellen Sie sich eine Musterdatei und übernehmen Sie das Format.", "Fehler Import-Datei!", DialogButton.OK,
                            DialogImage.Message);
                        }
                    }
                    else
                    {
                        dialogService.ShowMessage("Die Importdatei enthält keine Daten.", "Fehler Import-Datei!", DialogButton.OK,
                        DialogImage.Message);
                    }
                }
                else
                {
                    dialogService.ShowMessage("Bitte Excel Anwendung schließen.", "Datei-Fehler!", DialogButton.OK,
                    DialogImage.Message);

                }

            }
            catch (Exception ex)
            {
                log.Error(ex);
                dialogService.ShowException(ex);
            }
            // Runs after every path except the early return for a missing file. Since true sorts
            // above false, changed items come first. A new collection is assigned, which raises
            // ListLernmittel once more.
            ListLernmittel = new ObservableCollection<Entities.Lernmittel>(ListLernmittel.OrderByDescending(s => s.hasChanges).ToList());
        }

        #endregion
        #region Private Method

        
        /// <summary>
        /// Prüft, ob die importierte Excel Datei die korrekte Bezeichnung hat
        /// </summary>
        /// <param name="ImportDS"></param>
        /// <returns></returns>
        bool CheckIfExcelValid(DataSet ImportDS)
        {
            try
            {
                // The file needs at least one data row besides the header, so a template holding
                // only the header is rejected.
                if (ImportDS.Tables[0].Rows.Count < 2)
                {
                    return false;
                }

                // Columns 0, 1, 2, 3, 5, 6 and 7 are checked by exact name. Column 4, which
                // ExecImport reads as BestellNr, is not checked, so any header text there passes.
                if (ImportDS.Tables[0].Rows[0][0].ToString() != "ISBN")
                {
                    return false;
                }
                if (ImportDS.Tables[0].Rows[0][1].ToString() != "PreisListe")
                {
                    return false;
                }
                if (ImportDS.Tables[0].Rows[0][2].ToString() != "PreisSchueler")
                {
                    return false;
                }
                if (ImportDS.Tables[0].Rows[0][3].ToString() != "PreisSchule")
                {
                    return false;
                }
                if (ImportDS.Tables[0].Rows[0][5].ToString() != "Titel")
                {
                    return false;
                }
                if (ImportDS.Tables[0].Rows[0][6].ToString() != "Schulart")
                {
                    return false;
                }
                if (ImportDS.Tables[0].Rows[0][7].ToString() != "Fach")
                {
                    return false;
                }
                return true;
            }
            catch (Exception)
            {
                // A missing table or a column index past the end throws and ends here, so such a
                // file counts as invalid.
                return false;

            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Starts as true and is passed to StartPreisUpdateDataBase together with the list.
        /// </summary>
        public bool NeueLManlegen { get { return neueLManlegen; } set { neueLManlegen = value; RaisePropertyChanged("NeueLManlegen"); } }
      
        bool neueLManlegen = true;

        /// <summary>
        /// Set by ExecOpenFolder. canExecImport treats null as no file chosen.
        /// </summary>
        public string FilePath
        {
            get { return _FilePath; }
            set
            {
                _FilePath = value;
                RaisePropertyChanged("FilePath");
            }
        }

        public ObservableCollection<Entities.Lernmittel> ListLernmittel
        {
            get
            {
                return _ListLernmittel;
            }
            set
            {
                _ListLernmittel = value;
                RaisePropertyChanged("ListLernmittel");
            }
        }
      
        DataSet _ImportDs;
        /// <summary>
        /// Holds the last DataSet read by ExecImport or ExecImportFile. Its setter raises no change
        /// notification.
        /// </summary>
        public DataSet ImportDS
        {
            get { return _ImportDs; }
            set { _ImportDs = value; }
        }

        #region DoubleISBNInList

        /// <summary>
        /// Marks every item whose ISBN occurs more than once, not only the extra copies, and shows
        /// up to two messages. For example, ISBNs [X, X, Y] give two groups against a count of
        /// three, so the message appears and both X items get sort 999. A null ISBN and an empty
        /// one form separate groups.
        /// </summary>
        private void CheckRedundantISBN()
        {
            

            // Lerninhalte gruppieren, sodass kein Lerninhalt doppelt angezeigt wird.
            // Gruppierung bei der ISBN, da Lerninhalte anhand dieser identifiziert werden.
            List<Entities.Lernmittel> gruppierteLerninhalte = ListLernmittel
            .GroupBy(l => l.ISBN)
            .Select(g => g.First())
            .ToList();

            // Prüfe, ob gruppierte Lerninhalte und ursprüngliche Liste übereinstimmen.
            if (ListLernmittel.Count != gruppierteLerninhalte.Count)
            {
                // The message appears once for the whole list, however many ISBNs are duplicated.
                dialogService.ShowMessage("Es gibt Lernmittel mit der selben ISBN-Nummer\nDa die Lernmittel hier anhand der ISBN identifiziert werden, wird das für diese Elemente zu Problemen führen.\nDie betroffenen Elemente sind orange gefärbt.",
                           "Doppelte ISBN´s gefunden!", DialogButton.OK,
               DialogImage.Message);
            }

            // Markiere gleiche ISBNs orange (indem das Feld 'sort' auf 999 gesetzt wird)
            // Doppelt enthaltene Lerninhalte bleiben in der Liste.
            foreach (var lernmittel in ListLernmittel
            .GroupBy(l => l.ISBN) // Gleiche ISBNs gruppieren
            .Where(g => g.Count() > 1) // Nur Lernmittel mit duplizierten ISBNs auswählen
            .SelectMany(g => g) // SelectMany um alle Lernmittel in der resultierenden Sequenz zu flachen
            .ToList())
            {
                // Overwrites any sort value the item had. Nothing in this class sets it back.
                lernmittel.sort = 999;
            }


            // Prüfe ob hinzugefügte Lernmittel Einträge ohne ISBN haben. (führt zu Fehlern, muss verhindert werden)
            if (ListLernmittel.Any(l => string.IsNullOrEmpty(l.ISBN)))
            {
                // Null and empty ISBNs both count here. The items stay in the list.
                dialogService.ShowMessage("Es gibt Lernmittel ohne ISBN-Nummer\nDa die Lernmittel hier anhand der ISBN identifiziert werden, wird das für diese Elemente zu Problemen führen.\n",
                          "Lernmittel ohne ISBN-Nummer gefunden!", DialogButton.OK,
                          DialogImage.Message);
            }

           
        }
        #endregion
        #endregion

    }
}
