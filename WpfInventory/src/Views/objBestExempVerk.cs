/*
 * Row model for the sold-copies detail grid: each setter stores the value and raises a change
 * notification named after its property, so toggling Bezahlt or BezahltDatum in the dialog
 * refreshes the bound cells at once. The caller fills rows from an Exemplar. When the payment date
 * is missing or falls in 1900, it sets BezahltDatum to null and Bezahlt to false.
 */
using InterfacesService;
using System;
using WpfInventory.Common.Infrastructure;
using Entities;
using System.Windows.Controls;
using System.Windows;
using EFEntities;
using Business;
using WpfInventory.Views;
using EFDBConnection;

namespace WpfInventory.Views
{
    public class objBestExempVerk : ObservableObject
    {
        public override void AnmeldenAnCommands()
        {

        }
        public objBestExempVerk() { }
        private string _IdExemplar;
        private bool _Bezahlt;
        /// <summary>
        /// Price is kept as a string, copied from the copy's AktuellerPreis.
        /// </summary>
        private string _Preis;
        private string _Titel;
        private DateTime? _Verkaufsdatum;
        /// <summary>
        /// Null means no payment date; the detail dialog keeps it in step with Bezahlt.
        /// </summary>
        private DateTime? _BezahltDatum;
        public string IdExemplar
        {
            get { return _IdExemplar; }
            set
            {
                _IdExemplar = value;
                RaisePropertyChanged("IdExemplar");
            }
        }
        public bool Bezahlt
        {
            get { return _Bezahlt; }
            set
            {
                _Bezahlt = value;
                RaisePropertyChanged("Bezahlt");
            }
        }
        public string Preis
        {
            get { return _Preis; }
            set
            {
                _Preis = value;
                RaisePropertyChanged("Preis");
            }
        }
        public string Titel
        {
            get { return _Titel; }
            set
            {
                _Titel = value;
                RaisePropertyChanged("Titel");
            }
        }
        public DateTime? Verkaufsdatum
        {
            get { return _Verkaufsdatum; }
            set
            {
                _Verkaufsdatum = value;
                RaisePropertyChanged("Verkaufsdatum");
            }
        }
        public DateTime? BezahltDatum
        {
            get { return _BezahltDatum; }
            set
            {
                _BezahltDatum = value;
                RaisePropertyChanged("BezahltDatum");
            }
        }
    }
}
