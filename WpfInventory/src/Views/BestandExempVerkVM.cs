/*
 * Lists persons with sold learning material in a date range, split by whether they have already
 * paid. For the ticked persons it books every exemplar as paid, as done but unpaid, or reverses
 * the payment. AnmeldenAnCommands wires the toolbar buttons and context menu to the Exec methods
 * and picks the button set from BezahlteElementeLaden; changing that flag rebuilds the buttons and
 * reloads. ExecAktualisieren fills listLernmittel from the distinct query through the dispatcher,
 * and AddHeaderData derives the count and total. The booking methods write each exemplar back, log
 * it and then reload; the print methods re-query the detailed list for the same range.
 */
using Business;
using Entities;
using EFEntities;
using ExtendedGrid;
using InterfacesService;
using InventoryBibliothek;
using InventoryDBLib;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Threading;
using WpfInventory.Common.Infrastructure;


namespace WpfInventory.Views
{
    public class BestandExempVerkVM : ObservableObject
    {
        
        /// <summary>
        /// Label for the start date picker; its initial text matches the unpaid mode that
        /// _BezahlteElementeLaden starts in.
        /// </summary>
        private string _TextDatum = "Verkaufsdatum von:";
        /// <summary>
        /// Handlers receive the name of an .lst template file as the sender argument, not this view
        /// model.
        /// </summary>
        public event System.EventHandler eveStartDrucklistenManager;
        private readonly IPrintService _printService;
        internal ILernmittelService _lernmittelService { get; set; }
        
        public readonly ILogbuchService _logbuchService;
        private readonly IInfoMsgRepository _infoMsgRepository;
        public readonly IMahnService _mahnService;
        private IDialogService _dataService { get; set; }

        private string todoText;
        private int _FristVerkauf;

        /// <summary>
        /// False shows unpaid liabilities and true shows paid ones. It selects the query filter,
        /// the button set, and whether ExecOkBezahlt and ExecOkNichtBezahlt book or reverse.
        /// </summary>
        private bool _BezahlteElementeLaden = false;
      
        private DateTime _selectedDate;
        private DateTime _selectedDateBis;

        private string anzahlElemente;
        private ObservableCollection<LernmittelKlaSch> _listLernmittel; 
        private LernmittelKlaSch aktuelleAuswahl;
        private string summePositionen;

        /// <summary>
        /// Passed to the print service as its designer flag. The context-menu handlers set it only
        /// around a single print call and reset it afterwards.
        /// </summary>
        private bool designerStart = false;

        public CommandsVM _commands { get; set; }

        public BestandExempVerkVM(CommandsVM commands, ILernmittelService ls,
          IDialogService ds, IInfoMsgRepository imr, IPrintService ps,ILogbuchService logbuchService, IMahnService ms)
        {
            _mahnService = ms;
            _infoMsgRepository = imr;
            _lernmittelService = ls;
            _dataService = ds;
            _printService = ps;
            _commands = commands;
            _logbuchService = logbuchService;
            // The default range is the last 30 days up to now. Both values are set through the
            // properties, so bindings are notified.
            selectedDate = DateTime.Now.AddDays(-30);
            selectedDateBis = DateTime.Now;
            // Goes through the FristVerkauf setter, so the setting is written back and saved once
            // on construction.
            FristVerkauf = Properties.Settings.Default.mwVerkauftLMFrist;
        }
    
        public override void AnmeldenAnCommands()
        {
            // Runs first so the menu is reset before this view's entries are added; this matters
            // because the BezahlteElementeLaden setter calls this method again.
            _commands.CleanupContextMenue();

            _commands.InitButton1(ExecAktualisieren, canAktualisieren, "Daten aktualisieren", "Alle Daten im angegebenen Zeitraum laden",false);

            // In paid mode Button2 reverses payment for rows whose tick was removed, and Button3
            // is not set up. In unpaid mode Button2 books rows as paid and Button3 books them as
            // done but unpaid.
            if (_BezahlteElementeLaden)
            {
                _commands.InitButton2(ExecOkBezahlt, canExecOkBezahlt, "Storno erledigt ", "Die unangekreuzten Elemente wieder als nicht bezahlt buchen", false);
                TodoText = "Bereits bezahlte Verbindlichkeiten:";
            }
            else
            {
                TodoText = "Noch zu bezahlende Verbindlichkeiten:";
                _commands.InitButton2(ExecOkBezahlt, canExecOkBezahlt, "Erledigt / bezahlt", "Die angekreuzten Elemente als bezahlt buchen", false);
                _commands.InitButton3(ExecOkNichtBezahlt, canExecOkNichtBezahlt, "Erledigt / nicht bezahlt", "Die angekreuzten Elemente als nicht bezahlt aber erledigt buchen", false);
            }

            _commands.InitButton5( ExecAuswahlDrucken, canAuswahlDrucken, "Auswahl drucken", "Alle selektierten Zeilen drucken.",true);
            _commands.InitButton6(ExecMahnungDrucken, canMahnungDrucken, "Mahnung drucken", "Eine Mahnung für die Auswahl drucken",true);

            // Both menu handlers test only for the second entry's text; any other choice, which
            // means the first entry, prints with designerStart set.
            _commands.InitContextMenue(new List<string> { "Vorlage mit Designer starten", "Vorlage mit Historie starten" });
            _commands.InitContextMenue5(DoContextmenue1);
            _commands.InitContextMenue6(DoContextmenue2);
        }

        public string TodoText
        {
            get
            {
                return todoText;
            } 
            set
            {
                todoText = value;
                RaisePropertyChanged("TodoText");
            }
        }
        public int FristVerkauf
        {
            get
            {
                return _FristVerkauf;
            }
            set
            {
                _FristVerkauf = value;

                // Every assignment is persisted to the application settings immediately, including
                // the one made in the constructor.
                Properties.Settings.Default.mwVerkauftLMFrist = _FristVerkauf;
                Properties.Settings.Default.Save();
                RaisePropertyChanged("FristVerkauf");
            }
        }

        public bool BezahlteElementeLaden { 
            get 
            {
                return this._BezahlteElementeLaden; 
            }
            // Order matters: the flag, label and button set change before ExecAktualisieren runs,
            // so the reload and the visible commands both use the new mode.
            set 
            { 
                this._BezahlteElementeLaden = value;
                if(this._BezahlteElementeLaden)
                {
                    TextDatum = "Bezahldatum von:";
                }
                else
                {
                    TextDatum = "Verkaufsdatum von:";
                }
                this.AnmeldenAnCommands();
                RaisePropertyChanged("BezahlteElementeLaden");
                // Every toggle triggers a full reload with the new paid or unpaid filter.
                ExecAktualisieren();
            }
        }

        public string TextDatum
        {
            get
            {
                return _TextDatum;
            }
            set
            {
                _TextDatum = value;
                RaisePropertyChanged("TextDatum");
            }
        }

        
        public DateTime selectedDate
        {
            get
            {
                return this._selectedDate;
            }
            set
            {
                this._selectedDate = value;
                RaisePropertyChanged("selectedDate");
            }
        }
        public DateTime selectedDateBis
        {
            get
            {
                return this._selectedDateBis;
            }
            set
            {
                this._selectedDateBis = value;
                RaisePropertyChanged("selectedDateBis");
            }
        }


        public string AnzahlElemente
        {
            get
            {
                return anzahlElemente;
            }
            set
            {
                anzahlElemente = value;
                RaisePropertyChanged("AnzahlElemente");
            }
        }
        
        public ObservableCollection<LernmittelKlaSch> listLernmittel
        {
            get
            {
                return this._listLernmittel;

            }
            set
            {
                this._listLernmittel = value;
                RaisePropertyChanged("listLernmittel");
            }
        }

        public LernmittelKlaSch AktuelleAuswahl
        {
            get
            {
                return aktuelleAuswahl;
            }
            set
            {
                // Raises no PropertyChanged, so assignments made in code, as in
                // ExecAktualisierenPerson, are not pushed to the view.
                aktuelleAuswahl = value;
            }
        }

        public string SummePositionen
        {
            get
            {
                return summePositionen;
            }
            set
            {
                summePositionen = value;
                RaisePropertyChanged("SummePositionen");
            }
        }

        #region Contextmenü Drucken
        /// <summary>
        /// Context menu of the selection-print button. The history entry raises
        /// eveStartDrucklistenManager with its template file name; anything else reprints the
        /// selection with designerStart set.
        /// </summary>
        void DoContextmenue1(string auswahl)
        {
            if (auswahl == "Vorlage mit Historie starten")
            {
                if (eveStartDrucklistenManager != null)
                {
                    eveStartDrucklistenManager.Invoke("alleLernmitteldesSchuelers3.lst", new System.EventArgs());
                }
            }
            else
            {
                // The print call is synchronous, so resetting designerStart right after it keeps
                // later button prints on the normal path.
                designerStart = true;
                ExecAuswahlDrucken();
                designerStart = false;
            }
        }
        /// <summary>
        /// Same pattern as DoContextmenue1, for the dunning-letter print and its own template file.
        /// </summary>
        void DoContextmenue2(string auswahl)
        {
            if (auswahl == "Vorlage mit Historie starten")
            {
                if (eveStartDrucklistenManager != null)
                {
                    eveStartDrucklistenManager.Invoke("MahnungPersonVerkauf.lst", new System.EventArgs());
                }
            }
            else
            {
                designerStart = true;
                ExecMahnungDrucken();
                designerStart = false;
            }
        }
        /// <summary>
        /// Enabled whenever the list has at least one row; after an empty reload this includes the
        /// placeholder row added by AddHeaderData.
        /// </summary>
        private bool canAuswahlDrucken()
        {
            if (listLernmittel == null)
            {
                return false;
            }
            if (listLernmittel.Count <= 0)
            {
                return false;
            }

            return true;
        }

        private void ExecAuswahlDrucken()
        {
            if (listLernmittel == null) { return; }
            if (listLernmittel.Count == 0) { return; }

            // Re-queries the non-distinct list for the same range and mode, because listLernmittel
            // holds only the distinct rows and printing needs each exemplar line.
            List<LernmittelKlaSch> lAll = _lernmittelService.GetLernmittelVerbleibInclKlassenSchueler(Verbleib.Verkauft, this._selectedDate, this._selectedDateBis, BezahlteElementeLaden);
            List<LernmittelKlaSch> lTickLernmittel = new List<LernmittelKlaSch>();

            
            // Every row in listLernmittel is processed, not just AktuelleAuswahl. Each person's
            // matching lines are collected into lTickLernmittel in the order of lAll.
            foreach (var item in listLernmittel)
            {
                string personId = item.PersonId;
                PersonArt personArt = item.personArt;
                double summe = 0;
                // Fallback target: if no line in lAll matches, the total is written onto this
                // fresh object, which is not added to the print list.
                LernmittelKlaSch lkAusgabe = new LernmittelKlaSch();

                foreach (var lmk in lAll)
                {
                    if (lmk.PersonId == personId && lmk.personArt == personArt)
                    {
                        // Keeps the last matching line, which afterwards carries the person's
                        // total.
                        lkAusgabe = lmk;
                        lTickLernmittel.Add(lmk);
                        summe += helpers.convertPreisToDouble(lmk.PreisSchueler);
                    }
                }
                // Example: two matching lines whose PreisSchueler convert to 12.5 and 7.5 give
                // summe 20. The second line then gets Titel1 "Gesammtsumme:" and Preis "20",
                // formatted with double.ToString in the current culture. These objects come from
                // lAll, so they reach the print service with the changed Titel1 and Preis.
                lkAusgabe.Titel1 = "Gesammtsumme:";
                lkAusgabe.Preis = summe.ToString() ;
            }

            _printService.PrintVerkaufteExemplare(lTickLernmittel, designerStart);
        }
        private bool canMahnungDrucken()
        {
            if (listLernmittel == null)
            {
                return false;
            }
            if (listLernmittel.Count <= 0)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Prints a dunning letter for the selected person only. canMahnungDrucken enables the
        /// button without a selection, and in that case this method returns without printing.
        /// </summary>
        public void ExecMahnungDrucken()
        {
            if (listLernmittel == null) { return; }
            if (listLernmittel.Count == 0) { return; }
            if (AktuelleAuswahl == null) { return; }

            List<LernmittelKlaSch> lAll = _lernmittelService.GetLernmittelVerbleibInclKlassenSchueler(Verbleib.Verkauft, this._selectedDate, this._selectedDateBis, BezahlteElementeLaden);

            List<LernmittelKlaSch> lList = new List<LernmittelKlaSch>();

            
            // Uses only the selected person; nothing is printed without a selection.
            string personId = AktuelleAuswahl.PersonId;
            PersonArt personArt = AktuelleAuswahl.personArt;
            double summe = 0;
            LernmittelKlaSch lkAusgabe = new LernmittelKlaSch();
            foreach (var lmk in lAll)
            {
                if (lmk.PersonId == personId && lmk.personArt == personArt)
                {
                    lkAusgabe = lmk;
                    lList.Add(lmk);
                    summe += helpers.convertPreisToDouble(lmk.PreisSchueler);
                }
            }
            lkAusgabe.Titel1 = "Gesammtsumme:";
            // Unlike the selection print, the total carries a euro suffix, so 20 becomes "20 €".
            lkAusgabe.Preis = $"{summe} €";

            // Gets only this person's lines; the second argument is passed as null.
            _printService.PrintVerkaufteExemplare2(lList, null, designerStart);
        }
        #endregion

        private bool canAktualisieren()
        {
            
            return true;
        }

        /// <summary>
        /// The reload is queued on the dispatcher with BeginInvoke, so this method returns before
        /// listLernmittel is replaced and AddHeaderData has run.
        /// </summary>
        public void ExecAktualisieren()
        {

            Dispatcher.BeginInvoke((Delegate)new Action(() =>
            {
                // The splash window is shown for the query and the header update, and both run
                // inside the queued action on the dispatcher thread.
                SplashView sp = new SplashView();
                sp.Show();
                this.listLernmittel =
                    new ObservableCollection<LernmittelKlaSch>(
                _lernmittelService.GetLernmittelVerbleibInclKlassenSchuelerDistinct(Verbleib.Verkauft, this._selectedDate, this._selectedDateBis, BezahlteElementeLaden));
                AddHeaderData();
                sp.Close();
            }));
            // Runs immediately, before the queued reload has executed.
            _commands.StopFlashingAllButtons();
        }
        /// <summary>
        /// Sets the person count and the sum of PreisAbschreibung over all rows, so it must run
        /// after listLernmittel is replaced. It reads Count before adding the placeholder, so an
        /// empty result shows "Anzahl Personen: 0".
        /// </summary>
        private void AddHeaderData()
        {
            SummePositionen = "";
            AnzahlElemente = "Anzahl Personen: " + listLernmittel.Count.ToString();

            double summe = 0;
            if (listLernmittel.Count == 0)
            {
                // Placeholder row so the grid shows a message; the early return leaves
                // SummePositionen empty. Afterwards the list holds one row, so the Count-based
                // can-methods return true.
                LernmittelKlaSch lernmittelKlaSch = new LernmittelKlaSch();
                lernmittelKlaSch.PersonName = "Keine Ergebnisse gefunden.";
                listLernmittel.Add(lernmittelKlaSch);
                return;
            }
            foreach (var item in listLernmittel)
            {
                double val = 0;
                // Strips the euro sign and parses with the current culture; rows that don't parse
                // add nothing. Example under a comma-decimal culture: "12,50 €" and "7,50 €" give
                // 20, and SummePositionen becomes "20 €".
                if (double.TryParse(item.PreisAbschreibung.Replace("€", ""), out val))
                {
                    summe += val;
                }
            }
            SummePositionen = summe.ToString() + " €";

        }

        private bool canExecOkBezahlt()
        {
            if (listLernmittel == null)
            {
                return false;
            }
            if (listLernmittel.Count == 0)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// In unpaid mode it books every sold, still-open exemplar of each ticked person as paid
        /// now; in paid mode it reverses unticked persons through BezahlteElementeStorno. Either
        /// way it then reloads. With no rows it only posts a warning.
        /// </summary>
        public void ExecOkBezahlt()
        {
         
            if (listLernmittel != null && listLernmittel.Count > 0)
            {
                if (BezahlteElementeLaden == false)
                {
                    try
                    {
                        foreach (var item in listLernmittel)    //Bestand
                        {
                            if (!string.IsNullOrEmpty(item.PersonId))
                            {
                                if (item.Bezahlt == true)
                                {
                                    // Exemplare[0] supplies the borrower id and person kind, so a
                                    // row with a PersonId needs at least one exemplar. Otherwise
                                    // the index throws, and the outer catch ends the loop for all
                                    // remaining persons. The query takes no dates, so it is not
                                    // limited to the selected range.
                                    var personsExemplare = _lernmittelService.GetExemplarePerson(item.Exemplare[0].IdLeihnehmer, item.Exemplare[0].personArt);
                                    foreach (var personsExemplar in personsExemplare)
                                    {
                                        try
                                        {
                                            if (personsExemplar.verkauft)
                                            {
                                                // A null or year-1900 date counts as open.
                                                // BezahlteElementeStorno writes 1900, so reversed
                                                // exemplars can be paid again. The 2222 date from
                                                // ExecOkNichtBezahlt fails this check, so those
                                                // exemplars are skipped.
                                                if (personsExemplar.BezahltDatum == null || personsExemplar.BezahltDatum.Value.Year == 1900)
                                                {
                                                    personsExemplar.BezahltDatum = DateTime.Now;
                                                    // Copies the name from the grid row onto the
                                                    // exemplar before it is written back.
                                                    personsExemplar.personname = item.PersonName;
                                                    personsExemplar.personnamev = item.PersonVorname;
                                                    _lernmittelService.UpdateExemplar(personsExemplar);
                                                    _logbuchService.WriteLogMessage(personsExemplar, VorgangVergabe.VERKAUF_BEZAHLT);

                                                    // Payment also closes the dunning case for this
                                                    // exemplar id.
                                                    _mahnService.CloseVorgangSimple(personsExemplar.IdExemplar);
                                                }
                                            }
                                        }
                                        catch (Exception ex1)
                                        {
                                            // Per-exemplar catch: one failing update is logged,
                                            // and the loop continues with the next exemplar.
                                            log.Error(ex1);
                                        }
                                        
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex);
                    }
                }
                else
                {
                    BezahlteElementeStorno();
                }
                // Reloads after booking or storno so paid persons move out of the current list.
                ExecAktualisieren();
            }
            else
            {
                _infoMsgRepository.SetInfoMessage(new InfoMsg("Keine Daten vorhanden", enumErrorIcons.WARNING));
            }
            _commands.StopFlashingAllButtons();
        }
        /// <summary>
        /// Reverses payment: for each person row whose tick is cleared, every sold exemplar with a
        /// payment date that is neither null nor 1900 is reset to 01.01.1900 and logged as
        /// VERKAUF_STORNIERT.
        /// </summary>
        private void BezahlteElementeStorno()
        {
            // DateTime.Parse uses the current culture, but day and month are both 01, so the
            // result is January 1st of 1900 in either order.
            DateTime noDate = DateTime.Parse("01.01.1900");

            foreach (var item in this.listLernmittel)    
            {
                if (!string.IsNullOrEmpty(item.PersonId))
                {
                    // The unticked rows are the ones reversed; the button tooltip in paid mode
                    // describes exactly this.
                    if (item.Bezahlt == false)
                    {
                        var personsExemplare = _lernmittelService.GetExemplarePerson(item.Exemplare[0].IdLeihnehmer, item.Exemplare[0].personArt);
                        foreach (var personsExemplar in personsExemplare)
                        {
                            try
                            {
                                if (personsExemplar.verkauft)
                                {
                                    // The 2222 date written by ExecOkNichtBezahlt also passes this
                                    // check, so storno turns "done unpaid" back into open too.
                                    if (personsExemplar.BezahltDatum != null && personsExemplar.BezahltDatum.Value.Year != 1900)
                                    {
                                        personsExemplar.BezahltDatum = noDate;
                                        _lernmittelService.UpdateExemplar(personsExemplar);
                                        _logbuchService.WriteLogMessage(personsExemplar, VorgangVergabe.VERKAUF_STORNIERT);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                log.Error(ex);
                            }
                        }
                    }
                }
            }
            _commands.StopFlashingAllButtons();
        }

        private bool canExecOkNichtBezahlt()
        {
            if (listLernmittel == null)
            {
                return false;
            }
            if (listLernmittel.Count == 0)
            {
                return false;
            }

            return true;
        }


        /// <summary>
        /// Books the ticked persons' open sold exemplars as done without payment. It sets
        /// BezahltDatum to 01.01.2222, logs VERKAUF_ERLEDIGT and closes the dunning case. In paid
        /// mode it runs the storno instead.
        /// </summary>
        public void ExecOkNichtBezahlt()
        {
          
            if (listLernmittel != null)
            {
                if (BezahlteElementeLaden == false)
                {
                    try
                    {
                        // Day and month are 01 in both strings, so parsing with CurrentCulture
                        // gives January 1st whichever order the culture uses.
                        DateTime noDate = DateTime.Parse("01.01.1900", System.Globalization.CultureInfo.CurrentCulture);
                        DateTime nextSeason = DateTime.Parse("01.01.2222", System.Globalization.CultureInfo.CurrentCulture);

                        foreach (var item in listLernmittel)    //Bestand
                        {
                            if (!string.IsNullOrEmpty(item.PersonId))
                            {
                                if (item.Bezahlt == true)
                                {
                                    var personsExemplare = _lernmittelService.GetExemplarePerson(item.Exemplare[0].IdLeihnehmer, item.Exemplare[0].personArt);
                                    foreach (var personsExemplar in personsExemplare)
                                    {
                                        try
                                        {
                                            if (personsExemplar.verkauft)
                                            {
                                                if (personsExemplar.BezahltDatum == null || personsExemplar.BezahltDatum.Value.Year == 1900)
                                                {
                                                    // The far-future date is neither null nor 1900, so
                                                    // ExecOkBezahlt no longer treats this exemplar as
                                                    // open.
                                                    personsExemplar.BezahltDatum = nextSeason;
                                                    _lernmittelService.UpdateExemplar(personsExemplar);
                                                    _logbuchService.WriteLogMessage(personsExemplar,VorgangVergabe.VERKAUF_ERLEDIGT);
                                                
                                                    _mahnService.CloseVorgangSimple(personsExemplar.IdExemplar);
                                                }
                                            }
                                        }
                                        catch (Exception ex1)
                                        {
                                            log.Error(ex1);
                                        }

                                    }
                                }
                            }
                        }
                        // The reload sits inside the try, so it runs only when the loop finishes
                        // without an unhandled exception.
                        ExecAktualisieren();
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex);
                    }
                }
                else
                {
                    BezahlteElementeStorno();
                }
            }
            else
            {
                _infoMsgRepository.SetInfoMessage(new InfoMsg("Keine Daten vorhanden", enumErrorIcons.WARNING));
            }
            _commands.StopFlashingAllButtons();
        }
        /// <summary>
        /// Refreshes only the selected person's row. It re-queries that person and swaps in the
        /// first result, or removes the row when the query returns nothing. Without a selection,
        /// the AktuelleAuswahl access throws, and the catch logs it.
        /// </summary>
        public void ExecAktualisierenPerson()
        {
            try
            {
                var lNeu = _lernmittelService.GetLernmittelVerbleibNurSchueler(Verbleib.Verkauft, this._selectedDate, this._selectedDateBis, BezahlteElementeLaden, AktuelleAuswahl.PersonId, AktuelleAuswahl.personArt);
                if (lNeu.Any())
                {
                    foreach (var item in listLernmittel)
                    {
                        if (item.PersonId == AktuelleAuswahl.PersonId && item.personArt == AktuelleAuswahl.personArt)
                        {
                            // The old row is removed and the fresh one appended, so it moves to
                            // the bottom of the grid. The break is required because the collection
                            // was modified, and the foreach enumerator would throw on its next
                            // step.
                            listLernmittel.Remove(item);
                            listLernmittel.Add(lNeu[0]);
                            AktuelleAuswahl = listLernmittel[listLernmittel.Count - 1];
                            break;
                        }
                    }
                }
                else
                {
                    listLernmittel.Remove(AktuelleAuswahl);
                }
                // AddHeaderData then recomputes the count and total from the edited list.
                RaisePropertyChanged("listLernmittel");
                AddHeaderData();
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            _commands.StopFlashingAllButtons();
        }

    }
}
