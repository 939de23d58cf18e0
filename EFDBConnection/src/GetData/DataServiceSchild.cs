/*
 * Overrides the value-list lookups of DataServiceEF with other sources. Language order, religion
 * lessons and profiles come from ModelDBStandalone by value-type id, confessions come from
 * DbReligion in ModelDBSchild, and subjects come from distinct names in ModelDBInventory. The
 * logger and the _listFach, _listSchulart and _listProfile fields come from the base class. The
 * database-backed overrides log errors and return what they have, and subjects and school types
 * fall back to fixed lists.
 */
using EFEntities;
using Entities;
using InterfacesService;
using log4net;
using System;
using System.Collections.Generic;
using System.Linq;

namespace EFDBConnection.GetData
{
    public class DataServiceSchild : DataServiceEF, IDataService
    {
        /// <summary>
        /// Only forwards the configuration to DataServiceEF.
        /// </summary>
        public DataServiceSchild(InventoryBibliothek.ConfigurationDatabase configurationDatabase) :base(configurationDatabase)
        {
            
        }

        /// <summary>
        /// Type-39 rows keyed by wl_werteliste_id, read again on every call; after a logged error,
        /// the rows read so far are returned.
        /// </summary>
        public override List<ListeMapKeyValue> GetSprachfolge()
        {
            var list = new List<ListeMapKeyValue>();
            try
            {
                using (ModelDBStandalone context = new ModelDBStandalone())
                {
                    foreach (var item in context.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 39).ToList())
                    {
                        ListeMapKeyValue resItem = new ListeMapKeyValue();
                        resItem.Bezeichnung = item.wl_lang_bezeichnung;
                        resItem.Id = item.wl_werteliste_id.ToString();
                        list.Add(resItem);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return list;
        }

        /// <summary>
        /// Type-33 rows keyed by wl_werteliste_id rather than by the row id; the result is not
        /// cached.
        /// </summary>
        public override List<ListeMapKeyValue> GetRegligionsunterricht()
        {
            var list = new List<ListeMapKeyValue>();
            try
            {
                using (ModelDBStandalone context = new ModelDBStandalone())
                {
                    foreach (var item in context.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 33).ToList())
                    {
                        ListeMapKeyValue resItem = new ListeMapKeyValue();
                        resItem.Bezeichnung = item.wl_lang_bezeichnung;
                        resItem.Id = item.wl_werteliste_id.ToString();
                        list.Add(resItem);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return list;
        }

        /// <summary>
        /// The entry with Id "999" and an empty name always comes first, so the list is never
        /// empty, even when the DbReligion query fails.
        /// </summary>
        public override List<ListeMapKeyValue> GetKonfessionen()
        {
            var list = new List<ListeMapKeyValue>();
            list.Add(new ListeMapKeyValue { Id = "999" , Bezeichnung = ""});
            try
            {
                using (ModelDBSchild context = new ModelDBSchild())
                {
                    foreach (var item in context.DbReligion.ToList())
                    {
                        ListeMapKeyValue resItem = new ListeMapKeyValue();
                        resItem.Bezeichnung = item.Bezeichnung;
                        resItem.Id = item.id.ToString();  
                        list.Add(resItem);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return list;
        }

        /// <summary>
        /// Rebuilds the cache on every call. Ids are positions in the distinct-name list, not
        /// database ids: names Deutsch and Mathematik read in that order get Ids "1" and "2", so
        /// Ids can shift when names are added. If nothing was read, including after a logged error,
        /// eight fixed subjects with Ids 1 to 8 are returned.
        /// </summary>
        public override List<Fach> GetWLFaecher()
        {
            try
            {
                _listFach = new List<Fach>();
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    var bezeichnungen = context.BU_Fach.Select(x => x.bezeichnung).Distinct().ToList();
                    int id = 0;
                    foreach (var item in bezeichnungen)
                    {
                        id += 1;
                        Fach resItem = new Fach();
                        resItem.Bezeichnung = item;
                        resItem.Id = id.ToString();
                        _listFach.Add(resItem);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            if (_listFach.Count == 0)
            {
                _listFach = new List<Fach>();
                _listFach.Add(new Fach { Bezeichnung = "Mathematik", Id = "1" });
                _listFach.Add(new Fach { Bezeichnung = "Deutsch", Id = "2" });
                _listFach.Add(new Fach { Bezeichnung = "Englisch", Id = "3" });
                _listFach.Add(new Fach { Bezeichnung = "Religion", Id = "4" });
                _listFach.Add(new Fach { Bezeichnung = "Biologie", Id = "5" });
                _listFach.Add(new Fach { Bezeichnung = "Sport", Id = "6" });
                _listFach.Add(new Fach { Bezeichnung = "Kunst", Id = "7" });
                _listFach.Add(new Fach { Bezeichnung = "Htw", Id = "8" });
            }
            return _listFach;
        }

        /// <summary>
        /// Five fixed school types, built once and cached; no database is read.
        /// </summary>
        public override List<Schulart> GetWLSchulart()
        {
            if (_listSchulart == null)
            {
                _listSchulart = new List<Schulart>();
                _listSchulart.Add(new Schulart { Bezeichnung = "Grundschule", Id = "1" });
                _listSchulart.Add(new Schulart { Bezeichnung = "Werkrealschule", Id = "2" });
                _listSchulart.Add(new Schulart { Bezeichnung = "Hauptschule", Id = "3" });
                _listSchulart.Add(new Schulart { Bezeichnung = "Gymnasium", Id = "4" });
                _listSchulart.Add(new Schulart { Bezeichnung = "Weiterführend", Id = "5" });
            }
            return _listSchulart;
        }

        /// <summary>
        /// Type-64 rows, cached on first call. The cache is set before the query, so after a logged
        /// failure later calls return the empty list without retrying.
        /// </summary>
        public override List<Profil> GetWLProfile()
        {
            if (_listProfile == null)
            {
                _listProfile = new List<Profil>();
                try
                {
                    using (ModelDBStandalone context = new ModelDBStandalone())
                    {
                        foreach (var item in context.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 64).ToList())
                        {
                            Profil resItem = new Profil();
                            resItem.wl_schluessel = item.wl_schluessel.ToString();
                            resItem.wl_kuerzel = item.wl_kuerzel.ToString();
                            resItem.Bezeichnung = item.wl_lang_bezeichnung;
                            resItem.Id = item.wl_werteliste_id.ToString();
                            _listProfile.Add(resItem);
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
            }
            return _listProfile;
        }

    }
}
