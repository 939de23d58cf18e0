/*
 * Holds the sold exemplars of one LernmittelKlaSch entry for a detail view and toggles their paid
 * state when the selection changes. The constructor stores the services and starts with an empty
 * ListExemplare. MasterData, AnzExemplare and ListExemplare are set through their public setters.
 * Setting AktuelleAuswahl flips Bezahlt and stamps or clears BezahltDatum on the chosen row, but
 * only after the first assignment, which merkerAktuelleAuswahl lets through unchanged.
 */
using Entities;
using InterfacesService;
using System;
using System.Windows;
using System.Collections.ObjectModel;
using InventoryBibliothek;
using Microsoft.Win32;
using System.Xml.Serialization;
using WpfInventory.Common.Infrastructure;
using Business;
using System.Collections.Concurrent;
using System.Linq.Expressions;
using InventoryDBLib;
using System.Windows.Controls;


namespace WpfInventory.Views
{
    public class BestandExempVerkDetVM : ObservableObject
    {
        internal ILernmittelService _lernmittelService { get; set; }

        public readonly ILogbuchService _logbuchService;
        public readonly IMahnService _mahnService;



        private LernmittelKlaSch masterData;

        private string _anzExemplare;
        private ObservableCollection<objBestExempVerk> listExemplare;
        private objBestExempVerk aktuelleAuswahl;

        /// <summary>
        /// Starts false so the first AktuelleAuswahl assignment only selects. From then on it stays
        /// true, and every non-null assignment toggles the row.
        /// </summary>
        private bool merkerAktuelleAuswahl = false;

        public BestandExempVerkDetVM(ILernmittelService ls, ILogbuchService logbuchService, IMahnService mahnService)
        {
            _mahnService = mahnService;
            _lernmittelService = ls;
            ListExemplare = new ObservableCollection<objBestExempVerk>();
            _logbuchService = logbuchService;
        }




        /// <summary>
        /// Plain get/set without RaisePropertyChanged, so bindings to MasterData do not refresh
        /// when it is replaced.
        /// </summary>
        public LernmittelKlaSch MasterData
        {
            get
            {
                return masterData;
            }
            set
            {
                masterData = value;
            }
        }
        public string AnzExemplare
        {
            get
            {
                return _anzExemplare;
            }
            set
            {
                _anzExemplare = value;
                RaisePropertyChanged("AnzExemplare");
            }
        }

        public ObservableCollection<objBestExempVerk> ListExemplare
        {
            get
            {
                return listExemplare;
            }
            set
            {
                listExemplare = value;
                RaisePropertyChanged("ListExemplare");
            }
        }

        public objBestExempVerk AktuelleAuswahl
        {
            get
            {
                return aktuelleAuswahl;
            }
            set
            {
                aktuelleAuswahl = value;
                // Example: after the first selection, choosing a row with Bezahlt false sets it
                // true with BezahltDatum now, and choosing that row again sets it false with
                // BezahltDatum null. A null value only clears the selection.
                if (merkerAktuelleAuswahl && aktuelleAuswahl != null)
                {
                    aktuelleAuswahl.Bezahlt = !aktuelleAuswahl.Bezahlt;
                    if (aktuelleAuswahl.Bezahlt)
                    {
                        aktuelleAuswahl.BezahltDatum = DateTime.Now;
                    }
                    else
                    {
                        aktuelleAuswahl.BezahltDatum = null;
                    }
                }

                merkerAktuelleAuswahl = true;
                RaisePropertyChanged("AktuelleAuswahl");
            }
        }

        public override void AnmeldenAnCommands()
        {
          
        }
    }
}
