/*
 * View model for the learning-item selection dialog. The constructor loads the initial stock from
 * the service into an observable list and builds the count label once. The "mark all" flag copies
 * its value onto every item's isSelected and re-announces the list so bindings read it again. The
 * view writes the grid's sorted item view into ListLernmittelSorted, which gives callers the items
 * in display order.
 */
using Entities;
using InterfacesService;
using System.Collections.ObjectModel;
using WpfInventory.Common.Infrastructure;
using System.Windows.Input;
using System.Windows.Controls;

namespace WpfInventory.Views
{
    public class SelectLernmittelVM : ObservableObject
    {
        #region Data Services
        private ILernmittelService _dataservice;
        #endregion

        #region Fields
        /// <summary>
        /// Holds the grid's live ItemCollection handed over by the view after sorting; it is null
        /// until the view's first layout pass.
        /// </summary>
        private ItemCollection _ListLernmittelSorted;
        private ObservableCollection<Lernmittel> _ListLernmittel;
        private int _LernmittelGridSelectedIndex;
        private string _WindowTitel;
        private bool _chkAlleMarkieren;
        private string _AnzElemente;
        private Lernmittel _aktuellesLernmittel;
        #endregion

        #region Constructors
        public SelectLernmittelVM(ILernmittelService ds)
        {
            _dataservice = ds;
            ListLernmittel = new ObservableCollection<Lernmittel>(_dataservice.GetInitBestandLernmittel());
            // Computed only here: 12 items give "Elemente: 12". Later changes to the list don't
            // update the label.
            AnzElemente = "Elemente: " + ListLernmittel.Count.ToString();
            WindowTitel = "Lernmittel für Druck auswählen:";
        }
        #endregion

        #region Public Properties

        public override void AnmeldenAnCommands()
        {
        }

        public ICommand dataGridSelectedCommand
        {
            get
            {
                // Each read of the property creates a new command object.
                return new RelayCommand(ExecutedataGridSelected);
            }
        }
        private void ExecutedataGridSelected(object obj)
        {
        }

        /// <summary>
        /// The setter raises no change notification, so bindings are not told when the view
        /// replaces this collection.
        /// </summary>
        public ItemCollection ListLernmittelSorted
        {
            get
            {
                return _ListLernmittelSorted;
            }
            set
            {
                _ListLernmittelSorted = value;
            }
        }

        public ObservableCollection<Lernmittel> ListLernmittel
        {
            get { return _ListLernmittel; }
            set
            {
                _ListLernmittel = value;
                RaisePropertyChanged("ListLernmittel");
            }
        }

        public int LernmittelGridSelectedIndex
        {
            get { return _LernmittelGridSelectedIndex; }
            set
            {
                _LernmittelGridSelectedIndex = value;
                RaisePropertyChanged("LernmittelGridSelectedIndex");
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
                // Walks the list built in the constructor and gives each item the same value: true
                // marks every item and false clears every mark.
                foreach (Lernmittel mi in ListLernmittel)
                {
                    mi.isSelected = value;
                }
                // Raised after the loop so views bound to the list read it again; the list
                // instance itself stays the same.
                RaisePropertyChanged("ListLernmittel");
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
        public Lernmittel aktuellesLernmittel
        {
            get { return this._aktuellesLernmittel; }
            set
            {
                this._aktuellesLernmittel = value;
                RaisePropertyChanged("aktuellesLernmittel");
            }
        }

        #endregion
    }
}
