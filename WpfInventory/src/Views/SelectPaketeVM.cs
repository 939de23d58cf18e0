/*
 * View model for the package selection dialog. The constructor loads all packages from the service
 * into an observable list and sets the count label and title once. A "mark all" flag pushes its
 * value onto every package and then re-announces the list.
 */
using Entities;
using InterfacesService;
using System.Collections.ObjectModel;
using WpfInventory.Common.Infrastructure;
using System.Windows.Input;

namespace WpfInventory.Views
{
    public class SelectPaketeVM : ObservableObject
    {
        #region Data Services
        /// <summary>
        /// Used only in the constructor, to fetch the package list.
        /// </summary>
        private IPaketeService _dataservice;
        #endregion
        #region Fields
            private ObservableCollection<Paket> _ListPakete;
            private string _WindowTitel;
            private bool _chkAlleMarkieren;
            private string _AnzElemente;
            private Paket _aktuellesPaket;
        #endregion
        #region Constructors
            public SelectPaketeVM(IPaketeService ds)
            {
                _dataservice = ds;

                ListPakete = new ObservableCollection<Paket>(_dataservice.GetPaketeAlle());
                // Set only at construction: 5 packages give "Elemente: 5".
                AnzElemente = "Elemente: " + ListPakete.Count.ToString();
                WindowTitel = "Pakete für Druck auswählen:";
            }
        #endregion

        #region Public Properties

        public override void AnmeldenAnCommands() { }

        public ICommand dataGridSelectedCommand
        {
            get
            {
                // Each read builds a new RelayCommand around the handler below.
                return new RelayCommand(ExecutedataGridSelected);
            }
        }
        private void ExecutedataGridSelected(object obj)
        {
        }

        public ObservableCollection<Paket> ListPakete
        {
            get { return _ListPakete; }
            set
            {
                _ListPakete = value;
                RaisePropertyChanged("ListPakete");
            }
        }

        public string WindowTitel
        {
            get
            {
                return _WindowTitel;
            }
            set
            {
                _WindowTitel = value;
                RaisePropertyChanged("WindowTitel");
            }
        }
        public bool chkAlleMarkieren
        {
            get
            {
                return _chkAlleMarkieren;
            }
            set
            {
                _chkAlleMarkieren = value;
                RaisePropertyChanged("chkAlleMarkieren");
                // Every package gets the new value, so checking the box marks all of them and
                // unchecking clears all of them. The list must already exist, and the constructor
                // creates it.
                foreach (Paket mi in ListPakete)
                {
                    mi.isSelected = value;
                }
                // Re-announces the same list instance after the loop so bound views read it again.
                RaisePropertyChanged("ListPakete");
            }
        }
        public string AnzElemente
        {
            get
            {
                return _AnzElemente;
            }
            set
            {
                _AnzElemente = value;
                RaisePropertyChanged("AnzElemente");
            }
        }
        public Paket aktuellesPaket
        {
            get { return this._aktuellesPaket; }
            set
            {
                this._aktuellesPaket = value;
                RaisePropertyChanged("aktuellesPaket");
            }
        }

        #endregion
    }
}
