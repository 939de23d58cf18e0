/*
 * Lets the user pick learning materials (Lernmittel) to add to the package held in PaketBezug. The
 * list is loaded from the navigator service at construction and again whenever UpdateLMList is
 * called. AnmeldenAnCommands binds the first two shared toolbar buttons to add and cancel and
 * clears the others. Adding reads each item's isSelected flag, calls the package service once per
 * selected item, and then raises eveNeueLMZuPaketAdd. Cancel raises the same event.
 */
namespace WpfInventory.Views
{
    using System;
    using System.Collections.ObjectModel;

    using Entities;

    using InterfacesService;

    using WpfInventory.Common.Infrastructure;

    public class NeuesLmForPaketVM : ObservableObject
	{
		#region events
		public event EventHandler eveNeueLMZuPaketAdd;
		#endregion

		#region member
		private readonly CommandsVM _commands;
		private readonly IPaketeService _paketService;
        private readonly IInitNavigator _initNavigatorService;

		private Paket _PaketBezug;
		private ObservableCollection<Lernmittel> _ListLernmittel;
        #endregion

        #region constructor
        public NeuesLmForPaketVM(IInitNavigator ds, CommandsVM u_commands, IPaketeService paketService)
		{
			this._commands = u_commands;
			this._paketService = paketService;
            this._initNavigatorService = ds;

            this.UpdateLMList();
		}

        public void UpdateLMList()
        {
            // A new collection replaces the old one rather than clearing it, so the view picks it
            // up through the ListLernmittel change notification.
            this.ListLernmittel = new ObservableCollection<Lernmittel>();

            foreach (var lmm in this._initNavigatorService.GetLernmittel())
            {
                this.ListLernmittel.Add(lmm);
            }
        }
		#endregion

		#region public methodes

		/// <summary>
		/// Anmelden der Commands
		/// </summary>
		public override void AnmeldenAnCommands()
		{
			this._commands.CleanupContextMenue();
			this._commands.InitButton1(ExecAddNewLM, canExecAddNewLM, "Zu Paket hinzufügen", "", false);
			this._commands.InitButton2(ExecCancel, canExecCancel, Resource1.Cancel, "", false);
			this._commands.InitButton3(null, null, null, "", false);
			this._commands.InitButton4(null, null, null, "", false);
			this._commands.InitButton5(null, null, null, "", false);
			this._commands.InitButton6(null, null, null, "", false);
			this._commands.InitButton7(null, null, null, "", false);
            this._commands.InitButton8(null, null, null, "", false);
        }
        #endregion

        #region public properties
        /// <summary>
        /// Paketbezug 
        /// </summary>
        public Paket PaketBezug
		{
			get
			{
				return this._PaketBezug;
			}

			set
			{
				_PaketBezug = value;
                RaisePropertyChanged("PaketBezug");
            }
		}
		#endregion

		#region Commands
		private bool canExecCancel() => true;

		private void ExecCancel()
		{
			if (this.eveNeueLMZuPaketAdd != null)
			{
				// Cancel passes null as the sender, while a finished add passes this, which lets a
				// handler tell the two apart.
				this.eveNeueLMZuPaketAdd(null, EventArgs.Empty);
			}
		}

		/// <summary>
		/// PaketBezug must be set before adding, because ExecAddNewLM reads its Id.
		/// </summary>
		private bool canExecAddNewLM() => this.PaketBezug != null;
		#endregion

		public ObservableCollection<Lernmittel> ListLernmittel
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

		private void ExecAddNewLM()
		{
			// counter numbers only the selected items, in list order. If the third, fifth and
			// sixth items are selected, they are sent with 1, 2 and 3. The isSelected flags are
			// not reset here.
			var counter = 0;
			foreach (var lernmittel in ListLernmittel)
			{
				if (lernmittel.isSelected)
				{
					counter++;

					this._paketService.addLMToPaket(lernmittel.Id, PaketBezug.Id, counter);
				}
			}

			if (this.eveNeueLMZuPaketAdd != null)
			{
				this.eveNeueLMZuPaketAdd(this, EventArgs.Empty);
			}
		}
	}
}
