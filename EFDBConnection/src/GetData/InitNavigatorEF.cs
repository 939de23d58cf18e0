/*
 * Supplies the navigator with its data: a cached, sorted list of teaching materials read from the
 * inventory database, and the class structure for a school and school year. The class structure
 * comes entirely from the injected person service.
 */
using EFEntities;
using Entities;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Linq;

namespace EFDBConnection.GetData
{
    public class InitNavigatorEF : IInitNavigator
    {
        private readonly IPersonenService _servicePersonen;

        //Lernmittel
        List<Lernmittel> _ListLernmittel = null;

        // Timer
        DateTime _listLernmittelTimer = DateTime.Now;

        public InitNavigatorEF(IPersonenService ips)
        {
            _servicePersonen = ips;
        }

        public List<Lernmittel> GetLernmittel()
        {
            // The cache is rebuilt when it is empty or older than 50,000,000 ticks, which is 5
            // seconds at 100 ns per tick. Within that window every caller gets the same list
            // instance.
            if (_ListLernmittel == null || (_listLernmittelTimer.Ticks + 50000000) < DateTime.Now.Ticks)
            {
                List<Lernmittel> ListLernmittel = new List<Lernmittel>();

                using (var dbEntity = new ModelDBInventory())
                {
                    // Sorting by both title parts and then by book id gives a stable, repeatable
                    // order.
                    var Lernmittelliste = dbEntity.BU_Besta.OrderBy(b => b.buchtitel1)
                                                        .ThenBy(b => b.buchtitel2)
                                                        .ThenBy(b => b.buchid).ToList();


                    foreach (est_lernmittel fach in Lernmittelliste)
                    {
                        ListLernmittel.Add(Mapping.MapLernmittel(fach));
                    }
                }
                // The list and its timestamp are replaced only after every record has been mapped,
                // so a failing query leaves the previous list in place.
                _ListLernmittel = ListLernmittel;
                _listLernmittelTimer = DateTime.Now;
            }
            return _ListLernmittel;
        }

        public List<MetaKlasse> GetStructure(InventoryBibliothek.Schule aktuelleSchule, InventoryBibliothek.Schuljahr aktuellesSchuljahr,
                                             bool lizenzValide, Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            return _servicePersonen.GetNavigatorSchuljahrLazyLoad(aktuelleSchule, aktuellesSchuljahr, lizenzValide, progressBarAction, setProgressBarMaxValue);
        }
    }
}
