/*
 * Backs a logbook view for one person: SetNewPerson loads that person's entries from the log
 * service into a bound collection and sets a count label. Three shared toolbar buttons are bound
 * to print services for today's entries, the full log and the selected copy's history. The
 * constructor registers the buttons and context-menu handlers, so they are active as soon as the
 * object exists. A double-click on a row raises ExemplarSelected with a copy built from the
 * selected entry's ids.
 */
using Entities;
using InterfacesService;
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Helpers;

namespace WpfInventory.Views
{
    public class LogbuchVM : ObservableObject
    {
        #region properties
        private readonly ILogbuchService _logbService;
        private readonly CommandsVM _commands;
        private readonly IPrintService _printService;

        private readonly Business.IInfoMsgRepository _InfoMsgRepo;

        private Person _aktPerson;
        private ObservableCollection<LogbuchEintrag> _ListLogbuchEintrage;
        private LogbuchEintrag aktuellerEintrag;
        private string _AnzahlElemente;
        #endregion

        #region ausgelagerte Klassen
        /// <summary>
        /// Raised only from a double-click and only when at least one handler is attached; the args
        /// carry an Exemplar built from ids alone.
        /// </summary>
        public event EventHandler<LernmittelExemplareEventArgs> ExemplarSelected;
        #endregion
        #region initialization
        public LogbuchVM(CommandsVM commands, ILogbuchService logbService, IPrintService ps, Business.IInfoMsgRepository imsg)
        {
            // Created once here; SetNewPerson clears and refills this same instance instead of
            // replacing it.
            ListLogbuchEintrage = new ObservableCollection<LogbuchEintrag>();
            _printService = ps;
            _logbService = logbService;
            _commands = commands;
            _InfoMsgRepo = imsg;
            AnmeldenAnCommands();
        }
        public override void AnmeldenAnCommands()
        {
            // Buttons 1 to 3 each pair a print action with a guard: the two log printouts need a
            // current person, and the history printout needs a selected entry.
            _commands.InitButton1(PrintProtActual, canPrintProtActual, Resource1.printProtAkt, "Das Protokoll mit den Buchungen von heute ausdrucken", true);
            _commands.InitButton2(PrintProtFull, canPrintProtFull, Resource1.printProtFull, "Das vollständige Protokoll der Person ausdrucken", true);
            _commands.InitButton3(PrintHistoryExemplar, canPrintHistoryExemplar, "Historie Exemplar drucken", "Die Historie des Exemplares ausdrucken", true);

            // Buttons 4 to 9 get null actions, which clears any action bound there before.
            _commands.InitButton4(null, null, null, "", false);
            _commands.InitButton5(null, null, null, "", false);
            _commands.InitButton6(null, null, null, "", false);
            _commands.InitButton7(null, null, null, "", false);
            _commands.InitButton8(null, null, null, "", false);
            _commands.InitButton9(null, null, null, "", false);

            // The menu is emptied first and given the single designer entry; handlers 1 to 3
            // ignore the chosen text and open the matching printout with designer set to true.
            _commands.CleanupContextMenue();
            _commands.InitContextMenue(new System.Collections.Generic.List<string>(){ 
                "Vorlage mit Designer starten"});
            _commands.InitContextMenue1(DoContextmenue1);
            _commands.InitContextMenue2(DoContextmenue2);
            _commands.InitContextMenue3(DoContextmenue3);
        }

        
        private void DoContextmenue1(string auswahl)
        {
            PrintProtActualexec(true);
        }

        private void DoContextmenue2(string auswahl)
        {
            PrintProtFullexec(true);
        }
        private void DoContextmenue3(string auswahl)
        {
            PrintHistoryExemplarexec(true);
        }

        #endregion

        #region Print
        private bool canPrintHistoryExemplar()=> AktuellerEintrag != null;

        private void PrintHistoryExemplar() => PrintHistoryExemplarexec();
        private void PrintHistoryExemplarexec( bool designer=false)
        {
            _printService.PrintHistoryExemplar(AktuellerEintrag,designer);

        }

        private bool canPrintProtFull()=>_aktPerson != null;

        private void PrintProtFull() => PrintProtFullexec();
        private void PrintProtFullexec( bool designer = false)
        {
            _printService.PrintLogBuchGesamt(_aktPerson, designer);

        }

        private bool canPrintProtActual()=> _aktPerson != null;

        private void PrintProtActual() => PrintProtActualexec();
        private void PrintProtActualexec( bool designer = false)
        {
            _printService.PrintLogBuchAktuell(_aktPerson, designer);
        }

    #endregion

        #region getter-setter
        public Person AktuellePerson
        {
            get => _aktPerson; 
            set
            {
                _aktPerson = value;
                RaisePropertyChanged("AktuellePerson");
            }
        }
        public ObservableCollection<LogbuchEintrag> ListLogbuchEintrage
        {
            get => _ListLogbuchEintrage;
            set
            {
                _ListLogbuchEintrage = value;
                RaisePropertyChanged("ListLogbuchEintrage");
            }
        }
        public LogbuchEintrag AktuellerEintrag
        {
            get => aktuellerEintrag;
            set
            {
                aktuellerEintrag = value;
                RaisePropertyChanged("AktuellerEintrag");
            }
        }

        public string AnzahlElemente
        {
            get => _AnzahlElemente;
            set
            {
                _AnzahlElemente = value;
                RaisePropertyChanged("AnzahlElemente");
            }
        }


        #endregion

        #region Public Methoden
        /// <summary>
        /// Reloads the current person, for example after bookings changed; with no person set it
        /// only clears the list and posts the hint.
        /// </summary>
        public void SetNewPerson()
        {
            SetNewPerson(_aktPerson);
        }
        public void SetNewPerson(InventoryBibliothek.InvBase u_aktPerson)
        {
            // Count text and list are cleared before the null check, so both end up empty even
            // when no person is given.
            AnzahlElemente = "";
            ListLogbuchEintrage.Clear();
            if (u_aktPerson != null)
            {
                // The cast throws InvalidCastException if the argument is an InvBase that is not a
                // Person; setting the property raises change notification before the entries load.
                this.AktuellePerson = (Person)u_aktPerson;
                System.Collections.Generic.List<LogbuchEintrag> eintrage = _logbService.GetLogbuchDerPerson(_aktPerson);
                foreach (LogbuchEintrag eintrag in eintrage)
                {
                    ListLogbuchEintrage.Add(eintrag);
                }
                // For three entries the label reads "Anzahl Einträge: 3".
                AnzahlElemente = "Anzahl Einträge: " + ListLogbuchEintrage.Count;

            }
            else
            {
                // AktuellePerson keeps its old value here, so the print guards still see the
                // previous person.
                _InfoMsgRepo.SetInfoMessage(new InfoMsg("Bitte Person auswählen!", InventoryBibliothek.enumErrorIcons.Information));
            }
        }
        #endregion

        #region Click-Behandlung LinksDoppelTaste
        /// <summary>
        /// Each read returns a new RelayCommand with no can-execute test.
        /// </summary>
        public ICommand cmdLeftDoubleClickCommand
        {
            get => new RelayCommand(execLMSelected);
        }

        private void execLMSelected(object obj)
        {
            // AktuellerEintrag is read without a null check, so a row must be selected when the
            // double-click fires.
            if (ExemplarSelected != null)
            {
                LernmittelExemplareEventArgs LMEventArgs = new LernmittelExemplareEventArgs();
                // Id and IdExemplar both receive the entry's ExemplarID.
                Exemplar aktuellesEx = new Exemplar
                {
                    IdExemplar = AktuellerEintrag.ExemplarID,
                    IdLernmittel = AktuellerEintrag.LernmittelId,
                    Id = AktuellerEintrag.ExemplarID
                };
                aktuellesEx.IdLernmittel = AktuellerEintrag.LernmittelId;
                LMEventArgs.aktuellesExemplar = aktuellesEx;
                ExemplarSelected(this, LMEventArgs);

            }
        }
        #endregion

    }

}
