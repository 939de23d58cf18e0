/*
 * Reads and writes locations (Ort) and their kinds (Ort_Art) through a ModelDBInventory context,
 * and looks up a student's company through a separate ModelDBASV context. Each public method opens
 * its own short-lived context, converts between database rows and InventoryBibliothek objects with
 * Mapping, and disposes the context before returning, so no entity stays tracked between calls.
 * Kinds are matched to rows by their Bezeichnung text, not by id. Only DeleteOrt catches errors,
 * reporting a DbUpdateException through the injected info message repository; the other methods
 * let exceptions reach the caller.
 */
using Business;
using Entities;
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections.Generic;
using System.Data.Entity.Infrastructure;
using System.Linq;

namespace EFDBConnection.GetData
{
    public class OrteServiceEF : IOrteService
    {
        private readonly ConfigurationDatabase _configurationDatabase;

        private readonly IInfoMsgRepository _imr;

        public OrteServiceEF(IInfoMsgRepository imr, ConfigurationDatabase cd)
        {
            _configurationDatabase = cd;
            _imr = imr;
        }

        public bool DeleteOrt(Ort aktuellerOrt)
        {
            var id = 0;
            // A non-numeric Id leaves id at 0, so the lookup below then searches for id 0.
            int.TryParse(aktuellerOrt.Id, out id);

            try
            {
                using (var context = new ModelDBInventory())
                {
                    var tmp = context.BU_Ort.Where(o => o.id == id).FirstOrDefault();

                    context.BU_Ort.Remove(tmp);
                    context.SaveChanges(); // <--delete in DB!
                }
            }
            catch (DbUpdateException ex)
            {
                // The exception message is used as the format string, so the fixed text appears
                // only where that message contains {0}.
                _imr.SetInfoMessage(new InfoMsg(string.Format(ex.Message, "Fehler bei Orte update"), DateTime.Now, enumErrorIcons.Error));

                // false tells the caller the row was not deleted; exception types other than
                // DbUpdateException are not caught here and propagate.
                return false;
            }

            return true;
        }

        public List<Ort> GetOrte()
        {
            var ortList = new List<Ort>();

            using (var context = new ModelDBInventory())
            {
                // ToList loads all rows first, so the mapping runs on objects in memory rather
                // than inside the query.
                foreach (var ort in context.BU_Ort.ToList())
                {
                    ortList.Add(Mapping.MapOrt(ort));
                }
            }

            return ortList;
        }

        public Ort GetOrteById(double OrtId)
        {
            return null;
        }

        public List<Ort_Art> GetOrte_Art()
        {
            var ortList = new List<Ort_Art>();

            using (var context = new ModelDBInventory())
            {
                foreach (var ortArt in context.BU_Orte_Art.ToList())
                {
                    ortList.Add(Mapping.MapOrtArt(ortArt));
                }
            }

            return ortList;
        }

        public void SaveNewOrt(Ort neuerOrt)
        {
            using (var context = new ModelDBInventory())
            {
                // Without a LagerArt no row is added, so the SaveChanges below has nothing to
                // insert.
                if (neuerOrt.LagerArt != null)
                {
                    // The kind is found by its Bezeichnung text; with no match null is passed to
                    // the mapping, with several matches the first one is used.
                    var tmpORTArt = context.BU_Orte_Art.Where(a => a.bezeichnung == neuerOrt.LagerArt.Bezeichnung).FirstOrDefault();
                    context.BU_Ort.Add(Mapping.MapOrt(neuerOrt, null, tmpORTArt));
                }

                context.SaveChanges(); // <--insert new in DB!
            }
        }

        public bool SaveNewOrt_Art(Ort_Art oa)
        {
            return false;
        }

        public bool UpdateOrt(Ort mdifiedOrt)
        {
            var id = 0;
            int.TryParse(mdifiedOrt.Id, out id);

            using (var context = new ModelDBInventory())
            {
                var estOrt = context.BU_Ort.Where(o => o.id == id).FirstOrDefault();
                
                est_Orte_Art estOrtArt = null;
                // Without a LagerArt, estOrtArt stays null and is handed to the mapping as null.
                if (mdifiedOrt.LagerArt != null)
                {
                    estOrtArt = context.BU_Orte_Art.Where(a => a.bezeichnung == mdifiedOrt.LagerArt.Bezeichnung).FirstOrDefault();
                }

                // The return value is ignored; only changes made to the tracked estOrt are written
                // by SaveChanges.
                Mapping.MapOrt(mdifiedOrt, estOrt, estOrtArt);

                context.SaveChanges(); // <--insert new in DB!
            }

            // Returns true whenever no exception escapes; no path here returns false.
            return true;
        }

        public Betrieb GetBetriebBySchuelerId(string SchuelerId)
        {
            using (var context = new ModelDBASV())
            {
                // All school-year links of the student, for any year.
                var schuelerschuelIDs = context.Dbschueler_schuljahr.Where(s => s.schueler_stamm_id == SchuelerId).ToList();

                if (schuelerschuelIDs.Any())
                {
                    var ID = string.Empty;

                    foreach (var item in schuelerschuelIDs)
                    {
                        // First pass prefers the link for the current school year; the break stops
                        // after that one link even when it leads to no company.
                        if (item.schuljahr_id == ConfigurationDatabase.aktuellesSchuljahr.Id)
                        {
                            ID = item.id;

                            var analyse = GetBetrieb(context, ID);
                            if (analyse != null) return analyse;
                            break;
                        }
                    }

                    // Second pass falls back to every link in stored order and returns the first
                    // that leads to a company. Example: link A (earlier year, has a company) and
                    // link B (current year, no ausbildung): the first pass tries B, gets null and
                    // breaks; the second pass tries A and returns its company.
                    foreach (var item in schuelerschuelIDs)
                    {
                        ID = item.id;

                        var analyse = GetBetrieb(context, ID);
                        if (analyse != null) return analyse;
                    }
                }
            }

            // Reached when the student has no links or no link leads to a company with an address.
            return null;
        }

        /// <summary>
        /// Follows ausbildung, then betrieb_beruf_person, then betrieb, then anschrift, taking the
        /// first match at each step. Returns null when any of these links is missing.
        /// </summary>
        private Betrieb GetBetrieb(ModelDBASV context, string schuelerschuljID)
        {
            var austmp = context.Dbausbildung.Where(s => s.schueler_schuljahr_id == schuelerschuljID).FirstOrDefault();
            if (austmp != null)
            {
                var BBPtmp = context.DbBetrieb_beruf_person.Where(s => s.id == austmp.betrieb_beruf_person_id).FirstOrDefault();
                if (BBPtmp != null)
                {
                    var betriebTMP = context.DbBetrieb.Where(s => s.id == BBPtmp.betrieb_id).FirstOrDefault();
                    if (betriebTMP == null) return null;
                    var anschriftTMP = context.DbAnschrift.Where(s => s.id == betriebTMP.anschrift_id).FirstOrDefault();
                    if (anschriftTMP == null) return null;

                    // Only name1 of the company and the street, number, postcode and town of its
                    // address are copied into the result.
                    var rueckgabe = new Betrieb
                    {
                        Bezeichnung = betriebTMP.name1,
                        Ort = anschriftTMP.ortsbezeichnung,
                        HausNr = anschriftTMP.nummer,
                        Strasse = anschriftTMP.strasse,
                        PLZ = anschriftTMP.postleitzahl
                    };

                    return rueckgabe;
                }
            }

            return null;
        }
    }
}
