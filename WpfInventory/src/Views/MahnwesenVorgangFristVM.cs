/*
 * Holds the date chosen in the deadline-extension dialog; MahnwesenVM reads aktuellesDatum after
 * the dialog returns true.
 */
using System;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    public class MahnwesenVorgangFristVM : ObservableObject
    {
        public MahnwesenVorgangFristVM()
        {
            // Proposes now plus 14 days, time of day included.
            aktuellesDatum = DateTime.Now.AddDays(14);
        }

        #region  initialization

        public override void AnmeldenAnCommands()
        {
        }

        #endregion

        #region gets/sets
        private DateTime _datum;

        public DateTime aktuellesDatum
        {
            get => _datum;
            set
            {
                _datum = value;
                RaisePropertyChanged("aktuellesDatum");
            }
        }
        #endregion


    }
}
