/*
 * Holds the fields of a dialog that creates or edits a package (Paket), including a sort order
 * entered as text. The constructor loads the subject and school-type lists and sets the title for
 * a new package. SetEditablePaket switches the title and fills the fields from an existing
 * package. OkCommand turns the fields into a new Paket in NeuesPaket for the caller to read,
 * parsing SortOrder and falling back to 1. AnmeldenAnCommands clears the first six shared toolbar
 * buttons.
 */
namespace WpfInventory.Views
{
    using System;
    using System.Collections.Generic;
    using System.Windows.Input;

    using Entities;

    using InterfacesService;

    using WpfInventory.Common.Infrastructure;

    public class NeuesPaketVM : ObservableObject
	{
		#region Member
		private readonly IDataService _ds;
		private List<Fach> _ListFach;
		private string _Schulart;
		private string _Fach;
		private string _Bezeichnung;
		private string _Jahrgang;
		private string _sortOrder;
		private string _Id;
		private string _TitelWindow;
		private readonly CommandsVM _commands;
		#endregion

		#region constructor/destructor

		public NeuesPaketVM(IDataService ds, CommandsVM u_commands)
		{
			this._commands = u_commands;

			this._ds = ds;

			this.ListFach = this._ds.GetWLFaecher();
			this.ListSchulart = this._ds.GetWLSchulart();
            this.TitelWindow = "Neues Paket hinzufügen:";
		}

		/// <summary>
		/// Anmelden der Commands
		/// </summary>
		public override void AnmeldenAnCommands()
		{
			this._commands.CleanupContextMenue();
			this._commands.InitButton1(null, null, null, "", false);
			this._commands.InitButton2(null, null, null, "", false);
			this._commands.InitButton3(null, null, null, "", false);
			this._commands.InitButton4(null, null, null, "", false);
			this._commands.InitButton5(null, null, null, "", false);
			this._commands.InitButton6(null, null, null, "", false);
		}

		public void SetEditablePaket(Paket EditPaket)
		{
			this.TitelWindow = "Paket bearbeiten:";
			this.Bezeichnung = EditPaket.Bezeichnung;
			this.Fach = EditPaket.Fach;
			this.Jahrgang = EditPaket.Jahrgang;
			this.Schulart = EditPaket.Schulart;
			this.SortOrder = EditPaket.SortOrder.ToString();
			this.ID = EditPaket.Id;
		}
		#endregion

		#region public properties
		/// <summary>
		/// ListFach and ListSchulart raise no change notification. They are filled only in the
		/// constructor, before any view reads them.
		/// </summary>
		public List<Fach> ListFach
		{
			get
			{
				return _ListFach;
			}

			set
			{
				this._ListFach = value;
			}
		}

		public List<Schulart> ListSchulart { get; set; }

		public string Schulart
		{
			get
			{
				return _Schulart;
			}

			set
			{
				_Schulart = value;
                RaisePropertyChanged("Schulart");
            }
		}

		public string Fach
		{
			get
			{
				return _Fach;
			}

			set
			{
				_Fach = value;
                RaisePropertyChanged("Fach");
            }
		}

		public string Bezeichnung
		{
			get
			{
				return _Bezeichnung;
			}

			set
			{
				_Bezeichnung = value;
                RaisePropertyChanged("Bezeichnung");
            }
		}

		public string Jahrgang
		{
			get
			{
				return _Jahrgang;
			}

			set
			{
				_Jahrgang = value;
                RaisePropertyChanged("Jahrgang");
            }
		}

		public string SortOrder
		{
			get
			{
				return _sortOrder;
			}

			// The value is stored and announced before it is checked, so non-numeric text stays in
			// SortOrder even though the setter then throws.
			set
			{
				_sortOrder = value;
                RaisePropertyChanged("SortOrder");

                if (!int.TryParse(value, out var _))
				{
					throw new ArgumentOutOfRangeException("Bitte nur Zahlen eingeben!");
				}
			}
		}

		/// <summary>
		/// ID raises no notification. It carries the Id of the package being edited into Ok and
		/// stays null for a new package.
		/// </summary>
		public string ID
		{
			get
			{
				return _Id;
			}

			set
			{
				_Id = value;
			}
		}

		/// <summary>
		/// Title add/edit
		/// </summary>
		public string TitelWindow
		{
			get
			{
				return _TitelWindow;
			}
			set
			{
				_TitelWindow = value;
                RaisePropertyChanged("TitelWindow");
			}
		}
		#endregion

		#region Commands
		public ICommand OkCommand =>
				new RelayCommand(Ok, canOk);

		private bool canOk(object obj)
		{
			return true;
		}

		public Paket NeuesPaket { get; set; }

		private void Ok(object obj)
		{
			this.NeuesPaket = new Paket();
			this.NeuesPaket.Bezeichnung = this.Bezeichnung;
			this.NeuesPaket.Jahrgang = this.Jahrgang;
			this.NeuesPaket.Fach = this.Fach;
			this.NeuesPaket.Schulart = this.Schulart;
			try
			{
				// An unset sort order is written back as "1" through the setter, so the bound
				// field shows 1 as well.
				if (SortOrder == null)
				{
					SortOrder = "1";
				}

				// For "7" this gives 7. int.Parse fails on text such as "abc" or a number above
				// int.MaxValue, and the catch then sets 1.
				this.NeuesPaket.SortOrder = int.Parse(SortOrder);
			}
			catch (Exception)
			{
                this.NeuesPaket.SortOrder = 1;
			}

			this.NeuesPaket.Id = this.ID;
		}

		public ICommand CancelCommand =>
				new RelayCommand(Cancel, canCancel);

		private bool canCancel(object obj)
		{
			return true;
		}

		private void Cancel(object obj)
		{
			return;
		}
		#endregion
	}
}
