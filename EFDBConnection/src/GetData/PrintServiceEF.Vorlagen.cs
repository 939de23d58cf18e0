/*
 * Reads and maintains print template records in BU_Druckliste, and builds the UEAP table of a
 * print DataSet one row at a time. Rows with beschreibung "ListnLabel" are the templates. "DLT"
 * rows are what the thumbnail methods return. For each filename, one version is meant to carry
 * aktiv = true; GetDLVersionenAll fills in missing flags and SetDrucklistenToAktivDeaktiv switches
 * the active version. The row builders take a state struct by ref, so the counter and DataSet
 * carry over between calls, and each adds its row price to the shared addierterPreis.
 */
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using System.Reflection;
using System.Windows;
using EFEntities;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {
        #region private Variables
        #endregion

        #region DropDownVorlagen
        /// <summary>
        /// Before listing, gives each unflagged row an aktiv flag. The check looks only for
        /// unflagged ListnLabel rows, but once one exists the loop visits every BU_Druckliste row
        /// whatever its beschreibung. Exceptions are swallowed and null is returned, so callers
        /// must handle null.
        /// </summary>
        public List<est_Druckliste> GetDLVersionenAll()
        {
            try
            {
                using (var context = new ModelDBInventory())
                {
                    //setzen der Aktiven Vorlage
                    if (context.BU_Druckliste.Where(s => s.aktiv == null && s.beschreibung == "ListnLabel").Any())
                    {
                        var Vorlagen = context.BU_Druckliste.GroupBy(d => d.filename).ToList();
                        foreach (var dv in Vorlagen)
                        {
                            foreach (var item in dv)
                            {
                                if (item.aktiv == null)
                                {
                                    int hightestVersion = 0;
                                    // Example: a filename has unflagged versions 1, 2 and 3, and
                                    // GetDrucklistenHighestVersion returns 3. Version 3 becomes
                                    // active and versions 1 and 2 become inactive. Rows that
                                    // already carry a flag are left alone.
                                    hightestVersion = GetDrucklistenHighestVersion(item.filename, false, context);
                                    if (item.version == hightestVersion) { item.aktiv = true; } else { item.aktiv = false; }
                                    // Saves after each changed row, so flags set before a failure
                                    // stay stored even though the method then returns null.
                                    context.SaveChanges();
                                }
                            }
                        }
                    }
                    // The database sort by version survives inside each filename because the
                    // in-memory OrderBy that follows is stable. The result is ordered by filename,
                    // then version.
                    return context.BU_Druckliste.Where(s => s.beschreibung == "ListnLabel").OrderBy(s => s.version).ToList().OrderBy(s => s.filename).ToList();
                }
            }
            catch (Exception ex)
            {

            }
            return null;
        }

        public List<est_Druckliste> GetDLVersionenAll(string dlBezeichner)
        {
            try
            {
                using (var context = new ModelDBInventory())
                {
                    return context.BU_Druckliste.Where(s => s.beschreibung == "ListnLabel" && s.filename == dlBezeichner).OrderBy(s => s.version).ToList().OrderBy(s => s.filename).ToList();
                }
            }
            catch (Exception ex)
            {

            }
            return null;
        }

        /// <summary>
        /// There is no try block here, so database errors reach the caller.
        /// </summary>
        public List<est_Druckliste> GetDLVersionenThumbnailsAll()
        {
            using (var context = new ModelDBInventory())
            {
                return context.BU_Druckliste.Where(s => s.beschreibung == "DLT").OrderBy(s => s.version).ToList().OrderBy(s => s.filename).ToList();
            }
        }

        public est_Druckliste GetDLVersionenThumbnailsSingle(string identHash)
        {
            using (var context = new ModelDBInventory())
            {
                // If several rows match the hash, the first one by filename and then lowest
                // version is returned. Returns null if nothing matches.
                return context.BU_Druckliste.Where(s => s.beschreibung == "DLT" && s.hashFile == identHash).OrderBy(s => s.version).ToList().OrderBy(s => s.filename).FirstOrDefault();
            }
        }

        public List<Entities.DrucklistenVorschau> GetDrucklistenIconsDB()
        {
            // Only the first list from the picture provider is used and returned. A failure in
            // this call is outside the try block and propagates.
            var Icns = _servicePictureProvider.GetDrucklistenIcons();
            try
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (var icon in Icns[0])
                    {
                        var Thumb = GetDrucklisteFromDBThumb(icon.FileName);
                        if (Thumb != null)
                        {
                            icon.Picture = helpers.ConvertByteArrayToBitmapImage(Thumb);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Errors are only logged. Icons processed before the failure keep their database
                // picture, and the list is still returned.
                log.Error(e);
            }
            return Icns[0];
        }

        /// <summary>
        /// Makes dl the only active version of its filename. Every row with that filename, whatever
        /// its beschreibung, is set inactive except the one whose id matches dl.id.
        /// </summary>
        public bool SetDrucklistenToAktivDeaktiv(est_Druckliste dl)
        {
            try
            {
                using (var context = new ModelDBInventory())
                {
                    foreach (var druckvorlage in context.BU_Druckliste.Where(s => s.filename == dl.filename))
                    {
                        if (druckvorlage.id == dl.id) { druckvorlage.aktiv = true; } else { druckvorlage.aktiv = false; }
                    }

                    // A single SaveChanges stores all flags together. On failure, the error is
                    // logged and false is returned.
                    context.SaveChanges();
                }
            }
            catch (Exception e)
            {
                log.Error(e);
                return false;
            }
            return true;
        }
        #endregion

        #region Listen

        #region Klassensatzliste zuordnending
        //Verblwerte für die Drucklisten zurodnen

        #region private Classes

        internal class ZustVerblMatcher
        {
            public EFEntities.Verbleib verbleib { get; set; }
            public InventoryBibliothek.enumLernmittelZustand zustand { get; set; }
        }

        /// <summary>
        /// Passed by ref, so the incremented counter persists into the caller's next call.
        /// </summary>
        private struct PersonPrintState
        {
            public DataSet ds;
            public int counter;
            public int counterSubjD;
            public string RNGNummer;
        }

        private struct KlassePrintState
        {
            public DataSet ds;
            public string RNGNummer;
            public int counter;
        }

        private struct KlassensatzPrintState
        {
            public DataSet ds;
            public int counter;
            public int counterSubjD;
            public string RNGNummer;
        }

        #endregion

        /// <summary>
        /// Appends one UEAP row for a booking and adds its current price to addierterPreis. A
        /// passed copy with an id is used as it is. If no copy is passed, it is loaded by
        /// itemVorgang.IdExemplar whenever that is not null. If a passed copy has an empty id, it
        /// is replaced by a loaded one when itemVorgang has an id.
        /// </summary>
        private int KlassensatzlisteDrucken(VorgangBuchenObj itemVorgang, ref PersonPrintState b, Exemplar exmpl = null)
        {
            var lm = _serviceLernmittel.GetLernmittelById(itemVorgang.IdLernmittel);
            if (exmpl == null && itemVorgang.IdExemplar != null)
            {
                exmpl = _serviceLernmittel.GetExemplarById(itemVorgang.IdExemplar);
                lm.Exemplare.Add(exmpl);
            }
            else if (!string.IsNullOrEmpty(exmpl?.IdExemplar))
            {
                lm.Exemplare.Add(exmpl);
            }
            else if (!string.IsNullOrEmpty(itemVorgang.IdExemplar))
            {
                exmpl = _serviceLernmittel.GetExemplarById(itemVorgang.IdExemplar);
                lm.Exemplare.Add(exmpl);
            }

            var dr = b.ds.Tables["UEAP"].NewRow();
            MapPrintDataSchuelerUEAP(ref dr, b.counter, b.counterSubjD.ToString());
            MapPrintDataLM(ref dr, lm);
            if (!string.IsNullOrEmpty(exmpl?.IdExemplar))
            {
                // A copy with an id is priced from its own price and purchase date. Otherwise the
                // material's pupil price and receipt date are used.
                BerechneaktuellenPreis(exmpl.AktuellerPreis, exmpl?.BeschaffungsDatum, dr);
            }
            else
            {
                BerechneaktuellenPreis(lm.PreisSchueler, lm.DatumEingang, dr);
            }
            // Reads Preis_Aktuell back from the row and adds it to the class-wide total, which
            // accumulates across calls.
            addierterPreis += GetPreisFromString(dr["Preis_Aktuell"].ToString());

            // The column is checked first, so DataSets without it still work.
            if (dr.Table.Columns.Contains("Rechnungsnummer"))
            {
                dr["Rechnungsnummer"] = b.RNGNummer;
            }

            b.ds.Tables["UEAP"].Rows.Add(dr);

            // Pre-increment: with counter 5, the row was mapped with 5, b.counter becomes 6, and 6
            // is returned.
            return ++b.counter;
        }

        /// <summary>
        /// Class variant that maps no pupil columns. A passed copy is used only for its id and is
        /// reloaded from the service. Without one, itemVorgang.IdExemplar is tried.
        /// </summary>
        private int KlasseDrucken(VorgangBuchenObj itemVorgang, ref KlassePrintState b, Exemplar exmpl = null)
        {
            var lm = _serviceLernmittel.GetLernmittelById(itemVorgang.IdLernmittel);
            Exemplar exempl = null;
            if (!string.IsNullOrEmpty(exmpl?.IdExemplar))
            {
                exempl = _serviceLernmittel.GetExemplarById(exmpl.IdExemplar);
                lm.Exemplare.Add(exempl);
            }
            else if (!string.IsNullOrEmpty(itemVorgang.IdExemplar))
            {
                exempl = _serviceLernmittel.GetExemplarById(itemVorgang.IdExemplar);
                lm.Exemplare.Add(exempl);
            }

            var dr = b.ds.Tables["UEAP"].NewRow();
            MapPrintDataLM(ref dr, lm);
            if (!string.IsNullOrEmpty(exempl?.IdExemplar))
            {
                BerechneaktuellenPreis(exempl.AktuellerPreis, exempl?.BeschaffungsDatum, dr);
            }
            else
            {
                BerechneaktuellenPreis(lm.PreisSchueler, lm.DatumEingang, dr);
            }

            addierterPreis += GetPreisFromString(dr["Preis_Aktuell"].ToString());

            if (dr.Table.Columns.Contains("Rechnungsnummer"))
            {
                dr["Rechnungsnummer"] = b.RNGNummer;
            }

            b.ds.Tables["UEAP"].Rows.Add(dr);

            return ++b.counter;
        }
        /// <summary>
        /// Overload selected by the state type. Unlike the pupil overload, when no copy is passed
        /// it always looks up itemVorgang.IdExemplar, even when that is null, and attaches the
        /// result.
        /// </summary>
        private int KlassensatzlisteDrucken(VorgangBuchenObj itemVorgang, ref KlassensatzPrintState b, Exemplar exmpl = null)
        {
            var lm = _serviceLernmittel.GetLernmittelById(itemVorgang.IdLernmittel);
            if (exmpl == null)
            {
                exmpl = _serviceLernmittel.GetExemplarById(itemVorgang.IdExemplar);
                lm.Exemplare.Add(exmpl);
            }
            else if (!string.IsNullOrEmpty(exmpl?.IdExemplar))
            {
                lm.Exemplare.Add(exmpl);
            }
            else if (!string.IsNullOrEmpty(itemVorgang.IdExemplar))
            {
                exmpl = _serviceLernmittel.GetExemplarById(itemVorgang.IdExemplar);
                lm.Exemplare.Add(exmpl);
            }

            var dr = b.ds.Tables["UEAP"].NewRow();
            MapPrintDataSchuelerUEAP(ref dr, b.counter, b.counterSubjD.ToString());
            MapPrintDataLM(ref dr, lm);
            if (!string.IsNullOrEmpty(exmpl?.IdExemplar))
            {
                BerechneaktuellenPreis(exmpl.AktuellerPreis, exmpl?.BeschaffungsDatum, dr);
            }
            else
            {
                BerechneaktuellenPreis(lm.PreisSchueler, lm.DatumEingang, dr);
            }
            addierterPreis += GetPreisFromString(dr["Preis_Aktuell"].ToString());

            if (dr.Table.Columns.Contains("Rechnungsnummer"))
            {
                dr["Rechnungsnummer"] = b.RNGNummer;
            }

            b.ds.Tables["UEAP"].Rows.Add(dr);

            return ++b.counter;
        }
        #endregion
        

        #endregion
    }
}
