namespace WpfInventory.Views
{
    using System.Collections.ObjectModel;
    using System.Windows.Input;

    using Entities;
    using InterfacesService;
    using System.Linq;
    using WpfInventory.Common.Infrastructure;

	/// <summary>
	/// View model for creating or editing a storage place; unlike the group dialog, OK saves
	/// directly through the places service.
	/// </summary>
	public class NeuerOrtVM : ObservableObject
	{
        private IOrteService orteService;

		//bereits vorhandener Ort zum aendern
		private Ort modifiedOrt;

		//Flag, ob neu oder update
		private bool flagModifyOrNew;

		private string _Bemerkung;
		private string _Bezeichnung;
		private string _LagerArt;
		private int _id;
		private Ort_Art _aktuelleLagerArt;
		private ObservableCollection<Ort_Art> _ListArt;

		private string _windowTitel;

		public NeuerOrtVM(IOrteService ios)
		{
			this.orteService = ios;
			ListArt = new ObservableCollection<Ort_Art>(this.orteService.GetOrte_Art());

			this.InitViewParametersToNew();
		}
		private void InitViewParametersToNew()
		{
			// true means OK saves a new place, false means it updates modifiedOrt.
			this.flagModifyOrNew = true;
			this.WindowTitel = "Neuen Ort hinzufügen";
		}
		/// <summary>
		/// Anmelden der Commands
		/// </summary>
		public override void AnmeldenAnCommands()
		{
			return;
		}

		/// <summary>
		/// Puts the dialog in edit mode; the place must have a LagerArt, because its Bezeichnung is
		/// read without a null check.
		/// </summary>
		public void SetOrtModify(Ort aktuellerO)
		{
			this.WindowTitel = "Ort bearbeiten";
			this.modifiedOrt = aktuellerO;
			this.Bezeichnung = aktuellerO.Bezeichnung;
			this.Bemerkung = string.IsNullOrEmpty(aktuellerO.Bemerkung) ? string.Empty : aktuellerO.Bemerkung;
			
			// LagerArt selects the entry of ListArt with this name, adding it if it is missing.
			this.LagerArt = aktuellerO.LagerArt.Bezeichnung;

			this.flagModifyOrNew = false;

		}

		public string Bemerkung
		{
			get
			{
				return _Bemerkung;
			}

			set
			{
				_Bemerkung = value;
                RaisePropertyChanged("Bemerkung");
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

		public string LagerArt
		{
			get
			{
				return _LagerArt;
			}

			set
			{
				// Null or empty input is ignored, so the previous value stays and no change is
				// raised.
				if (!string.IsNullOrEmpty(value))
				{
					// ist die Eingabe bereits in der ListArt eingetragen
					// wenn nicht,füge diese neue ein
					var vorhandeneLagerArt = ListArt
						.Where(s => s.Bezeichnung == value)
						.ToList();

					// An unknown name becomes a new Ort_Art in the list only; it is not saved
					// here. Either way aktuelleLagerArt is switched to the entry of that name.
					if (vorhandeneLagerArt.Count == 0)
					{
						var newEintragLagerArt = new Ort_Art();
						newEintragLagerArt.Bezeichnung = value;
						ListArt.Add(newEintragLagerArt);
					}

					_LagerArt = value;
					aktuelleLagerArt = ListArt.First(s => s.Bezeichnung == value);
                    RaisePropertyChanged("LagerArt");
				}
			}
		}

		public int Id
		{
			get
			{
				return _id;
			}

			set
			{
				_id = value;
                RaisePropertyChanged("Id");
            }
		}

		public Ort_Art aktuelleLagerArt
		{
			get
			{
				return this._aktuelleLagerArt;
			}
			set
			{
				_aktuelleLagerArt = value;

                RaisePropertyChanged("aktuelleLagerArt");
            }
		}

		public ObservableCollection<Ort_Art> ListArt
		{
			get
			{
				return this._ListArt;
			}

			set
			{
				_ListArt = value;
                RaisePropertyChanged("ListArt");
            }
		}

		/// <summary>
		/// Title add/edit
		/// </summary>
		public string WindowTitel
		{
			get
			{
				return this._windowTitel;
			}
			set
			{
				this._windowTitel = value;
                RaisePropertyChanged("WindowTitel");
			}
		}

		public ICommand OkCommand =>
				new RelayCommand(Ok, canOk);

		/// <summary>
		/// OK stays disabled until a storage type is chosen or typed.
		/// </summary>
		private bool canOk(object obj) => aktuelleLagerArt != null;

        /// <summary>
        /// Builds a new Ort from the fields rather than changing modifiedOrt; for an update only
        /// the Id is copied over.
        /// </summary>
        private void Ok(object obj)
        {
            if (aktuelleLagerArt == null)
            {
                return;
            }

            var tempOrt = new Ort();

            tempOrt.Bezeichnung = Bezeichnung;
            tempOrt.Bemerkung = string.IsNullOrEmpty(Bemerkung) ? string.Empty : Bemerkung;
            tempOrt.LagerArt = aktuelleLagerArt;

            if (flagModifyOrNew)
            {
                orteService.SaveNewOrt(tempOrt);
            }
            else
            {
                tempOrt.Id = modifiedOrt.Id;
                this.orteService.UpdateOrt(tempOrt);
                // After an update the view model goes back to new mode, so a second OK would save
                // a new place.
                this.InitViewParametersToNew();
            }
        }


        public System.Windows.Input.ICommand CancelCommand =>
				new RelayCommand(Cancel, canCancel);

		private bool canCancel(object obj)
		{
			return true;
		}

		private void Cancel(object obj)
		{
			return;
		}
	}
}
