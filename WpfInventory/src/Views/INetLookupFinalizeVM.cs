/*
 * Holds the title, publisher, author, price and picture values of one Lernmittel, each paired with
 * a bool flag named with "cbx", for a dialog to bind. SetInitValues fills the values and sets each
 * flag true when its value is present. The Ok and Cancel commands only call CloseActionOk and
 * CloseActionCancel, so the window must set both before either command runs.
 */
using InterfacesService;
using log4net;
using System;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using WpfInventory.Common.Infrastructure;
using static System.Net.Mime.MediaTypeNames;

namespace WpfInventory.Views
{
    public class INetLookupFinalizeVM : ObservableObject
    {
        #region private member
        string _titel1;
        string _titel2;
        string _herausgeber;
        string _autor;
        BitmapImage _Picture;
        string _preis;
        bool _Titel1cbx;
        bool _Titel2cbx;
        bool _Herausgebercbx;
        bool _Autorcbx;
        bool _Picturecbx;
        bool _Preiscbx;

        #endregion
        public INetLookupFinalizeVM()
        {
        }
        public override void AnmeldenAnCommands()
        {

        }

        /// <summary>
        /// Returns false and sets nothing when Verlag, Titel2 and Autor are all empty and Titel1 is
        /// still the placeholder "Bitte Titel eingeben". PreisSchueler is not part of that test.
        /// Otherwise each non-empty value is trimmed, and the price gets " €" appended, so "12,50 "
        /// becomes "12,50 €".
        /// </summary>
        public bool SetInitValues(Entities.Lernmittel lm)
        {
            if (string.IsNullOrEmpty(lm.Verlag) && string.IsNullOrEmpty(lm.Titel2) && string.IsNullOrEmpty(lm.Autor) && lm.Titel1 == "Bitte Titel eingeben")
            {
                return false;
            }
            if (!string.IsNullOrEmpty(lm.Verlag))
                Herausgeber = lm.Verlag.Trim();
            if (!string.IsNullOrEmpty(lm.Autor))
                Autor = lm.Autor.Trim();
            if (!string.IsNullOrEmpty(lm.PreisSchueler))
                Preis = lm.PreisSchueler.Trim() + " €";
            if (!string.IsNullOrEmpty(lm.Titel1))
                Titel1 = lm.Titel1.Trim();
            if (!string.IsNullOrEmpty(lm.Titel2))
                Titel2 = lm.Titel2.Trim();
            // Assigns Titel1 again from lm.Titel1 without Trim, so the untrimmed value, even null
            // or empty, is what remains, and Titel1cbx below is computed from it.
            Titel1 = lm.Titel1;
            Picture = lm.CoverLernmittel;

            // Each flag is derived from the property after assignment. Empty or null gives false,
            // and Picturecbx is false only for a null picture.
            Titel1cbx = !string.IsNullOrEmpty(Titel1);
            Titel2cbx = !string.IsNullOrEmpty(Titel2);
            Autorcbx = !string.IsNullOrEmpty(Autor);
            Herausgebercbx = !string.IsNullOrEmpty(Herausgeber);
            Preiscbx = !string.IsNullOrEmpty(Preis);
            Picturecbx = Picture != null;

            return true;
        }

        #region Actions
        /// <summary>
        /// Set by INetLookupFinalize before it assigns the DataContext. Ok and Cancel call these
        /// directly, so a null callback throws NullReferenceException.
        /// </summary>
        public Action CloseActionOk { get; set; }
        public Action CloseActionCancel { get; set; } 
        #endregion

        #region Properties
        public string Titel1 { get { return _titel1; } set { _titel1 = value; RaisePropertyChanged("Titel1"); } }
        public bool Titel1cbx { get { return _Titel1cbx; } set { _Titel1cbx = value; RaisePropertyChanged("Titel1cbx"); } }
        public string Titel2 { get { return _titel2; } set { _titel2 = value; RaisePropertyChanged("Titel2"); } }
        public bool Titel2cbx { get { return _Titel2cbx; } set { _Titel2cbx = value; RaisePropertyChanged("Titel2cbx"); } }
        public string Herausgeber { get { return _herausgeber; } set { _herausgeber = value; RaisePropertyChanged("Herausgeber"); } }
        public bool Herausgebercbx { get { return _Herausgebercbx; } set { _Herausgebercbx = value; RaisePropertyChanged("Herausgebercbx"); } }
        public string Autor { get { return _autor; } set { _autor = value; RaisePropertyChanged("Autor"); } }
        public bool Autorcbx { get { return _Autorcbx; } set { _Autorcbx = value; RaisePropertyChanged("Autorcbx"); } }
        public BitmapImage Picture { get { return _Picture; } set { _Picture = value; RaisePropertyChanged("Picture"); } }
        public bool Picturecbx { get { return _Picturecbx; } set { _Picturecbx = value; RaisePropertyChanged("Picturecbx"); } }
        public string Preis { get { return _preis; } set { _preis = value; RaisePropertyChanged("Preis"); } }
        public bool Preiscbx { get { return _Preiscbx; } set { _Preiscbx = value; RaisePropertyChanged("Preiscbx"); } }
        #endregion

        #region cmdOk
        /// <summary>
        /// A new RelayCommand is built on every get, and canOk is always true, so Ok is always
        /// enabled.
        /// </summary>
        public ICommand cmdOk
        {
            get { return new RelayCommand(new Action<Object>(Ok), new Predicate<object>(canOk)); }
        }
        private bool canOk(object obj)
        {
            return true;
        }
       
        private void Ok(object obj)
        {
            CloseActionOk();
        }

        #endregion

        #region cmdCancel
        /// <summary>
        /// Built the same way as cmdOk and also always enabled.
        /// </summary>
        public ICommand cmdCancel
        {
            get { return new RelayCommand(new Action<Object>(Cancel), new Predicate<object>(canCancel)); }
        }
        private bool canCancel(object obj)
        {
            return true;
        }

        private void Cancel(object obj)
        {
            CloseActionCancel();
        }

        #endregion
    }
}
