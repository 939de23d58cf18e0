/*
 * Loads people, classes, school years and groups from two Entity Framework contexts and maps them
 * into the shared Entities types through Mapping. School data (students, teachers, classes, years,
 * contact rows) comes from ModelDBSVP, while interns and groups come from ModelDBInventory.
 * GetNavigatorSchuljahrLazyLoad builds the navigator as a list of MetaKlasse nodes with classes
 * only, and InitSchuelerLazyLoad fills one class's students later, on demand. Every query opens
 * its own short-lived context in a using block, so no context is shared between calls. Several
 * interface members return null or false, or have empty bodies.
 */
using EFEntities;
using Entities;
using InventoryBibliothek;
using InvClient;
using static InventoryBibliothek.helpers;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Data.Entity;
using System.Reflection;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using Unity;
using Unity.Lifetime;
using log4net;
using InventoryDBLib;
using System.Windows.Media.Effects;
using InterfacesService;
using System.Data;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// This is the PersonServiceSVP class.
    /// All methods in this class implment the Data Access Layer for using with SachsenVPlus as the master database.
    /// </summary>
    public class PersonServiceSVP : IPersonenService
    {
        // Create a logger for use in this class
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Set only by the second constructor; the methods here read configuration through static
        /// ConfigurationDatabase members instead.
        /// </summary>
        private readonly ConfigurationDatabase _configurationDatabase;
        private IUnityContainer _container;
        /// <summary>
        /// Replaced with a new list on each InitSchulen call.
        /// </summary>
        private List<Schule> _listSchulen;
        private Schule aktuelleSchule;
        /// <summary>
        /// Backing field for PushStatusBar; null until a caller assigns it.
        /// </summary>
        private Action<int, int> pushStatusBar;
        /// <summary>
        /// Leaves _configurationDatabase null.
        /// </summary>
        public PersonServiceSVP()
        {
        }

        public PersonServiceSVP(ConfigurationDatabase configurationDatabase)
        {
            _configurationDatabase = configurationDatabase;
        }




        public void SetContainer(IUnityContainer cont)
        {
            _container = cont;
        }

        /// <summary>
        /// A non-numeric Id makes TryParse set tmpID to 0, so the lookup then searches for student
        /// id 0. Returns null when no row matches.
        /// </summary>
        public Entities.Schueler GetSchuelerById(string Id)
        {
            int tmpID = 0;
            int.TryParse(Id, out tmpID);

            using (var db = new ModelDBSVP())
            {
                var student = db.DbSchueler.Where(i => i.id == tmpID).FirstOrDefault();
                if (student == null)
                {
                    return null;
                }
                return Mapping.MapPerson(student);

            }
        }

        /// <summary>
        /// Passes straight through to GetPersonById, so the same person-type and host-program rules
        /// apply.
        /// </summary>
        public Entities.Person GetPersonByIdoSJahr(string personid, PersonArt personart)
        {
            return GetPersonById(personid, personart);

        }

        /// <summary>
        /// Retrieves a person by ID.
        /// </summary>
        /// <param name="idLeihnehmer">the leihnehmer id.</param>
        /// <param name="personArt">the leihnehmer type.</param>
        /// <returns>a student, teacher, gast or intern.</returns>
        public Entities.Person GetPersonById(string idLeihnehmer, PersonArt personArt)
        {
            // On a parse failure tmpID is 0. The Praktikant branch does not use tmpID; it compares
            // the raw string id.
            int tmpID = 0;
            int.TryParse(idLeihnehmer, out tmpID);

            // Lookups run only when the host program is Inventar; in any other mode every person
            // type yields null.
            if (ConfigurationDatabase.GetSVPrg()==HostProgramm.Inventar)
            {
                switch (personArt)
                {
                    case PersonArt.Lehrer:
                        using (var db = new ModelDBSVP())
                        {
                            var personDB = db.DbLehrer.Where(i => i.id == tmpID).FirstOrDefault();

            if (personDB == null)
            {
                return null;
            }
                            return Mapping.MapPerson(personDB);
                        }

                    case PersonArt.Schueler:
                        using (var db = new ModelDBSVP())
                        {
                            var personDB = db.DbSchueler.Where(i => i.id == tmpID).FirstOrDefault();

                            if (personDB == null)
                            {
                                return null;
                            }
                            var person = Mapping.MapPerson(personDB);
                            // The class label comes from the first membership row found for the
                            // student. If the student has several rows, the one used depends on
                            // database order, because no ordering is applied.
                            var kl_sch = db.Dbschueler_in_klassen.Where(i => i.schueler_id == tmpID).FirstOrDefault();
                            if (kl_sch != null)
                            {
                                var klasseDB = db.DbKlassen.Where(i => i.id == kl_sch.klasse_id).FirstOrDefault();
                                // With no membership row or no matching class, KlassenKZ keeps
                                // whatever Mapping set.
                                if (klasseDB != null)
                                    person.KlassenKZ = klasseDB.bezeichnung;
                            }


                            return person;
                        }

                    case PersonArt.Praktikant:
                        // Interns live in the inventory database and are keyed by the string id,
                        // not by a parsed number.
                        using (var db = new ModelDBInventory())
                        {
                            var personDB = db.BU_Praktikant.Where(i => i.id == idLeihnehmer).FirstOrDefault();

                            if (personDB == null)
                            {
                                return null;
                            }
                            return Mapping.MapPerson(personDB);
                        }

                    // Guests are never resolved here.
                    case PersonArt.Gast:
                        return null;

                    // Any other type falls through to the final null.
                    default:
                        break;
                }
            }
            return null;

            
        }

        /// <summary>
        /// Runs the same student lookup as GetSchuelerById, with the same id-0 fallback for
        /// non-numeric input.
        /// </summary>
        public Entities.Schueler GetSchuelerByIdAusweis(string Id)
        {
            int tmpID = 0;
            int.TryParse(Id, out tmpID);

            using (var db = new ModelDBSVP())
            {
                var student = db.DbSchueler.Where(i => i.id == tmpID).FirstOrDefault();
                if (student == null)
                {
                    return null;
                }
                return Mapping.MapPerson(student);

            }
        }

        /// <summary>
        /// The host-program result is not used, and the method returns null for every id.
        /// </summary>
        public Entities.Lehrer GetLehrerById(string Id)
        {
            ConfigurationDatabase.GetSVPrg();
            
                    return null;
        }

        /// <summary>
        /// Holds the caller's status-bar callback and returns it unchanged.
        /// </summary>
        public Action<int, int> PushStatusBar
        {
            get
            {
                return pushStatusBar;
            }

            set
            {
                pushStatusBar = value;
            }
        }

        /// <summary>
        /// Loads the students of the class named by tmpKL.Id into tmpKL.Personen, adding language,
        /// religion and contact data, then sorts them. Students are appended to the existing list,
        /// which is not cleared first.
        /// </summary>
        public void InitSchuelerLazyLoad(ref MetaKlasse tmpKL)
        {
            try
            {
                // A ref parameter cannot be captured in a lambda, so the query uses this local
                // copy.
                var klasse = tmpKL;
                // A node whose runtime type name is exactly Entities.Gruppe returns unchanged.
                // Other node types go on to the membership query.
                if (tmpKL.GetType().ToString() == "Entities.Gruppe")
                {
                    return;
                }
                using (var dbContext = new ModelDBSVP())
                {
                    // Ids are compared as strings because MetaKlasse.Id is a string. ToList loads
                    // the membership rows before the nested queries run on the same context.
                    foreach (var item in dbContext.Dbschueler_in_klassen.Where(s => s.klasse_id.ToString() == klasse.Id).ToList())
                    {
                        var schDB=dbContext.DbSchueler.Where(s => s.id.ToString() == item.schueler_id.ToString()).FirstOrDefault();
                        if (schDB != null)
                        {
                            var invsch = Mapping.MapPerson(schDB);
                            
                            GetSVPSprachen(item,schDB,invsch);
                            GetSVPReligion(item,schDB,invsch);

                            // Only rows with person_art "S" for this student are read. Type 9713
                            // goes to eMail and type 9 to Telefon. If several rows share a type,
                            // the last one read wins.
                            foreach (var item2 in dbContext.DbTelekommunikation.Where(t=>t.person_id==invsch.Id&&t.person_art=="S").ToList())
                            {
                                if (item2.wl_anschlusstyp_id==9713) { invsch.eMail = item2.tk_anschluss; }
                                if (item2.wl_anschlusstyp_id==9) { invsch.Telefon = item2.tk_anschluss; }
                            }
                            tmpKL.Personen.Add(invsch);
                        }
                    }
                  
                
                }
                // OrderBy is stable, so the second OrderBy sorts by Name and keeps the Vorname
                // order among equal names. The result matches OrderBy(Name).ThenBy(Vorname).
                tmpKL.Personen = tmpKL.Personen.OrderBy(o => o.Vorname).OrderBy(o => o.Name).ToList();


            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed. Students added before the failure stay in
                // Personen, and the sort is skipped.
                log.Error(ex);
            }
            
            


            return;
        }

        /// <summary>
        /// Copies each foreign-language id that has a value as its string form. Null ids leave the
        /// matching Sprache property as it was.
        /// </summary>
        private void GetSVPSprachen(SVPschueler_in_klassen sik,SVPSchueler schDB, Schueler invsch)
        {
            if (sik.fremdsprache1_id.HasValue)
            {
                invsch.Sprache1 = sik.fremdsprache1_id.ToString();
            }
            if (sik.fremdsprache2_id.HasValue)
            {
                invsch.Sprache2 = sik.fremdsprache2_id.ToString();
            }
            if (sik.fremdsprache3_id.HasValue)
            {
                invsch.Sprache3 = sik.fremdsprache3_id.ToString();
            }
        }
        /// <summary>
        /// Stores religion-class participation per half-year as a string, only when the value is
        /// present.
        /// </summary>
        private void GetSVPReligion(SVPschueler_in_klassen sik, SVPSchueler sch, Schueler invsch)
        {
            if (sik.teilnahme_ru_hj_1.HasValue)
            {
                invsch.ReliHJ1 = sik.teilnahme_ru_hj_1.ToString();
            }
            if (sik.teilnahme_ru_hj_2.HasValue)
            {
                invsch.ReliHJ2 = sik.teilnahme_ru_hj_2.ToString();
            }
        }

        /// <summary>
        /// Returns null for every class, so every Klassenlehrer built from it is null.
        /// </summary>
        private Lehrer GetKlassenLehrer(string IdKlasse)
        {
            return null;
        }

        /// <summary>
        /// Only the intern node ends up in the result, because InitKlassenUndSchueler has an empty
        /// body. Schuljahr is passed only to that method.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahr(string Schuljahr)
        {
            List<Entities.MetaKlasse> res = new List<MetaKlasse>();

            // via Mappingtabelle alle Praktikanten als Klasse/Gruppe anzeigen
            InitPraktikanten(ref res);

            /// hole die Schueler
            InitKlassenUndSchueler(res, Schuljahr);

            return res;
        }

        /// <summary>
        /// Loads every teacher without filtering by the given school or year. They go into one
        /// group with Id "1", which is placed at the front of res.
        /// </summary>
        private void InitLehrer(Schule aktuelleSchule,Schuljahr aktuellesSchuljahr,List<MetaKlasse> res)
        {
            Gruppe tmpLe = new Gruppe { Bezeichnung = "Lehrer", Id = "1" };
            using (var dbContext = new ModelDBSVP())
            {
                var lehrer = dbContext.DbLehrer.ToList();
                foreach (var item in lehrer)
                {
                    var invle = Mapping.MapPerson(item);
                    tmpLe.Personen.Add(invle);
                }
            }

            res.Insert(0, tmpLe);
        }
        /// <summary>
        /// Passes a fresh Klasse that handlePraktikanten fills and inserts.
        /// </summary>
        private void InitPraktikanten(ref List<MetaKlasse> res)
        {
            Klasse klas = new Klasse();

            handlePraktikanten(res, klas);
        }

        /// <summary>
        /// The node is inserted at index 0 before it is filled. Because the list holds the same
        /// reference, the interns added afterwards appear in it. Its Id is "PraktikantenMaster",
        /// its Index is 1, and each intern's konfession is copied into KonfessKnz.Id.
        /// </summary>
        private static void handlePraktikanten(List<MetaKlasse> res, Klasse klas)
        {
            using (var dbContext = new ModelDBInventory())
            {
                res.Insert(0, klas);
                klas.Bezeichnung = InventoryDBLib.helper.hlpNamePraktikantenKnoten;
                klas.Id = "PraktikantenMaster";
                klas.Index = 1;

                var praktikant = dbContext.BU_Praktikant.ToList();
                foreach (var item in praktikant)
                {
                    var invpr = Mapping.MapPerson(item);
                    invpr.KonfessKnz.Id = item.konfession;
                    klas.Personen.Add(invpr);
                }
            }
        }

        /// <summary>
        /// Uses the static current school and year and passes true for lizenzValide, so the
        /// five-class limit does not apply.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            return GetNavigatorSchuljahrLazyLoad(ConfigurationDatabase.aktuelleSchule, ConfigurationDatabase.aktuellesSchuljahr, true, progressBarAction, setProgressBarMaxValue);
        }

        /// <summary>
        /// Nodes are added in this order: sorted classes, then the teacher group at the front, then
        /// the inventory groups at the front, then the intern node at the front. The final order is
        /// interns, groups, teachers, classes. progressBarAction is called four times in this
        /// method.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Schule aktuelleSchule, Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction, Action<double> setProgressBarMaxValue)
        {
            List<Entities.MetaKlasse> res = new List<MetaKlasse>();

            progressBarAction();
            // res is passed by ref and also replaced by the returned list, which is a new, sorted
            // copy.
            res = InitKlassenLazyLoad(ref res, aktuelleSchule, aktuellesSchuljahr, lizenzValide, progressBarAction);

            InitLehrer(aktuelleSchule, aktuellesSchuljahr, res);
            progressBarAction();

            progressBarAction();
            InitGruppen(ref res);

            progressBarAction();
            InitPraktikanten(ref res);

            return res;
        }

        /// <summary>
        /// Groups are read in descending bezeichnung order, and each is inserted at index 0, so
        /// they end up ascending at the front of res. Members are resolved through GetPersonById,
        /// so members that come back null (guests, or any member outside Inventar mode) are
        /// dropped. The return value is always null; results are delivered only through res.
        /// </summary>
        private List<Gruppe> InitGruppen(ref List<MetaKlasse> res)
        {
            using (var dbContext = new ModelDBInventory())
            {
                foreach (var item in dbContext.BU_Gruppe.OrderByDescending(s => s.bezeichnung).ToList())
                {
                    var gruppenPersonen = dbContext.BU_Gruppe_Personen.Where(p => p.gruppe.id == item.id).ToList();
                    var gruppe = Mapping.MapGruppe(item);
                    foreach (var gruppenPerson in gruppenPersonen)
                    {
                        var person = GetPersonById(gruppenPerson.personid, gruppenPerson.personArt);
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

        #region Gaeste
        /// <summary>
        /// InitPraktikanten inserts into an empty list, so res[0] is the intern node.
        /// </summary>
        public MetaKlasse InitGaeste()
        {
            List<Entities.MetaKlasse> res = new List<MetaKlasse>();

            /// via Mappingtabelle alle Praktikanten als Klasse/Gruppe anzeigen
            InitPraktikanten(ref res);
            return res[0];
        }
        #endregion Gaeste

        private void InitKlammerKlassen(List<MetaKlasse> res,string _Schuljahr)
        {

        }
        private void InitAbgangsKlassen(List<MetaKlasse> res,string _Schuljahr)
        { 
           
        }

        /// <summary>
        /// Builds empty Klasse nodes for the given school year, ordered by kurz_bezeichnung. Years
        /// are matched by comparing the id's string form with SchuljahrId. Students are loaded
        /// later by InitSchuelerLazyLoad.
        /// </summary>
        private List<MetaKlasse> InitKlassenLazyLoad(ref List<MetaKlasse> res, Schule aktuelleSchule, Schuljahr aktuellesSchuljahr,bool lizenzValide, Action progressBarAction)
        {
            string tmpID = "";

            Klasse curKl = null ; 

            using (var dbContext = new ModelDBSVP())
            {
                var aktuelleKlassen = dbContext.DbKlassen.Where(k=>k.schuljahr_id.ToString()==aktuellesSchuljahr.SchuljahrId).OrderBy( name=>name.kurz_bezeichnung).ToList();
                int testzaehler = 0;
                foreach (var item in aktuelleKlassen)
                {
                    testzaehler++;

                    // Without a valid licence the counter reaches 6 on the sixth class and the
                    // loop stops, so at most five classes are added.
                    if (testzaehler > 5 && !lizenzValide)
                    {
                        break;
                    }
                    // Skips a row whose id equals the previous row's id. Index is the running
                    // counter, so a skipped row leaves a gap in Index.
                    if (tmpID != item.id.ToString())
                    {
                        
                        curKl = new Klasse();
                        tmpID = item.id.ToString();
                        curKl.Id = tmpID;
                        curKl.Index = testzaehler;
                        curKl.Bezeichnung = item.bezeichnung;
                        curKl.Klassenlehrer = GetKlassenLehrer(curKl.Id);
                        curKl.hasChanges = false;
                        res.Add(curKl);

                    }
                }
            }



            // The navigator is re-sorted by label, so the kurz_bezeichnung order above does not
            // survive.
            return SortNavigator(res).ToList();
        }


        private void InitKlassenUndSchueler(List<MetaKlasse> res,string _Schuljahr)
        {

        }

        /// <summary>
        /// Sorts labels by building a key where every digit run and non-digit run is left-padded to
        /// the longest label's length. Digit runs are padded with spaces and text runs with
        /// char.MaxValue. For maxLen 3, "9b" becomes "  9" plus two MaxValue characters and "b", so
        /// numbers of different lengths line up right-aligned.
        /// </summary>
        private IEnumerable<Entities.MetaKlasse> SortNavigator(IEnumerable<Entities.MetaKlasse> list)
        {
            try
            {
                // Max throws on an empty list; the catch then logs the error and returns the list
                // unchanged.
                int maxLen = list.Select(s => s.Bezeichnung.Length).Max();

                Func<string, char> PaddingChar = s => (char.IsDigit(s[0]) ? ' ' : char.MaxValue);
                // The query is deferred, so any exception raised while ordering surfaces when the
                // caller enumerates it, outside this try block.
                return list
                    .Select(s => new { OrgStr = s, SortStr = Regex.Replace(s.Bezeichnung, @"(\d+)|(\D+)", m => m.Value.PadLeft(maxLen, PaddingChar(m.Value))) })
                    .OrderBy(x => x.SortStr)
                    .Select(x => x.OrgStr);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return list;
        }

        /// <summary>
        /// Always returns a single default Schule.
        /// </summary>
        public List<Schule> InitSchulen()
        {
            _listSchulen = new List<Schule>();

            Schule schu = new Schule();

            _listSchulen.Add(schu);
            return _listSchulen;
        }

        public List<Schuljahr> InitSchuljahr(Schule schu)
        {
            return  GetSchuljahrSVP(schu);
        }

        /// <summary>
        /// Returns every school year in the table without filtering by schu. SchuljahrId holds the
        /// numeric id as a string.
        /// </summary>
        private List<Schuljahr> GetSchuljahrSVP(Schule schu)
        {
            var res = new List<Schuljahr>();
            using (var dbContext = new ModelDBSVP())
            {
                foreach (var item in dbContext.DbSchuljahre.ToList())
                {
                    Schuljahr schuljahr = new Schuljahr();
                    schuljahr.Bezeichnung = item.schuljahr;
                    schuljahr.SchuljahrId = item.id.ToString();
                    res.Add(schuljahr);
                }
            }

            return res;
        }

        /// <summary>
        /// Matches the class by the string form of its id and returns null when none is found.
        /// Index is always 1, and Klassenlehrer is null.
        /// </summary>
        public Klasse GetKlassebyId(string KlassenId)
        {
            string tmpID = "";

            Klasse curKl = null;

            using (var dbContext = new ModelDBSVP())
            {
                var item = dbContext.DbKlassen.Where(k => k.id.ToString() == KlassenId).FirstOrDefault();
                if (item == null)
                {
                    return null;
                }
                curKl = new Klasse();
                tmpID = item.id.ToString();
                curKl.Id = tmpID;
                curKl.Index = 1;
                curKl.Bezeichnung = item.bezeichnung;
                curKl.Klassenlehrer = GetKlassenLehrer(curKl.Id);
                curKl.hasChanges = false;
            }

            return curKl;
        }
        /// <summary>
        /// Returns null for every id.
        /// </summary>
        public Klasse GetKlassebyPersonenId(string PersonenId)
        {
            return null;
        }
        /// <summary>
        /// Wird derzeit nicht benutzt mehr!  Aktion Schueler-Import Datenbank am 14.04.2021
        /// </summary>
        public void SchuelerImportToDBBasis(DataTable schimp)
        {

        }

        /// <summary>
        /// Wird derzeit nicht benutzt mehr!  Aktion Schueler-Sync Datenbank am 21.04.2021
        /// </summary>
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
        public void BestandImportToDBBasis(DataTable schimp)
        {

        }
        public void KlasseSchImportToDBBasis(DataTable schimp)
        {

        }

        public void BestandImportToDBBasisSK(DataTable schimp)
        {

        }

        public void LehrerImportToDBBasisSync(DataTable dataTable)
        {
            
        }

        /// <summary>
        /// Returns false for any input.
        /// </summary>
        public bool SchuelerUpdateToDBSyncSaxSVS(string filepath, string jahrgang)
        { return false;
        }

        /// <summary>
        /// Returns false for any input.
        /// </summary>
        public bool SchuelerUpdateToDBSyncSaxSVSmini(string filepath)
        {
            return false;
        }

        /// <summary>
        /// Returns null for any person.
        /// </summary>
        public Person GetLernmittelLostPersonNurImSchuljahr(string personid, PersonArt personart)
        {
            return null;
        }
    }
}
