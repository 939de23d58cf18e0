/*
 * Holds a list of strings offered for selection and the chosen string, and both raise change
 * notifications under their property names for binding. The list starts empty rather than null,
 * and replacing it notifies with the whole new list.
 */
using System.Collections.Generic;
using InterfacesService;
using Business;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    public class AusgemustertJGVM : ObservableObject
    {
        private List<string> _AktuelleJahrgang;

        private string _selval;
        public AusgemustertJGVM()
        {
            _AktuelleJahrgang = new List<string>();
        }
        public override void AnmeldenAnCommands()
        {
        }

        public List<string> AktuelleJahrgang
        {
            get { return _AktuelleJahrgang; }
            set
            {
                _AktuelleJahrgang = value;
                RaisePropertyChanged("AktuelleJahrgang");
            }
        }
        public string SelectedVal
        {
            get { return _selval; }
            set
            {
                _selval = value;
                RaisePropertyChanged("SelectedVal");
            }
        }
    }
}
