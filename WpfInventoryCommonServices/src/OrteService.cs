/*
 * Reads and writes locations (Ort) and their types (Ort_Art) through the db object of the injected
 * BaseDBData, turning DataRows into entities. Location types are cached in _listOrt_Art. GetOrte
 * fills that cache first so that MapOrt can attach each location's type by id, and SaveNewOrt_Art
 * empties it so the next read reloads from the database. Read failures go to the silent error
 * handler and yield whatever was collected so far. The explicit IOrteService members wrap the
 * public ones, and the bool ones report true whatever the database returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Entities;
using EFEntities;
using log4net;
using log4net.Repository.Hierarchy;
using InterfacesService;

namespace WpfInventory.Common.Services
{
    public class OrteService : InterfacesService.IOrteService
    {
        /// <summary>
        /// An empty list means the types are not loaded yet. That is why both GetOrte and
        /// GetOrte_Art test Count == 0 before querying.
        /// </summary>
        private List<Ort_Art> _listOrt_Art = new List<Ort_Art>();
        /// <summary>
        /// Supplies both the database access (db) and the error handler (EM) used throughout the
        /// class.
        /// </summary>
        BaseDBData b;

        public OrteService(BaseDBData u_base)
        {
            b = u_base;
        }

        public List<Ort> GetOrte()
        {
            List<Ort> listBST = new List<Ort>();
            try
            {
                // The type cache must be filled before mapping. Otherwise MapOrt finds no type and
                // leaves LagerArt null.
                if (_listOrt_Art.Count == 0)
                {
                    GetOrte_Art();
                }
                foreach (System.Data.DataRow drRows in b.db.getDB_OrteAlle().Rows)
                {
                    listBST.Add(MapOrt(drRows));
                }
            }
            catch (Exception e)
            {
                // A failure partway through the rows returns the locations already mapped, not an
                // empty list.
                b.EM.ErrorHandlingSilent(e, "");
            }
            return listBST;
        }

        private Ort MapOrt(System.Data.DataRow item)
        {
            Ort neuerOrt = new Ort();
            neuerOrt.Id = item["OR_ID"].ToString();
            neuerOrt.Bezeichnung = item["OR_BEZEICHNUNG"].ToString();
            neuerOrt.Bemerkung = item["OR_BEMERKUNG"].ToString();
            // OR_ART is compared as a string with the cached type ids. A location whose type id is
            // not in the cache gets a null LagerArt.
            neuerOrt.LagerArt = _listOrt_Art.Where(s => s.Id == item["OR_ART"].ToString()).FirstOrDefault();
            return neuerOrt;
        }

        public List<Ort_Art> GetOrte_Art()
        {
            try
            {
                // Only an empty cache triggers a query, so after SaveNewOrt_Art clears it the next
                // call reloads every row. If the table holds no types, every call queries again.
                if (_listOrt_Art.Count == 0)
                {
                    _listOrt_Art = new List<Ort_Art>();
                    foreach (System.Data.DataRow s in b.db.getDB_Orte_ArtAlle().Rows)
                    {
                        Ort_Art _oa = new Ort_Art();
                        _oa.Id = s["ID"].ToString();
                        _oa.Bezeichnung = s["OA_BEZEICHNUNG"].ToString();
                        _listOrt_Art.Add(_oa);
                    }
                }
            }
            catch (Exception e)
            {
                b.EM.ErrorHandlingSilent(e, "");
            }
            return _listOrt_Art;
        }
        /// <summary>
        /// Speichert die Daten eines neuen Ortes
        /// </summary>
        /// <param name="neuerOrt"></param>
        /// <returns></returns>
        public Ort SaveNewOrt(Ort neuerOrt)
        {
            if (neuerOrt.LagerArt != null)
            {
                // A type without an id is new, so it is inserted first. Its id is then looked up
                // by Bezeichnung and written back onto the passed object, which is also what the
                // method returns.
                if (string.IsNullOrEmpty(neuerOrt.LagerArt.Id))
                {
                    SaveNewOrt_Art(neuerOrt.LagerArt);
                    neuerOrt.LagerArt.Id = GetLagerArtIdViaBezeichnung(neuerOrt.LagerArt.Bezeichnung).ToString();
                }
                b.db.insertDB_bu_orte(neuerOrt.Bezeichnung, neuerOrt.Bemerkung, "BC",neuerOrt.LagerArt.Id);
            }
            else
            {
                // Without a type the location is stored with a null type id.
                b.db.insertDB_bu_orte(neuerOrt.Bezeichnung, neuerOrt.Bemerkung, "BC", null);
            }

            return neuerOrt;
        }

        public int SaveNewOrt_Art(Ort_Art oa)
        {
            _listOrt_Art.Clear(); // damit bei einem Abruf wieder richtig alle Artikel aus der Datenbank ausgelesen und in die Liste geschrieben werden
            b.db.InsertBU_ORTE_ART(oa.Bezeichnung);
            // The new id is found by querying the Bezeichnung that was just inserted.
            return GetLagerArtIdViaBezeichnung(oa.Bezeichnung);
        }


        private int GetLagerArtIdViaBezeichnung(string Bezeichnung)
        {
            return b.db.GetOrte_ArtId_viaBezeichnung(Bezeichnung);
        }

        /// <summary>
        /// löscht einen Ort
        /// </summary>
        /// <param name="aktuellerOrt"></param>
        /// <returns></returns>
        public Int32 DeleteOrt(Ort aktuellerOrt)
        {
            return b.db.deleteDB_bu_Orte(aktuellerOrt.Id);
        }

        public Ort GetOrteById(double OrtId)
        {
            // Returns the first mapped row, or null when nothing matches. The double id is passed
            // in string form, e.g. 12 becomes "12". This path does not load the type cache, so
            // LagerArt stays null unless GetOrte or GetOrte_Art ran earlier.
            foreach (System.Data.DataRow item in b.db.GetOrteById(OrtId.ToString()).Rows)
            {
                return MapOrt(item);
            }
            return null;
        }

        public Int32 UpdateOrt(Ort mdifiedOrt)
        {
            // LagerArt may be null here; the stored type is then kept. A type without an id is
            // created first.
            if (mdifiedOrt.LagerArt != null && string.IsNullOrEmpty(mdifiedOrt.LagerArt.Id))
            {
                // The new type id is written onto the entity before the update, so the updated row
                // refers to it.
                mdifiedOrt.LagerArt.Id = SaveNewOrt_Art(mdifiedOrt.LagerArt).ToString();
            }
            return b.db.UpdateDB_bu_ort(mdifiedOrt);
        }

        void IOrteService.SaveNewOrt(Ort no)
        {
            SaveNewOrt(no);
        }

        bool IOrteService.SaveNewOrt_Art(Ort_Art oa)
        {
            SaveNewOrt_Art(oa);
            return true;
        }

        bool IOrteService.DeleteOrt(Ort aktuellerOrt)
        {
            // Calls the database directly rather than through DeleteOrt, and discards the returned
            // count.
            b.db.deleteDB_bu_Orte(aktuellerOrt.Id);
            return true;
        }

        bool IOrteService.UpdateOrt(Ort mdifiedOrt)
        {
            UpdateOrt(mdifiedOrt);
            return true;
        }

        public Betrieb GetBetriebBySchuelerId(string SchuelerId)
        {
            return null;
        }
    }
}
