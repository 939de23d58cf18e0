/*
 * Drives the dunning view for one person. It loads that person's cases from the Mahn service into
 * two grids, new cases in GridListFrist and running procedures in GridListVorgang, and registers
 * toolbar buttons on the shared CommandsVM that act on the rows flagged Bearbeiten. Selecting a
 * person loads both lists through InitNewPerson, which each completed action calls again;
 * selecting a class clears them. Class-wide mail, mail-text editing and closing a procedure are
 * passed to subscribers through events, and printing goes through the print service.
 */
using InventoryBibliothek;

using System.Collections.ObjectModel;
using System.Windows.Input;

using WpfInventory.Common.Infrastructure;
using WpfInventory.Common.Services;
using System.Collections.Generic;
using System;

using Business;
using Entities;
using InterfacesService;
using System.ComponentModel;
using System.Linq;
using EFEntities;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    public class MahnVerkauftLMVM : ObservableObject
    {
		#region variablendeclaration
		private readonly IInfoMsgRepository _InfoMsgRepo;
        private readonly CommandsVM _commands;
        OptionenObj optionen;
        
        
        private readonly IMahnService _MahnService;
        private readonly IPrintService _PrintService;

        bool _IsSelected;
        ObservableCollection<MahnwesenObj> _GridListFrist; //normale neue mahnvorgänge
        ObservableCollection<MahnwesenObj> _GridListVorgang;
        Person _aktuellePerson;
        MetaKlasse _aktuelleKlasse;


		#region events

		/// <summary>
		/// Raised with the list of flagged procedure rows as sender instead of this object.
		/// </summary>
		public event EventHandler eveMahnwesenCloseVorgang;
        /// <summary>
        /// This event and eveConfigEmailText are raised with this view model as sender and null
        /// arguments.
        /// </summary>
        public event EventHandler eveMahnMail;
        public event EventHandler eveConfigEmailText;
        /// <summary>
        /// Raised by InitNewPerson with the current person, possibly null, as sender; it is invoked
        /// without a null check, so a handler must be attached before a person is selected.
        /// </summary>
        public event EventHandler PersonRefresh;
        #endregion
		#endregion
		#region Constructor

		public MahnVerkauftLMVM(CommandsVM u_commands, IInfoMsgRepository u_InfoMsgRepo,
            IMahnService u_MahnService,
            IPrintService ps)
        {
			_MahnService = u_MahnService;
			_commands = u_commands;
            _InfoMsgRepo = u_InfoMsgRepo;  
			_PrintService = ps;
        }
        #endregion
        #region commands für Klassen anmeldung
        /// <summary>
        /// public method for ContextControl
        /// </summary>
        public override void AnmeldenAnCommands()
        {
            // Clears and then fills the shared toolbar: buttons 1 to 7 get this view's handlers
            // and captions, only the print button passes true as the last argument, buttons 8 and
            // 9 get null handlers, and the context menu gets one designer entry routed to
            // DoContextmenue6.
            _commands.CleanupContextMenue();

            _commands.InitButton1(ExecMeldungAnAlle,
                                                    canExecMeldungAnAlle, "eMail an Klasse",
                                                    "Erinnerungsmail an die ganze Klasse senden", false);

            _commands.InitButton3(ExecConfigEmailText,
                                                    canExecConfigEmailText, "eMailtext konfigurieren",
                                                    "Den Standard-Text in der Erinnerungsmail ändern", false);
            _commands.InitButton4(ExecFristverlaengern,
                                                   canExecFristverlaengern, "Frist verlängern",
                                                   "Die Frist für die Leihname verlängern", false);
            _commands.InitButton2(ExecSendMail,
                                                    canExecSendMail, "eMail senden",
                                                    "", false);
            _commands.InitButton5(ExecStartVorgang,
                                                   canExecStartVorgang, "Vorgang starten",
                                                   "Starten Sie ein Mahnverfahren", false);
            _commands.InitButton6(ExecPrintMahnung,
                                                   canExecPrintMahnung,
                                                   "Mahnbescheid drucken", "Drucken Sie die entsprechenden Belege",
                                                   true);
            _commands.InitButton7(ExecCloseVorgang,
                                                   canExecCloseVorgang,
                                                   "Vorgang beenden", "Den Mahnvorgang beenden", false);
            _commands.InitButton8(null, 
                                                    null,
                                                    null, "", false);
            _commands.InitButton9(null, 
                                                    null, 
                                                    null, "", false);

            _commands.CleanupContextMenue();
            _commands.InitContextMenue(new List<string> { "Vorlage mit Designer starten" });
            _commands.InitContextMenue6(DoContextmenue6);
        }

        /// <summary>
        /// The chosen menu text is not inspected; any entry prints with the designer flag set.
        /// </summary>
        private void DoContextmenue6(string auswahl)
        {
            ExecPrintMahnungexec(true);
        }

        #region Commands abfragen
        private bool canExecConfigEmailText()
        {
            return true;
        }

        private void ExecConfigEmailText()
        {
            if (eveConfigEmailText != null) eveConfigEmailText(this, null);
        }

        /// <summary>
        /// True only when the selection's runtime type is exactly MetaKlasse or Klasse. A null
        /// selection compares null with a type and yields false.
        /// </summary>
        private bool canExecMeldungAnAlle()
        {
            if (AktuelleKlasse?.GetType() == typeof(MetaKlasse) || AktuelleKlasse?.GetType() == typeof(Klasse))
            {
                return true;
            }
            else
                return false;
        }

        private void ExecMeldungAnAlle()
        {
            if (eveMahnMail != null) eveMahnMail(this, null);
        }
        #endregion


        public ICommand dataGridSelectedCommand
        {
            get { return new RelayCommand(ExecutedataGridSelected); }
        }

        /// <summary>
        /// Toggles Bearbeiten on the clicked row, and that flag decides which rows the deadline,
        /// start, send, close and print actions work on. The parameter must be a MahnwesenObj.
        /// </summary>
        private void ExecutedataGridSelected(object obj)
        {
            MahnwesenObj mw = (MahnwesenObj)obj;
            mw.Bearbeiten = !mw.Bearbeiten;
        }
        #endregion
        #region public Methods

        /// <summary>
        /// Clearing the class before loading means a person and a class are never current together,
        /// so class-only commands such as the class mail turn off.
        /// </summary>
        public void SetSelectedPerson(Person u_aktPerson)
        {
            AktuellePerson = u_aktPerson;
            AktuelleKlasse = null;
            InitNewPerson();

        }

        internal void SetSelectedKlasse(MetaKlasse navigatorSelectedItem)
        {
            AktuelleKlasse = navigatorSelectedItem;
            // The backing field is reset directly because the setter does not accept null; the
            // change is announced by hand, and the case list is cleared as well.
            _GridListFrist = null;
            RaisePropertyChanged("GridListFrist");
            GridListVorgang = null;
            AktuellePerson = null;
        }

        #endregion

        #region private Methods
        /// <summary>
        /// Announces the person first. For a non-null person, both lists come from one service
        /// call, index 0 holding new cases and index 1 running procedures, and every row is flagged
        /// Bearbeiten. With no person, existing collections are emptied in place rather than
        /// replaced, and a null collection stays null.
        /// </summary>
        private void InitNewPerson()
        {
            PersonRefresh(AktuellePerson, null);
            if (AktuellePerson != null)
            {
                List<List<MahnwesenObj>> templists = _MahnService.GetMahnVorgangAlle(AktuellePerson);

                templists[0].ForEach(s => s.Bearbeiten = true);
                templists[1].ForEach(s => s.Bearbeiten = true);

                // The GridListFrist setter also sets isSelected on every row, and canExecSendMail
                // checks that flag.
                GridListFrist = new ObservableCollection<MahnwesenObj>(templists[0]);
                GridListVorgang = new ObservableCollection<MahnwesenObj>(templists[1]);
            }
            else
            {
				if (GridListFrist != null) GridListFrist.Clear();
				if (GridListVorgang != null) GridListVorgang.Clear();
			}
        }
        #endregion
        #region Propertys

        public bool IsSelected
        {
            get
            { return _IsSelected; }
            set
            {
                _IsSelected = value;
                RaisePropertyChanged("IsSelected");
            }
        }

        /// <summary>
        /// neue Mahnverfahren (Neu == Erste Mahnstufe)
        /// </summary>
        public ObservableCollection<MahnwesenObj> GridListFrist
        {
            get
            { return _GridListFrist; }
            set
            {
                _GridListFrist = value;
                // The value must not be null. Every assigned row is marked isSelected, so a
                // freshly loaded list with one or more rows can enable sending.
                foreach (MahnwesenObj mob in _GridListFrist)
                {
                    mob.isSelected = true;
                }
                RaisePropertyChanged("GridListFrist");
            }
        }

        public ObservableCollection<MahnwesenObj> GridListVorgang
        {
            get
            { return _GridListVorgang; }
            set
            {
                _GridListVorgang = value;
                RaisePropertyChanged("GridListVorgang");
            }
        }
        #endregion

        #region cmdFristVerlaengern

        public ICommand cmdFristVerlaengern
        {
            get { return new RelayCommand(ExecFristVerl, canExecFristVerl); }
        }

        private void ExecFristVerl(object o)
        {
            
        }

        private bool canExecFristVerl(object o)
        {
            return true;
        }


        private bool canExecFristverlaengern()
        {
            if (GridListFrist == null || GridListFrist.Count == 0)
                return false; //kein Vorgang existiert
            return true;
        }

        /// <summary>
        /// Opens the deadline dialog modally. Only a confirmed dialog extends the flagged new cases
        /// to the date chosen there and reloads the lists.
        /// </summary>
        private void ExecFristverlaengern()
        {

            DateTime akDatum = _commands.dp1SelectedDate;
            MahnwesenVorgangFrist mwvf = new MahnwesenVorgangFrist();
            MahnwesenVorgangFristVM mwvfvm = new MahnwesenVorgangFristVM();
            mwvf.DataContext = mwvfvm;

            mwvf.ShowDialog();
            if (mwvf.DialogResult == true)
            {
                List<MahnwesenObj> l_List = GridListFrist.Where(s => s.Bearbeiten == true).ToList();
                _MahnService.FristVerlaengern(l_List, mwvfvm.aktuellesDatum);
                InitNewPerson();
            }
        }

        #endregion

        #region cmdStartVorgang

        /// <summary>
        /// Dereferences AktuellePerson. In the flows shown, rows exist only after a person has been
        /// loaded. Each flagged new case gets the person's id and kind and is opened as a
        /// procedure, and the lists are then reloaded from the service.
        /// </summary>
        private void ExecStartVorgang()
        {
            List<MahnwesenObj> list2Save = GridListFrist.Where(s => s.Bearbeiten == true).ToList();
            foreach (MahnwesenObj mworginal in list2Save) //darf bearbeitet werden
            {
                mworginal.PersonID = AktuellePerson.Id;
                mworginal.PersonArt = AktuellePerson.personArt;
                // setzt vorgang immer auf neu
                mworginal.Status = StatusMW.Neu;
                _MahnService.OpenVorgangMahnwesen(mworginal);
            }
            InitNewPerson();
        }

        private bool canExecStartVorgang()
        {
            if (GridListFrist == null || GridListFrist.Count == 0)
                return false; //kein Vorgang existiert
            return true;
        }

        #endregion


        /// <summary>
        /// A person whose address fails helpers.isEMailValid disables the button; with no person
        /// the address check is skipped. Otherwise at least one new-case row must have isSelected
        /// set. For example, three rows with none selected give false.
        /// </summary>
        private bool canExecSendMail()
        {
            if (_aktuellePerson != null)
            {
                if (!helpers.isEMailValid(_aktuellePerson.eMail))
                    return false;
            }
            if (GridListFrist == null ||GridListFrist.Count == 0)
                return false; //kein Vorgang existiert
            foreach (MahnwesenObj mob in GridListFrist)
            {
                if (mob.isSelected == true)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Sends one mail covering all flagged new cases. Only on success are they opened as
        /// procedures with status Neu, and the lists reload in either outcome.
        /// </summary>
        private void ExecSendMail()
        {
            List<MahnwesenObj> list2Save = GridListFrist.Where(s => s.Bearbeiten == true).ToList();
            if (_MahnService.SendMail(list2Save, AktuellePerson))
            {
                foreach (MahnwesenObj mworginal in list2Save)
                {
                    mworginal.PersonID = AktuellePerson.Id;
                    mworginal.Status = StatusMW.Neu;
                    _MahnService.OpenVorgangMahnwesen(mworginal);
                }
            }
            InitNewPerson();
        }
        #region cmdStartVorgang
        public ICommand cmdStartVorgang
        {
            get { return new RelayCommand(ExecStartVorgang, canExecStartVorgang); }
        }

        private void ExecStartVorgang(object o)
        {
        }

        private bool canExecStartVorgang(object o)
        {
            return true;
        }
        #endregion

        #region cmdCloseVorgang


        public ICommand cmdCloseVorgang
        {
            get { return new RelayCommand(ExecCloseVorgang, canExecCloseVorgang); }
        }

        private void ExecCloseVorgang(object o)
        {
        }

        private bool canExecCloseVorgang(object o)
        {
            return true;
        }


        /// <summary>
        /// Enabled when the procedure list holds at least one flagged row; an existing but empty
        /// list gives false, the same as a missing one.
        /// </summary>
        private bool canExecCloseVorgang()
        {
            if (_GridListVorgang != null)
            {
                List<MahnwesenObj> list2Save = _GridListVorgang.Where(s => s.Bearbeiten == true).ToList();
                return (list2Save.Count>0); 
                
            }
            else
                return false; //kein Vorgang existiert
        }

        /// <summary>
        /// Nothing happens without a subscriber. With one, the flagged rows go to it as sender, and
        /// then the toolbar is registered again and the lists reload.
        /// </summary>
        private void ExecCloseVorgang()
        {
            if (eveMahnwesenCloseVorgang != null)
            {
                eveMahnwesenCloseVorgang(_GridListVorgang.Where(s => s.Bearbeiten == true).ToList(), EventArgs.Empty);
                AnmeldenAnCommands();
                InitNewPerson();
            }
        }


        #endregion

        #region cmdPrintMahn
        /// <summary>
        /// Needs a non-empty procedure list; it does not check whether any row is flagged.
        /// </summary>
        private bool canExecPrintMahnung()
        {
            return (GridListVorgang != null && GridListVorgang.Count > 0);
        }

        private void ExecPrintMahnung()
        {
            ExecPrintMahnungexec();
        }
        /// <summary>
        /// Moves each flagged procedure on by one dunning step, stores the new statuses and then
        /// prints, so the print service receives rows that already carry the new status. Offen,
        /// Erinnerung, Verlängert, Neu and Mahnung become Mahnbescheid, Mahnbescheid becomes
        /// MahnbescheidVersendet, and Vollstreckung stays as it is; any other status is left
        /// unchanged. Example: a row in Neu printed twice ends in MahnbescheidVersendet. The
        /// designer flag is true from the context menu and false from the toolbar.
        /// </summary>
        private void ExecPrintMahnungexec(bool designer=false)
        {
            if (GridListVorgang != null)
            {
                foreach (MahnwesenObj mba1 in GridListVorgang)
                {
                    if (mba1.Bearbeiten == true)
                    {
                        switch (mba1.Status)
                        {
                            case StatusMW.Offen:
                                mba1.Status = StatusMW.Mahnbescheid;
                                break;
                            case StatusMW.Erinnerung:
                                mba1.Status = StatusMW.Mahnbescheid;
                                break;
                            case StatusMW.Verlängert:
                                mba1.Status = StatusMW.Mahnbescheid;
                                break;
                            case StatusMW.Neu:
                                mba1.Status = StatusMW.Mahnbescheid;
                                break;
                            case StatusMW.Mahnbescheid:
                                mba1.Status = StatusMW.MahnbescheidVersendet;
                                break;
                            case StatusMW.Mahnung:
                                mba1.Status = StatusMW.Mahnbescheid;
                                break;
                            case StatusMW.Vollstreckung:
                                mba1.Status = StatusMW.Vollstreckung;
                                break;
                        }
                    }
                }
                _MahnService.UpdateStatusMahnVorgang(GridListVorgang.Where(s => s.Bearbeiten == true).ToList());
                _PrintService.PrintMahnstufe(GridListVorgang.Where(s => s.Bearbeiten == true).ToList(), AktuellePerson,designer);
            }

        }

        public ICommand cmdPrintMahn
        {
            get { return new RelayCommand(ExecPrintMahn, canExecPrintMahn); }
        }

        private void ExecPrintMahn(object o)
        {
        }

        private bool canExecPrintMahn(object o)
        {
            return true;
        }
        #endregion

        public Person AktuellePerson
        {
            get
            {
                return _aktuellePerson;
            }
            set
            {
                _aktuellePerson = value;
                RaisePropertyChanged("AktuellePerson");
            }
        }

        public MetaKlasse AktuelleKlasse
        {
            get
            {
                return _aktuelleKlasse;
            }
            set
            {
                _aktuelleKlasse = value;
                RaisePropertyChanged("AktuelleKlasse");
            }
        }

	}
}
