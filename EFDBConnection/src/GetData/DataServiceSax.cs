/*
 * Reuses the DataServiceEF user, dialog, lookup and insert methods, but replaces the value lists.
 * Language order, religious instruction, denominations and profiles are read from the DBwerteliste
 * table of the standalone database, filtered by wl_wt_werte_typ_id. Subjects and school types are
 * fixed in code. The overrides fill the inherited cache fields, so the first-call caching of the
 * base class applies here too.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Entities;
using EFEntities;
using System.Security.Policy;
using InventoryBibliothek;
using System.Windows;
using InterfacesService;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Stellt alle notwendigen Daten der SAX_Inventar.sqlite Datenbank bereit.
    /// Leider keine Schuldatenbank (NdsSax)
    /// </summary>
    public class DataServiceSax : DataServiceEF, IDataService
    {
        /// <summary>
        /// Only hands the configuration to the base class; none of the overrides below reads
        /// folderAppStart.
        /// </summary>
        public DataServiceSax(ConfigurationDatabase configurationDatabase) : base(configurationDatabase)
        {

        }

        /// <summary>
        /// Maps each row's wl_lang_bezeichnung to the display text and wl_werteliste_id, as a
        /// string, to Id. Unlike the two overrides below, there is no try block, so database errors
        /// reach the caller.
        /// </summary>
        public override List<ListeMapKeyValue> GetSprachfolge()
        {
            List<ListeMapKeyValue> lm = new List<ListeMapKeyValue>();
            using (ModelDBStandalone DB = new ModelDBStandalone())
            {
                // Code 39 Sprachenfolge in SAX_Inventar 
                foreach (var item in DB.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 39).ToList())
                {
                    var row = new ListeMapKeyValue();
                    row.Bezeichnung = item.wl_lang_bezeichnung;
                    row.Id = item.wl_werteliste_id.ToString();
                    lm.Add(row);
                }
            }

            return lm;
        }

        /// <summary>
        /// Same row mapping as GetSprachfolge, but with a different type filter; exceptions are
        /// logged and the rows read so far are returned.
        /// </summary>
        public override List<ListeMapKeyValue> GetRegligionsunterricht()
        {
            List<ListeMapKeyValue> lm = new List<ListeMapKeyValue>();
            try
            {
                using (ModelDBStandalone DB = new ModelDBStandalone())
                {
                    // Code 33 Regligionsunterricht in SAX_Inventar 
                    foreach (var item in DB.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 33).ToList())
                    {
                        var row = new ListeMapKeyValue();
                        row.Bezeichnung = item.wl_lang_bezeichnung;
                        row.Id = item.wl_werteliste_id.ToString();
                        lm.Add(row);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return lm;
        }

        /// <summary>
        /// Same shape as GetRegligionsunterricht, filtered to type 26; the result is not cached, so
        /// every call queries the database again.
        /// </summary>
        public override List<ListeMapKeyValue> GetKonfessionen()
        {
            List<ListeMapKeyValue> lm = new List<ListeMapKeyValue>();
            try
            {
                using (ModelDBStandalone DB = new ModelDBStandalone())
                {
                    // Code 26 Konfession in SAX_Inventar 
                    foreach (var item in DB.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 26).ToList())
                    {
                        var row = new ListeMapKeyValue();
                        row.Bezeichnung = item.wl_lang_bezeichnung;
                        row.Id = item.wl_werteliste_id.ToString();
                        lm.Add(row);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return lm;
        }
        /// <summary>
        /// Returns eight fixed subjects with ids "1" to "8" without any database access, ignoring
        /// the host program and optASVLoadWLFach. GetInventoryFaecher, GetFachbyBez and SetFach are
        /// not overridden and still use BU_Fach.
        /// </summary>
        public override List<Fach> GetWLFaecher()
        {
            if (_listFach == null)
            {
                _listFach = new List<Fach>();
                _listFach.Add(new Fach() { Bezeichnung = "Mathematik", Id = "1" });
                _listFach.Add(new Fach() { Bezeichnung = "Deutsch", Id = "2" });
                _listFach.Add(new Fach() { Bezeichnung = "Englisch", Id = "3" });
                _listFach.Add(new Fach() { Bezeichnung = "Religion", Id = "4" });
                _listFach.Add(new Fach() { Bezeichnung = "Biologie", Id = "5" });
                _listFach.Add(new Fach() { Bezeichnung = "Sport", Id = "6" });
                _listFach.Add(new Fach() { Bezeichnung = "Kunst", Id = "7" });
                _listFach.Add(new Fach() { Bezeichnung = "Htw", Id = "8" });
            }
            return _listFach;
        }
        /// <summary>
        /// Five fixed school types with ids "1" to "5". GetSchulartbyBez and SetSchulart are
        /// inherited and still work on BU_Schulart.
        /// </summary>
        public override List<Schulart> GetWLSchulart()
        {
            if (_listSchulart == null)
            {
                _listSchulart = new List<Schulart>();
                _listSchulart.Add(new Schulart() { Bezeichnung = "Grundschule", Id = "1" });
                _listSchulart.Add(new Schulart() { Bezeichnung = "Werkrealschule", Id = "2" });
                _listSchulart.Add(new Schulart() { Bezeichnung = "Hauptschule", Id = "3" });
                _listSchulart.Add(new Schulart() { Bezeichnung = "Gymnasium", Id = "4" });
                _listSchulart.Add(new Schulart() { Bezeichnung = "Weiterführend", Id = "5" });
            }
            return _listSchulart;
        }
        /// <summary>
        /// Reads the profiles from DBwerteliste with type 64 instead of the XML file used by the
        /// base class, and uses wl_lang_bezeichnung as display text where the base uses
        /// wl_kurz_bezeichnung.
        /// </summary>
        public override List<Profil> GetWLProfile()
        {
            if (_listProfile == null)
            {
                _listProfile = new List<Profil>();
                using (ModelDBStandalone DB = new ModelDBStandalone())
                {
                    foreach (var item in DB.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 64).ToList())
                    {
                        Profil op = new Profil();
                        op.wl_schluessel = item.wl_schluessel.ToString();
                        op.wl_kuerzel = item.wl_kuerzel.ToString();
                        op.Bezeichnung = item.wl_lang_bezeichnung;
                        op.Id = item.wl_werteliste_id.ToString();
                        this._listProfile.Add(op);
                    }
                }
            }
            return _listProfile;
        }
    }
}
