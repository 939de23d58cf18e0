/*
 * Reads pupils, teachers, Praktikanten, groups, classes, schools and school years, and maps them
 * to the Entities types through Mapping. The data comes from one of several EF contexts
 * (ModelDBSVP, ModelDBASV, ModelDBInventory, ModelDBStandalone) or, for ASV with isAPIASV set,
 * from the ASVApiClient requests. Many methods branch on the static
 * ConfigurationDatabase.GetSVPrg() value and open a short-lived context inside that branch only.
 * GetNavigatorSchuljahrLazyLoad builds the navigator list of class, group, Praktikanten and
 * teacher nodes, and InitSchuelerLazyLoad later fills one class node with its pupils. Instance
 * state links the calls: InitSchulen fills _listSchulen, which the school-year lookups fall back
 * on, and InitSchuljahr stores the school that GetKlassebyId filters by, so those calls must run
 * in that order.
 */
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using Npgsql;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using static ASVApiClient.GetApiKlassen;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Implements IPersonenService. One instance holds the configuration, the Unity container, the
    /// school list and the chosen school, so its methods are not independent of each other.
    /// </summary>
    public class PersonServiceEF : IPersonenService
    {
        /// <summary>
        /// Shared logger for the whole class; the catch blocks and the unknown communication type
        /// branch write here instead of rethrowing.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Set only by the constructor that takes a ConfigurationDatabase. The ASV paths read
        /// isAPIASV, APIURI and APIToken from it, so they need an instance built with that
        /// constructor.
        /// </summary>
        readonly ConfigurationDatabase _configurationDatabase;
        /// <summary>
        /// Set by InitSchuljahr and read by GetKlassebyId; it stays null until InitSchuljahr has
        /// run.
        /// </summary>
        InventoryBibliothek.Schule aktuelleSchule;

        #region unity container
        ///------------------------------------------------------------------
        public PersonServiceEF()
        {
        }

        /// <summary>
        /// Keeps the configuration whose API flag and URI decide between the ASV API client and the
        /// ModelDBASV context.
        /// </summary>
        public PersonServiceEF(ConfigurationDatabase configurationDatabase)
        {
            _configurationDatabase = configurationDatabase;
        }
        #endregion
        #region Basis Functions
        ///-------------------------------------------------------------------
        Unity.IUnityContainer _container = null;
        /// <summary>
        /// Stores the container handed to the Excel importers; until this is called they receive
        /// null.
        /// </summary>
        public void SetContainer(Unity.IUnityContainer cont) 
        {
            _container = cont;
        }

        /// <summary>
        /// Returns null for a null or empty id and for host programs other than schild and
        /// schildASV. A miss in the database also ends in the final return null.
        /// </summary>
        public Schueler GetSchuelerById(string Id)
        {
            if (string.IsNullOrEmpty(Id)) return null;
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    using (var context = new ModelDBSVP())
                    {
                        int tmp = 0;
                        // A failed parse leaves tmp at 0, so a non-numeric id is looked up as id
                        // 0.
                        int.TryParse(Id, out tmp);
                        EFEntities.SVPSchueler sv = context.DbSchueler.Where(i => i.id == tmp).FirstOrDefault();
                        if (sv != null) return Mapping.MapPerson(sv);
                    }
                    break;
                case HostProgramm.schildASV:
                    using (var context = new ModelDBASV())
                    {
                        // ASV ids are strings; every 'ß' in the given id is turned into '-' before
                        // the lookup, so "aßb" is searched as "a-b".
                        var tmp = Id.Replace('ß', '-');
                        EFEntities.ASVSchueler sv = context.DbSchueler.Where(i => i.id == tmp).FirstOrDefault();
                        if (sv != null) return Mapping.MapPerson(sv);
                    }
                    break;
                default:
                    return null;
            }
            return null;
        }

        /// <summary>
        /// Looks up a person of the given kind by string id. Teachers and pupils come from
        /// ModelDBASV, Praktikanten from ModelDBInventory; Sonstige and unknown kinds give null.
        /// For pupils it also sets KlassenKZ to the class name of the current school year when one
        /// can be found.
        /// </summary>
        private Person GetPersonbyIDASVundDual(EFEntities.PersonArt personArt, string idLeihnehmer)
        {
            switch (personArt)
            {
                case PersonArt.Lehrer:
                    using (var context = new ModelDBASV())
                    {
                        EFEntities.ASVLehrer sv = context.DbLehrer.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (sv != null) return Mapping.MapPerson(sv);
                        else return null;
                    }
                case PersonArt.Schueler:
                    using (var context = new ModelDBASV())
                    {
                        EFEntities.ASVSchueler sv = context.DbSchueler.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (sv != null)
                        {
                            // Each row links the pupil to a klassengruppe for one school year.
                            var lst_schSchj = context.Dbschueler_schuljahr.Where(s => s.schueler_stamm_id == idLeihnehmer).ToList();
                            if (lst_schSchj != null)
                            {
                                var schj_id = InventoryBibliothek.ConfigurationDatabase.aktuellesSchuljahr.Id;
                                string klgrpid = "";
                                foreach (var lst in lst_schSchj)
                                {
                                    // The loop has no break, so if several rows carry the current
                                    // year's id, the last one wins.
                                    if (lst.schuljahr_id == schj_id) klgrpid = lst.klassengruppe_id;
                                }
                                // Without a row for the current year, the first row with a
                                // non-empty klassengruppe_id is taken, whatever its year.
                                if (string.IsNullOrEmpty(klgrpid))
                                {
                                    foreach (var lst in lst_schSchj)
                                    {
                                        klgrpid = lst.klassengruppe_id;
                                        if (!string.IsNullOrEmpty(klgrpid)) break;
                                    }
                                }
                                // klassengruppe leads to klasse; if either step finds nothing, the
                                // pupil is returned without a class name from the fallback below.
                                var klGruppe = context.DbKlassenGruppe.Where(s => s.id == klgrpid).FirstOrDefault();
                                if (klGruppe != null)
                                {
                                    var klasse = context.DbKlassen.Where(s => s.id == klGruppe.klasse_id).FirstOrDefault();
                                    if (klasse != null)
                                    {
                                        var ret = Mapping.MapPerson(sv);
                                        ret.KlassenKZ = klasse.klassenname;
                                        return ret;
                                    }
                                }
                            }
                            // Reached when no class could be resolved; the pupil is mapped as
                            // stored, without KlassenKZ being set here.
                            return Mapping.MapPerson(sv);
                        }
                        else return null;
                    }

                // Praktikanten live in the inventory database for every host program, so this
                // branch does not use the ASV context.
                case PersonArt.Praktikant:
                    using (ModelDBInventory context = new ModelDBInventory())
                    {
                        est_praktikant est = context.BU_Praktikant.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (est != null) return Mapping.MapPerson(est);
                    }
                    break;
                case PersonArt.Sonstige:
                    return null;
                default:
                    return null;
            }
            return null;
        }
        /// <summary>
        /// Same lookups as GetPersonbyIDASVundDual, but pupils are mapped directly with no
        /// school-year or class lookup, so KlassenKZ is not filled in here.
        /// </summary>
        private Person GetPersonbyIDASVundDualoSJ(EFEntities.PersonArt personArt, string idLeihnehmer)
        {
            switch (personArt)
            {
                case PersonArt.Lehrer:
                    using (var context = new ModelDBASV())
                    {
                        EFEntities.ASVLehrer sv = context.DbLehrer.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (sv != null) return Mapping.MapPerson(sv);
                        else return null;
                    }
                case PersonArt.Schueler:
                    using (var context = new ModelDBASV())
                    {
                        EFEntities.ASVSchueler sv = context.DbSchueler.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (sv != null) return Mapping.MapPerson(sv);
                        else return null;
                    }
                case PersonArt.Praktikant:
                    using (ModelDBInventory context = new ModelDBInventory())
                    {
                        est_praktikant est = context.BU_Praktikant.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (est != null) return Mapping.MapPerson(est);
                    }
                    break;
                case PersonArt.Sonstige:
                    return null;
                default:
                    return null;
            }
            return null;
        }


        /// <summary>
        /// Returns a pupil only when none of the pupil's schueler_schuljahr rows belongs to the
        /// current school year; a pupil enrolled this year gives null. Lehrer and Praktikant always
        /// give null, and Sonstige is searched in the ASV pupil table like Schueler.
        /// </summary>
        public Person GetLernmittelLostPersonNurImSchuljahr(string idLeihnehmer, EFEntities.PersonArt personArt)
        {
            switch (personArt)
            {
                case PersonArt.Lehrer:
                case PersonArt.Praktikant:
                    return null;
                case PersonArt.Schueler:
                case PersonArt.Sonstige:
                    using (var context = new ModelDBASV())
                    {
                        var lst_schSchj = context.Dbschueler_schuljahr.Where(s => s.schueler_stamm_id == idLeihnehmer).ToList();
                        if (lst_schSchj != null)
                        {
                            var schj_id = InventoryBibliothek.ConfigurationDatabase.aktuellesSchuljahr.Id;
                            bool found = false;
                            foreach (var lst in lst_schSchj)
                            {
                                if (lst.schuljahr_id == schj_id)
                                {
                                    found = true;
                                    break;
                                }
                            }
                            // Example: rows for school years A and B with current year C leave
                            // found false, so the pupil record is looked up and returned; a row
                            // for C returns null without touching DbSchueler.
                            if (!found)
                            {
                                EFEntities.ASVSchueler sv = context.DbSchueler.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                                if (sv != null) return Mapping.MapPerson(sv);
                            }

                            return null;
                        }
                        else
                        {
                            EFEntities.ASVSchueler sv = context.DbSchueler.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                            if (sv != null) return Mapping.MapPerson(sv);
                            return null;
                        }
                    }
                default:
                    return null;
            }
        }
        /// <summary>
        /// Resolves a person by id for the configured host program. schild looks up teachers and
        /// pupils by numeric id in ModelDBSVP, ASV delegates to GetPersonbyIDASVundDual, and other
        /// programs return null.
        /// </summary>
        public Person GetPersonById(string idLeihnehmer, EFEntities.PersonArt personArt)
        {
            int tmpID = 0;
            // tmpID is used only for the schild teacher and pupil tables; the Praktikant lookup
            // keeps the raw string id.
            int.TryParse(idLeihnehmer, out tmpID);
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    switch (personArt)
                    {
                        case PersonArt.Lehrer:
                            using (var context = new ModelDBSVP())
                            {
                                return Mapping.MapPerson(context.DbLehrer.Where(i => i.id == tmpID).FirstOrDefault());
                            }
                        case PersonArt.Schueler:
                            using (var context = new ModelDBSVP())
                            {
                                return Mapping.MapPerson(context.DbSchueler.Where(i => i.id == tmpID).FirstOrDefault());
                            }
                        case PersonArt.Praktikant:
                            using (ModelDBInventory context = new ModelDBInventory())
                            {
                                return Mapping.MapPerson(context.BU_Praktikant.Where(i => i.id == idLeihnehmer).FirstOrDefault());
                            }
                        case PersonArt.Sonstige:
                            return null;
                    }
                    // PersonArt values without a case in the inner switch land here and fall
                    // through to the final return null.
                    break;
                case HostProgramm.schildASV:
                    return GetPersonbyIDASVundDual(personArt, idLeihnehmer);
                default:
                    return null;
            }
            return null;
        }
        /// <summary>
        /// Same as GetPersonById except that the ASV branch uses GetPersonbyIDASVundDualoSJ, which
        /// skips the class lookup for pupils.
        /// </summary>
        public Person GetPersonByIdoSJahr(string idLeihnehmer, EFEntities.PersonArt personArt)
        {
            int tmpID = 0;
            int.TryParse(idLeihnehmer, out tmpID);
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    switch (personArt)
                    {
                        case PersonArt.Lehrer:
                            using (var context = new ModelDBSVP())
                            {
                                return Mapping.MapPerson(context.DbLehrer.Where(i => i.id == tmpID).FirstOrDefault());
                            }
                        case PersonArt.Schueler:
                            using (var context = new ModelDBSVP())
                            {
                                return Mapping.MapPerson(context.DbSchueler.Where(i => i.id == tmpID).FirstOrDefault());
                            }
                        case PersonArt.Praktikant:
                            using (ModelDBInventory context = new ModelDBInventory())
                            {
                                return Mapping.MapPerson(context.BU_Praktikant.Where(i => i.id == idLeihnehmer).FirstOrDefault());
                            }
                        case PersonArt.Sonstige:
                            return null;
                    }
                    break;
                case HostProgramm.schildASV:
                    return GetPersonbyIDASVundDualoSJ(personArt, idLeihnehmer);
                default:
                    return null;
            }
            return null;
        }

        public Schueler GetSchuelerByIdAusweis(string Id)
        {
            var schueler = new Schueler();
            return null;
        }

        /// <summary>
        /// Only the schildASV branch queries anything; schild opens a context without reading it,
        /// and both that case and a missed id end in null.
        /// </summary>
        public Lehrer GetLehrerById(string Id)
        {
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    using (var context = new ModelDBSVP())
                    {
                    }
                    break;
                case HostProgramm.schildASV:
                    using (var context = new ModelDBASV())
                    {
                        var tmp = context.DbLehrer.Where(i => i.id == Id).FirstOrDefault();
                        if (tmp != null) return Mapping.MapPerson(tmp);
                    }
                    break;
                default:
                    return null;
            }
            return null;
        }
        /// <summary>
        /// Progress callback taking (total, current). InitSchuelerLazyLoad and the ASV database
        /// path call it once per pupil when set, and the Excel importers receive it.
        /// </summary>
        public Action<int, int> PushStatusBar { get; set; }
        #endregion
        /// <summary>
        /// Finds the class teacher for a class id. Any host program other than ASV, or a broken
        /// link in the lookup chain, returns the placeholder teacher.
        /// </summary>
        private Lehrer GetKlassenLehrer(string IdKlasse)
        {
            // Placeholder with Id "0" and Name "No Data" returned whenever no class teacher is
            // resolved.
            Lehrer leh = new Lehrer() { Id = "0", Name = "No Data" };
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    using (var context = new ModelDBSVP())
                    {
                    }
                    break;
                case HostProgramm.schildASV:
                    using (var context = new ModelDBASV())
                    {
                        // Chain: klassenleitung by class, then lehrer_schuljahr_schule, then
                        // lehrer_schuljahr, then the teacher master record by lehrer_stamm_id;
                        // only the first match is used at each step.
                        var ltmp = context.Dbklassenleitung.Where(u => u.klasse_id == IdKlasse).FirstOrDefault();
                        if (ltmp != null)
                        {
                            var lehstm = context.Dblehrer_schuljahr_schule.Where(u => u.id == ltmp.lehrer_schuljahr_schule_id).FirstOrDefault();
                            if (lehstm != null)
                            {
                                var ls = context.Dblehrer_schuljahr.Where(u => u.id == lehstm.lehrer_schuljahr_id).FirstOrDefault();
                                if (ls != null)
                                {
                                    return Mapping.MapPerson(
                                        context.DbLehrer.Where(u => u.id == ls.lehrer_stamm_id).FirstOrDefault());
                                }
                            }

                        }
                    }
                    break;
                default:
                    break;
            }
            return leh;
        }

        #region alte Variante ab Schuljahr 23/34
        /// <summary>
        /// Builds a list that begins with the Praktikanten node from InitPraktikanten; the
        /// Schuljahr argument is passed only to InitKlassenUndSchueler.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahr(string Schuljahr)
        {
            List<MetaKlasse> res = new List<MetaKlasse>();
            InitPraktikanten(ref res, null, null);
            InitKlassenUndSchueler(res, Schuljahr);
            return res;
        }
        /// <summary>
        /// Adds the teacher node (Id "1") at the front of the list and, for schildDualLanmelio, a
        /// second node (Id "2") right after it. ASV teachers also get address and phone/e-mail data
        /// from the linked tables.
        /// </summary>
        void InitLehrer(Schule aktuelleSchule, Schuljahr aktuellesSchuljahr, List<MetaKlasse> res)
        {
            Entities.Gruppe l = new Entities.Gruppe();
            Entities.Gruppe l1 = new Entities.Gruppe();
            l.Bezeichnung = "Lehrer";
            l.Id = "1";
            l1.Bezeichnung = "Lehrer ausgeblendet";
            l1.Id = "2";
            bool bAusgeblendetSetzen = false;
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    using (var context = new ModelDBSVP())
                    {
                        foreach (var item in context.DbLehrer.OrderBy(o => o.vorname).OrderBy(s => s.name).ToList())
                        {
                            l.Personen.Add(Mapping.MapPerson(item));
                        }
                    }
                    break;
                case HostProgramm.schildASV:
                    using (var context = new ModelDBASV())
                    {
                        foreach (var item in context.DbLehrer.OrderBy(o => o.vornamen).OrderBy(s => s.familienname).ToList())
                        {
                            Lehrer tmp = Mapping.MapPerson(item);
                            // Anschrift
                            var ts = context.DbAnschrift.Where(a => a.id == item.anschrift_id).FirstOrDefault();
                            if (ts != null)
                            {
                                tmp.PLZ = ts.postleitzahl;
                                tmp.Strasse = ts.strasse;
                                // Ort joins place and district with one space, so a teacher
                                // without ortsteil gets the place name followed by a trailing
                                // space.
                                tmp.Ort = ts.ortsbezeichnung + " " + ts.ortsteil;
                                tmp.HausNr = ts.nummer;
                            }

                            // kommunikation
                            foreach (var lkotm in context.Dblehrer_kommunikation.Where(a => a.lehrer_stamm_id == item.id).ToList())
                            {
                                // kommunikationstypen Finden
                                foreach (var komtyp in context.DbKommunikation.Where(a => a.id == lkotm.kommunikation_id).ToList())
                                {
                                    // The checks run in this order and each match ends the entry,
                                    // so a type id containing both "email" and "tel" counts as
                                    // e-mail. Later entries overwrite earlier ones, so with
                                    // several phone entries the last one processed stays in
                                    // Telefon.
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("email")) { tmp.eMail = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("fax")) { continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("tel")) { tmp.Telefon = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("handy")) { tmp.Telefon = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("2087_1")) { tmp.Telefon = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("2087_5")) { tmp.Telefon = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("2087_7")) { tmp.eMail = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("2087_6")) { tmp.Telefon = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("2087_2")) { tmp.Telefon = komtyp.kommunikationsadresse; continue; }
                                    if (komtyp.wl_kommunikationstyp_id.ToLower().Contains("1113")) { continue; }
                                    // A type matching none of the listed substrings is logged and
                                    // otherwise ignored.
                                    log.Error("wl_kommunikationstyp_id unbekannt!!!" + komtyp.wl_kommunikationstyp_id.ToString());
                                }
                            }

                            l.Personen.Add(tmp);

                        }
                    }
                    break;
                case HostProgramm.schildDualLanmelio:
                    bAusgeblendetSetzen = true;
                    break;
                case HostProgramm.standAlone:
                    break;
                default:
                    break;
            }
            // Both nodes are marked unchanged because filling them with persons is not an edit.
            l1.hasChanges = false;
            l.hasChanges = false;
            // Inserting at index 0 puts the teachers first. The hidden-teacher node is added only
            // for schildDualLanmelio and never gets any persons.
            res.Insert(0, l);
            if (bAusgeblendetSetzen) res.Insert(1, l1);
        }
        /// <summary>
        /// Creates the Praktikanten class node and lets handlePraktikanten fill it and insert it at
        /// index 0.
        /// </summary>
        void InitPraktikanten(ref List<MetaKlasse> res, System.Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            Klasse tmpKL = new Klasse();
            handlePraktikanten(res, tmpKL, progressBarAction, setProgressBarMaxValue);
        }

        /// <summary>
        /// Fills the Praktikanten node from the inventory database, then for ASV replaces each
        /// person's KonfessKnz with the matching wl_wert entry.
        /// </summary>
        private static void handlePraktikanten(List<MetaKlasse> res, Klasse tmpKL, Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            using (var prakContext = new ModelDBInventory())
            {
                // The node is inserted before it is filled; because the list holds the same
                // object, persons added afterwards appear in the list.
                res.Insert(0, tmpKL);
                tmpKL.Bezeichnung = InventoryDBLib.helper.hlpNamePraktikantenKnoten;
                tmpKL.Id = "PraktikantenMaster";
                tmpKL.Index = 1;
                var lst_prakt_temp = prakContext.BU_Praktikant.ToList();
                // Both callbacks are checked for null here, so InitGaeste and
                // GetNavigatorSchuljahr can pass null.
                if (setProgressBarMaxValue != null) setProgressBarMaxValue((double)lst_prakt_temp.Count);
                foreach (var item in lst_prakt_temp)
                {
                    if (progressBarAction != null)
                        progressBarAction();
                    var tmp = Mapping.MapPerson(item);
                    // The raw konfession value is stored as the Id so the ASV step below can look
                    // it up.
                    tmp.KonfessKnz.Id = item.konfession;
                    tmpKL.Personen.Add(tmp);
                }
            }

            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schildASV:
                    using (var context = new ModelDBASV())
                    {
                        foreach (var item in tmpKL.Personen)
                        {
                            // Matching is on the wl_wert id; when no row matches, the person keeps
                            // the raw konfession value as Id.
                            var tmp = context.Dbwl_wert.Where(s => s.id == item.KonfessKnz.Id).FirstOrDefault();
                            if (tmp != null)
                            {
                                item.KonfessKnz = new ListeMapKeyValue()
                                {
                                    Bezeichnung = tmp.kurzform,
                                    Id = tmp.id
                                };
                            }
                        }
                    }
                    break;
                default:
                    break;
            }
        }
        #endregion

        /// <summary>
        /// Uses the static current school and school year from ConfigurationDatabase and treats the
        /// licence as valid, so the class limit in InitKlassenLazyLoad does not apply.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            return GetNavigatorSchuljahrLazyLoad(ConfigurationDatabase.aktuelleSchule,
                                                              ConfigurationDatabase.aktuellesSchuljahr,
                                                              true,
                                                              progressBarAction,
                                                              setProgressBarMaxValue);
        }
        /// <summary>
        /// Builds the navigator list in layers. Classes are appended and sorted first; groups,
        /// Praktikanten and teachers are each inserted at index 0 afterwards. The result reads:
        /// teachers, the hidden-teacher node if any, Praktikanten, groups, then the sorted classes.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(InventoryBibliothek.Schule aktuelleSchule,
                                                              InventoryBibliothek.Schuljahr aktuellesSchuljahr,
                                                              bool lizenzValide,
                                                              System.Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            List<MetaKlasse> res = new List<MetaKlasse>();
            res = InitKlassenLazyLoad(ref res, aktuelleSchule, aktuellesSchuljahr, lizenzValide, progressBarAction, setProgressBarMaxValue);
            InitGruppen(ref res, progressBarAction, setProgressBarMaxValue);
            InitPraktikanten(ref res, progressBarAction, setProgressBarMaxValue);
            InitLehrer(aktuelleSchule, aktuellesSchuljahr, res);
            InitAbgangsKlassen(res, aktuellesSchuljahr);
            return res;
        }
        /// <summary>
        /// Creates one node per inventory group and fills it with the members resolved through
        /// GetPersonById; members that resolve to null are left out.
        /// </summary>
        List<Entities.Gruppe> InitGruppen(ref List<MetaKlasse> res, System.Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            using (var context = new ModelDBInventory())
            {
                List<est_Gruppe> lst_Gruppe = context.BU_Gruppe.OrderByDescending(s => s.bezeichnung).ToList();
                // The progress callbacks are called without a null check, so this path needs both
                // non-null.
                setProgressBarMaxValue(lst_Gruppe.Count);
                foreach (var _gruppe in lst_Gruppe)
                {
                    progressBarAction();
                    // Loads the rows linking persons to this group; each row carries a person id
                    // and a PersonArt.
                    List<est_Gruppe_Personen> lst_gp = context.BU_Gruppe_Personen.Where(P => P.gruppe.id == _gruppe.id).ToList();
                    var grp = Mapping.MapGruppe(_gruppe);
                    foreach (var _gpers in lst_gp)
                    {
                        Person p = GetPersonById(_gpers.personid, _gpers.personArt);
                        if (p != null)
                        {
                            // A Praktikant in a group shows the group name as its class label.
                            if (p.personArt == PersonArt.Praktikant) ((Praktikant)p).KlassenKZ = _gruppe.bezeichnung;
                            grp.Personen.Add(p);
                        }
                    }
                    // Groups are read in descending name order and each is inserted at index 0, so
                    // they end up ascending: for "B", "A", inserting B and then A gives [A, B,
                    // ...].
                    res.Insert(0, grp);
                }
            }
            return null;
        }


        /// <summary>
        /// Returns the freshly built Praktikanten node, which InitPraktikanten placed at index 0 of
        /// the otherwise empty list.
        /// </summary>
        public MetaKlasse InitGaeste()
        {
            List<MetaKlasse> res = new List<MetaKlasse>();
            InitPraktikanten(ref res, null, null);
            return res[0];
        }
        void InitKlammerKlassen(List<MetaKlasse> res, string _Schuljahr)
        {
        }
        void InitAbgangsKlassen(List<MetaKlasse> res, InventoryBibliothek.Schuljahr _Schuljahr)
        {
        }
        /// <summary>
        /// Loads the class nodes for the configured host program and returns them sorted by
        /// SortNavigator. schildDualLanmelio and other programs add no classes.
        /// </summary>
        List<MetaKlasse> InitKlassenLazyLoad(ref List<MetaKlasse> res,
                                                       InventoryBibliothek.Schule aktuelleSchule,
                                                       InventoryBibliothek.Schuljahr aktuellesSchuljahr,
                                                       bool lizenzValide,
                                                       System.Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            string KlID = string.Empty;
            Klasse tmpKL = null;
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    using (var context = new ModelDBSVP())
                    {
                        var tmpRes = context.DbKlassen.ToList();
                        int iHilf = 0;
                        foreach (var item in tmpRes)
                        {
                            // progressBarAction runs before the licence check, so with an invalid
                            // licence it is called six times for five classes.
                            progressBarAction();
                            iHilf++;
                            // Without a valid licence the loop stops at the sixth item, so at most
                            // five classes are added.
                            if (!lizenzValide)
                            {
                                if (iHilf > 5)
                                    break;
                            }
                            // Only compares with the previous item's id, so consecutive rows with
                            // the same id yield one class node.
                            if (KlID != item.id.ToString())
                            {
                                tmpKL = new Klasse();
                                KlID = item.id.ToString();
                                tmpKL.Bezeichnung = item.bezeichnung;
                                tmpKL.Id = KlID;
                                tmpKL.Klassenlehrer = GetKlassenLehrer(tmpKL.Id);
                                tmpKL.hasChanges = false;
                                res.Add(tmpKL);
                            }
                        }
                    }
                    break;
                case HostProgramm.schildASV:
                    res = LoadASVKlassenApiOderDB(res, aktuellesSchuljahr, lizenzValide, progressBarAction, setProgressBarMaxValue, ref KlID, ref tmpKL);
                    break;
                case HostProgramm.schildDualLanmelio:
                    break;
                default:
                    break;
            }
            // ToList materialises the lazy ordering from SortNavigator, so its regex work runs
            // here.
            return SortNavigator(res).ToList();
        }
        /// <summary>
        /// Natural sort of node names: digit runs and non-digit runs are padded to the same width
        /// so numbers compare by size. If the list is empty, or something fails, the input order is
        /// returned.
        /// </summary>
        IEnumerable<Entities.MetaKlasse> SortNavigator(IEnumerable<Entities.MetaKlasse> list)
        {
            try
            {
                if (list.Any())
                {
                    // Padding every run to the longest full name guarantees that any single run
                    // fits the width.
                    int maxLen = list.Select(s => s.Bezeichnung.Length).Max();

                    // Digit runs get leading spaces, other runs get char.MaxValue; regex matches
                    // always have at least one character, so s[0] exists.
                    Func<string, char> PaddingChar = s => char.IsDigit(s[0]) ? ' ' : char.MaxValue;

                    // Example with maxLen 3: "5a" gives "  5" plus the padded "a" run, and "10b"
                    // gives " 10" plus the padded "b" run; the space sorts before '1', so "5a"
                    // comes before "10b".
                    return list
                        .Select(s => new
                        {
                            OrgStr = s,
                            SortStr = Regex.Replace(s.Bezeichnung, @"(\d+)|(\D+)",
                                               m => m.Value.PadLeft(maxLen, PaddingChar(m.Value)))
                        })
                        .OrderBy(x => x.SortStr)
                        .Select(x => x.OrgStr);
                }
            }
            catch (Exception ex)
            {
                // The try covers Any and Max only; the ordering runs when the caller enumerates
                // the result, outside this block.
                log.Error(ex);
            }
            return list;
        }

        /// <summary>
        /// Loads ASV classes either from the API or from ModelDBASV, depending on isAPIASV.
        /// Exceptions are logged and the list is returned as far as it got.
        /// </summary>
        private List<MetaKlasse> LoadASVKlassenApiOderDB(List<MetaKlasse> res,
                                                         Schuljahr aktuellesSchuljahr,
                                                         bool lizenzValide,
                                                         Action progressBarAction,
                                                         Action<double> setProgressBarMaxValue,
                                                         ref string KlID,
                                                         ref Klasse tmpKL)
        {
            try
            {
                if (_configurationDatabase.isAPIASV)
                {
                    ASVApiClient.GetApiKlassen klassenRequest = new ASVApiClient.GetApiKlassen(_configurationDatabase.APIURI);
                    // The API request is filtered by SchuleSchuljahrId of the chosen school year.
                    klassenRequest.SchuljahrId = aktuellesSchuljahr.SchuleSchuljahrId;

                    if (klassenRequest.ASVApiRequestGetKlassen() == true)
                    {
                        // On success the API result replaces res entirely; on failure res is
                        // returned unchanged.
                        res = Mapping.MapApiKlassen(klassenRequest.MyKlassen);
                        return res;
                    }
                }
                else
                {
                    using (var context = new ModelDBASV())
                    {
                        // SchuljahrId is filled in GetSchuljahrASV with the schule_schuljahr row
                        // id, which is why it is compared with schule_schuljahr_id here.
                        var tmpRes = context.DbKlassen.Where(k => k.schule_schuljahr_id == aktuellesSchuljahr.SchuljahrId).ToList();
                        int iHilf = 0;
                        // The database path calls both progress callbacks without a null check.
                        setProgressBarMaxValue(tmpRes.Count);
                        foreach (var item in tmpRes)
                        {
                            progressBarAction();
                            iHilf++;
                            if (!lizenzValide)
                            {
                                if (iHilf > 5)
                                    break;
                            }
                            if (KlID != item.id)
                            {
                                tmpKL = new Klasse();
                                KlID = item.id;
                                tmpKL.Id = KlID;
                                // Index is the 1-based position of the row in the query result.
                                tmpKL.Index = iHilf;
                                tmpKL.Bezeichnung = item.klassenname;
                                tmpKL.aktiv_bis = item.aktiv_bis;
                                tmpKL.aktiv_von = item.aktiv_von;
                                tmpKL.Klassenlehrer = GetKlassenLehrer(tmpKL.Id);
                                tmpKL.hasChanges = false;
                                res.Add(tmpKL);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A failing API call or query is only logged; the caller then sorts whatever res
                // holds.
                log.Error(ex);
            }
            return res;
        }


        /// <summary>
        /// Fills one class node with its pupils on demand and sorts them. Group nodes are skipped
        /// because InitGruppen already filled them.
        /// </summary>
        public void InitSchuelerLazyLoad(ref MetaKlasse tmpKL)
        {
            var klasse = tmpKL;
            // Compares the runtime type name as a string, so only an exact Entities.Gruppe
            // instance returns early.
            if (tmpKL.GetType().ToString() == "Entities.Gruppe")
                return;
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    int tmpID = 0;
                    int.TryParse(tmpKL.Id, out tmpID);
                    using (var context = new ModelDBSVP())
                    {
                        var lstSchnK = context.Dbschueler_in_klassen.Where(s => s.klasse_id == tmpID).ToList();
                        int i = 0;
                        int n = lstSchnK.Count;
                        foreach (var schnK in lstSchnK)
                        {
                            i++;
                            // Reports (total, current) for this class, e.g. (25, 1) up to (25,
                            // 25).
                            if (PushStatusBar != null) PushStatusBar(n, i);
                            var sch = Mapping.MapPerson(context.DbSchueler.Where(s => s.id == schnK.schueler_id).FirstOrDefault());
                            sch.KlassenKZ = tmpKL.Bezeichnung;
                            tmpKL.Personen.Add(sch);
                        }
                    }
                    break;
                case HostProgramm.schildASV:
                    InitASVSchuelerundKlassen(tmpKL, klasse);
                    break;
                default:
                    break;
            }
            // Enumerable.OrderBy is stable, so the second call sorts by Name and keeps the Vorname
            // order among equal names.
            tmpKL.Personen = tmpKL.Personen.OrderBy(o => o.Vorname).OrderBy(o => o.Name).ToList();
        }
        /// <summary>
        /// Chooses between the API and the ModelDBASV context for a class's pupils. tmpKL and
        /// klasse refer to the same node when called from InitSchuelerLazyLoad.
        /// </summary>
        void InitASVSchuelerundKlassen(MetaKlasse tmpKL, MetaKlasse klasse)
        {
            if (_configurationDatabase.isAPIASV)
            {
                InitASVSchuelerundKlassenAPI(tmpKL, klasse);
                ASVApiClient.GetApiSchueler schuelerRequest = new ASVApiClient.GetApiSchueler(_configurationDatabase.APIURI);
                schuelerRequest.KlassenID = klasse.Id;

                if (schuelerRequest.ASVApiRequestGetSchuelerDerKlasse() == true)
                {
                    // A successful API call replaces the person list; if it fails, the list stays
                    // as it was and is only sorted by the caller.
                    tmpKL.Personen = Mapping.MapApiSchueler(schuelerRequest.MyPersonen);
                    return;
                }
            }
            else
            {
                InitASVSchuelerundKlassenDB(tmpKL, klasse);

            }
        }

        #region API
        void InitASVSchuelerundKlassenAPI(MetaKlasse tmpKL, MetaKlasse klasse)

        {
            // wurde schon erledigt variable nur zum debugen

        }
        #endregion

        #region DBASV
        /// <summary>
        /// Walks every klassengruppe of the class and adds each pupil enrolled in it, with the
        /// class name as KlassenKZ and the leaver flag set.
        /// </summary>
        void InitASVSchuelerundKlassenDB(MetaKlasse tmpKL, MetaKlasse klasse)
        {

            using (var context = new ModelDBASV())
            {
                foreach (var kg in context.DbKlassenGruppe.Where(s => s.klasse_id == klasse.Id).ToList())
                {
                    var lstSch = context.Dbschueler_schuljahr.Where(s => s.klassengruppe_id == kg.id).ToList();
                    int i = 0;
                    int n = lstSch.Count;
                    foreach (var ssj in lstSch)
                    {
                        i++;
                        // i and n are reset for each klassengruppe, so a class with two groups
                        // reports two runs of progress.
                        if (PushStatusBar != null) PushStatusBar(n, i);
                        var sch = Mapping.MapPerson(context.DbSchueler.Where(s => s.id == ssj.schueler_stamm_id).FirstOrDefault());
                        sch.KlassenKZ = tmpKL.Bezeichnung;

                        // Setzen des Abgängerproperty
                        SetAbgaengerProperty(klasse, sch);

                        tmpKL.Personen.Add(sch);
                    }
                }
            }
        }
        /// <summary>
        /// Marks a pupil as a leaver when the exit date is in a year and month before the month in
        /// which the class's aktiv_bis ends.
        /// </summary>
        private static void SetAbgaengerProperty(MetaKlasse klasse, Schueler sch)
        {
            try
            {
                sch.isAbgaenger = false;
                if (sch.austrittsdatum != null)
                {
                    // Exit dates before year 1901, such as DateTime's default of year 1, are
                    // treated as no exit.
                    if (sch.austrittsdatum.Year >= 1901)
                    {
                        Klasse tmpKl = (Klasse)klasse;
                        // Example: aktiv_bis in month 7 of year Y; an exit in month 2 of Y sets
                        // the flag, an exit in month 7 of Y does not, and an exit in year Y-1
                        // does.
                        if (tmpKl.aktiv_bis.Value.Date.Year > sch.austrittsdatum.Date.Year)
                        {
                            sch.isAbgaenger = true;
                        }
                        else if (tmpKl.aktiv_bis.Value.Date.Year == sch.austrittsdatum.Date.Year)
                        {
                            if (tmpKl.aktiv_bis.Value.Date.Month > sch.austrittsdatum.Date.Month)
                            {
                                sch.isAbgaenger = true;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A null aktiv_bis (via .Value) or a node that is not a Klasse throws here; the
                // pupil is then not a leaver and the error is logged.
                sch.isAbgaenger = false;
                log.Error(ex); ;
            }
        }
        #endregion

        void InitKlassenUndSchueler(List<MetaKlasse> res, string _Schuljahr)
        {
        }

        #region ASVDual
        /// <summary>
        /// Adds one Schule per ASV school master row to _listSchulen, so InitSchulen must have
        /// created the list first.
        /// </summary>
        void InitSchulenASVundDual()
        {
            using (var context = new ModelDBASV())
            {
                // The row with id "sys" is excluded from the list.
                foreach (var item in context.Dbschule_stamm.Where(s => s.id != "sys").ToList())
                {
                    InventoryBibliothek.Schule s = new InventoryBibliothek.Schule();
                    s.Bezeichnung = item.schulart_kurzform;
                    s.Id = item.id;
                    s.Dienststellenname = item.schulart_kurzform;
                    s.wl_schulart_asv_id = item.wl_schulart_asv_id;
                    // Only the first schule_schuljahr row of a school is kept; a school without
                    // any such row is logged and skipped.
                    var tmp1 = context.Dbschule_schuljahr.Where(x => x.schule_stamm_id == s.Id).FirstOrDefault();
                    if (tmp1 == null)
                    {
                        log.Error("Schule ohne Schuljahr gefunden: " + s.Bezeichnung);
                        continue;
                    }
                    s.SchuleSchuljahrID = tmp1.id;
                    s.SchuljahrID = tmp1.schuljahr_id;
                    _listSchulen.Add(s);
                }
            }
        }
        #endregion

        List<InventoryBibliothek.Schule> _listSchulen;
        /// <summary>
        /// Rebuilds _listSchulen on every call. Only schildASV fills it; the other listed host
        /// programs get an empty list, and an unknown one throws NotSupportedException.
        /// </summary>
        public List<InventoryBibliothek.Schule> InitSchulen()
        {
            _listSchulen = new List<InventoryBibliothek.Schule>();
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schildASV:
                    // Aufruf API / Trennung Standalone / verteilt!!!
                    ASVCheckApiOrDB();
                    return _listSchulen;
                case HostProgramm.schild:
                case HostProgramm.standAlone:
                case HostProgramm.schildDual:
                case HostProgramm.schildDualLanmelio:
                    return _listSchulen;
                default:
                    log.Error("InitSchulen Keine Daten verfügbar...");
                    throw new NotSupportedException("sv unbekannt");
            }
        }

        /// <summary>
        /// Fills _listSchulen from the API when isAPIASV is set, otherwise from the database. A
        /// failed API request leaves the empty list from InitSchulen.
        /// </summary>
        private void ASVCheckApiOrDB()
        {
            if (_configurationDatabase.isAPIASV)
            {
                ASVApiClient.GetApiSchulen schulenRequest = new ASVApiClient.GetApiSchulen(_configurationDatabase.APIURI);

                if (schulenRequest.ASVApiRequestGetSchulen() == true)
                {
                    _listSchulen = Mapping.MapApiSchulen(schulenRequest.MySchulen);
                    return;
                }
            }
            else
            {
                InitSchulenASVundDual();
            }
        }


        #region Datensatz Struktur
        // Datensätze
        public List<InventoryBibliothek.Schuljahr> InitSchuljahr(InventoryBibliothek.Schule schu)
        {
            // Stored for GetKlassebyId, which filters classes by this school's SchuleSchuljahrID.
            aktuelleSchule = schu;
            List<InventoryBibliothek.Schuljahr> ret = new List<Schuljahr>();
            // This default year, named after the current calendar year, is returned only for
            // schildDualLanmelio.
            InventoryBibliothek.Schuljahr tmpschj = new Schuljahr();
            tmpschj.Bezeichnung = DateTime.Now.Year.ToString(); ;
            tmpschj.Id = "1";
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schild:
                    using (var context = new ModelDBSVP())
                    {
                        // schild returns every school year in the table, independent of the given
                        // school.
                        foreach (var item in context.DbSchuljahre)
                        {
                            tmpschj = new InventoryBibliothek.Schuljahr();
                            tmpschj.Bezeichnung = item.schuljahr.ToString();
                            tmpschj.Id = item.id.ToString();
                            ret.Add(tmpschj);
                        }
                        return ret;
                    }
                // For ASV the list comes from API_GetSchuljahrASV and can be null when the API
                // request fails, which this method then returns.
                case HostProgramm.schildASV:
                    // Aufruf API / Trennung Standalone / verteilt!!!
                    ret = API_GetSchuljahrASV(schu);


                    break;
                case HostProgramm.schildDualLanmelio:
                    ret.Add(tmpschj);
                    break;
                default:
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Chooses API or database for the school years of a school. A null school falls back to
        /// the first entry of _listSchulen, which needs InitSchulen to have filled it.
        /// </summary>
        private List<Schuljahr> API_GetSchuljahrASV(InventoryBibliothek.Schule schu)
        {
            if (_configurationDatabase.isAPIASV)
            {
                // First throws when _listSchulen is empty.
                if (schu == null)
                    schu = _listSchulen.First();

                ASVApiClient.GetApiSchuljahre schuljahreRequest = new ASVApiClient.GetApiSchuljahre(_configurationDatabase.APIURI, _configurationDatabase.APIToken);
                schuljahreRequest.SchulestammId = schu.Id;

                if (schuljahreRequest.ASVApiRequestGetSchuljahre() == true)
                {
                    return Mapping.MapApiSchuljahre(schuljahreRequest.MySchuljahre);
                }
            }
            else
            {
                return GetSchuljahrASV(schu);

            }
            return null;
        }

        /// <summary>
        /// Builds one Schuljahr per schule_schuljahr row of the school, taking name and Id from the
        /// linked school year.
        /// </summary>
        private List<Schuljahr> GetSchuljahrASV(InventoryBibliothek.Schule schu)
        {
            if (schu == null)
                schu = _listSchulen.First();
            List<Schuljahr> ret = new List<Schuljahr>();

            using (var context = new ModelDBASV())
            {
                foreach (var item in context.Dbschule_schuljahr.Where(x => x.schule_stamm_id == schu.Id).ToList())
                {
                    var tmp = context.DbSchuljahre.Where(s1j => s1j.id == item.schuljahr_id).FirstOrDefault();
                    Schuljahr s = new InventoryBibliothek.Schuljahr();
                    s.Bezeichnung = tmp.kurzform;
                    s.Id = tmp.id;
                    // SchuljahrId holds the schule_schuljahr row id, the value
                    // LoadASVKlassenApiOderDB filters classes by.
                    s.SchuljahrId = item.id;
                    ret.Add(s);
                }
            }
            return ret;
        }
        #endregion
        #region Detailinformationen in Klassen
        /// <summary>
        /// Looks up a class in the school year of the school last passed to InitSchuljahr. Returns
        /// null when nothing matches or the host program is not schildASV.
        /// </summary>
        public Entities.Klasse GetKlassebyId(string KlassenId)
        {
            string zw = string.Empty;
            Entities.Klasse kl = null;
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.schildASV:
                    using (var context = new ModelDBASV())
                    {
                        // Both the id and the school's SchuleSchuljahrID must match, so a class
                        // from another school year is not found.
                        var tmp1 = context.DbKlassen.FirstOrDefault(k => k.schule_schuljahr_id == aktuelleSchule.SchuleSchuljahrID && k.id == KlassenId);
                        if (tmp1 == null) return null;
                        kl = new Entities.Klasse();
                        kl.Id = tmp1.id;
                        kl.Bezeichnung = tmp1.klassenname;
                    }
                    break;
                default:
                    break;
            }
            return kl;
        }
        /// <summary>
        /// Only standAlone is handled: the pupil's first class membership row leads to the class.
        /// Anything else, or a miss at either step, returns null.
        /// </summary>
        public Entities.Klasse GetKlassebyPersonenId(string PersonenId)
        {
            switch (ConfigurationDatabase.GetSVPrg())
            {
                case HostProgramm.standAlone:
                    using (var context = new ModelDBStandalone())
                    {
                        // The ids are compared as strings, so PersonenId must be written exactly
                        // as the stored id converts with ToString.
                        var tmp = context.Dbschueler_in_klassen.FirstOrDefault(k => k.schueler_id.ToString() == PersonenId);
                        if (tmp != null)
                        {
                            var kl = context.DbKlassen.FirstOrDefault(k => k.id.ToString() == tmp.klasse_id);
                            if (kl != null)
                            {
                                var ret = new Entities.Klasse();
                                ret.Bezeichnung = kl.bezeichnung;
                                ret.Id = kl.id.ToString();
                                return ret;
                            }
                        }
                    }
                    break;
                default:
                    return null;
            }
            return null;
        }


        #endregion
        #region Import Export Tabellen
        public void SchuelerImportToDBBasis(DataTable schimp)
        {
        }
        public void SchuelerUpdateToDBSync(DataTable schimp)
        {
        }
        public void SchuelerImportToDBBasisASV(DataTable schimp)
        {

        }
        public void SchuelerUpdateToDBSyncASV(DataTable schimp)
        {

        }
        public void LehrerImportToDBBasis(DataTable schimp)
        {
        }
        public void BestandImportToDBBasis(System.Data.DataTable schimp)
        {
            // Hands the table to the Atlantis importer together with the container from
            // SetContainer and the PushStatusBar callback.
            EFDBConnection.Import.ExcelImportAtlantis sim = new Import.ExcelImportAtlantis(_container, PushStatusBar);
            sim.BestandImportToDBBasis(schimp);

        }

        public void BestandImportToDBBasisSK(System.Data.DataTable schimp)
        {
            // Same as BestandImportToDBBasis but uses the Schulkartei importer.
            Import.ExcelImportSchulkartei sim = new Import.ExcelImportSchulkartei(_container, PushStatusBar);
            sim.BestandImportToDBBasis(schimp);
        }

        public void KlasseSchImportToDBBasis(System.Data.DataTable schimp)
        {
            // Class and pupil import through the Atlantis importer, with the same container and
            // progress callback.
            Import.ExcelImportAtlantis sim = new Import.ExcelImportAtlantis(_container, PushStatusBar);
            sim.KlasseSchImportToDBBasis(schimp);
        }

        public void LehrerImportToDBBasisSync(DataTable dataTable)
        {
        }

        public bool SchuelerUpdateToDBSyncSaxSVS(string filepath, string jahrgang)
        {
            return false;

        }

        public bool SchuelerUpdateToDBSyncSaxSVSmini(string filepath)
        {
            return false;
        }
        #endregion
    }
}
