/*
 * Deletes and saves intern records through an Entity Framework context. Each call opens its own
 * ModelDBInventory and disposes it when done. Saving looks the row up by Id: it copies the fields
 * onto a matching row or maps and adds a new one, then commits with a single SaveChanges.
 */
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Linq;
using EFEntities;
using Entities;
using System.Data.Entity;

namespace EFDBConnection.GetData
{
    public class PraktikantenServiceEF : IPraktikantenService
    {
        /// <summary>
        /// Floor for stored dates: any earlier date, such as default(DateTime) in year 1, is stored
        /// as 1900-01-01.
        /// </summary>
        private static DateTime localDBMinVal = new DateTime(1900, 1, 1);
        public PraktikantenServiceEF() { }

        public bool DeletePraktikant(Entities.Praktikant schueler)
        {
            using (ModelDBInventory dBModel = new ModelDBInventory())
            {
                // A missing Id leaves nothing to remove, so SaveChanges is skipped.
                var s = dBModel.BU_Praktikant.FirstOrDefault(p => p.id == schueler.Id);
                if (s != null)
                {
                    dBModel.BU_Praktikant.Remove(s);
                    dBModel.SaveChanges();
                }
            }
            // Returns true whether or not a row was found.
            return true;
        }

        public string SaveUpdatePraktikant(Entities.Praktikant s)
        {
            string id = "";
            using (ModelDBInventory dBModel = new ModelDBInventory())
            {
                // The row is tracked by the context, so the assignments below are written by the
                // SaveChanges at the end.
                est_praktikant cs = dBModel.BU_Praktikant.FirstOrDefault(p => p.id == s.Id);
                if (cs != null)
                {
                    cs.name = s.Name;
                    cs.vorname = s.Vorname;
                    cs.hausnummer = s.HausNr;
                    cs.strasse = s.Strasse;
                    cs.telefon = s.Telefon;
                    cs.ort = s.Ort;
                    cs.plz = s.PLZ;
                    cs.email = s.eMail;
                    // A null KonfessKnz stores null rather than throwing.
                    cs.konfession = s.KonfessKnz?.Id;
                    cs.geschlecht = Mapping.MapGeschlecht(s.Geschlecht);
                    cs.sprache1 = s.Sprache1;
                    cs.sprache2 = s.Sprache2;
                    cs.sprache3 = s.Sprache3;
                    cs.religion1 = s.ReliHJ1;
                    cs.religion2 = s.ReliHJ2;
                    cs.id = s.Id;
                    // Compares ticks, so 1899-12-31 becomes 1900-01-01 while 1900-01-01 itself is
                    // kept.
                    if (s.GebDat.Ticks < localDBMinVal.Ticks)
                    {
                        cs.geburtstag = localDBMinVal;
                    }
                    else
                    {
                        cs.geburtstag = s.GebDat;
                    }
                    if (s.Datum_Anlage.Ticks < localDBMinVal.Ticks)
                    {
                        cs.anlagedatum = localDBMinVal;
                    }
                    else
                    {
                        cs.anlagedatum = s.Datum_Anlage;
                    }

                    id = s.Id;
                }
                else
                {
                    est_praktikant neueSchueler = Mapping.MapPerson(s);
                    neueSchueler.konfession = s.KonfessKnz?.Id;
                    dBModel.BU_Praktikant.Add(neueSchueler);
                    // The id is read before SaveChanges, so it is the value MapPerson set, not one
                    // assigned on insert.
                    id = neueSchueler.id;
                }
                dBModel.SaveChanges();
            }
            return id;
        }
    }
}
