/*
 * Serves person, class and group data for a navigator, and imports student and teacher data into a
 * standalone database from XML files or DataTables. Reads open short-lived ModelDBStandalone or
 * ModelDBInventory contexts and map rows into entity objects. The navigator is built by putting
 * groups, a Praktikanten node and a Lehrer group in front of a naturally sorted class list. The
 * student import paths clear classes and memberships, rebuild them, and move departed students who
 * are still referenced by inventory or lending data into an "Abgang" class. Calls share three
 * pieces of state: the progress callback, the Unity container that must be set before imports that
 * resolve services, and the membership list that the full XML reader fills and its sync method
 * writes.
 */
namespace EFDBConnection.GetData
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Reflection;
    using System.Xml;
    using System.Xml.XPath;

    using Entities;
    using EFDBConnection.Import;
    using InventoryBibliothek;
    using static InventoryBibliothek.helpers;

    using InventoryDBLib;

    using InterfacesService;

    using log4net;

    using Unity;

    using EFEntities;

    using PersonArt = EFEntities.PersonArt;
    using Schueler = Entities.Schueler;

    using System.Windows;
    using System.Data.Entity.SqlServer;
    using System.Data.Entity;
    using Schule = InventoryBibliothek.Schule;

    /// <summary>
    /// Implements IPersonenService on the standalone tables. Callers may set PushStatusBar to
    /// receive (total, current) progress pairs during long loops.
    /// </summary>
    public class PersonServiceSax : InterfacesService.IPersonenService
    {

        /// <summary>
        /// Set only by the second constructor; the parameterless constructor leaves it null.
        /// </summary>
        private readonly ConfigurationDatabase _configurationDatabase;

        /// <summary>
        /// Must be set through SetContainer before SchuelerUpdateToDBSync or
        /// LehrerImportToDBBasisSync runs, because both resolve ILernmittelService from it. The
        /// Excel import delegates also receive it. Both constructors leave it null.
        /// </summary>
        private IUnityContainer _container;

        /// <summary>
        /// Replaced with a new empty list on every call to InitSchulen.
        /// </summary>
        private List<Schule> _listSchulen;

        /// <summary>
        /// Stored by InitSchuljahr from its argument.
        /// </summary>
        private Schule aktuelleSchule;

        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Backing field of PushStatusBar. Every caller in this class checks it for null first, so
        /// progress reporting is optional.
        /// </summary>
        private Action<int, int> pushStatusBar;

        /// <summary>
        /// Membership rows that ReadXMLSchuelerSaxSVS builds in step with the students it returns.
        /// That method clears the list on entry, and SchuelerUpdateToDBSyncSaxSVS inserts its
        /// contents. Within one instance the read must therefore run before the insert, and a later
        /// read replaces what an earlier one left.
        /// </summary>
        private List<SAschueler_klassen> lsik = new List<SAschueler_klassen>();

        public PersonServiceSax()
        {

        }

        public PersonServiceSax(ConfigurationDatabase configurationDatabase)
        {
            this._configurationDatabase = configurationDatabase;
        }

        public void SetContainer(IUnityContainer cont)
        {
            this._container = cont;
        }

        /// <summary>
        /// Sorts by a key in which every run of digits and every run of non-digits in Bezeichnung
        /// is left-padded to maxLen, the length of the longest Bezeichnung. Digit runs are padded
        /// with spaces and other runs with char.MaxValue. With maxLen 3, "5b" becomes two spaces,
        /// "5", two char.MaxValue and "b", while "10a" becomes one space, "10", two char.MaxValue
        /// and "a". Number parts of equal position are therefore right-aligned when compared. An
        /// empty list, or an exception while computing maxLen, returns the input unchanged.
        /// </summary>
        private IEnumerable<MetaKlasse> SortNavigator(IEnumerable<MetaKlasse> list)
        {
            try
            {
                if (list.Any())
                {
                    int maxLen = list.Select(s => s.Bezeichnung.Length).Max();

                    // Only the first character of a matched run is tested. Because of the regex
                    // alternation, that character is a digit exactly when the whole run is digits.
                    Func<string, char> PaddingChar = (s) => (char.IsDigit(s[0]) ? ' ' : char.MaxValue);

                    return list.Select(s => new
                    {
                        OrgStr = s,
                        SortStr = System.Text.RegularExpressions.Regex.Replace(s.Bezeichnung, @"(\d+)|(\D+)",
                        m => m.Value.PadLeft(maxLen, PaddingChar(m.Value)))
                    })
                          .OrderBy(x => x.SortStr)
                          .Select(x => x.OrgStr);
                }
            }
            catch (Exception exx)
            {
                log.Error(exx);
            }


            return list;

        }

        // gibt die Klassen der Schule zurück
        private List<MetaKlasse> InitKlassenLazyLoad(ref List<MetaKlasse> res, Schule aktuelleSchule, Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction)
        {
            var counter = "";
            Klasse klasse = null;
            int tmpCount = 0;

            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SaxSVS)
            {
                using (ModelDBStandalone DBSax = new ModelDBStandalone())
                {
                    var klassenList = DBSax.DbKlassen.ToList();
                    var count = 0;
                    foreach (var item in klassenList)
                    {
                        tmpCount += 1;
                        // Progress is reported before the license cap is checked, so with an
                        // invalid license the callback still sees the full table count as its
                        // total.
                        if (PushStatusBar != null)
                        {
                            PushStatusBar(klassenList.Count, tmpCount);
                        }
                        count++;

                        // With an unlicensed run the loop breaks once count reaches 6, so only the
                        // first five rows are read. For example, seven classes yield five Klasse
                        // objects.
                        if (!lizenzValide)
                        {
                            if (count > 5)
                            {
                                break;
                            }
                        }
                        // counter holds the previous row's id, so a row whose id equals the one
                        // just before it adds no second Klasse.
                        if (counter.ToString() != item.id)
                        {
                            klasse = new Klasse();

                            counter = item.id;

                            klasse.Id = counter.ToString();
                            // Index is the 1-based position of the row in the table, counting
                            // skipped duplicates as well.
                            klasse.Index = count;
                            klasse.Bezeichnung = item.bezeichnung;
                            // GetKlassenLehrer returns null, so every class built here has no
                            // Klassenlehrer.
                            klasse.Klassenlehrer = this.GetKlassenLehrer(klasse.Id);

                            klasse.hasChanges = false;

                            res.Add(klasse);
                        }
                    }
                }
            }

            // The sort runs over res as it is after the loop.
            return SortNavigator(res).ToList();
        }

        private void InitKlassenUndSchueler(List<MetaKlasse> res, string _Schuljahr)
        {
        }

        /// <summary>
        /// A null or empty id returns null at once. Otherwise every 'ß' in the id is replaced by
        /// '-' before the lookup, so "12ß3" is searched as "12-3". A miss returns null.
        /// </summary>
        public Schueler GetSchuelerById(string Id)
        {
            if (string.IsNullOrEmpty(Id))
                return null;

            using (ModelDBStandalone Context = new ModelDBStandalone())
            {
                string correctedID = Id.Replace('ß', '-');
                var schueler = Context.DbSchueler.Where(i => i.id == correctedID).FirstOrDefault();
                if (schueler != null)
                {
                    return Mapping.MapPerson(schueler);
                }
            }
            return null;
        }

        /// <summary>
        /// Passes straight through to GetPersonById; no school-year condition is applied.
        /// </summary>
        public Person GetPersonByIdoSJahr(string personid, PersonArt personart)
        {
            return this.GetPersonById(personid, personart);
        }

        /// <summary>
        /// Looks up one person in the store that matches personArt: teachers and students in
        /// ModelDBStandalone, Praktikanten in BU_Praktikant of ModelDBInventory. A miss,
        /// PersonArt.Exkursion or any other kind returns null. InitGruppen resolves every group
        /// member through this method.
        /// </summary>
        public Person GetPersonById(string idLeihnehmer, PersonArt personArt)
        {
            switch (personArt)
            {
                case PersonArt.Lehrer:
                    using (ModelDBStandalone Context = new ModelDBStandalone())
                    {
                        var lehrer = Context.DbLehrer.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (lehrer != null)
                        {
                            return Mapping.MapPerson(lehrer);
                        }
                    }

                    break;
                case PersonArt.Schueler:
                    using (ModelDBStandalone Context = new ModelDBStandalone())
                    {
                        var Schueler = Context.DbSchueler.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (Schueler != null)
                        {
                            // Students also receive KlassenKZ from their first class membership
                            // through GetKlassebyPersonenId, which opens its own context. Without
                            // a membership, KlassenKZ is null.
                            Entities.Schueler tmp = Mapping.MapPerson(Schueler);
                            Entities.Klasse klasse = GetKlassebyPersonenId(Schueler.id);
                            tmp.KlassenKZ = (klasse != null ? klasse.Bezeichnung : null);
                            return tmp;
                        }
                    }
                    break;
                case PersonArt.Praktikant:
                    using (ModelDBInventory Context = new ModelDBInventory())
                    {
                        var Praktikant = Context.BU_Praktikant.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                        if (Praktikant != null)
                        {
                            return Mapping.MapPerson(Praktikant);
                        }
                    }
                    break;
                case PersonArt.Exkursion:
                    // nicht möglich in SaxSVSmini
                    return null;
                default:
                    return null;
            }
            return null;
        }

        /// <summary>
        /// Matches on ausweisnr instead of id. The first row returned wins, and no match gives
        /// null.
        /// </summary>
        public Schueler GetSchuelerByIdAusweis(string Id)
        {
            using (ModelDBStandalone Context = new ModelDBStandalone())
            {
                var schueler = Context.DbSchueler.Where(i => i.ausweisnr == Id).FirstOrDefault();
                if (schueler != null)
                {
                    return Mapping.MapPerson(schueler);
                }
            }
            return null;
        }

        public Lehrer GetLehrerById(string Id)
        {
            using (ModelDBStandalone Context = new ModelDBStandalone())
            {
                var lehrer = Context.DbLehrer.Where(i => i.id == Id).FirstOrDefault();
                if (lehrer != null)
                {
                    return Mapping.MapPerson(lehrer);
                }
            }
            return null;
        }

        /// <summary>
        /// Callers invoke it as (total, current). Some loops pass the counter before incrementing
        /// it and others after, so the first reported position is 0 in some imports and 1 in
        /// others.
        /// </summary>
        public Action<int, int> PushStatusBar
        {
            get
            {
                return this.pushStatusBar;
            }

            set
            {
                this.pushStatusBar = value;
            }
        }

        /// <summary>
        /// Appends the students of one class to tmpKL.Personen, then sorts that list. Each student
        /// is mapped from DbSchueler, and the foreign-language ids and religion-participation
        /// values are copied from the membership row. Students already in Personen are kept, so a
        /// second call for the same class adds them again. The method changes the object through
        /// the ref parameter but never replaces it.
        /// </summary>
        public void InitSchuelerLazyLoad(ref MetaKlasse tmpKL)
        {
            {
                var klasse = tmpKL;

                // Groups are recognised by their runtime type name and left untouched, including
                // the sort at the end.
                if (tmpKL.GetType().ToString() == "Entities.Gruppe")
                    return;

                int tmpCount = 0;

                // Only HostProgramm.SaxSVS loads students. Other host programs still reach the
                // sort below.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SaxSVS)
                {

                    using (ModelDBStandalone Context = new ModelDBStandalone())
                    {
                        var wertelisteSpr = Context.DBwerteliste.ToList();

                        // Compares the stored klasse_id as a string with klasse.Id, so every
                        // membership row of the class is read.
                        var sch_in_klasse = Context.Dbschueler_in_klassen.Where(s => s.klasse_id.ToString() == klasse.Id).ToList();

                        foreach (var item in sch_in_klasse)
                        {
                            tmpCount += 1;
                            try
                            {
                                // The total is the number of membership rows, and the position is
                                // 1-based because tmpCount is incremented first.
                                if (PushStatusBar != null)
                                {
                                    PushStatusBar(sch_in_klasse.Count, tmpCount);
                                }
                                // One query per membership row. A membership whose student row is
                                // missing is skipped without an error.
                                var dbperson = Context.DbSchueler.Where(s => s.id == item.schueler_id).FirstOrDefault();
                                if (dbperson != null)
                                {
                                    Schueler tmpsch = Mapping.MapPerson(dbperson);
                                    tmpsch.Sprache1 = item.fremdsprache1_id;
                                    tmpsch.Sprache2 = item.fremdsprache2_id;
                                    tmpsch.Sprache3 = item.fremdsprache3_id;

                                    // Every student loaded here gets the same fixed confession
                                    // entry instead of a stored value.
                                    tmpsch.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = "keine Religionszugehörigkeit", Id = "702" };
                                    tmpsch.ReliHJ1 = item.teilnahme_ru_hj_1;
                                    tmpsch.ReliHJ2 = item.teilnahme_ru_hj_2;


                                    tmpsch.KlassenKZ = tmpKL.Bezeichnung;
                                    tmpKL.Personen.Add(tmpsch);
                                }

                            }
                            catch (Exception ex)
                            {

                                // An exception for one student is logged and the loop goes on, so
                                // only that student is missing from Personen.
                                log.Error(ex);
                            }
                        }
                    }
                }

                // LINQ's OrderBy is stable, so sorting by Vorname and then by Name orders by Name
                // with Vorname breaking ties. For example, "B, Anna", "A, Zoe" and "A, Max" come
                // out as "A, Max", "A, Zoe", "B, Anna".
                tmpKL.Personen = new List<Person>(tmpKL.Personen.OrderBy(o => o.Vorname).OrderBy(o => o.Name));

            }
        }


        /// <summary>
        /// Always returns null.
        /// </summary>
        private Lehrer GetKlassenLehrer(string IdKlasse)
        {
            return null;
        }

        /// <summary>
        /// Returns only the Praktikanten node, and only under SaxSVS, because
        /// InitKlassenUndSchueler has an empty body. The Schuljahr argument does not change the
        /// result.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahr(string Schuljahr)
        {
            List<MetaKlasse> res = new List<MetaKlasse>();

            this.InitPraktikanten(ref res);

            this.InitKlassenUndSchueler(res, Schuljahr);

            return res;
        }

        /// <summary>
        /// Builds a Gruppe "Lehrer" with Id "1" holding every stored teacher mapped to a Person.
        /// Under any host program other than SaxSVS the group is still inserted, but empty.
        /// </summary>
        private void InitLehrer(Schule aktuelleSchule, Schuljahr aktuellesSchuljahr, List<MetaKlasse> res)
        {
            Gruppe grp = new Gruppe();
            grp.Bezeichnung = "Lehrer";
            grp.Id = "1";

            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SaxSVS)
            {
                using (var DBSax = new ModelDBStandalone())
                {
                    var listlehrer = DBSax.DbLehrer.OrderBy(o => o.vorname).OrderBy(s => s.name).ToList();

                    foreach (var item in listlehrer)
                    {
                        var tmpleh = Mapping.MapPerson(item);
                        grp.Personen.Add(tmpleh);
                    }
                }
            }
            grp.hasChanges = false;

            // Inserting at index 0 puts the teacher group at the head of the navigator.
            // GetNavigatorSchuljahrLazyLoad relies on this because it calls this method last.
            res.Insert(0, grp);
        }

        /// <summary>
        /// Creates the Praktikanten node. Only under SaxSVS is it filled and put in front of res;
        /// otherwise res is unchanged.
        /// </summary>
        private void InitPraktikanten(ref List<MetaKlasse> res)
        {
            Klasse tmpKL = new Klasse();



            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SaxSVS)
            {
                handlePraktikanten(res, tmpKL);
            }
        }

        /// <summary>
        /// Fills the node with every BU_Praktikant row and copies each row's konfession string into
        /// KonfessKnz.Id. The node has Id "PraktikantenMaster", Index 1 and the shared display name
        /// from InventoryDBLib.helper.
        /// </summary>
        private static void handlePraktikanten(List<MetaKlasse> res, Klasse tmpKL)
        {
            using (var dbInventory = new ModelDBInventory())
            {
                // Inserting before the fields are set makes no difference, since res holds the
                // same object that is filled below.
                res.Insert(0, tmpKL);

                tmpKL.Bezeichnung = InventoryDBLib.helper.hlpNamePraktikantenKnoten;
                tmpKL.Id = "PraktikantenMaster";
                tmpKL.Index = 1;
                foreach (est_praktikant item in dbInventory.BU_Praktikant.ToList())
                {
                    Praktikant temp = Mapping.MapPerson(item);
                    temp.KonfessKnz.Id = item.konfession;
                    tmpKL.Personen.Add(temp);
                }
            }
        }

        /// <summary>
        /// Uses the school and year held by ConfigurationDatabase and treats the license as valid,
        /// so the five-class cap never applies.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            return this.GetNavigatorSchuljahrLazyLoad(ConfigurationDatabase.aktuelleSchule, ConfigurationDatabase.aktuellesSchuljahr, true, progressBarAction, setProgressBarMaxValue);
        }

        /// <summary>
        /// Builds the navigator in four steps and calls progressBarAction before each one. Groups,
        /// the Praktikanten node and the Lehrer group are each inserted at index 0, so the final
        /// order is Lehrer, Praktikanten, groups, then the sorted classes.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Schule aktuelleSchule, Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            List<MetaKlasse> res = new List<MetaKlasse>();

            progressBarAction();
            // The sorted copy replaces res. The ref argument held the unsorted classes only until
            // this assignment.
            res = this.InitKlassenLazyLoad(ref res, aktuelleSchule, aktuellesSchuljahr, lizenzValide, progressBarAction);
            progressBarAction();
            this.InitGruppen(ref res);
            progressBarAction();
            this.InitPraktikanten(ref res);
            progressBarAction();
            this.InitLehrer(aktuelleSchule, aktuellesSchuljahr, res);

            return res;
        }

        /// <summary>
        /// Reads groups from BU_Gruppe in descending bezeichnung order and inserts each at index 0,
        /// so they end up ascending. Groups "A", "B" and "C" are read as C, B, A, and inserting
        /// each at the front leaves A, B, C. The return value is always null; the result is in res.
        /// </summary>
        private List<Gruppe> InitGruppen(ref List<MetaKlasse> res)
        {
            using (var dbInventory = new ModelDBInventory())
            {
                var inv_gruppen = dbInventory.BU_Gruppe.OrderByDescending(s => s.bezeichnung).ToList();

                foreach (var invg in inv_gruppen)
                {
                    // Members come from BU_Gruppe_Personen by group id, one query per group.
                    var gruppen_personen = dbInventory.BU_Gruppe_Personen.Where(P => P.gruppe.id == invg.id).ToList();

                    Entities.Gruppe gruppe = Mapping.MapGruppe(invg);

                    foreach (var gruppePerson in gruppen_personen)
                    {
                        // Each member is resolved through GetPersonById with its stored personArt.
                        // Members that resolve to null, such as Exkursion entries or ids with no
                        // row, are left out.
                        var person = GetPersonById(gruppePerson.personid, gruppePerson.personArt);

                        if (person != null)
                        {
                            gruppe.Personen.Add(person);
                        }
                    }

                    res.Insert(0, gruppe);
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the Praktikanten node on its own. Under any host program other than SaxSVS, res
        /// stays empty and res[0] throws ArgumentOutOfRangeException.
        /// </summary>
        public Entities.MetaKlasse InitGaeste()
        {
            List<Entities.MetaKlasse> res = new List<MetaKlasse>();

            this.InitPraktikanten(ref res);

            return res[0];
        }

        private void InitAbgangsKlassen(List<MetaKlasse> res, string _Schuljahr)
        {
        }


        /// <summary>
        /// Always yields a new empty list, which is also kept in _listSchulen.
        /// </summary>
        public List<Schule> InitSchulen()
        {
            this._listSchulen = new List<Schule>();

            return this._listSchulen;
        }

        /// <summary>
        /// Returns exactly one Schuljahr with Id "1" and also stores the given school in
        /// aktuelleSchule.
        /// </summary>
        public List<Schuljahr> InitSchuljahr(Schule schu)
        {

            using (ModelDBStandalone DBSax = new ModelDBStandalone())
            {
                // SchuelerUpdateToDBSyncSaxSVS writes the "SaxSVSJahrgang" entry with the imported
                // jahrgang as wl_kuerzel. Without that entry, Bezeichnung falls back to the
                // current calendar year as text.
                var sJahr = DBSax.DBwerteliste.Where(s => s.wl_schluessel == "SaxSVSJahrgang").FirstOrDefault();
                this.aktuelleSchule = schu;
                var results = new List<Schuljahr>();
                Schuljahr tmpj = new Schuljahr();
                if (sJahr == null)
                {
                    tmpj.Bezeichnung = DateTime.Now.Year.ToString();
                }
                else
                {
                    tmpj.Bezeichnung = sJahr.wl_kuerzel;
                }

                tmpj.Id = "1";

                results.Add(tmpj);
                return results;

            }
        }

        /// <summary>
        /// Delegates to InitSchuljahr, so it also sets aktuelleSchule.
        /// </summary>
        private List<Schuljahr> GetSchuljahrASV(Schule schu)
        {
            return InitSchuljahr(schu);
        }

        /// <summary>
        /// Returns a Klasse with only Id and Bezeichnung set; index, teacher and Personen keep
        /// their defaults. A missing row, or any host program other than SaxSVS, gives null.
        /// </summary>
        public Klasse GetKlassebyId(string KlassenId)
        {
            var counter = string.Empty;
            Klasse klasse = null;

            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SaxSVS)
            {
                using (ModelDBStandalone DBSax = new ModelDBStandalone())
                {

                    // The stored id is compared as a string, matching how other lookups here treat
                    // class ids.
                    var tmpKlasse = DBSax.DbKlassen.Where(k => k.id.ToString() == KlassenId).FirstOrDefault();
                    if (tmpKlasse == null)
                        return null;
                    klasse = new Klasse();


                    counter = tmpKlasse.id;

                    klasse.Id = counter.ToString();
                    klasse.Bezeichnung = tmpKlasse.bezeichnung;

                }
            }

            return klasse;
        }

        /// <summary>
        /// Follows the student's first membership row to the class it names. No membership, or a
        /// klasse_id with no matching class, gives null. When a student has several memberships,
        /// only the first one returned is used.
        /// </summary>
        public Klasse GetKlassebyPersonenId(string PersonenId)
        {
            {
                using (ModelDBStandalone DBSax = new ModelDBStandalone())
                {
                    SAschueler_klassen tmp = DBSax.Dbschueler_in_klassen.Where(k => k.schueler_id.ToString() == PersonenId).FirstOrDefault();
                    if (tmp != null)
                    {
                        SAklassen tmpKlasse = DBSax.DbKlassen.Where(k => k.id.ToString() == tmp.klasse_id).FirstOrDefault();
                        if (tmpKlasse != null)
                        {
                            Klasse kl = new Klasse();
                            kl.Bezeichnung = tmpKlasse.bezeichnung;
                            kl.Id = tmpKlasse.id.ToString();
                            return kl;
                        }
                    }

                }

                return null;
            }
        }

        /// <summary>
        /// Sets a membership's language and religion fields from a DataRow, but only for columns
        /// the table has. Each text value is turned into a werteliste id by FindIDReligion or
        /// FindIDSprache. Without a Sprache column, that language field stays unset.
        /// </summary>
        private void SetSracheKonfess(List<SAwerteliste> wertelisteSpr, List<SAwerteliste> wertelisteRel, DataRow item, SAschueler_klassen tmpsink)
        {
            if (item.Table.Columns.Contains("konfesshj1id"))
            {
                tmpsink.teilnahme_ru_hj_1 = this.FindIDReligion(wertelisteRel, item["konfesshj1id"].ToString());
            }

            // The second half-year copies the first, under the same konfesshj1id check. Without
            // that column, both religion fields stay unset.
            if (item.Table.Columns.Contains("konfesshj1id"))
            {
                tmpsink.teilnahme_ru_hj_2 = tmpsink.teilnahme_ru_hj_1;
            }

            if (item.Table.Columns.Contains("Sprache1"))
            {
                tmpsink.fremdsprache1_id = this.FindIDSprache(wertelisteSpr, item["Sprache1"].ToString());
            }

            if (item.Table.Columns.Contains("Sprache2"))
            {
                tmpsink.fremdsprache2_id = this.FindIDSprache(wertelisteSpr, item["Sprache2"].ToString());
            }

            if (item.Table.Columns.Contains("Sprache3"))
            {
                tmpsink.fremdsprache3_id = this.FindIDSprache(wertelisteSpr, item["Sprache3"].ToString());
            }
        }

        /// <summary>
        /// Compares the text case-insensitively with each entry's long name, short name, schluessel
        /// and kuerzel, in that order. It returns the first matching entry's wl_werteliste_id as a
        /// string, so list order decides between entries that both match. If nothing matches,
        /// including when the list is empty, a fixed fallback id is returned, so the result is
        /// never empty.
        /// </summary>
        private string FindIDReligion(List<SAwerteliste> werteliste, string fremdsprache1_id)
        {
            string res = string.Empty;

            foreach (var item in werteliste)
            {
                if (item.wl_lang_bezeichnung.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
                if (item.wl_kurz_bezeichnung.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
                if (item.wl_schluessel.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
                if (item.wl_kuerzel.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
            }

            if(res==string.Empty)
            {
                res = "9816";
            }

            return res;
        }


        /// <summary>
        /// Uses the same matching as FindIDReligion but has its own fixed fallback id. With an
        /// entry whose short name is "E" and whose id is 12, both "e" and "E" return "12".
        /// </summary>
        private string FindIDSprache(List<SAwerteliste> werteliste, string fremdsprache1_id)
        {
            string res = string.Empty;

            foreach (var item in werteliste)
            {
                if (item.wl_lang_bezeichnung.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
                if (item.wl_kurz_bezeichnung.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
                if (item.wl_schluessel.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
                if (item.wl_kuerzel.ToLower() == fremdsprache1_id.ToLower()) { res = item.wl_werteliste_id.ToString(); break; }
            }

            if (res == string.Empty)
            {
                res = "855";
            }

            return res;
        }

        /// <summary>
        /// Lists the werteliste entries of werte typ 39, which SchuelerUpdateToDBSync labels
        /// sprachfolge, as pairs of id text and long name. Unlike GetRegligionsunterricht,
        /// exceptions are passed on to the caller.
        /// </summary>
        public List<Entities.ListeMapKeyValue> GetSprachfolge()
        {
            List<Entities.ListeMapKeyValue> res = new List<ListeMapKeyValue>();
            {
                using (ModelDBStandalone sax = new ModelDBStandalone())
                {
                    var sprachfolge = sax.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 39).ToList();
                    foreach (var item in sprachfolge)
                    {
                        Entities.ListeMapKeyValue tmp = new Entities.ListeMapKeyValue();
                        tmp.Bezeichnung = item.wl_lang_bezeichnung;
                        tmp.Id = item.wl_werteliste_id.ToString();

                        res.Add(tmp);
                    }
                }

                return res;
            }
        }

        /// <summary>
        /// Maps free text from the XML to a Sprachfolge id. For example, "Engl" matches an entry
        /// named "Englisch" because the lower-cased name contains "engl". An entry with an empty
        /// Bezeichnung matches any non-empty text.
        /// </summary>
        private string FindSprachfolge(string innerText, List<Entities.ListeMapKeyValue> listSprach)
        {
            if (innerText == "")
            {
                return "";
            }

            foreach (var item in listSprach)
            {
                // A case-insensitive substring test in both directions; the first matching entry
                // wins. An empty innerText is returned as an empty string before the loop.
                // Text with no match is returned as it is, not as an id.
                if (item.Bezeichnung.ToLower().Contains(innerText.ToLower()) || innerText.ToLower().Contains(item.Bezeichnung.ToLower()))
                {
                    return item.Id.ToString();
                }
            }

            return innerText;
        }

        /// <summary>
        /// The exact text "RE/e" is handled first with a fixed id, before the empty check. All
        /// other text follows the same substring matching as FindSprachfolge, against the religion
        /// list.
        /// </summary>
        private string FindRelifolge(string innerText, List<Entities.ListeMapKeyValue> listSprach)
        {
            if (innerText == "RE/e")
            {
                return "807";
            }

            if (innerText == "")
            {
                return "";
            }

            foreach (var item in listSprach)
            {
                if (item.Bezeichnung.ToLower().Contains(innerText.ToLower()) || innerText.ToLower().Contains(item.Bezeichnung.ToLower()))
                {
                    return item.Id.ToString();
                }
            }

            return innerText;
        }

        /// <summary>
        /// Lists the werteliste entries of werte typ 33, labelled konfession in
        /// SchuelerUpdateToDBSync, as id/name pairs. A database error is logged, and the list
        /// collected up to that point is returned, usually empty.
        /// </summary>
        public List<Entities.ListeMapKeyValue> GetRegligionsunterricht()
        {
            List<Entities.ListeMapKeyValue> res = new List<ListeMapKeyValue>();
            try
            {
                using (ModelDBStandalone sax = new ModelDBStandalone())
                {

                    var sprachfolge = sax.DBwerteliste.Where(w => w.wl_wt_werte_typ_id == 33).ToList();
                    foreach (var item in sprachfolge)
                    {
                        Entities.ListeMapKeyValue tmp = new Entities.ListeMapKeyValue();
                        tmp.Bezeichnung = item.wl_lang_bezeichnung;
                        tmp.Id = item.wl_werteliste_id.ToString();

                        res.Add(tmp);
                    }
                }
            }
            catch (Exception e)
            {

                log.Error(e);

            }


            return res;
        }

        /// <summary>
        /// Synchronises students from a SaxSVSmini XML export, in this order. All classes and
        /// memberships are deleted. The XML is read, and reading already writes each student's
        /// class and membership. An "Abgang" class is added. Every stored student is then updated
        /// from the XML, moved to Abgang, or removed. Finally, XML students not yet stored are
        /// inserted. Returns true on success; an exception is logged and gives false, and the
        /// stages already saved stay in place.
        /// </summary>
        public bool SchuelerUpdateToDBSyncSaxSVSmini(string filepath)
        {
            try
            {
                List<SASchueler> listschueler = new List<SASchueler>();
                DelDBSyncSaxSVS();
                // Must follow DelDBSyncSaxSVS, since the reader creates classes and memberships
                // that the deletion would otherwise remove.
                listschueler = this.ReadXMLSchuelerSaxSVSmini(filepath);
                var listAbgaenger = new List<SASchueler>();
                var count = 0;
                using (ModelDBInventory DBInventory = new ModelDBInventory())
                {
                    using (ModelDBStandalone DBSax = new ModelDBStandalone())
                    {
                        // Created after the XML read has rebuilt the other classes. Memberships
                        // for departed students point at its id "Abgang".
                        var tmpKlasse = new SAklassen();
                        tmpKlasse.id = "Abgang";
                        tmpKlasse.bezeichnung = "Abgang";
                        DBSax.DbKlassen.Add(tmpKlasse);
                        DBSax.SaveChanges();

                        var listBisher = DBSax.DbSchueler.ToList();
                        foreach (var dbsch in listBisher)
                        {
                            // The counter is reported before it is incremented, so the first call
                            // passes 0.
                            if (PushStatusBar != null)
                            {
                                PushStatusBar(listBisher.Count, count);
                            }

                            count++;

                            // For a student with the same id in the XML, only address, e-mail,
                            // names and anlage are copied; birth date and gender keep their stored
                            // values. anlage is the date the reader set, which is today's date.
                            var schuXML = listschueler.Where(s => s.id == dbsch.id).FirstOrDefault();
                            if (schuXML != null)
                            {

                                dbsch.plz = schuXML.plz;
                                dbsch.ort = schuXML.ort;
                                dbsch.strasse = schuXML.strasse;
                                dbsch.hausnr = schuXML.hausnr;
                                dbsch.email1 = schuXML.email1;
                                dbsch.name = schuXML.name;
                                dbsch.vorname = schuXML.vorname;
                                dbsch.anlage = schuXML.anlage;
                            }
                            else
                            {
                                // A student missing from the XML is kept and placed in Abgang when
                                // BU_Indi in the inventory database still has a row with that
                                // personid. Otherwise the student is collected for removal after
                                // the loop.
                                var ausgel = DBInventory.BU_Indi.Where(s => s.personid == dbsch.id).FirstOrDefault();
                                if (ausgel != null)
                                {
                                    SAschueler_klassen neuakl = new SAschueler_klassen();
                                    neuakl.klasse_id = "Abgang";
                                    neuakl.schueler_id = dbsch.id;
                                    DBSax.Dbschueler_in_klassen.Add(neuakl);

                                }
                                else
                                {
                                    listAbgaenger.Add(dbsch);
                                }
                            }
                            // Saving after each student commits every Abgang membership and field
                            // update as it is made.
                            DBSax.SaveChanges();
                        }

                        // All collected departed students are deleted in one SaveChanges. Their
                        // memberships were already cleared by DelDBSyncSaxSVS.
                        DBSax.DbSchueler.RemoveRange(listAbgaenger);
                        DBSax.SaveChanges();
                    }
                }

                count = 0;
                // A fresh context checks each XML student by id and inserts only those still
                // missing. Because it saves after each insert, an id repeated in the XML is
                // inserted once.
                using (ModelDBStandalone DBSax = new ModelDBStandalone())
                {
                    foreach (var tmpschueler in listschueler)
                    {
                        if (PushStatusBar != null)
                        {
                            PushStatusBar(listschueler.Count, count);
                        }
                        count++;


                        var tmp = DBSax.DbSchueler.Where(s => s.id == tmpschueler.id).FirstOrDefault();
                        if (tmp == null)
                        {
                            DBSax.DbSchueler.Add(tmpschueler);
                            DBSax.SaveChanges();
                        }
                    }
                }
                return true;
            }
            catch (Exception exx)
            {
                log.Error("Could not open File #drrthf56", exx);
            }

            return false;
        }

        /// <summary>
        /// Reads a SaxSVSmini XML file. Each child element of each top-level element is one
        /// student: its extern_id attribute is the id, and its child elements give names, birth
        /// date, gender, class and an adresse block. While reading, it writes to the database: a
        /// class is created when no class has the al_laufb_kl text as bezeichnung, and a membership
        /// row is added for every student. A failure inside one student element is logged and skips
        /// that student.
        /// </summary>
        public List<SASchueler> ReadXMLSchuelerSaxSVSmini(string filepath)
        {
            var listSprachFolge = this.GetSprachfolge();
            var listReliUnterricht = this.GetRegligionsunterricht();
            List<SASchueler> res_schueler = new List<SASchueler>();
            {
                try
                {
                    XmlDocument xDoc = new XmlDocument();
                    // If the file cannot be loaded, the exception reaches the outer catch.
                    xDoc.Load(filepath);
                    int count = 0;

                    foreach (var item in xDoc.ChildNodes)
                    {
                        if (item.GetType() == typeof(XmlElement))
                        {
                            XmlElement wurzel = (XmlElement)item;
                            foreach (XmlElement element in wurzel.ChildNodes)
                            {
                                count++;
                                try
                                {

                                    // Only every tenth student triggers a progress update, with
                                    // the running student count as the position.
                                    if ((count % 10) == 0 && PushStatusBar != null)
                                    {

                                        PushStatusBar(element.ChildNodes.Count, count);
                                    }

                                    SASchueler dbsch = new SASchueler();
                                    // anlage is set to today's date for every student read.
                                    dbsch.anlage = DateTime.Now.Date;
                                    SAschueler_klassen sak = new SAschueler_klassen();
                                    // An element without attributes keeps the default id. An
                                    // element with attributes but no extern_id gets an empty
                                    // string, since GetAttribute returns String.Empty for a
                                    // missing attribute.
                                    if (element.HasAttributes)
                                    {
                                        dbsch.id = element.GetAttribute("extern_id");
                                    }

                                    foreach (XmlElement fld in element)
                                    {
                                        if (fld.LocalName == "an_vname")
                                        {
                                            dbsch.vorname = fld.InnerText;
                                        }
                                        if (fld.LocalName == "an_name")
                                        {
                                            dbsch.name = fld.InnerText;
                                        }
                                        if (fld.LocalName == "an_gebdat")
                                        {
                                            // DateTime.Parse throws on an unreadable date. The
                                            // catch below then skips this student entirely,
                                            // because it is added to the result only after the
                                            // database step.
                                            dbsch.geburtstag = DateTime.Parse(fld.InnerText);
                                        }
                                        if (fld.LocalName == "an_geschlecht")
                                        {
                                            // Only the exact text "weibl." gives "w"; any other
                                            // value, including an empty one, gives "m". The full
                                            // SaxSVS reader stores "weiblich"/"männlich" instead.
                                            if (fld.InnerText == "weibl.")
                                            {
                                                dbsch.geschlecht = "w";
                                            }
                                            else
                                            {
                                                dbsch.geschlecht = "m";
                                            }
                                        }
                                        if (fld.LocalName == "al_laufb_kl")
                                        {
                                            sak.klasse_id = fld.InnerText;
                                            // schueler_id takes dbsch.id as it stands now. The id
                                            // attribute was read before the fields, so it is
                                            // already set.
                                            sak.schueler_id = dbsch.id;
                                        }
                                        if (fld.LocalName == "adresse")
                                        {
                                            // Each child of adresse is treated as an element
                                            // holding an_plz, an_ort and an_strasse. Only these
                                            // three are read, so this reader never sets hausnr or
                                            // email1.
                                            var adressFelder = fld.ChildNodes;
                                            foreach (var item2 in adressFelder)
                                            {
                                                XmlElement fldadr = (XmlElement)item2;
                                                foreach (XmlElement fldad in fldadr)
                                                {
                                                    if (fldad.LocalName == "an_plz")
                                                    {
                                                        dbsch.plz = fldad.InnerText;
                                                    }
                                                    if (fldad.LocalName == "an_ort")
                                                    {
                                                        dbsch.ort = fldad.InnerText;
                                                    }
                                                    if (fldad.LocalName == "an_strasse")
                                                    {
                                                        dbsch.strasse = fldad.InnerText;
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // A separate context is used for each student. A new class
                                    // gets the al_laufb_kl text as both bezeichnung and id, so the
                                    // membership's klasse_id matches it.
                                    using (ModelDBStandalone DBSax = new ModelDBStandalone())
                                    {
                                        var tmpklasse = DBSax.DbKlassen.Where(s => s.bezeichnung == sak.klasse_id).FirstOrDefault();
                                        if (tmpklasse == null)
                                        {
                                            var neuklasse = new SAklassen();
                                            neuklasse.bezeichnung = sak.klasse_id;
                                            neuklasse.bemerkung = "";
                                            neuklasse.klehrid1 = "";
                                            neuklasse.klehrid2 = "";
                                            neuklasse.id = sak.klasse_id;

                                            DBSax.DbKlassen.Add(neuklasse);

                                            DBSax.SaveChanges();
                                        }
                                        // The student is added to the result before the membership
                                        // is saved. If that save throws, the student stays in the
                                        // list even though its membership was not stored.
                                        res_schueler.Add(dbsch);
                                        DBSax.Dbschueler_in_klassen.Add(sak);
                                        DBSax.SaveChanges();

                                    }
                                }
                                catch (Exception exx)
                                {
                                    log.Error(exx);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                    // A file that cannot be loaded is reported to the user in a message box and
                    // the exception is passed on to the caller.
                    MessageBox.Show(ex.Message);
                    throw;
                }

            }
            return res_schueler;
        }

        /// <summary>
        /// Parses the students under the root's schuelerindex element, one child per student with
        /// an id attribute. Direct fields are identified by their feld attribute. The named blocks
        /// Fremdsprachen, Wahlfächer and Schülerfunktionen contribute only their child whose id
        /// equals jahrgang, and a sorgeberechtigte block supplies guardian data. For each student a
        /// membership row is built in parallel and kept in lsik instead of being returned. Any
        /// exception stops the whole parse; it is logged, and the students read up to then are
        /// returned.
        /// </summary>
        public List<SASchueler> ReadXMLSchuelerSaxSVS(string filepath, string jahrgang)
        {
            var listSprachFolge = this.GetSprachfolge();
            var listReliUnterricht = this.GetRegligionsunterricht();
            List<SASchueler> res_schueler = new List<SASchueler>();
            try
            {
                // Clearing lsik keeps memberships from an earlier call out of the next sync.
                lsik.Clear();
                string schuljahrid = jahrgang;

                XmlDocument xDoc = new XmlDocument();
                xDoc.Load(filepath);

                // If the root has no schuelerindex child, the enumeration throws. The outer catch
                // then logs it and an empty list is returned.
                foreach (XmlElement node1 in xDoc.DocumentElement.SelectSingleNode("schuelerindex"))
                {
                    SASchueler tempsasschu = new SASchueler();
                    SAschueler_klassen tempskla = new SAschueler_klassen();

                    // Both objects are added before they are filled, so the result and lsik stay
                    // index-aligned even for students whose blocks are missing. Such a membership
                    // keeps null ids.
                    res_schueler.Add(tempsasschu);
                    lsik.Add(tempskla);

                    if (node1.HasAttributes)
                        tempsasschu.id = node1.GetAttribute("id");


                    foreach (XmlElement node2 in node1)
                    {
                        // One node2 can match a direct feld and also carry a name attribute or be
                        // a sorgeberechtigte element. Each of the checks below runs independently.
                        var field = node2.GetAttribute("feld");
                        switch (field)
                        {
                            case "500-003":
                                tempsasschu.vorname = node2.InnerText;
                                break;
                            case "500-009":
                                tempsasschu.name = node2.InnerText;
                                break;
                            case "500-019":
                                tempsasschu.ort = node2.InnerText;
                                break;

                            case "500-015":
                                // Only the exact text "weibl." gives "weiblich"; anything else is
                                // stored as "männlich".
                                tempsasschu.geschlecht = (node2.InnerText == "weibl.") ? "weiblich" : "männlich";
                                break;
                            case "500-017":
                                DateTime converted;
                                // Unlike the SaxSVSmini reader, an unparsable birth date leaves
                                // geburtstag unchanged instead of failing.
                                if (DateTime.TryParse(@node2.InnerText, out converted))
                                {
                                    tempsasschu.geburtstag = converted;
                                }
                                break;

                            default:
                                break;
                        }
                        var fieldName = node2.GetAttribute("name");
                        if (((!string.IsNullOrEmpty(fieldName)) && (fieldName == "Fremdsprachen")))
                        {
                            foreach (XmlElement node3 in node2)
                            {
                                var nodeid = node3.GetAttribute("id");
                                // Only the entry for the requested year is used. For jahrgang "A",
                                // the child with id "A" supplies the languages and every other
                                // year is ignored.
                                if (schuljahrid == nodeid)
                                {
                                    foreach (XmlElement node4 in node3)
                                    {
                                        var subField = node4.GetAttribute("feld");
                                        switch (subField)
                                        {
                                            case "509-010":
                                                // Free text becomes a Sprachfolge id by substring
                                                // match. Unmatched text is stored as it is.
                                                tempskla.fremdsprache1_id = FindSprachfolge(node4.InnerText, listSprachFolge);
                                                break;
                                            case "509-011":
                                                tempskla.fremdsprache2_id = FindSprachfolge(node4.InnerText, listSprachFolge);
                                                break;
                                            default:
                                                break;
                                        }
                                    }
                                }
                            }
                        }

                        if (!string.IsNullOrEmpty(fieldName) && fieldName == "Wahlfächer")
                        {
                            foreach (XmlElement node3 in node2)
                            {
                                var nodeid = node3.GetAttribute("id");
                                if (schuljahrid == nodeid)
                                {
                                    foreach (XmlElement node4 in node3)
                                    {
                                        var subField = node4.GetAttribute("feld");
                                        switch (subField)
                                        {
                                            case "509-101":
                                                tempskla.teilnahme_ru_hj_1 = FindRelifolge(node4.InnerText, listReliUnterricht);
                                                // The second half-year always mirrors the first.
                                                tempskla.teilnahme_ru_hj_2 = tempskla.teilnahme_ru_hj_1;
                                                break;
                                            default:
                                                break;
                                        }

                                    }
                                }
                            }
                        }


                        if (!string.IsNullOrEmpty(fieldName) && fieldName == "Schülerfunktionen")
                        {
                            foreach (XmlElement node3 in node2)
                            {
                                var nodeid = node3.GetAttribute("id");
                                if (schuljahrid == nodeid)
                                {
                                    foreach (XmlElement node4 in node3)
                                    {
                                        var subField = node4.GetAttribute("feld");
                                        switch (subField)
                                        {
                                            case "514-010":
                                                // The class comes from the klasse-id attribute of
                                                // field 514-010 for the requested year. Without it,
                                                // the membership keeps null schueler_id and
                                                // klasse_id.
                                                tempskla.schueler_id = tempsasschu.id;
                                                tempskla.klasse_id = node4.GetAttribute("klasse-id");
                                                break;

                                            default:
                                                break;
                                        }

                                    }
                                }
                            }
                        }
                        #region Erziehungsberechtigte
                        // erz2 flips for each guardian element. The first, third and later odd
                        // guardians fill the Erz1 fields plus the student's address and e-mail;
                        // the second, fourth and later even ones fill only the Erz2 names. With
                        // three guardians, the third overwrites the first guardian's data.
                        bool erz2 = false;
                        // "520-013" "520-014" Erziehungsberechtigte1 / 520-012 Erziehungsberechtigte1 Anrede
                        // "521-021" Erziehungsberechtigte1 Straße/ "521-022" Erziehungsberechtigte1 HausNr / 522-030 Erziehungsberechtigte1 email
                        // "521-023" Erziehungsberechtigte1 PLZ/ "521-024" Erziehungsberechtigte1 Ort / 
                        if ((node2.LocalName.ToLower() == "sorgeberechtigte"))
                        {
                            foreach (XmlElement item in node2)
                            {
                                erz2 = !erz2;
                                foreach (XmlElement item2 in item)
                                {

                                    var subField = item2.GetAttribute("feld");
                                    if (erz2)
                                    {

                                        switch (subField)
                                        {
                                            case "520-012":
                                                tempsasschu.Erz1Anrede = item2.InnerText;
                                                continue;
                                            case "520-013":
                                                tempsasschu.Erz1Vorname = item2.InnerText;
                                                continue;
                                            case "520-014":
                                                tempsasschu.Erz1Nachname = item2.InnerText;
                                                continue;
                                            case "521-021":
                                                // The first guardian's address replaces the
                                                // student's own street, number, postcode and town.
                                                // It overwrites any ort set from 500-019 earlier in
                                                // the element.
                                                tempsasschu.strasse = item2.InnerText;
                                                continue;
                                            case "521-022":
                                                tempsasschu.hausnr = item2.InnerText;
                                                continue;
                                            case "521-023":
                                                tempsasschu.plz = item2.InnerText;
                                                continue;
                                            case "521-024":
                                                tempsasschu.ort = item2.InnerText;
                                                continue;
                                            case "522-030":
                                                // The first guardian's e-mail becomes both the
                                                // student's email1 and Erz1Mail.
                                                tempsasschu.email1 = item2.InnerText;
                                                tempsasschu.Erz1Mail = item2.InnerText;
                                                continue;
                                            default:
                                                continue;

                                        }
                                    }
                                    else
                                    {
                                        switch (subField)
                                        {
                                            case "520-012":
                                                tempsasschu.Erz2Anrede = item2.InnerText;
                                                continue;
                                            case "520-013":
                                                tempsasschu.Erz2Vorname = item2.InnerText;
                                                continue;
                                            case "520-014":
                                                tempsasschu.Erz2Nachname = item2.InnerText;
                                                continue;
                                            default:
                                                continue;

                                        }
                                    }

                                }
                            }

#endregion
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return res_schueler;
        }


        /// <summary>
        /// Reads teachers from the personal element under the root, one child per teacher with an
        /// id attribute. Fields are applied in document order, and errors stop the parse and return
        /// the teachers read up to then.
        /// </summary>
        public List<SALehrer> ReadXMLLehrerSaxSVS(string filepath, string jahrgang)
        {


            List<SALehrer> lehrer = new List<SALehrer>();
            try
            {

                XmlDocument xDoc = new XmlDocument();
                xDoc.Load(filepath);

                foreach (XmlElement node1 in xDoc.DocumentElement.SelectSingleNode("personal"))
                {
                    SALehrer sasch = new SALehrer();

                    lehrer.Add(sasch);

                    if (node1.HasAttributes)
                        sasch.id = node1.GetAttribute("id");


                    foreach (XmlElement node2 in node1)
                    {
                        var field = node2.GetAttribute("feld");
                        switch (field)
                        {
                            case "200-009":
                                sasch.kuerzel = node2.InnerText;
                                continue;
                            case "200-016":
                                sasch.vorname = node2.InnerText;
                                continue;
                            case "200-014":
                                sasch.name = node2.InnerText;
                                continue;
                            case "200-015":
                                // With 200-014 "X" followed by 200-015 "Y", the name becomes
                                // "X-Y"; equal values leave "X". A 200-015 that comes before any
                                // 200-014 yields "-Y", and a later 200-014 then overwrites the
                                // joined name.
                                if (sasch.name != node2.InnerText)
                                {
                                    sasch.name = sasch.name + "-" + node2.InnerText;
                                }
                                continue;
                            case "200-010":
                                // Only the exact text "weibl." gives "weiblich"; anything else
                                // gives "männlich".
                                sasch.geschlecht = (node2.InnerText == "weibl.") ? "weiblich" : "männlich";

                                continue;
                            case "200-017":
                                DateTime converted;
                                if (DateTime.TryParse(@node2.InnerText, out converted))
                                {
                                    sasch.gebdat = converted;
                                }
                                continue;
                            default:
                                break;
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return lehrer;
        }

        /// <summary>
        /// Reads classes under the klassen element. Each child's id attribute becomes the class id,
        /// feld 400-012 the bezeichnung and 400-011 the bemerkung. The person-id attributes of
        /// 400-015 and 400-016 become the two class-teacher ids. Errors are logged and the classes
        /// read up to then are returned.
        /// </summary>
        public List<SAklassen> ReadXMLKlassenSaxSVS(string filepath)
        {
            List<SAklassen> klas = new List<SAklassen>();
            try
            {
                XmlDocument xDoc = new XmlDocument();
                xDoc.Load(filepath);

                foreach (XmlElement node1 in xDoc.DocumentElement.SelectSingleNode("klassen"))
                {
                    SAklassen sasch = new SAklassen();

                    klas.Add(sasch);

                    if (node1.HasAttributes)
                        sasch.id = node1.GetAttribute("id");


                    foreach (XmlElement node2 in node1)
                    {
                        var field = node2.GetAttribute("feld");
                        switch (field)
                        {
                            case "400-011":
                                sasch.bemerkung = node2.InnerText;
                                break;
                            case "400-012":
                                sasch.bezeichnung = node2.InnerText;
                                break;
                            case "400-015":

                                sasch.klehrid1 = node2.GetAttribute("person-id");
                                break;
                            case "400-016":

                                sasch.klehrid2 = node2.GetAttribute("person-id");

                                break;
                            default:
                                break;
                        }

                    }

                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return klas;
        }

        /// <summary>
        /// Synchronises teachers, classes, students and memberships from one SaxSVS XML file for
        /// the given jahrgang. Classes and memberships are cleared first, then the file is parsed
        /// three times, and the data is written in stages with a SaveChanges after each. A second
        /// context then deletes every class that has no membership. True means all stages
        /// completed; an exception is logged and returns false, leaving the stages already saved in
        /// place.
        /// </summary>
        public bool SchuelerUpdateToDBSyncSaxSVS(string filepath, string jahrgang)
        {
            try
            {
                List<SASchueler> listschueler = new List<SASchueler>();

                DelDBSyncSaxSVS();
                List<SALehrer> lehrXML = this.ReadXMLLehrerSaxSVS(filepath, jahrgang);
                List<SAklassen> klassXML = this.ReadXMLKlassenSaxSVS(filepath);
                // This parse also fills lsik, which is inserted further down, so it must run
                // before that insert.
                List<SASchueler> schuXML = this.ReadXMLSchuelerSaxSVS(filepath, jahrgang);
                using (ModelDBStandalone DBSax = new ModelDBStandalone())
                {

                    foreach (var lehr in lehrXML)
                    {
                        // Teachers are replaced, not updated: a stored row with the same id is
                        // removed and the parsed object is added, both committed by the
                        // SaveChanges after the loop.
                        var vorhandenerLehrer = DBSax.DbLehrer.Where(s => s.id == lehr.id).FirstOrDefault();
                        if (vorhandenerLehrer != null)
                        {
                            DBSax.DbLehrer.Remove(vorhandenerLehrer);
                        }

                        DBSax.DbLehrer.Add(lehr);
                    }
                    DBSax.SaveChanges();

                    // The year marker is rewritten. Every entry keyed "SaxSVSJahrgang" is deleted
                    // and one new entry with the given jahrgang and a fixed werteliste id is
                    // added. InitSchuljahr reads it back.
                    var delwertesyncstand = DBSax.DBwerteliste.Where(s => s.wl_schluessel == "SaxSVSJahrgang").ToList();
                    DBSax.DBwerteliste.RemoveRange(delwertesyncstand);
                    DBSax.SaveChanges();
                    var newWert = new SAwerteliste();
                    newWert.wl_schluessel = "SaxSVSJahrgang";
                    newWert.wl_kuerzel = jahrgang;
                    newWert.wl_werteliste_id = 10000;
                    DBSax.DBwerteliste.Add(newWert);
                    DBSax.SaveChanges();

                    var tmpAbgang = "";
                    // DelDBSyncSaxSVS removed all classes at the start, so this check finds no
                    // "Abgang" and creates it. tmpAbgang is set to "Abgang" only in that case and
                    // otherwise stays empty.
                    if (DBSax.DbKlassen.Where(s => s.bezeichnung == "Abgang").FirstOrDefault() == null)
                    {
                        var tmpKlasse = new SAklassen();
                        tmpKlasse.bezeichnung = "Abgang";
                        tmpKlasse.id = "Abgang";
                        DBSax.DbKlassen.Add(tmpKlasse);
                        DBSax.SaveChanges();
                        tmpAbgang = "Abgang";
                    }


                    foreach (var item in klassXML)
                    {
                        // A parsed class is added only if no stored class has the same
                        // bezeichnung. All additions are saved together after the loop.
                        var tmpKlasse = DBSax.DbKlassen.Where(s => s.bezeichnung == item.bezeichnung).FirstOrDefault();
                        if (tmpKlasse == null)
                            DBSax.DbKlassen.Add(item);
                    }
                    DBSax.SaveChanges();

                    // Stored students that appear in the XML are removed together with their first
                    // membership row. The later loop then inserts them again from the parsed data.
                    foreach (var item in schuXML)
                    {
                        var tmpSchueler = DBSax.DbSchueler.Where(s => s.id == item.id).FirstOrDefault();

                        if (tmpSchueler != null)
                        {
                            DBSax.DbSchueler.Remove(tmpSchueler);
                            var schkla = DBSax.Dbschueler_in_klassen.Where(s => s.schueler_id == item.id).FirstOrDefault();
                            if (schkla != null)
                            {
                                DBSax.Dbschueler_in_klassen.Remove(schkla);
                            }
                        }
                    }


                    DBSax.SaveChanges();



                    // Every membership row present at this point is moved to tmpAbgang. That is
                    // "Abgang" only when this call created the class, and an empty string
                    // otherwise.
                    foreach (var item in DBSax.Dbschueler_in_klassen)
                    {
                        item.klasse_id = tmpAbgang;
                    }

                    DBSax.SaveChanges();

                    // Inserts the memberships that ReadXMLSchuelerSaxSVS parsed for the same file
                    // and year.
                    foreach (var item in lsik)
                    {
                        DBSax.Dbschueler_in_klassen.Add(item);
                    }

                    DBSax.SaveChanges();


                    // Students without a stored row are added. The else branch copies every parsed
                    // field onto a row that is still stored.
                    foreach (var item in schuXML)
                    {
                        var tmpSchueler = DBSax.DbSchueler.Where(s => s.id == item.id).FirstOrDefault();
                        if (tmpSchueler == null)
                        {
                            DBSax.DbSchueler.Add(item);
                        }
                        else
                        {
                            tmpSchueler.id = item.id;
                            tmpSchueler.name = item.name;
                            tmpSchueler.vorname = item.vorname;
                            tmpSchueler.strasse = item.strasse;
                            tmpSchueler.hausnr = item.hausnr;
                            tmpSchueler.plz = item.plz;
                            tmpSchueler.ortsteil = item.ortsteil;
                            tmpSchueler.ort = item.ort;
                            tmpSchueler.email1 = item.email1;
                            tmpSchueler.telefon1 = item.telefon1;
                            tmpSchueler.geburtstag = item.geburtstag;
                            tmpSchueler.geschlecht = item.geschlecht;
                            tmpSchueler.Erz1Mail = item.Erz1Mail;
                            tmpSchueler.Erz1Vorname = item.Erz1Vorname;
                            tmpSchueler.Erz1Anrede = item.Erz1Anrede;
                            tmpSchueler.Erz1Nachname = item.Erz1Nachname;
                            tmpSchueler.Erz2Anrede = item.Erz2Anrede;
                            tmpSchueler.Erz2Vorname = item.Erz2Vorname;
                            tmpSchueler.Erz2Nachname = item.Erz2Nachname;
                        }
                    }
                    DBSax.SaveChanges();
                }

                List<SAklassen> listkLdel = new List<SAklassen>();

                // Runs in a new context after all memberships are saved. Every class whose id
                // appears in no membership row is removed, including "Abgang" when nobody was
                // placed in it.
                using (ModelDBStandalone DBSax = new ModelDBStandalone())
                {
                    var listklassen = DBSax.DbKlassen.ToList();
                    foreach (var item in listklassen)
                    {
                        var tmp = DBSax.Dbschueler_in_klassen.Where(s => s.klasse_id == item.id).FirstOrDefault();
                        if (tmp == null)
                        {
                            listkLdel.Add(item);
                        }
                    }
                    foreach (var item in listkLdel)
                    {
                        var tmpdel = DBSax.DbKlassen.Where(s => s.id == item.id).FirstOrDefault();
                        DBSax.DbKlassen.Remove(tmpdel);
                    }
                    DBSax.SaveChanges();
                }
                return true;
            }
            catch (Exception exx)
            {
                log.Error("Could not open File #drrz56", exx);
            }

            return false;
        }


        /// <summary>
        /// Synchronises students from a DataTable with id and Name columns, after clearing classes
        /// and memberships. Stored students are first compared with the rows; those missing from
        /// the table but with entries from GetExemplarePerson go into a new "Abgang" class. Then
        /// each row is written: new ids are inserted, existing ids are replaced, and each gets a
        /// class membership through CreateKlaSch. SetContainer must have been called beforehand.
        /// </summary>
        public void SchuelerUpdateToDBSync(DataTable schimp)
        {
            try
            {
                List<SASchueler> delabgaenger = new List<SASchueler>();
                DelDBSyncSaxSVS();
                bool warningShown = false;
                using (ModelDBStandalone Context = new ModelDBStandalone())
                {

                    var listSchue = Context.DbSchueler.ToList();
                    foreach (var beststu in listSchue)
                    {
                        bool foundId = false;
                        foreach (DataRow dr in schimp.Rows)
                        {
                            // The rows are scanned for each stored student, stopping at the first
                            // row with the same id. The cost is stored students times rows.
                            var newid = dr["id"].ToString();
                            if (newid == beststu.id)
                            {
                                var newname = dr["Name"].ToString();
                                if (newname != beststu.name)
                                {
                                    // warningShown limits the message box to the first mismatch,
                                    // but every mismatch is still appended to the protocol file on
                                    // the desktop.
                                    if (!warningShown)
                                    {
                                        warningShown = true;
                                        MessageBox.Show("Es sind Unklarheiten bei den Daten aufgetreten.\n Weitere Hinweise entnehmen Sie bitte der Protokolldatei auf Ihrem Desktop\nEventuell hat ein Schüler jetzt eine andere ID\nPerson: " + beststu.name, "Potentieller Id Fehler");
                                    }
                                    try
                                    {
                                        Environment.SpecialFolder deskt = Environment.SpecialFolder.Desktop;
                                        System.IO.File.AppendAllText(System.IO.Path.Combine(Environment.GetFolderPath(deskt), "Inventory Import Protokoll.txt")
                                            , "\n Warnung: Person: " + beststu.name + " mit Id:" + newid + " hat jetzt den Namen " + newname + "\n");
                                    }
                                    catch (Exception exx)
                                    {
                                        // A failure writing the protocol file is logged and does
                                        // not stop the import.
                                        log.Error("Es sind Unklarheiten bei den Daten aufgetreten.\nEventuell hat ein Schüler jetzt eine andere ID", exx);

                                    }

                                }

                                foundId = true;
                                break;
                            }
                        }
                        // A student missing from the table with no GetExemplarePerson entries gets
                        // no membership and is not deleted here. It stays in DbSchueler without a
                        // class.
                        if (foundId == false)
                        {

                            var tmpList = this._container.Resolve<ILernmittelService>().GetExemplarePerson(beststu.id, PersonArt.Schueler);
                            if (tmpList.Count > 0)
                            {
                                delabgaenger.Add(beststu);
                            }
                        }
                    }
                    // The Abgang class is created only when at least one student needs it. Each
                    // membership is saved as soon as it is added.
                    if (delabgaenger.Count > 0)
                    {
                        var tmpAbgang = new SAklassen();
                        tmpAbgang.bezeichnung = "Abgang";
                        tmpAbgang.id = "Abgang";
                        Context.DbKlassen.Add(tmpAbgang);
                        Context.SaveChanges();
                        foreach (var item in delabgaenger)
                        {
                            var tmp = new SAschueler_klassen();
                            tmp.klasse_id = "Abgang";
                            tmp.schueler_id = item.id;
                            Context.Dbschueler_in_klassen.Add(tmp);
                            Context.SaveChanges();
                        }
                    }

                    int count = 0;

                    // Both value lists are loaded once and passed to every CreateKlaSch call for
                    // translating language and confession text.
                    List<SAwerteliste> werteliste = Context.DBwerteliste.Where(k => k.wl_wt_werte_typ_id == 39).ToList(); // sprachfolge
                    List<SAwerteliste> wertelisteKonfess = Context.DBwerteliste.Where(k => k.wl_wt_werte_typ_id == 33).ToList(); // konfession

                    // tmpid holds the previous row's id, so consecutive rows with the same id can
                    // be merged.
                    var tmpid = "";
                    foreach (DataRow item in schimp.Rows)
                    {
                        SASchueler tmpsch = Mapping.MapPerson(item);
                        count++;

                        // update gui staus
                        if (PushStatusBar != null)
                        {
                            PushStatusBar(schimp.Rows.Count, count);
                        }

                        SASchueler dbsch = Context.DbSchueler.Where(mys => mys.id == tmpsch.id).FirstOrDefault();
                        if (dbsch == null)
                        {
                            Context.DbSchueler.Add(tmpsch);
                            this.CreateKlaSch(Context, werteliste, wertelisteKonfess, item, tmpsch);
                        }
                        else
                        {
                            // Consecutive rows that share an id supply a second guardian. For rows
                            // "7" and "7", the first replaces the stored student, and the second
                            // writes its Erz1 names into that student's Erz2 names and does
                            // nothing else. A repeated id that is not adjacent goes through the
                            // replace path again.
                            if (tmpid == tmpsch.id)
                            {
                                dbsch.Erz2Nachname = tmpsch.Erz1Nachname;
                                dbsch.Erz2Vorname = tmpsch.Erz1Vorname;
                                Context.SaveChanges();
                                continue;
                            }

                            // Replacing deletes the stored student and its first membership,
                            // saves, then inserts the newly mapped row with a new membership.
                            // Values the mapped object does not carry are not taken over from the
                            // stored row.
                            Context.DbSchueler.Remove(dbsch);
                            var del = Context.Dbschueler_in_klassen.Where(s => s.schueler_id == tmpsch.id).FirstOrDefault();
                            if (del != null)
                            {
                                Context.Dbschueler_in_klassen.Remove(del);
                            }
                            Context.SaveChanges();
                            Context.DbSchueler.Add(tmpsch);
                            this.CreateKlaSch(Context, werteliste, wertelisteKonfess, item, tmpsch);
                        }

                        tmpid = tmpsch.id;
                    }
                }
            }
            catch (Exception exx)
            {
                // Classes and memberships may already be deleted, so the caller is told.
                log.Error(exx);
                throw;
            }
        }

        /// <summary>
        /// Deletes every membership row and every class in one SaveChanges; students and teachers
        /// stay in place. The three sync imports call it first.
        /// </summary>
        private static void DelDBSyncSaxSVS()
        {
            using (var Context = new ModelDBStandalone())
            {
                var schuelerInKlassen = Context.Dbschueler_in_klassen.ToList();
                Context.Dbschueler_in_klassen.RemoveRange(schuelerInKlassen);
                var klassen = Context.DbKlassen.ToList();
                Context.DbKlassen.RemoveRange(klassen);
                Context.SaveChanges();
            }
        }

        /// <summary>
        /// Takes the class name from the row, preferring KLASSE over Klassenid when both exist
        /// because KLASSE is read second. An empty name means no membership is created. A missing
        /// class is created with the name as its id, and a membership with language and religion
        /// ids from SetSracheKonfess is saved. Errors are logged and swallowed, so one bad row
        /// leaves only that student without a class.
        /// </summary>
        private void CreateKlaSch(ModelDBStandalone context, List<SAwerteliste> wertelisteSpr, List<SAwerteliste> wertelisteRel, DataRow item, SASchueler sch)
        {
            try
            {
                var klbez = "";
                if (item.Table.Columns.Contains("Klassenid"))
                {
                    klbez = item["Klassenid"].ToString();
                }
                if (item.Table.Columns.Contains("KLASSE"))
                {
                    klbez = item["KLASSE"].ToString();
                }

                if (!string.IsNullOrEmpty(klbez))
                {
                    var tmpklasse = context.DbKlassen.Where(k => k.bezeichnung == klbez).FirstOrDefault();
                    if (tmpklasse == null)
                    {
                        SAklassen neuklasse = new SAklassen();
                        neuklasse.bezeichnung = klbez;
                        neuklasse.id = klbez;

                        context.DbKlassen.Add(neuklasse);
                        context.SaveChanges();
                    }

                    SAschueler_klassen sik = new SAschueler_klassen();
                    sik.klasse_id = klbez;
                    this.SetSracheKonfess(wertelisteSpr, wertelisteRel, item, sik);
                    sik.schueler_id = sch.id;

                    context.Dbschueler_in_klassen.Add(sik);
                    context.SaveChanges();

                }
            }
            catch (Exception exx)
            {
                log.Error(exx);
            }
        }

        /// <summary>
        /// Delegates the stock import to ExcelImportAtlantis, passing the container and the
        /// PushStatusBar value current at call time.
        /// </summary>
        public void BestandImportToDBBasis(DataTable schimp)
        {
            ExcelImportAtlantis importBest = new ExcelImportAtlantis(this._container, this.PushStatusBar);
            importBest.BestandImportToDBBasis(schimp);
        }

        /// <summary>
        /// Replaces all students, memberships and classes with the table's content. The table must
        /// have a Klassenid column, which is read for every new student. Rows for which
        /// Mapping.MapPerson gives null are skipped but still counted for progress.
        /// </summary>
        public void SchuelerImportToDBBasis(DataTable schimp)
        {
            using (ModelDBStandalone Context = new ModelDBStandalone())
            {
                Context.DbSchueler.RemoveRange(Context.DbSchueler.ToList());
                Context.Dbschueler_in_klassen.RemoveRange(Context.Dbschueler_in_klassen.ToList());
                Context.DbKlassen.RemoveRange(Context.DbKlassen.ToList());
                // One SaveChanges commits all three deletions before any row is inserted.
                Context.SaveChanges();
                List<SAwerteliste> werteliste = Context.DBwerteliste.Where(k => k.wl_wt_werte_typ_id == 39).ToList();
                List<SAwerteliste> wertelisteKonfess = Context.DBwerteliste.Where(k => k.wl_wt_werte_typ_id == 33).ToList();

                int count = 0;
                foreach (DataRow item in schimp.Rows)
                {
                    count++;



                    SASchueler tmpsch = Mapping.MapPerson(item);
                    if (tmpsch != null)
                    {
                        var tmpres = Context.DbSchueler.Where(mys => mys.id == tmpsch.id);


                        // A later row with an id that is already inserted, adjacent or not, goes
                        // to the else branch and only supplies Erz2 names.
                        if (tmpres.FirstOrDefault() == null)
                        {

                            Context.DbSchueler.Add(tmpsch);

                            // An empty class name inserts the student without a membership.
                            var klbez = item["Klassenid"].ToString();

                            if (!string.IsNullOrEmpty(klbez))
                            {
                                var tmpklasse = Context.DbKlassen.Where(k => k.bezeichnung == klbez).FirstOrDefault();
                                if (tmpklasse == null)
                                {
                                    SAklassen neuklasse = new SAklassen();
                                    neuklasse.bezeichnung = klbez;
                                    neuklasse.id = klbez;

                                    Context.DbKlassen.Add(neuklasse);
                                    Context.SaveChanges();
                                }

                                SAschueler_klassen sik = new SAschueler_klassen();
                                sik.klasse_id = klbez;
                                this.SetSracheKonfess(werteliste, wertelisteKonfess, item, sik);
                                sik.schueler_id = tmpsch.id;

                                Context.Dbschueler_in_klassen.Add(sik);
                            }

                            Context.SaveChanges();
                        }
                        else
                        {
                            // FirstOrDefault runs the query again at each use. Within this
                            // context, both calls return the same tracked row.
                            tmpres.FirstOrDefault().Erz2Nachname = tmpsch.Erz1Nachname;
                            tmpres.FirstOrDefault().Erz2Vorname = tmpsch.Erz1Vorname;

                            Context.SaveChanges();
                        }

                    }
                    if (PushStatusBar != null)
                    {
                        PushStatusBar(schimp.Rows.Count, count);
                    }
                }
            }
        }


        /// <summary>
        /// Updates stored teachers from a table and adds new ones without clearing first. For each
        /// stored teacher the rows are scanned for its id: a match updates the name fields, and a
        /// miss deletes the teacher unless GetExemplarePerson reports entries for it. Then every
        /// row whose id is not stored is mapped and inserted. SetContainer must have been called
        /// beforehand.
        /// </summary>
        public void LehrerImportToDBBasisSync(DataTable dataTable)
        {
            List<SALehrer> delabgaenger = new List<SALehrer>();

            using (ModelDBStandalone Context = new ModelDBStandalone())
            {
                var listleh = Context.DbLehrer.ToList();
                foreach (var itemmp in listleh)
                {
                    bool found = false;
                    string lehid = "";
                    foreach (DataRow item in dataTable.Rows)
                    {
                        // Without an ID column the id is taken from column 0. Name, first name and
                        // gender are always read from positions 1, 2 and 3.
                        if (dataTable.Columns.Contains("ID"))
                        {
                            lehid = item["ID"].ToString();
                        }
                        else
                        {
                            lehid = item[0].ToString();
                        }
                        if (lehid == itemmp.id)
                        {
                            found = true;
                            try
                            {

                                itemmp.name = item[1].ToString();
                                itemmp.vorname = item[2].ToString();


                                itemmp.geschlecht = item[3].ToString();

                                // An empty kuerzel is filled with the id, so every matched teacher
                                // ends up with one.
                                if (string.IsNullOrEmpty(itemmp.kuerzel))
                                {
                                    itemmp.kuerzel = itemmp.id;
                                }
                            }
                            catch (Exception exx)
                            {
                                log.Error(exx);

                            }
                            finally
                            {
                                // SaveChanges runs in finally. It therefore also commits updates
                                // made before a failing column access, together with earlier
                                // pending removals.
                                Context.SaveChanges();
                            }
                            break;
                        }
                    }
                    if (found == false)
                    {
                       
                        var tmp = this._container.Resolve<ILernmittelService>().GetExemplarePerson(itemmp.id, PersonArt.Lehrer);
                        if (tmp.Count > 0)
                        {
                            delabgaenger.Add(itemmp);
                        }
                        else
                            {
                            // The removal stays pending until this context's next SaveChanges, at
                            // the next matched teacher or the next inserted row.
                            Context.DbLehrer.Remove(itemmp);
                        }

                       
                    }
                   
                   
                }

                int count = 0;
                foreach (DataRow item in dataTable.Rows)
                {
                    string lehid = "";
                    if (dataTable.Columns.Contains("ID"))
                    {
                        lehid = item["ID"].ToString();
                    }
                    else
                    {
                        lehid = item[0].ToString();
                    }

                    // Each insert is saved at once, so a second row with the same id finds the
                    // first and is skipped.
                    var tmp = Context.DbLehrer.Where(u => u.id == lehid).FirstOrDefault();
                    // update gui staus
                    if (PushStatusBar != null)
                    {
                        // Progress is reported for every row, but count rises only for inserted
                        // rows. The reported position can therefore stay below the total.
                        PushStatusBar(dataTable.Rows.Count, count);
                    }
                    if (tmp == null)
                    {
                        count++;
                        try
                        {
                            SALehrer tmplehrer = Mapping.MapPersonLehrer(item);
                            // The mapped object's id is overwritten with lehid so that it matches
                            // the key used in the lookup above.
                            tmplehrer.id = lehid;
                            Context.DbLehrer.Add(tmplehrer);
                            Context.SaveChanges();
                        }
                        catch (Exception exx)
                        {
                            log.Error(exx);

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Removes all teachers and inserts one per row. The removals stay pending until the first
        /// SaveChanges in the loop. A row whose mapping or save fails is logged and skipped, and
        /// progress is reported only after a successful save.
        /// </summary>
        public void LehrerImportToDBBasis(DataTable schimp)
        {
            using (ModelDBStandalone Context = new ModelDBStandalone())
            {
                Context.DbLehrer.RemoveRange(Context.DbLehrer.ToList());


                int count = 0;
                foreach (DataRow item in schimp.Rows)
                {
                    count++;

                    try
                    {
                        SALehrer tmplehrer = Mapping.MapPersonLehrer(item);
                        Context.DbLehrer.Add(tmplehrer);
                        Context.SaveChanges();
                        if (PushStatusBar != null)
                        {
                            PushStatusBar(schimp.Rows.Count, count);
                        }
                    }
                    catch (Exception exx)
                    {
                        log.Error(exx);
                    }
                }
            }
        }

        /// <summary>
        /// Delegates the class-and-student import to ExcelImportAtlantis with the current container
        /// and progress callback.
        /// </summary>
        public void KlasseSchImportToDBBasis(DataTable schimp)
        {
            ExcelImportAtlantis importBest = new ExcelImportAtlantis(this._container, this.PushStatusBar);
            importBest.KlasseSchImportToDBBasis(schimp);
        }

        /// <summary>
        /// Delegates the stock import to ExcelImportSchulkartei with the current container and
        /// progress callback.
        /// </summary>
        public void BestandImportToDBBasisSK(DataTable schimp)
        {
            ExcelImportSchulkartei importBest = new ExcelImportSchulkartei(this._container, this.PushStatusBar);
            importBest.BestandImportToDBBasis(schimp);
        }

        /// <summary>
        /// Always returns null.
        /// </summary>
        public Person GetLernmittelLostPersonNurImSchuljahr(string personid, PersonArt personart)
        {
            return null;
        }
    }
}
