/*
 * Backs the view that lists storage places (Ort) together with the learning materials at the
 * selected place. ListOrte starts empty and is filled by GetOrteAlle. Choosing a place through
 * aktuellerOrt reloads ListLernmittel from the learning-material service. AnmeldenAnCommands binds
 * three toolbar buttons for new, delete and edit. New and edit open nothing themselves but raise
 * eveShowNeuerOrtErfassen, and a double click on a material raises eveLernmittelSelected, leaving
 * both to the owner.
 */
namespace WpfInventory.Views
{
    using System;
    using System.Collections.ObjectModel;
    using System.Windows.Input;

    using Business;

    using Entities;

    using InterfacesService;

    using WpfInventory.Common.Infrastructure;
    using WpfInventory.Helpers;

    public class OrteVM : ObservableObject
	{
		#region member

		private readonly IInfoMsgRepository _InfoMsgRepo;
		private readonly ILernmittelService _lernmittelService;
		private readonly CommandsVM _commands;
		private readonly IOrteService _orteService;
		private int _OrtGridSelectedIndex;
		private ObservableCollection<Ort> _ListOrte;
		private Ort _aktuellerOrt;
		private ObservableCollection<Lernmittel> _ListLernmittel;
		private Lernmittel _aktuellesLernmittel;
		private int _LernmittelGridSelectedIndex;
		#endregion

		#region events
		public event EventHandler eveShowNeuerOrtErfassen;
		public event EventHandler<LernmittelExemplareEventArgs> eveLernmittelSelected;
		#endregion


		#region constructor
		public OrteVM(
			IOrteService u_ortServ,
			CommandsVM u_commands,
			IInfoMsgRepository u_InfoMsgRepo,
			ILernmittelService ils
			)
		{
			// Services auslesen
			this._orteService = u_ortServ;
			this._lernmittelService = ils;

			this._commands = u_commands;
			this._InfoMsgRepo = u_InfoMsgRepo;

			//Liste der Orten
			this.ListOrte = new ObservableCollection<Ort>();
		}
		#endregion

		/// <summary>
		/// Anmelden der Commands
		/// </summary>
		public override void AnmeldenAnCommands()
		{
			this._commands.CleanupContextMenue();
			this._commands.InitButton1(ExecNewOrt, canExecNewOrt, "Neuer Ort", "", false);
			this._commands.InitButton2(ExecDeleteOrt, canExecDeleteOrt, "Ort löschen", "", false);
			this._commands.InitButton3(ExecModifyOrt, canExecModifyOrt, "Ort bearbeiten", "", false);
			this._commands.InitButton4(null, null, null, "", false);
			this._commands.InitButton5(null, null, null, "", false);
			this._commands.InitButton6(null, null, null, "", false);
			this._commands.InitButton7(null, null, null, "", false);
			this._commands.InitButton8(null, null, null, "", false);
            this._commands.InitButton9(null, null, null, "", false);
		}

		public void GetOrteAlle()
		{
			// The collection is replaced rather than updated, so bound grids get the fresh list
			// through the ListOrte notification.
			this.ListOrte = new ObservableCollection<Ort>(this._orteService.GetOrte());
		}
		#region Commands


		private bool canExecModifyOrt() => this.aktuellerOrt != null;

		private void ExecModifyOrt()
		{
			if (this.eveShowNeuerOrtErfassen != null)
			{
				// The place to edit travels as the event's sender. ExecNewOrt sends null instead,
				// which is how the handler tells a new place from an edit.
				this.eveShowNeuerOrtErfassen(this.aktuellerOrt, EventArgs.Empty);
			}
		}

		private bool canExecDeleteOrt() => this.aktuellerOrt != null;

		private void ExecDeleteOrt()
		{
			// Deletes the place, then reloads all places from the service so the grid shows what
			// is stored. aktuellerOrt itself is not cleared here.
			this._orteService.DeleteOrt(this.aktuellerOrt);
			this.GetOrteAlle();
		}

		private bool canExecNewOrt() => true;

		private void ExecNewOrt()
		{
			if (this.eveShowNeuerOrtErfassen != null)
			{
				this.eveShowNeuerOrtErfassen(null, EventArgs.Empty);
			}
		}

		public ICommand cmdDoubleClickLM =>
				new RelayCommand(DoubleClickLM, canDoubleClickLM);

		private bool canDoubleClickLM(object obj)
		{
			return true;
		}

		private void DoubleClickLM(object obj)
		{
			if (this.eveLernmittelSelected != null)
			{
				var ltcArgs = new LernmittelExemplareEventArgs();
				// Reads the backing field, so the event carries whatever material the grid last
				// bound, which may be null.
				ltcArgs.aktuellesLernmittel = this._aktuellesLernmittel;
				this.eveLernmittelSelected(this, ltcArgs);
			}
		}
		#endregion

		#region public properties
		public int OrtGridSelectedIndex
		{
			get
			{
				return this._OrtGridSelectedIndex;
			}

			set
			{
				this._OrtGridSelectedIndex = value;
				this.RaisePropertyChanged("OrtGridSelectedIndex");
			}
		}

		public ObservableCollection<Ort> ListOrte
		{
			get
			{
				return this._ListOrte;
			}

			set
			{
				this._ListOrte = value;
				this.RaisePropertyChanged("ListOrte");
			}
		}

		public Ort aktuellerOrt
		{
			get
			{
				return this._aktuellerOrt;
			}

			set
			{
				// Setting the same place again does nothing, so the materials are reloaded only on
				// a real change of selection.
				if (value != this._aktuellerOrt)
				{
					this._aktuellerOrt = value;
					this.RaisePropertyChanged("aktuellerOrt");

                    //hier die Liste der Lernmittel aktualisieren
                    if (this.aktuellerOrt != null)
					{
						this.ListLernmittel =
							new ObservableCollection<Lernmittel>(this._lernmittelService.GetLernmittelForOrt(this.aktuellerOrt.Id));
					}
					else
					{
						// Clearing the selection empties the material list instead of keeping the
						// previous place's items.
						this.ListLernmittel = new ObservableCollection<Lernmittel>();
					}

				}
			}
		}
        public ObservableCollection<Lernmittel> ListLernmittel
		{
			get
			{
				return this._ListLernmittel;
			}

			set
			{
				this._ListLernmittel = value;
				this.RaisePropertyChanged("ListLernmittel");
			}
		}

		/// <summary>
		/// aktuell ausgewaehltes Lernmittel
		/// </summary>
		public Lernmittel aktuellesLernmittel
		{
			get
			{
				return this._aktuellesLernmittel;
			}

			set
			{
				this._aktuellesLernmittel = value;
				this.RaisePropertyChanged("aktuellesLernmittel");
			}
		}

		/// <summary>
		/// Index des aktuell ausgewaehlten Lernmittels
		/// </summary>
		public int LernmittelGridSelectedIndex
		{
			get
			{
				return this._LernmittelGridSelectedIndex;
			}

			set
			{
				this._LernmittelGridSelectedIndex = value;
				this.RaisePropertyChanged("LernmittelGridSelectedIndex");
			}
		}
		#endregion
	}
}
