/*
 * View model behind a search box. A search fills GridList from up to four sources in turn: two
 * delegates supplied from outside, an exemplar search on the search service, and, only when those
 * found nothing, person lookups by id for three person kinds. Failures in a source are logged and
 * the remaining sources still run. An empty result is shown as a single placeholder entry.
 * Selecting an entry raises one of three events depending on its runtime type, and the shared
 * command bar is reset when the view registers.
 */
using Business;
using Entities;
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using WpfInventory.Common.Infrastructure;
using System.Windows.Input;
using WpfInventory.Helpers;

namespace WpfInventory.Views
{
    public class SuchenVM : ObservableObject
    {
        #region private Fields
            private ISuchenService serviceSuchen;
            private IInfoMsgRepository _InfoMsgRepo;
            private readonly IPersonenService servicePerson;
            /// <summary>
            /// Shared command bar, reset in AnmeldenAnCommands.
            /// </summary>
            private CommandsVM _commands;
            /// <summary>
            /// Set by the owner; each maps the search text to results. Results from this one are
            /// cast to Person when added, so it must return only persons. When it is null, this
            /// source is skipped.
            /// </summary>
            public Func<string, List<InvBase>> GetSearchResultsNavig;
            /// <summary>
            /// Optional second source; when null it is skipped, otherwise its results are added as
            /// they come.
            /// </summary>
            public Func<string, List<InvBase>> GetSearchResultsBesta;
            private ObservableCollection<InvBase> _GridList;
            private InvBase _AktuellesItem;
            private string _SuchString;
            private string btnSuchenText;
            /// <summary>
            /// Raised with the selected person as sender. LernmittelSelected and ExemplarSelected
            /// instead pass this view model as sender and carry the item in the event args.
            /// </summary>
            public event EventHandler PersonSelected;
            public event EventHandler<LernmittelExemplareEventArgs> LernmittelSelected;
            public event EventHandler<LernmittelExemplareEventArgs> ExemplarSelected;
        #endregion

        #region Konstruktoren
            public SuchenVM(ISuchenService u_suchen, CommandsVM u_commands, IInfoMsgRepository u_InfoMsgRepo, IPersonenService ips)
            {
                servicePerson = ips;
                GridList = new ObservableCollection<InvBase>();
                serviceSuchen = u_suchen;
                _commands = u_commands;
                _InfoMsgRepo = u_InfoMsgRepo;
                // Button caption before any search has run.
                btnSuchenText = "Suchen";
            }
        #endregion

        #region public Methoden
            public override void AnmeldenAnCommands()
            {
                // Clears the shared context menu, then initialises all nine buttons with null
                // arguments, an empty text and false.
                _commands.CleanupContextMenue();
                _commands.InitButton1(null, null, null, "", false);
                _commands.InitButton2(null, null, null, "", false);
                _commands.InitButton3(null, null, null, "", false);
                _commands.InitButton4(null, null, null, "", false);
                _commands.InitButton5(null, null, null, "", false);
                _commands.InitButton6(null, null, null, "", false);
                _commands.InitButton7(null, null, null, "", false);
                _commands.InitButton8(null, null, null, "", false);
                _commands.InitButton9(null, null, null, "", false);
            }
        #endregion

        #region public Properties
        public ObservableCollection<InvBase> GridList
        {
            get { return _GridList; }
            set
            {
                _GridList = value;
                RaisePropertyChanged("GridList");
            }
        }

        public InvBase aktuellesItem
        {
            get
            {
                return _AktuellesItem;
            }
            set
            {
                _AktuellesItem = value;
                RaisePropertyChanged("aktuellesItem");

                // Setting null only notifies and raises no selection event.
                if (_AktuellesItem != null)
                {
                    // Matches on the exact runtime type name, so a subclass of these types raises
                    // nothing here. A plain Person, such as the "Kein Suchergebnis!" placeholder,
                    // matches none of the checks. For example, selecting a Lehrer raises
                    // PersonSelected with the Lehrer as sender.
                    if (_AktuellesItem.GetType().ToString() == "Entities.Schueler" && PersonSelected != null)
                    {
                        PersonSelected.Invoke(_AktuellesItem, new EventArgs());
                    }

                    if (_AktuellesItem.GetType().ToString() == "Entities.Praktikant" && PersonSelected != null)
                    {
                        PersonSelected.Invoke(_AktuellesItem, new EventArgs());
                    }

                    if (_AktuellesItem.GetType().ToString() == "Entities.Lehrer" && PersonSelected != null)
                    {
                        PersonSelected.Invoke(_AktuellesItem, new EventArgs());
                    }
                    // The cast follows from the matched type name; the event is raised only when a
                    // handler is attached.
                    if (_AktuellesItem.GetType().ToString() == "Entities.Lernmittel")
                    {
                        LernmittelExemplareEventArgs args = new LernmittelExemplareEventArgs();
                        args.aktuellesLernmittel = (Lernmittel)_AktuellesItem;
                        if (LernmittelSelected != null)
                        {
                            LernmittelSelected.Invoke(this, args);
                        }
                    }
                    if (_AktuellesItem.GetType().ToString() == "Entities.Exemplar")
                    {
                        LernmittelExemplareEventArgs args = new LernmittelExemplareEventArgs();
                        args.aktuellesExemplar = (Exemplar)_AktuellesItem;
                        if (ExemplarSelected != null)
                        {
                            ExemplarSelected.Invoke(this, args);
                        }
                    }
                }
            }
        }
        public string SuchString
        {
            get
            {
                return _SuchString;
            }
            set
            {
                _SuchString = value;
                RaisePropertyChanged("SuchString");
            }
        }

        /// <summary>
        /// Handle a return in the search input
        /// </summary>
        public ICommand cmdKeyPressed
        {
            get
            {
                return new RelayCommand(execReturn);
            }
        }

        /// <summary>
        /// Takes the input as search string and starts the search
        /// </summary>
        /// <param name="obj">The search input</param>
        private void execReturn(object obj)
        {
            // obj is the command parameter, expected to be the input text; a null parameter throws
            // here before any search starts.
            SuchString = obj.ToString();
            ExecuteSuchen(obj);
        }

        public ICommand cmdExecSuchen
        {
            get
            {
                return new RelayCommand(
                    param => this.ExecuteSuchen(param),
                    param => this.canExecuteSuchen(param)
                    );
            }
        }

        /// <summary>
        /// Methode zur Suche in der Datenbank
        /// </summary>
        /// <param name="obj"></param>
        private void ExecuteSuchen(object obj)
        {
            try
            {
                // Old results are cleared first, so each search replaces the list rather than
                // appending to it.
                GridList.Clear();

                if (!string.IsNullOrEmpty(SuchString))
                {
                    // Both delegate sources share this try, so an exception in the first one,
                    // including a failed Person cast, skips the second.
                    try
                    {
                        if (GetSearchResultsNavig != null)
                        {
                            BtnSuchenText = "...Bitte warten...";
                            // The caption changes only when this source is set.
                            foreach (InvBase p in GetSearchResultsNavig.Invoke(SuchString))
                            {
                                GridList.Add((Person)p);
                            }
                        }

                        if (GetSearchResultsBesta != null)
                        {
                            GetSearchResultsBesta.Invoke(SuchString).ForEach(s => GridList.Add(s));
                        }
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex);
                    }
                  

                    // Separate try, so the exemplar search still runs if a delegate source threw.
                    try
                    {
                        List<InvBase> lstNeueMessageBoxen2 = serviceSuchen.GetSearchResultsExemplare(SuchString);
                        // A null or empty result adds nothing.
                        if (lstNeueMessageBoxen2 != null && lstNeueMessageBoxen2.Count > 0)
                        {
                            lstNeueMessageBoxen2.ForEach(s => GridList.Add(s));
                        }
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex);
                    }
                    
                    // wenn noch nichts gefunden kann man in der Personen Tabelle suchen
                    if (GridList.Count == 0)
                    {
                        // Fallback: the same search text is tried as an id for Lehrer, Schueler
                        // and Mitarbeiter in that order, so up to three matches can be added.
                        Person item = null;

                        item = servicePerson.GetPersonById(SuchString, PersonArt.Lehrer);
                        if (item != null)
                        {
                            GridList.Add(item);
                        }

                        item = servicePerson.GetPersonById(SuchString, PersonArt.Schueler);
                        if (item != null)
                        {
                            GridList.Add(item);
                        }

                        item = servicePerson.GetPersonById(SuchString, PersonArt.Mitarbeiter);
                        if (item != null)
                        {
                            GridList.Add(item);
                        }
                    }
                }
                // Also reached directly when the search text is null or empty.
                BtnSuchenText = "Suche abgeschlossen.";

                // An empty list gets one placeholder Person so the list shows a message instead of
                // nothing. The placeholder is an ordinary entry and counts towards GridList.Count.
                if (GridList.Count == 0)
                {
                    Person p = new Person();
                    p.Name = "Kein Suchergebnis!";
                    GridList.Add(p);
                }
            }
            catch (Exception ex)
            {
                // Any other exception is logged, and the grid keeps whatever was added up to that
                // point.
                log.Error(ex);
            }
        }

        /// <summary>
        /// Ob der Suchen ausgeführt werden darf
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        private bool canExecuteSuchen(object obj)
        {
            // Search is enabled whenever a search service was supplied; the search text itself is
            // not checked here.
            return (serviceSuchen != null);
        }

        /// <summary>
        /// Text des Suchen-Buttons 
        /// </summary>
        public string BtnSuchenText
        {
            get
            {
                return btnSuchenText;
            }
            set
            {
                btnSuchenText = value;
                RaisePropertyChanged("BtnSuchenText");
            }
        }

        /// <summary>
        /// Löscht den Suchbegriff (textbox), alle Suchtreffer (Popup-Liste), den Statustext (btnSuchenText)
        /// </summary>
        public ICommand cmdExecSucheDelete
        {
            get
            {
                return new RelayCommand(
                    param => this.ExecSuchenDelete(param),
                    param => this.canExecSuchenDelete(param)
                    );
            }
        }

        /// <summary>
        /// Ob das Löschen ausgeführt werden darf
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        private bool canExecSuchenDelete(object obj)
        {
            // Clearing is always enabled.
            return true;
        }
        private void ExecSuchenDelete(object obj)
        {
            // Clears the results, resets the caption and empties the search text bound to the
            // input.
            GridList.Clear();
            BtnSuchenText = "Suchen.";
            SuchString = string.Empty;
        }
        #endregion
    }
}
