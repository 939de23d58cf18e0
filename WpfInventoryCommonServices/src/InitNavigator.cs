/*
 * Supplies navigator start-up data by passing requests to the IDataService held in _ds.
 */
using InterfacesService;
using Entities;
using InventoryBibliothek;
using System.Collections.Generic;
using System;

namespace WpfInventory.Common.Services
{
    public class InitNavigator : IInitNavigator
    {
        /// <summary>
        /// _ds is public and settable, so the service that GetLernmittel calls can be replaced
        /// after construction.
        /// </summary>
        public IDataService _ds { get; set; }

        public InitNavigator(IDataService ds)
        {
            _ds = ds;
        }

        public List<Lernmittel> GetLernmittel()
        {
            return _ds.GetInitBestandLernmittel();
        }

        public List<MetaKlasse> GetStructure(Schule aktuelleSchule, Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            return null;
        }
    }
}
