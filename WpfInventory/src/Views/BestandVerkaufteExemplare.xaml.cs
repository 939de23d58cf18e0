/*
 * Shows sold copies for a date range and lets the user print selections, print reminders and
 * record payment dates. The window code-behind copies the grid selection into the view model on
 * each layout pass. On confirm, it stamps today's date on sold copies whose payment date is still
 * at the 1900 value. The view model holds the date range and the paid/sold flag and loads the
 * distinct list on refresh. For printing it reloads the full list for the same range and gathers
 * all rows of each selected person.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using System.Data.SqlClient;

using log4net;
using log4net.Config;

using Entities;
using WpfInventory.Common.Infrastructure;
using InterfacesService;
using Business;

namespace WpfInventory.Views
{
    public partial class BestandVerkaufteExemplare : Window
    {

        #region log4net Initialization
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        #endregion
        public BestandVerkaufteExemplare()
        {
            InitializeComponent();
        }


        /// <summary>
        /// Setting DialogResult closes a window opened with ShowDialog, but the rest of this
        /// handler still runs. Each row marked Bezahlt looks up the person's copies through the
        /// first entry of Exemplare, so such a row needs at least one copy.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
            DialogResult = true;
            var vm = (BestandVerkaufteExemplareVM)this.DataContext;
            if (vm.listLernmittel != null)
            {
                foreach(LernmittelKlaSch lm in vm.listLernmittel)
                {
                    if (lm.Bezahlt)
                    {
                        DateTime datumAlt = DateTime.Parse("01.01.1900");
                        var listExemplareStauk = vm._lernmittelService.GetExemplarePerson(lm.Exemplare[0].IdLeihnehmer,lm.Exemplare[0].personArt);
                        foreach (Exemplar ex in listExemplareStauk)
                        {
                            if (ex.verkauft)
                            {
                                // Only sold copies whose BezahltDatum is no later than one day
                                // after the parsed 1900 date are changed, which includes
                                // DateTime.MinValue. Copies paid on a later date keep it. Each
                                // changed copy is saved on its own with UpdateExemplar.
                                if (ex.BezahltDatum <= datumAlt.AddDays(1))
                                {
                                    ex.BezahltDatum = DateTime.Now;
                                    vm._lernmittelService.UpdateExemplar(ex);
                                }
                            }

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Cancel path: no data is written.
        /// </summary>
        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            e.Handled = true;
            DialogResult = false;
            Close();
        }


        private void Window_KeyUp(object sender, KeyEventArgs e)
        {
            // Help goes through the view model's CommandsVM, so this needs DataContext to be a
            // BestandVerkaufteExemplareVM.
            if (e.Key == Key.F1)
            {
                ((BestandVerkaufteExemplareVM)this.DataContext)._commands.HilfeRequestCalled("BestandExemplVerkauft");
            }
        }

        private void GridAusgemustert_Sorting(object sender, DataGridSortingEventArgs e)
        {

        }

        private void GridAusgemustert_ColumnDisplayIndexChanged(object sender, DataGridColumnEventArgs e)
        {
        }

        /// <summary>
        /// Runs on every layout pass, not only on selection changes, so the view model's selection
        /// follows the grid. An empty selection is stored as null, which both can-checks treat as
        /// disabled. A missing or different DataContext leaves viewModel null, and the resulting
        /// exception is only logged.
        /// </summary>
        private void GridAusgemustert_LayoutUpdated(object sender, EventArgs e)
        {
            try
            {
                BestandVerkaufteExemplareVM viewModel = this.DataContext as BestandVerkaufteExemplareVM;
                if (GridAusgemustert.SelectedItems.Count > 0)
                {
                    viewModel.ListExemplareSelected = GridAusgemustert.SelectedItems;
                }
                else
                {
                    viewModel.ListExemplareSelected = null;
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

        }
        private void Button_Click_aktualisieren(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// This handler and the DataContextChanged one below reset the window cursor to the arrow.
        /// </summary>
        private void GridAusgemustert_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            this.Cursor = Cursors.Arrow;
        }

        private void GridAusgemustert_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            this.Cursor = Cursors.Arrow;
        }
    }


    public class BestandVerkaufteExemplareVM : ObservableObject
    {
        #region initMember
        private readonly IPrintService _printService;
        private readonly IInfoMsgRepository _infoMsgRepository;
        #endregion
        /// <summary>
        /// Used directly by the window code-behind for payment updates. _commands is likewise
        /// public and used by the F1 handler.
        /// </summary>
        internal ILernmittelService _lernmittelService { get; set; }
        private IDialogService _dataService { get; set; }
        public CommandsVM _commands { get; set; }

        public BestandVerkaufteExemplareVM(CommandsVM commands, ILernmittelService ls, IDialogService ds, IInfoMsgRepository imr, IPrintService ps)
        {
            _infoMsgRepository = imr;
            _lernmittelService = ls;
            _dataService = ds;
            _printService = ps;
            _commands = commands;
            AnmeldenAnCommands();
            // AnmeldenAnCommands is empty in this class. The default range runs from 30 days ago
            // to now.
            selectedDate = DateTime.Now.AddDays(-30);
            selectedDateBis = DateTime.Now;
            // Assigning through the property writes the value back into the settings and saves
            // them, so each construction also saves the settings.
            FristVerkauf = Properties.Settings.Default.mwVerkauftLMFrist;
        }



        private int _FristVerkauf;
        public int FristVerkauf
        {
            get { return _FristVerkauf; }
            set
            {
                _FristVerkauf = value;
                Properties.Settings.Default.mwVerkauftLMFrist = _FristVerkauf;
                Properties.Settings.Default.Save();
                RaisePropertyChanged("FristVerkauf");
            }
        }


        private bool _BezahlteElementeLaden;
        public bool BezahlteElementeLaden
        {
            get { return _BezahlteElementeLaden; }
            set
            {
                // Switching the flag only relabels the date range between payment date and sale
                // date. The flag is read when data is loaded, so the list changes only after a
                // refresh or print.
                _BezahlteElementeLaden = value;
                if (_BezahlteElementeLaden)
                {
                    TextDatum = "Bezahldatum von:";
                }
                else
                {
                    TextDatum = "Verkaufsdatum von:";
                }
                RaisePropertyChanged("BezahlteElementeLaden");
            }
        }
        private string _TextDatum = "Verkaufsdatum von:";
        public string TextDatum
        {
            get { return _TextDatum; }
            set
            {
                _TextDatum = value;
                RaisePropertyChanged("TextDatum");

            }
        }


        private DateTime _selectedDate;
        public DateTime selectedDate
        {
            get
            {
                return _selectedDate;
            }
            set
            {
                _selectedDate = value;
                RaisePropertyChanged("selectedDate");
            }
        }

        private DateTime _selectedDateBis;
        public DateTime selectedDateBis
        {
            get
            {
                return _selectedDateBis;
            }
            set
            {
                _selectedDateBis = value;
                RaisePropertyChanged("selectedDateBis");
            }
        }

        private string anzahlElemente;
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

        private List<LernmittelKlaSch> _listLernmittel;
        public List<LernmittelKlaSch> listLernmittel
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

        private System.Collections.IList _ListExemplareSelected;
        /// <summary>
        /// Set by the window from the grid selection: null, not empty, when nothing is selected. No
        /// change notification is raised.
        /// </summary>
        public System.Collections.IList ListExemplareSelected
        {
            get
            {
                return _ListExemplareSelected;
            }
            set
            {
                _ListExemplareSelected = value;
            }
        }


        #region COMMANDS

        #endregion COMMANDS

        #region MehtodenCommands
        public override void AnmeldenAnCommands()
        {

        }

        public ICommand cmdButtonAuswahlDrucken
        {
            get { return new RelayCommand(ExecAuswahlDrucken, canAuswahlDrucken); }
        }

        private bool canAuswahlDrucken(object obj)
        {
            if (ListExemplareSelected is null) return false;
            if (ListExemplareSelected.Count > 0)
                return true;
            return false;
        }

        private void ExecAuswahlDrucken(object obj)
        {
            if (ListExemplareSelected is null) return;
            if (ListExemplareSelected.Count == 0) return;
            // Reloads the full list for the current range and flag. For each selected row it
            // gathers every loaded row with the same PersonId and personArt and sums their
            // PreisSchueler through convertPreisToDouble.
            var listLM = _lernmittelService.GetLernmittelVerbleibInclKlassenSchueler(EFEntities.Verbleib.Verkauft, _selectedDate, _selectedDateBis, this.BezahlteElementeLaden);
            List<LernmittelKlaSch> aktuelleauswahl = new List<LernmittelKlaSch>();
            foreach ( LernmittelKlaSch lem in ListExemplareSelected)
            {
                string idlernmittel = lem.PersonId;
                EFEntities.PersonArt pArt = lem.personArt;
                double preisgesamt = 0;
                var neueLM = new LernmittelKlaSch();
                foreach(LernmittelKlaSch lm in listLM)
                {
                    if ((lm.PersonId == idlernmittel) && (lm.personArt == pArt))
                    {
                        // neueLM ends up as the last matching row, which then carries the total.
                        // For example, rows worth 12.5 and 7.5 leave the second with Titel1
                        // "Gesammtsumme:" and Preis "20". With no match, neueLM stays a new object
                        // that was never added, and the total is lost.
                        neueLM = lm;
                        aktuelleauswahl.Add(lm);
                        preisgesamt += InventoryBibliothek.helpers.convertPreisToDouble(lm.PreisSchueler);
                    }
                }
                neueLM.Titel1 = "Gesammtsumme:";
                neueLM.Preis = preisgesamt.ToString();
            }

            _printService.PrintVerkaufteExemplare(aktuelleauswahl );
        }
        public ICommand cmdButtonMahnungDrucken
        {
            get { return new RelayCommand(ExecMahnungDrucken, canMahnungDrucken); }
        }

        private bool canMahnungDrucken(object obj)
        {
            if (ListExemplareSelected is null) return false;
            if (ListExemplareSelected.Count > 0)
                return true;
            return false;
        }

        private void ExecMahnungDrucken(object obj)
        {
            if (ListExemplareSelected is null) return;
            if (ListExemplareSelected.Count == 0) return;
            // Same gathering as ExecAuswahlDrucken. Only the total gets a " €" suffix, and the
            // result goes to PrintVerkaufteExemplare2.
            var listLM = _lernmittelService.GetLernmittelVerbleibInclKlassenSchueler(EFEntities.Verbleib.Verkauft, _selectedDate, _selectedDateBis, this.BezahlteElementeLaden);
            List<LernmittelKlaSch> aktuelleauswahl = new List<LernmittelKlaSch>();
            foreach (LernmittelKlaSch lem in ListExemplareSelected)
            {
                string idlernmittel = lem.PersonId;
                EFEntities.PersonArt pArt = lem.personArt;
                double preisgesamt = 0;
                var neueLM = new LernmittelKlaSch();
                foreach (LernmittelKlaSch lm in listLM)
                {
                    if ((lm.PersonId == idlernmittel) && (lm.personArt == pArt))
                    {
                        neueLM = lm;
                        aktuelleauswahl.Add(lm);
                        preisgesamt += InventoryBibliothek.helpers.convertPreisToDouble(lm.PreisSchueler);
                    }
                }
                neueLM.Titel1 = "Gesammtsumme:";
                neueLM.Preis = preisgesamt.ToString() + " €";
            }

            _printService.PrintVerkaufteExemplare2(aktuelleauswahl);
        }


        public ICommand cmdButtonAktualisieren
        {
            get { return new RelayCommand(ExecAktualisieren, canAktualisieren); }
        }
        private bool canAktualisieren(object obj)
        {
            //immer true
            return true;
        }

        private void ExecAktualisieren(object obj)
        {
            SplashView waitview = new SplashView();
            waitview.Show();

            listLernmittel = _lernmittelService.GetLernmittelVerbleibInclKlassenSchuelerDistinct(EFEntities.Verbleib.Verkauft, _selectedDate, _selectedDateBis, this.BezahlteElementeLaden);
            // The count text is set before the placeholder is added, so an empty result reads
            // "Anzahl Elemente:0" while the list holds one row with only PersonName set. The
            // splash closes only after the load succeeds.
            AnzahlElemente = "Anzahl Elemente:" + listLernmittel.Count.ToString();
            if (listLernmittel.Count == 0)
            {
                var newel = new LernmittelKlaSch();
                newel.PersonName = "Keine Ergebnisse gefunden.";
                listLernmittel.Add(newel);
            }
            waitview.Close();
        }

        #endregion MehtodenCommands
    }
}
