/*
 * Holds the fields of a dialog that creates or edits a group (Gruppe). The constructor loads the
 * subject and school-type lists from the data service and sets the title for a new group.
 * SetEditableGruppe, called afterwards, switches the title and fills the fields from an existing
 * group. OkCommand copies the current field values into a fresh Gruppe in NeueGruppe for the
 * caller to read. Nothing is saved here.
 */
namespace WpfInventory.Views
{
    using System.Collections.ObjectModel;

    using Entities;

    using InterfacesService;

    using WpfInventory.Common.Infrastructure;

	public class NeueGruppeVM : ObservableObject
	{
		#region Member
		private IDataService _ds;
		private ObservableCollection<Fach> _ListFach;
		private ObservableCollection<Schulart> _ListSchulart;
		private string _Schulart;
		private string _Fach;
		private string _Bezeichnung;
		private string _Jahrgang;
		private string _Id;
        private string _TitelWindow;
		#endregion

		#region constructor/destructor
		public NeueGruppeVM(IDataService ds)
		{
			this._ds = ds;

			// Both lists are copied once into new collections here, so later changes in the data
			// service do not appear until a new instance is made.
			this.ListFach = new ObservableCollection<Fach>(this._ds.GetWLFaecher());
			this.ListSchulart = new ObservableCollection<Schulart>(this._ds.GetWLSchulart());
            this.TitelWindow = "Neue Gruppe hinzufügen:";
		}
		#endregion

		#region public methodes
		/// <summary>
		/// Anmelden der Commands
		/// </summary>
		public override void AnmeldenAnCommands()
		{
			return;
		}
		#endregion

		#region public properties
		public ObservableCollection<Fach> ListFach
		{
			get
			{
				return _ListFach;
			}

			set
			{
				_ListFach = value;
                RaisePropertyChanged("ListFach");
            }
		}

		public ObservableCollection<Schulart> ListSchulart
		{
			get
			{
				return _ListSchulart;
			}

			set
			{
				_ListSchulart = value;
                RaisePropertyChanged("ListSchulart");
            }
		}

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

		/// <summary>
		/// ID raises no change notification. It carries the Id of the group being edited so that Ok
		/// can pass it on, and it stays null for a new group.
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

		public void SetEditableGruppe(Gruppe EditGruppe)
		{
			this.TitelWindow = "Gruppe bearbeiten:";
			this.Bezeichnung = EditGruppe.Bezeichnung;
			this.Fach = EditGruppe.Fach;
			this.Jahrgang = EditGruppe.Jahrgang;
			this.Schulart = EditGruppe.Schulart;
			this.ID = EditGruppe.Id;
		}
		#endregion

		#region Commands
		/// <summary>
		/// Each read of the property builds a new RelayCommand, and its can-execute check always
		/// allows it.
		/// </summary>
		public System.Windows.Input.ICommand OkCommand =>
				new RelayCommand(Ok, canOk);

		private bool canOk(object obj)
		{
			return true;
		}

		public Entities.Gruppe NeueGruppe { get; set; }

		/// <summary>
		/// A new Gruppe is built on every run, so NeueGruppe reflects the fields at the last click.
		/// For a dialog that never got SetEditableGruppe, its Id is null.
		/// </summary>
		private void Ok(object obj)
		{
			this.NeueGruppe = new Entities.Gruppe();
			this.NeueGruppe.Bezeichnung = this.Bezeichnung;
			this.NeueGruppe.Jahrgang = this.Jahrgang;
			this.NeueGruppe.Fach = this.Fach;
			this.NeueGruppe.Schulart = this.Schulart;
			this.NeueGruppe.Id = this.ID;
		}

		public System.Windows.Input.ICommand CancelCommand =>
				new RelayCommand(Cancel, canCancel);

		private bool canCancel(object obj)
		{
			return true;
		}

		/// <summary>
		/// Cancel leaves NeueGruppe as it was, so a caller still sees null if Ok never ran.
		/// </summary>
		private void Cancel(object obj)
		{
			return;
		}
		#endregion
	}
}
