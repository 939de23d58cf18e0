/*
 * View model for the Paket screen: it lists every Paket, shows the Lernmittel of the selected one
 * and keeps their sort order. AnmeldenAnCommands binds this model's actions to the shared toolbar
 * buttons. GetPaketAlle fills the Paket grid. Setting aktuellesPaket reloads GridListLernmittel
 * through the Lernmittel service. Creating or editing a Paket and adding Lernmittel are passed to
 * event subscribers, while deleting and removing go straight through the Paket service.
 */
using Business;
using EFEntities;
using Entities;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Helpers;
namespace WpfInventory.Views
{
    public class PaketeVM : ObservableObject
    {

        // über das Interface kann der Service (von Unity) injected werden.
        IDialogService _dialogService;
        IInfoMsgRepository _InfoMsgRepo;
        CommandsVM _commands;
        /// <summary>
        /// Handles deletion, removing Lernmittel from a Paket and saving sort positions. Loading
        /// the Lernmittel list goes through _lernmittelService instead.
        /// </summary>
        private IPaketeService _paketService { get; set; }
        private ILernmittelService _lernmittelService { get; set; }
        /// <summary>
        /// Serves both create and edit: the sender is null for a new Paket and the selected Paket
        /// for an edit, so subscribers tell the two apart by the sender.
        /// </summary>
        public event EventHandler ShowNeuesPaketAnlegen;
        public event EventHandler eveNewLmForPaket;
        /// <summary>
        /// Raised on a double click in the Lernmittel grid and carries the Lernmittel that is
        /// selected at that moment.
        /// </summary>
        public event EventHandler<LernmittelExemplareEventArgs> eveLernmittelSelected;
        public PaketeVM(CommandsVM u_commands, IPaketeService paketService, ILernmittelService lernmittelService, IInfoMsgRepository u_InfoMsgRepo, IDialogService u_Dialog)
        {
            this._dialogService = u_Dialog;
            this._paketService = paketService;
            this._lernmittelService = lernmittelService;
            _commands = u_commands;
            _InfoMsgRepo = u_InfoMsgRepo;
        }
        /// <summary>
        /// Clears the context menu, binds buttons 1 to 5 to Exec/canExec pairs, passes null action
        /// and predicate to buttons 6 to 9, and registers this instance for sorting.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
            _commands.CleanupContextMenue();
            _commands.InitButton1(new Action(this.ExecNewPaket), new Func<bool>(this.canExecNewPaket), Resource1.newPaket, "", false);     // neues Paket anlegen
            _commands.InitButton2(new Action(this.ExecDeletePaket), new Func<bool>(this.canExecDeletePaket), Resource1.delPaket, "", false);
            _commands.InitButton3(new Action(this.ExecModifyPaket), new Func<bool>(this.canExecModifyPaket), Resource1.modPaket, "", false);
            _commands.InitButton4(new Action(this.ExecAddLernmittel), new Func<bool>(this.canExecAddLernmittel), Resource1.addLM, "", false);
            _commands.InitButton5(new Action(this.ExecDeleteLernmittel), new Func<bool>(this.canExecDeleteLernmittel), "Lernmittel entfernen", "", false);   // Lernmittel aus Paket entfernen
            _commands.InitButton6(null, null, null,"", false);
            _commands.InitButton7(null, null, null,"", false);
            _commands.InitButton8(null, null, null,"", false);
            _commands.InitButton9(null, null, null,"", false);
            _commands.InitPaketSortierung(this);
        }
        public void GetPaketAlle()
        {
            // Replaces the whole collection rather than refilling it, so the property setter
            // raises GridListPakete and the grid rebinds to the new list.
            GridListPakete = new ObservableCollection<Paket>(this._paketService.GetPaketeAlle());
        }
        public void GetLernmittelForPaket()
        {
            // With no Paket selected, GridListLernmittel keeps whatever it held before, including
            // after a delete sets the selection to null.
            if (_aktuellesPaket != null)
            {
                GridListLernmittel = new ObservableCollection<Lernmittel>(this._lernmittelService.GetLernmittelForPaket(_aktuellesPaket.Id));
            }
        }
        private Lernmittel _aktuellesLernmittel;
        public Lernmittel aktuellesLernmittel
        {
            get { return _aktuellesLernmittel; }
            set
            {
                _aktuellesLernmittel = value;
                RaisePropertyChanged("aktuellesLernmittel");
            }
        }
        public ICommand cmdDoubleClickLM
        {
            get
            {
                // Each read of the property builds a new RelayCommand instance.
                return new RelayCommand(DoubleClickLM, canDoubleClickLM);
            }
        }
        private bool canDoubleClickLM(object obj)
        {
            return true;
        }
        private void DoubleClickLM(object obj)
        {
            // The command parameter obj is ignored. The event args are filled from the current
            // selection and are built only when someone subscribes.
            if (eveLernmittelSelected != null)
            {
                var _eventArgs = new LernmittelExemplareEventArgs();
                _eventArgs.aktuellesLernmittel = _aktuellesLernmittel;
                eveLernmittelSelected(this, _eventArgs);
            }
        }
        private bool canExecDeleteLernmittel()
        {
            return (aktuellesLernmittel != null && aktuellesPaket != null);
        }
        private void ExecDeleteLernmittel()
        {
            // After the service removes the link, the list is fetched again so the grid shows the
            // stored state, not a locally edited copy.
            if (aktuellesLernmittel != null && aktuellesPaket != null)
            {
                _paketService.RemoveLernmittelFromPaket(aktuellesLernmittel.Id, aktuellesPaket.Id);
                GetLernmittelForPaket();
            }
        }
        private bool canExecAddLernmittel()
        {
            return (aktuellesPaket != null);
        }
        private void ExecAddLernmittel()
        {
            if (eveNewLmForPaket != null)
            {
                // The sender passed is the selected Paket, not this view model.
                eveNewLmForPaket(aktuellesPaket, EventArgs.Empty);
            }
        }
        private bool canExecModifyPaket()
        {
            return (aktuellesPaket != null);
        }
        private void ExecModifyPaket()
        {
            if (ShowNeuesPaketAnlegen != null)
            {
                ShowNeuesPaketAnlegen(aktuellesPaket, new EventArgs());
            }
        }
        private bool canExecDeletePaket()
        {
            return (aktuellesPaket != null);
        }
        private void ExecDeletePaket()
        {

            if (aktuellesPaket != null)
            {
                // Deletes in the service first, then removes the item from the grid, then clears
                // the selection. The cleared selection raises aktuellesPaket but loads no new
                // Lernmittel.
                _paketService.DeletePaket(aktuellesPaket);
                GridListPakete.Remove(aktuellesPaket);
                aktuellesPaket = null;
            } else
            {
                _dialogService.ShowMessage("Bitte zu löschendes Paket auswählen!", "Kein Paket ausgewählt",DialogButton.OK ,DialogImage.Information);
            }
        }
        private bool canExecNewPaket()
        {
            return true;
        }
        private void ExecNewPaket()
        {
            if (ShowNeuesPaketAnlegen != null)
            {
                // A null sender marks a request for a new Paket.
                ShowNeuesPaketAnlegen(null, new EventArgs());
            }
        }
        private Paket _aktuellesPaket;
        public Paket aktuellesPaket
        {
            get { return _aktuellesPaket; }
            set
            {
                // Selecting the same Paket again neither notifies nor reloads.
                if (_aktuellesPaket != value)
                {
                    _aktuellesPaket = value;
                    RaisePropertyChanged("aktuellesPaket");
                    // Every real selection change queries the Lernmittel service again.
                    GetLernmittelForPaket();
                }
            }
        }
        private ObservableCollection<Paket> _GridListPakete;
        public ObservableCollection<Paket> GridListPakete
        {
            get { return _GridListPakete; }
            set
            {
                _GridListPakete = value;
                RaisePropertyChanged("GridListPakete");
            }
        }
        private ObservableCollection<Lernmittel> _GridListLernmittel;
        public ObservableCollection<Lernmittel> GridListLernmittel
        {
            get { return _GridListLernmittel; }
            set
            {
                _GridListLernmittel = value;
                RaisePropertyChanged("GridListLernmittel");
            }
        }
        /// <summary>
        /// Renumbers sort by grid position, starting at 1, and saves each item with one service
        /// call per row. For example, three rows in grid order A, B, C get sort values 1, 2, 3.
        /// </summary>
        internal void MakeNewIndex()
        {
            if (aktuellesPaket != null)
            {
                for (int i = 0; i < GridListLernmittel.Count; i++)
                {
                    GridListLernmittel[i].sort = i + 1;
                    _paketService.SortOrderLernmittel(GridListLernmittel[i], aktuellesPaket);
                }
            }
        }
        /// <summary>
        /// true raises sort by 1. false lowers it by 1 but never below 0: with sort 0 and false,
        /// nothing changes and nothing is saved. Each change is saved together with the selected
        /// Paket.
        /// </summary>
        internal void SortOrderLernmittel(bool sortierung)
        {
            if (aktuellesLernmittel != null)
            {
                if (sortierung)
                {
                    aktuellesLernmittel.sort++;
                    _paketService.SortOrderLernmittel(aktuellesLernmittel, aktuellesPaket);
                }
                else
                {
                    if (aktuellesLernmittel.sort > 0)
                    {
                        aktuellesLernmittel.sort--;
                        _paketService.SortOrderLernmittel(aktuellesLernmittel, aktuellesPaket);
                    }
                }
            }
        }
    } // Ende class paketeVM
}
