/*
 * Drives the dunning view for one person: InitNewPerson asks the dunning service for two lists,
 * open deadlines and started cases, and exposes them as GridListFrist and GridListVorgang. Rows
 * whose Bearbeiten flag is set are the ones most actions work on: extending deadlines, starting
 * cases, sending a reminder mail, printing notices that raise the stage, and closing cases through
 * an event. Most actions end with InitNewPerson, so the grids show the stored state afterwards.
 * The field ageschlosseneVorgangGeladen switches between current and closed cases and blocks
 * starting or closing while closed ones are shown.
 */
using Entities;
using EFEntities;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    public class MahnwesenVM : ObservableObject
    {
        /// <summary>
        /// eveMahnwesenCloseVorgang is raised with the list of marked case rows as sender;
        /// eveMahnMail and eveConfigEmailText carry null args; PersonRefresh gets the current
        /// person, possibly null, as sender; eveStartDrucklistenManager gets a template file name
        /// as sender.
        /// </summary>
        public event EventHandler eveMahnwesenCloseVorgang;
        public event EventHandler eveMahnMail;
        public event EventHandler eveConfigEmailText;
        public event EventHandler PersonRefresh;
        public event EventHandler eveStartDrucklistenManager;
        #region properties
        private readonly Business.IInfoMsgRepository _InfoMsgRepo;
        private readonly CommandsVM _commands;
        private readonly IMahnService _serviceMahn;
        private readonly IPrintService _PrintService;
        private InventoryBibliothek.OptionenObj optionen;
        private string _TextVorgange;
        private Person _aktuellePerson;
        private MetaKlasse _aktuelleKlasse;
        private bool _IsSelected;
        private ObservableCollection<MahnwesenObj> _GridListFrist;
        private ObservableCollection<MahnwesenObj> _GridListVorgang;
        /// <summary>
        /// True while the case grid shows closed cases; InitNewPerson resets it and ExecOldVorgang
        /// toggles it.
        /// </summary>
        private bool ageschlosseneVorgangGeladen= false;

        #endregion

        #region gets/sets

        public string TextVorgange
        {
            get=>_TextVorgange;
            set
            {
                _TextVorgange = value;
                RaisePropertyChanged("TextVorgange");
            }
        }
        public Person AktuellePerson
        {
            get => _aktuellePerson;
            set
            {
                _aktuellePerson = value;
                RaisePropertyChanged("AktuellePerson");
            }
        }
        public MetaKlasse AktuelleKlasse
        {
            get => _aktuelleKlasse;
            set
            {
                _aktuelleKlasse = value;
                RaisePropertyChanged("AktuelleKlasse");
            }
        }

        public bool IsSelected
        {
            get => _IsSelected;
            set
            {
                _IsSelected = value;
                RaisePropertyChanged("IsSelected");
            }
        }

        /// <summary>
        /// Setting this list marks every row isSelected, the flag canExecSendMail checks; the
        /// action flag Bearbeiten is set separately by the loaders.
        /// </summary>
        public ObservableCollection<MahnwesenObj> GridListFrist
        {
            get => _GridListFrist;
            set
            {
                _GridListFrist = value;
                foreach (MahnwesenObj item in _GridListFrist)
                {
                    item.isSelected = true;
                }

                RaisePropertyChanged("GridListFrist");
            }
        }
        /// <summary>
        /// Unlike GridListFrist, rows keep their flags unchanged here.
        /// </summary>
        public ObservableCollection<MahnwesenObj> GridListVorgang
        {
            get => _GridListVorgang;
            set
            {
                _GridListVorgang = value;

                RaisePropertyChanged("GridListVorgang");
            }



        }
        #endregion

        #region initialization
        /// <summary>
        /// Only stores dependencies; the grids stay null and the buttons unbound until
        /// SetSelectedPerson and AnmeldenAnCommands are called.
        /// </summary>
        public MahnwesenVM(CommandsVM u_commands, Business.IInfoMsgRepository u_InfoMsgRepo, IMahnService u_MahnService,IPrintService ps)
        {
            _serviceMahn = u_MahnService;
            _commands = u_commands;
            this._InfoMsgRepo = u_InfoMsgRepo;
            _PrintService = ps;
        }
        public override void AnmeldenAnCommands()
        {
            
            // Buttons 6 and 7 share one guard and differ only in the template passed to the print
            // service; button 10 toggles between current and closed cases and is rebound with a
            // new label by ExecOldVorgang and InitNewPerson.
            _commands.InitButton1(ExecMeldungAnAlle, canExecMeldungAnAlle, "eMail an Klasse", "Erinnerungsmail an die ganze Klasse senden", false);
            _commands.InitButton2(ExecSendMail, canExecSendMail, "eMail senden", "", false);
            _commands.InitButton3(ExecConfigEmailText, canExecConfigEmailText, "eMailtext konfigurieren", "Den Standard-Text in der Erinnerungsmail ändern", false);
            _commands.InitButton4(ExecFristverlaengern, canExecFristverlaengern, "Frist verlängern", "Die Frist für die Leihname verlängern", false);
            _commands.InitButton5(ExecStartVorgang, canExecStartVorgang, "Mahnvorgang starten", "Starten Sie ein Mahnverfahren", false);
            _commands.InitButton6(ExecPrintMahnung, canExecPrintMahnung, "Mahnbescheid drucken", "Drucken Sie die entsprechenden Belege", true);
            _commands.InitButton7(ExecPrintMahnungStufe2, canExecPrintMahnung, "Mahnbescheid Stufe2 drucken", "Drucken Sie die entsprechenden Belege", true);
            _commands.InitButton8(ExecCloseVorgang, canExecCloseVorgang, "Vorgang beenden", "Den Mahnvorgang beenden", false);
            _commands.InitButton10(ExecOldVorgang, canExecOldVorgang, "Abgeschlossene Vorgänge laden", "Abgeschlossene Vorgänge für die Person laden", false);

            // The two menu entries are dispatched by their text in DoContextmenue6 and
            // DoContextmenue7, which serve the two print buttons.
            _commands.CleanupContextMenue();
            _commands.InitContextMenue(new System.Collections.Generic.List<string>(){ 
                "Vorlage mit Designer starten",
                "Vorlage mit Historie starten"});
            _commands.InitContextMenue6(DoContextmenue6);
            _commands.InitContextMenue7(DoContextmenue7);

        }

        /// <summary>
        /// The history entry hands the file name MahnungSchueler.lst to eveStartDrucklistenManager
        /// when someone listens; any other text, including the designer entry, runs the normal
        /// print with designer set to true, which also raises and stores the stages.
        /// </summary>
        private void DoContextmenue6(string auswahl)
        {
            if (auswahl == "Vorlage mit Historie starten")
            {
                if (eveStartDrucklistenManager != null)
                {
                    eveStartDrucklistenManager("MahnungSchueler.lst", new EventArgs());
                }
            }
            else
            {
                ExecPrintMahnungexec(true);
            }
        }
        /// <summary>
        /// Same dispatch as DoContextmenue6, using the stage-2 template name and the stage-2 print.
        /// </summary>
        private void DoContextmenue7(string auswahl)
        {
            if (auswahl == "Vorlage mit Historie starten")
            {
                if (eveStartDrucklistenManager != null)
                {
                    eveStartDrucklistenManager("MahnungSchuelerStufe2.lst", new EventArgs());
                }
            }
            else
            {
                ExecPrintMahnungStufe2exec(true);
            }

        }


        #endregion

        #region ExecConfigEmailText
        private bool canExecConfigEmailText()=> true;

        private void ExecConfigEmailText()
        {
            if (eveConfigEmailText != null)
            {
                eveConfigEmailText(this, null);
            }

        }
        #endregion

        #region  Button: eMail an Klasse 
        private bool canExecMeldungAnAlle()
        {
            // Compares exact runtime types, so a subclass other than Klasse is refused; a null
            // class yields false because the null-conditional result never equals a Type.
            if (AktuelleKlasse?.GetType() == typeof(MetaKlasse) || AktuelleKlasse?.GetType() == typeof(Klasse))
                return true;
            return false;
        }

        private void ExecMeldungAnAlle()
        {
            if (eveMahnMail != null)
            {
                eveMahnMail(this, null);
            }
        }
        #endregion

        

        #region MahnwesenFristen
        public ICommand dataGridSelectedCommand
        {
            get => new RelayCommand(ExecutedataGridSelected);
        }

        /// <summary>
        /// Toggles whether a clicked row takes part in the next action; the cast throws if the
        /// parameter is not a MahnwesenObj.
        /// </summary>
        private void ExecutedataGridSelected(object obj)
        {
            MahnwesenObj gridObject = (MahnwesenObj)obj;
            gridObject.Bearbeiten = !gridObject.Bearbeiten;
        }

        public void SetSelectedPerson(Person u_aktPerson)
        {
            AktuellePerson = u_aktPerson;
            // Clearing the class disables the class-wide mail button while a person is shown.
            AktuelleKlasse = null;
            InitNewPerson();

        }


        /// <summary>
        /// Clears the person and the case grid without reloading the deadline grid, so its rows
        /// shown on screen stay until the next InitNewPerson; GridListFrist now reads as null,
        /// which disables the deadline buttons.
        /// </summary>
        internal void SetSelectedKlasse(MetaKlasse navigatorSelectedItem)
        {
            AktuelleKlasse = navigatorSelectedItem;
            // Written to the field, not the property, because the setter iterates the value and
            // would throw on null.
            _GridListFrist = null;
            GridListVorgang = null;
            AktuellePerson = null;
        }

        private void InitNewPerson()
        {
            ageschlosseneVorgangGeladen = false;
            // Raised without a null check, so a handler must be subscribed before this runs.
            PersonRefresh(AktuellePerson, null);
            if (AktuellePerson != null)
            {
                // The service returns two lists: index 0 feeds the deadline grid and index 1 the
                // case grid; every row is marked Bearbeiten, so actions apply to all rows until
                // some are toggled off.
                List<List<MahnwesenObj>> templist = _serviceMahn.GetMahnVorgangAlle(AktuellePerson);
                templist[0].ForEach(s => s.Bearbeiten = true);
                templist[1].ForEach(s => s.Bearbeiten = true);

                // New collections replace the old ones, so the GridListFrist setter also marks
                // each row isSelected.
                GridListFrist = new ObservableCollection<MahnwesenObj>(templist[0]);
                GridListVorgang = new ObservableCollection<MahnwesenObj>(templist[1]);
            }
            else
            {
                // With no person the existing collections are emptied in place rather than set to
                // null.
                if (GridListFrist != null)
                {
                    GridListFrist.Clear();
                }
                if (GridListVorgang != null)
                {
                    GridListVorgang.Clear();
                }

            }
            // Restores the button-10 label that ExecOldVorgang changes when closed cases are
            // loaded.
            _commands.InitButton10(ExecOldVorgang, canExecOldVorgang, "Abgeschlossene Vorgänge laden", "Abgeschlossene Vorgänge für die Person laden", false);
        }

        private void InitOldPersonData()
        {
            PersonRefresh(AktuellePerson, null);
            if (AktuellePerson != null)
            {
                // Only inactive cases are fetched; the deadline grid gets an empty list, so the
                // deadline buttons disable.
                List<MahnwesenObj> templist = _serviceMahn.GetMahnVorgangInAktiv(AktuellePerson);
                templist.ForEach(s => s.Bearbeiten = true);
                GridListFrist = new ObservableCollection<MahnwesenObj>();
                GridListVorgang = new ObservableCollection<MahnwesenObj>(templist);
            }
            else
            {
                if (GridListFrist != null)
                {
                    GridListFrist.Clear();
                }
                if (GridListVorgang != null)
                {
                    GridListVorgang.Clear();
                }

            }

        }
        #endregion

        #region Fristverlängerung
        private bool canExecFristverlaengern()
        {
            return (GridListFrist != null && GridListFrist.Count > 0);
        }

        private void ExecFristverlaengern()
        {
            // The dialog's view model proposes a date 14 days ahead; only when DialogResult is
            // true are the marked deadline rows extended to the chosen date and the grids
            // reloaded.
            MahnwesenVorgangFrist DlgFrist = new MahnwesenVorgangFrist();
            MahnwesenVorgangFristVM VMMahWesenFrist = new MahnwesenVorgangFristVM();
            DlgFrist.DataContext = VMMahWesenFrist;
            DlgFrist.ShowDialog();
            if (DlgFrist.DialogResult==true)
            {
  
                List<MahnwesenObj> tempListe = GridListFrist.Where(s => s.Bearbeiten).ToList();
                _serviceMahn.FristVerlaengern(tempListe,VMMahWesenFrist.aktuellesDatum);
                InitNewPerson();
            }
        }
        #endregion

        #region MahnVorgangStart
        private void ExecStartVorgang()
        {
            // Each marked deadline row is stamped with the person's id and type and status
            // OpenVorgang, then passed to the service one at a time.
            List<MahnwesenObj> tempListe = GridListFrist.Where(s => s.Bearbeiten).ToList();
            foreach (MahnwesenObj item in tempListe)
            {
                item.PersonID = AktuellePerson.Id;
                item.PersonArt = AktuellePerson.personArt;
                item.Status = StatusMW.OpenVorgang;


                _serviceMahn.OpenVorgangMahnwesen(item);
            }
            InitNewPerson();
        }

        private bool canExecStartVorgang()
        {
            // Also disabled while closed cases are shown.
            return (GridListFrist != null && GridListFrist.Count > 0 && !ageschlosseneVorgangGeladen);
        }
        #endregion

        #region MahnVorgangMeldung
        private bool canExecSendMail()
        {
            // With a person whose address fails the helper's check, mail is refused outright;
            // without a person this check is skipped.
            if (_aktuellePerson != null && !InventoryBibliothek.helpers.isEMailValid(_aktuellePerson.eMail))
            {
                return false;
            }
            if (GridListFrist != null)
            {

                // Because the GridListFrist setter marks all rows isSelected, any non-empty
                // deadline list passes here, even when no row is marked Bearbeiten.
                foreach (MahnwesenObj item in GridListFrist)
                {
                    if (item.isSelected)
                        return true;
                }
            }
            return false;
        }
        private void ExecSendMail()
        {
            //aus der gridlist eine Liste machen mit den ausgewählten Zeilen
            List<MahnwesenObj> tempListe = GridListFrist.Where(s => s.Bearbeiten).ToList();
            // Statuses move to Meldung only when the service reports success; the grids reload
            // either way.
            if (_serviceMahn.SendMail(tempListe, AktuellePerson))
            {
                tempListe = GridListFrist.Where(s => s.Bearbeiten).ToList();
                foreach (MahnwesenObj item in tempListe)
                {
                    item.PersonID = AktuellePerson.Id;
                    item.Status = StatusMW.Meldung;
                    _serviceMahn.OpenVorgangMahnwesen(item);
                }
            }
            InitNewPerson();
        }

        #endregion

        #region Close Vorgang

        public ICommand cmdCloseVorgang
        {
            get => new RelayCommand(ExecCloseVorgang, canExecCloseVorgang);
        }

        private void ExecCloseVorgang(object o)
        {


        }

        private bool canExecCloseVorgang(object o)
        {
            return true;
        }

        private bool canExecCloseVorgang()
        {
            // Enabled only when at least one case row is marked and current, not closed, cases are
            // shown.
            if (_GridListVorgang != null)
            {
                List<MahnwesenObj> tempListe = _GridListVorgang.Where(s => s.Bearbeiten).ToList();
                if (tempListe.Count > 0 && !ageschlosseneVorgangGeladen)
                {
                    return true;
                }
            }
            return false;
        }

        private void ExecCloseVorgang()
        {
          
                // Nothing happens without a subscriber; with one, the marked case rows are passed
                // as sender, then all buttons and the context menu are rebound and the grids
                // reloaded.
                if (eveMahnwesenCloseVorgang != null)
                {
                    List<MahnwesenObj> tempListe = _GridListVorgang.Where(s => s.Bearbeiten).ToList();

                    eveMahnwesenCloseVorgang(tempListe, System.EventArgs.Empty);
                AnmeldenAnCommands();
                InitNewPerson();


            }
        }

        #endregion

        #region  Button: Abgeschlossene Vorgänge Laden
        private bool canExecOldVorgang()
        {
            return true;
        }

        private void ExecOldVorgang()
        {
            // Toggle: from the closed view, InitNewPerson reloads current data and resets the flag
            // and the button label; otherwise closed cases load, the flag is set and button 10 is
            // relabelled to switch back.
            if (ageschlosseneVorgangGeladen)
            {
                InitNewPerson();
                ageschlosseneVorgangGeladen = false;
                TextVorgange = "  Gestartete Vorgänge von:";
            }
            else
            {
                InitOldPersonData();
                ageschlosseneVorgangGeladen = true;
                _commands.InitButton10(ExecOldVorgang, canExecOldVorgang, "Aktuelle Vorgänge laden", "Aktuelle Vorgänge für die Person laden", false);
                TextVorgange = "  Abgeschlossene Vorgänge von:";
            }

        }
        #endregion

        #region  Button: Drucken Mahnung
        private bool canExecPrintMahnung()
        {
            return GridListVorgang != null && GridListVorgang.Count > 0;
        }
        private void ExecPrintMahnung()
        {
            ExecPrintMahnungexec(false);
        }
        /// <summary>
        /// Order matters: stages are raised in memory first, the service stores the new statuses,
        /// the print uses the same updated rows, and the reload then shows the stored state.
        /// </summary>
        private void ExecPrintMahnungexec(bool designer = false)
        {
            if (GridListVorgang != null)
            {
                MahnstufeErhoehen();
                _serviceMahn.UpdateStatusMahnVorgang(_GridListVorgang.Where(s => s.Bearbeiten).ToList());
                _PrintService.PrintMahnstufe(_GridListVorgang.Where(s => s.Bearbeiten).ToList(), AktuellePerson, designer, "");
                InitNewPerson();
            }
        }

        #endregion

        #region  Button Drucken Mahnung Stufe2
        private void ExecPrintMahnungStufe2()
        {
            ExecPrintMahnungStufe2exec();
        }
        private void ExecPrintMahnungStufe2exec(bool designer = false)
        {
            if (GridListVorgang != null)
            {
                MahnstufeErhoehen();
                _serviceMahn.UpdateStatusMahnVorgang(_GridListVorgang.Where(s => s.Bearbeiten).ToList());
                // Same steps as stage 1 but with MahnungSchuelerStufe2.lst as template; the stage
                // itself comes from MahnstufeErhoehen, not from which button was pressed.
                _PrintService.PrintMahnstufe(_GridListVorgang.Where(s => s.Bearbeiten).ToList(), AktuellePerson, designer, "MahnungSchuelerStufe2.lst");
                InitNewPerson();
            }
        }

        #endregion

        /// <summary>
        /// Raises each marked case row by one step: NullMW, OpenVorgang, Meldung, KeineMahnung and
        /// any other value become MahnungErsteStufe, first stage becomes second, second stays
        /// second and VorgangAbgeschlossen stays. A row in Meldung printed three times goes Erste,
        /// Zweite, Zweite. Unmarked rows are not touched.
        /// </summary>
        private void MahnstufeErhoehen()
        {
            foreach (MahnwesenObj item in GridListVorgang)
            {
                if (item.Bearbeiten)
                {

                    switch (item.Status)
                    {
                        case StatusMW.NullMW:
                            item.Status = StatusMW.MahnungErsteStufe;
                            break;
                        case StatusMW.OpenVorgang:
                            item.Status = StatusMW.MahnungErsteStufe;
                            break;
                        case StatusMW.Meldung:
                            item.Status = StatusMW.MahnungErsteStufe;
                            break;
                        case StatusMW.MahnungErsteStufe:
                            item.Status = StatusMW.MahnungZweiteStufe;
                            break;
                        case StatusMW.MahnungZweiteStufe:
                            item.Status = StatusMW.MahnungZweiteStufe;
                            break;
                        case StatusMW.KeineMahnung:
                            item.Status = StatusMW.MahnungErsteStufe;
                            break;
                        case StatusMW.VorgangAbgeschlossen:
                            item.Status = StatusMW.VorgangAbgeschlossen;
                            break;
                                                default:
                            item.Status = StatusMW.MahnungErsteStufe;
                            break;
                    }
                }
            }
        }

        #region  Command: Mahnung drucken
        public ICommand cmdPrintMahn
        {
            get => new RelayCommand(ExecPrintMahn, canExecPrintMahn);
        }

        private void ExecPrintMahn(object o)
        {

        }

        private bool canExecPrintMahn(object o)
        {
            return true;
        }
        #endregion

    }

}
