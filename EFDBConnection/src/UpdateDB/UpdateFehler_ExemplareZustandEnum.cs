/*
 * One-off data update that reassigns the condition of inventory copies bought within a time
 * window. It loads the matching copies, rewrites each condition through a fixed mapping and saves
 * once. The bool result and _beschreibung report the outcome: a change count on success, or the
 * exception message on failure.
 */
using EFEntities;
using log4net;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace EFDBConnection.UpdateDB
{
    class UpdateFehler_ExemplareZustandEnum
    {
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType);
        public string _beschreibung;
        public bool _220319UpdateFehler_ExemplareZustandEnum()
        {
            // The start day is parsed with German culture, so the string is read as day.month.year
            // whatever the machine culture is; the window ends now, and the query below excludes
            // both bounds.
            var dtStart = DateTime.Parse("31.12.2021", CultureInfo.GetCultureInfo("de-DE"));
            var dtEnde = DateTime.Now;
            try
            {
                using (var dbInv = new ModelDBInventory())
                {
                    var dbINV = new est_Update();
                    List<est_exemplar> exemplarliste = dbInv.BU_Indi.Where(s => s.beschdat > dtStart && s.beschdat < dtEnde).ToList();
                    // SaveChanges runs only when copies were found; with none, the method still
                    // returns true and reports 0 Datensätze geändert.
                    if (exemplarliste.Count > 0)
                    {
                        foreach (est_exemplar exe in exemplarliste)
                        {
                            exe.zustand = _220319UpdateFehler_ExemplareZustandEnumMapper(exe.zustand); 
                        }
                        dbInv.SaveChanges();
                    }
                    _beschreibung = exemplarliste.Count.ToString() + " Datensätze geändert";
                    return true;
                }
                
            }
            catch (Exception ex)
            {
                // Any failure while loading or saving ends here without a rethrow: the message is
                // kept for the caller, the exception is logged and false is returned.
                _beschreibung = ex.Message;
                log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Swaps reserviert and ausgeliehen and moves the other six listed states one step around a
        /// cycle; for example, vormerken becomes verkauft_an_schüler and verkauft_an_schüler
        /// becomes vorgemerkt. The mapping is not its own inverse, so a second run over the same
        /// rows shifts them again. Any state not listed becomes verkauft_an_schüler.
        /// </summary>
        private InventoryBibliothek.enumLernmittelZustand _220319UpdateFehler_ExemplareZustandEnumMapper (InventoryBibliothek.enumLernmittelZustand elz)
        {
            switch (elz)
            {
                case InventoryBibliothek.enumLernmittelZustand.reserviert:
                    return InventoryBibliothek.enumLernmittelZustand.ausgeliehen;
                case InventoryBibliothek.enumLernmittelZustand.ausgeliehen:
                    return InventoryBibliothek.enumLernmittelZustand.reserviert;
                case InventoryBibliothek.enumLernmittelZustand.ersatz_vorhanden:
                    return InventoryBibliothek.enumLernmittelZustand.gesperrt_beschaedigt_entsorgen;
                case InventoryBibliothek.enumLernmittelZustand.gesperrt_beschaedigt_entsorgen:
                    return InventoryBibliothek.enumLernmittelZustand.gesperrt_verwaltungsbeschluss;
                case InventoryBibliothek.enumLernmittelZustand.verkauft_an_schüler:
                    return InventoryBibliothek.enumLernmittelZustand.vorgemerkt;
                case InventoryBibliothek.enumLernmittelZustand.vormerken:
                    return InventoryBibliothek.enumLernmittelZustand.verkauft_an_schüler;
                case InventoryBibliothek.enumLernmittelZustand.gesperrt_verwaltungsbeschluss:
                    return InventoryBibliothek.enumLernmittelZustand.vormerken;
                case InventoryBibliothek.enumLernmittelZustand.vorgemerkt:
                    return InventoryBibliothek.enumLernmittelZustand.ersatz_vorhanden;
                default:
                    return InventoryBibliothek.enumLernmittelZustand.verkauft_an_schüler;
            }
        }
    }
}
