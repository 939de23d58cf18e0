/*
 * Reads and writes packages and their learning-material links in the database, converting between
 * the EF rows (est_ types) and the Entities types through Mapping. Each public method opens its
 * own ModelDBInventory context, finds rows by id with Where/FirstOrDefault, changes the tracked
 * objects and calls SaveChanges before the context is disposed, so calls share no state. Saving a
 * package resolves its subject by name through MapFachDB, either reusing an existing subject row
 * or creating a new one. The order of materials inside a package is stored separately in
 * BU_Paket_Lernmittel_sort by SortOrderLernmittel.
 */
using EFEntities;
using Entities;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;

namespace EFDBConnection.GetData
{
    public class PaketeServiceEF : IPaketeService
    {
        public PaketeServiceEF()
        {
            
        }

        public Boolean addLMToPaket(string LMid, string paketId, int sort) // Hinzufügen eines Lernmittels zu einem Paket
        {
            using (var context = new ModelDBInventory())
            {
                var paket = context.BU_Paket.Where(p => p.id == paketId).FirstOrDefault(); // Paket aus DB holen

                var newLernmittel = context.BU_Besta.Where(p => p.buchid == LMid).FirstOrDefault(); // Lernmittel aus DB holen

                // The material is linked by adding it to the package's lernmittel navigation
                // collection, and the link is persisted by the SaveChanges call that follows.
                paket.lernmittel.Add(newLernmittel); // Lernmittel in Paket hinzufügen
                context.SaveChanges(); // Änderungen in DB speichern
            }
            
            return true;
        }

        public List<Entities.Paket> GetPaketeAlle()
        {
            List<Entities.Paket> liste = new List<Entities.Paket>();
            using (ModelDBInventory context = new ModelDBInventory())
            {
                
                // Packages are ordered by their sort column before mapping, so the returned list
                // keeps that order.
                var aufgabenliste = context.BU_Paket.OrderBy(s => s.sort).ToList();

                foreach (var item in aufgabenliste)
                {
                    liste.Add(Mapping.MapPaket(item));

                }
                
            }
            return liste;
        }


        /// <summary>
        /// Returns the subject row whose bezeichnung equals nameFach, or else a new est_Fach
        /// carrying only that name. The new subject is stored together with the package that
        /// references it. For example, an existing "Mathe" row is reused, while an unknown name
        /// produces one new subject row on the next SaveChanges.
        /// </summary>
        private est_Fach MapFachDB(ModelDBInventory context, String nameFach) 
        {
            var itemFach = context.BU_Fach.Where(s => s.bezeichnung == nameFach).FirstOrDefault();
            if (itemFach != null)
            {
                return itemFach;
            }
            else
            {
                return new est_Fach() { bezeichnung = nameFach };
            }
        }
        /// <summary>
        /// Inserts a new package when no row has objPaket.Id and otherwise maps the values onto the
        /// tracked row. In both branches the subject is resolved by name before the single
        /// SaveChanges.
        /// </summary>
        public bool SaveUpdatePaket(Entities.Paket objPaket)
        {
            using (var context = new ModelDBInventory())
            {
                var item = context.BU_Paket.Where(p => p.id == objPaket.Id).FirstOrDefault();


                if (item == null)
                {
                    est_Paket paket = Mapping.MapPaket(objPaket, null);
                    paket.fach = MapFachDB(context, objPaket.Fach);
                    context.BU_Paket.Add(paket);

                    
                }
                else
                {
                    est_Paket eF_paket = Mapping.MapPaket(objPaket, item);
                    eF_paket.fach = MapFachDB(context, objPaket.Fach);

                }

                context.SaveChanges();
            }
            return true;
        }

        public bool DeletePaket(Entities.Paket objPaket)
        {
            using (var context = new ModelDBInventory())
            {
                var item = context.BU_Paket.Where(p => p.id == objPaket.Id).FirstOrDefault();
                context.BU_Paket.Remove(item);
                context.SaveChanges();
            }
            return true;
        }

        public Boolean RemoveLernmittelFromPaket(string LMid, string paketId) // Entfernen eines Lernmittels aus einem Paket
        {
            using (var context = new ModelDBInventory())
            {
                // Paket aus DB holen
                var paket = context.BU_Paket.Where(p => p.id == paketId).FirstOrDefault();
                // Lernmittel aus Paket entfernen
                if (paket != null)
                {
                    // Only the first link whose buchid matches is removed. The break is needed
                    // because removing from paket.lernmittel while a foreach is enumerating it
                    // would throw on the next iteration. If the package id is unknown, nothing is
                    // saved.
                    foreach (var lm in paket.lernmittel)
                    {
                        if (lm.buchid == LMid)
                        {
                            paket.lernmittel.Remove(lm);
                            break;
                        }
                    }
                    context.SaveChanges(); // Änderungen in DB speichern
                }
            }

            return true;

        }

        public List<Lernmittel> GetLmOfPaketByPakId(String PaketId) // Holen aller Lernmittel eines Pakets anhand der Paket-ID
        {
            List<Lernmittel> L_mittel = new List<Lernmittel>();
            using (var context = new ModelDBInventory())
            {
                // Paket aus DB holen
                var paket = context.BU_Paket.Where(p => p.id == PaketId).FirstOrDefault();
                // Lernmittel aus Paket holen
                if (paket != null)
                {
                    // The lernmittel collection is read inside the using block, while the context
                    // is still open. An unknown package id yields an empty list.
                    foreach (var item in paket.lernmittel)
                    {
                        var L = Mapping.MapLernmittel(item);
                        L_mittel.Add(L);
                    }
                }

            }

            return L_mittel;
        }

        public Entities.Paket GetPaketByID(String PaketID) // Holen eines Pakets anhand der Paket-ID
        {
            // The id is trimmed before the lookup, so " P1 " finds the package "P1". PaketID must
            // not be null, since Trim is called on it. The method returns null when no row
            // matches.
            string idpak = PaketID.Trim();
            using (var context = new ModelDBInventory())
            {
                var item = context.BU_Paket.Where(p => p.id == idpak).FirstOrDefault();
                if (item != null)
                {
                    return Mapping.MapPaket(item);
                }
            }

            return null;
        }

        public void SortOrderLernmittel(Entities.Lernmittel aktuellesLernmittel, Entities.Paket aktuellesPaket)
        {
            using (var context = new ModelDBInventory())
            {
                // The sort row is keyed by the pair of package id and material id, and paket_sort
                // takes the material's sort value. For example, material L1 in package P1 with
                // sort 3 inserts the row (P1, L1, 3) on the first call. A later call with sort 5
                // updates that same row to 5 instead of adding a second one.
                var itemSort = context.BU_Paket_Lernmittel_sort.Where(p => p.paket_id == aktuellesPaket.Id && p.lernmittel_id == aktuellesLernmittel.Id).FirstOrDefault();

                if (itemSort == null)
                {
                    var newSort = new est_pakete_sort();
                    newSort.lernmittel_id = aktuellesLernmittel.Id;
                    newSort.paket_id = aktuellesPaket.Id;
                    newSort.paket_sort = aktuellesLernmittel.sort;

                    context.BU_Paket_Lernmittel_sort.Add(newSort);

                }
                else
                {
                    itemSort.lernmittel_id = aktuellesLernmittel.Id;
                    itemSort.paket_id = aktuellesPaket.Id;
                    itemSort.paket_sort = aktuellesLernmittel.sort;
                }
                context.SaveChanges();

            }
                
        }
    }
}
