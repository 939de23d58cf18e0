/*
 * Builds the navigator tree of classes, groups, trainees and teachers, and resolves single persons
 * by id. Pupils, teachers and places are read from a ModelDBSchild context, and trainees and
 * groups from a ModelDBInventory context. GetNavigatorSchuljahrLazyLoad fills one list in stages:
 * class nodes for the school year come first, then group, trainee and teacher nodes are each
 * inserted at index 0, so teachers, trainees and groups end up ahead of the sorted classes. Pupils
 * are not loaded with the classes; InitSchuelerLazyLoad fills one class node on demand. Each
 * lookup opens its own short-lived context, tries several keys in a fixed order and returns null
 * when none match. SetContainer must run before the teacher group is built, and PushStatusBar is
 * an optional progress callback.
 */
using EFEntities;
using Entities;
using InventoryBibliothek;
using InventoryDBLib;
using System;
using System.Collections.Generic;
using System.Collections;
using System.Data.Common;
using System.Data.Entity;
using System.Linq;
using System.Reflection;
using log4net;
using Unity;
using System.Windows;
using Npgsql;
using System.Text.RegularExpressions;

namespace EFDBConnection.GetData
{
    public class PersonServiceSchild : InterfacesService.IPersonenService
    {
        #region Fields

        /// <summary>
        /// Set only by the parameterized constructor, so the parameterless one leaves it null. The
        /// lazy-load overload without school arguments reads static members of the
        /// ConfigurationDatabase type instead.
        /// </summary>
        private readonly ConfigurationDatabase _configurationDatabase;

        /// <summary>
        /// Shared logger for the class; errors from sorting and from mapping pupils are written
        /// here.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Backing field for PushStatusBar; null means no progress is reported.
        /// </summary>
        System.Action<int, int> pushStatusBar;

        /// <summary>
        /// Needed by InitLehrer to resolve the options object; stays null until SetContainer is
        /// called.
        /// </summary>
        private Unity.IUnityContainer _container;

        /// <summary>
        /// Replaced with a new empty list on each InitSchulen call.
        /// </summary>
        private List<InventoryBibliothek.Schule> _listSchulen;
        /// <summary>
        /// Written by InitSchuljahr; methods that take a school parameter with the same name use
        /// that parameter, which hides this field.
        /// </summary>
        private InventoryBibliothek.Schule aktuelleSchule;
        #endregion


        #region Constructors

        public PersonServiceSchild()
        {
        }

        public PersonServiceSchild(ConfigurationDatabase configurationDatabase)
        {
            _configurationDatabase = configurationDatabase;          
        }

        #endregion

        #region Methods
        public void SetContainer(Unity.IUnityContainer cont)
        {
            this._container = cont;
        }
        #endregion

        #region Properties

        public Action<int,int> PushStatusBar { 
            get 
            { 
                return this.pushStatusBar; 
            } 
            set 
            { 
                this.pushStatusBar = value; 
            } 
        }
        #endregion

        /// <summary>
        /// Orders class nodes naturally by Bezeichnung. Every run of digits is left-padded with
        /// spaces, and every run of other characters with char.MaxValue, up to the length of the
        /// longest name, so numbers of different length line up by value. Example with names "5a"
        /// and "10b" and maxLen 3: "5" becomes "  5" and "10" becomes " 10", so the leading spaces
        /// rather than the first digit decide. The result is a deferred query. On an empty list Max
        /// throws, the error is logged and the list is returned unsorted.
        /// </summary>
        private IEnumerable<MetaKlasse> SortNavigator(IEnumerable<MetaKlasse> list)
        {
            try
            {
                // Step 1:  Get length of longest string in collection,
                var maxLen = list.Select(s => s.Bezeichnung.Length).Max();

                // Step 1a: Define how we want to pad the numbers
                //          and non-numbers.
                var PaddingChar = new Func<string, char>(
                    (string s) => char.IsDigit(s[0]) ? ' ' : char.MaxValue);

                // Step 2:  Using regex and the MatchEvaluator delegate, pad the 
                //          digits and dash with zeros
                var newList = list.Select(s => new
                {
                    OrgStr = s,
                    SortStr = Regex.Replace(s.Bezeichnung, @"(\d+)|(\D+)",
                              m => m.Value.PadLeft(maxLen, PaddingChar(m.Value)))
                })

                // Step 3:  Use the padded strings as the first sort keys
                //          and return the list sorted with its original value
                .OrderBy(x => x.SortStr)
                .Select(x => x.OrgStr);

                return newList;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            // Reached only after an exception in the try block; the input comes back in its
            // original order.
            return list;
        }

        /// <summary>
        /// Creates one Klasse per distinct non-null class name found among pupils of the school
        /// year, numbering Id and Index from 1 in query order. The nodes are appended to res and a
        /// sorted copy is returned. Each node's class teacher is resolved through GetKlassenLehrer
        /// using the same context.
        /// </summary>
        private List<MetaKlasse> InitKlassenLazyLoad(ref List<MetaKlasse> res, InventoryBibliothek.Schule aktuelleSchule, InventoryBibliothek.Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction)
        {
            Entities.Klasse klasse = null;
            int keyCounter = 0;
            short sj = 0;

            // A Bezeichnung that does not parse as a short number, such as one containing a slash,
            // falls back to the current calendar year.
            if (!short.TryParse(aktuellesSchuljahr.Bezeichnung, out sj))
            {
                sj = (short)DateTime.Now.Year;
                log.Info("##default Jahr für Schuljahr erzeugt." + sj.ToString());
            }
            
            using (ModelDBSchild context = new ModelDBSchild())
            {
                // Only the class names are fetched here; the pupils themselves are loaded later,
                // per class, by InitSchuelerLazyLoad.
                List<string> klassenList = context.DbSchueler.Where(x => x.AktSchuljahr == sj).Select(x => x.Klasse).Distinct().ToList();

                foreach (string item in klassenList)
                {
                    // A null class name is skipped and does not consume a counter value.
                    if (item != null) 
                    {
                        keyCounter++;

                        klasse = new Entities.Klasse
                        {
                            Id = keyCounter.ToString(),
                            Index = keyCounter,
                            Bezeichnung = item,
                            Jahrgang = sj.ToString(),
                            Klassenlehrer = GetKlassenLehrer(context, item, sj),
                            hasChanges = false
                        };

                        res.Add(klasse);
                    }
                }
            }

            // Sorting happens after numbering, so Index reflects query order, not display order.
            return SortNavigator(res).ToList();
        }

        private void InitKlassenUndSchueler(List<Entities.MetaKlasse> res, string _Schuljahr)
        {
        }

        /// <summary>
        /// Looks a pupil up first by GU_ID and then by numeric id; a null or empty id returns null
        /// without opening a context.
        /// </summary>
        public Entities.Schueler GetSchuelerById(string Id)
        {
            if (string.IsNullOrEmpty(Id))
                return null;

            using (ModelDBSchild context = new ModelDBSchild())
            {
                // Every 'ß' in the id is turned into '-' before the GU_ID comparison; the numeric
                // fallback below parses the unchanged id.
                string correctedID = Id.Replace('ß', '-');

                var tmpsch = context.DbSchueler.Where(i => i.GU_ID == correctedID).FirstOrDefault();

                if (tmpsch != null)
                {
                    return Mapping.MapPerson(tmpsch);
                }

                if (int.TryParse(Id, out int resint))
                {
                    var tmpschid = context.DbSchueler.Where(i => i.id == resint).FirstOrDefault();

                    if (tmpschid != null)
                    {
                        return Mapping.MapPerson(tmpschid);
                    }
                }

            }

            return null;
        }


        /// <summary>
        /// Liefert vollständige Person mit allen Attributen.
        /// Wird verwendet für Leihnehmerdetaildaten
        /// </summary>
        /// <param name="idLeihnehmer"></param>
        /// <returns></returns>
        public Person GetPersonById(string idLeihnehmer, PersonArt personArt)
        {
            if (string.IsNullOrEmpty(idLeihnehmer))
            {
                return null;
            }
            // Each branch tries its keys in a fixed order and returns the first match. A numeric
            // string is tried as the database id first, so an all-digit abbreviation or card
            // number is matched against id before its own column. Sonstige and unknown kinds yield
            // null.
            switch (personArt)
            {
                case PersonArt.Lehrer:
                    using (ModelDBSchild context = new ModelDBSchild())
                    {
                        int tmpID;
                        if (int.TryParse(idLeihnehmer, out tmpID))
                        {
                            var lh = context.DbLehrer.Where(i => i.id == tmpID).FirstOrDefault();

                            if (lh != null)
                            {
                                return Mapping.MapPerson(lh);
                            }
                        }
                        // Reached when the id is not numeric or no teacher has that id; falls back
                        // to the abbreviation column.
                        var lhkrz = context.DbLehrer.Where(i => i.LIDKrz == idLeihnehmer).FirstOrDefault();

                        if (lhkrz != null)
                        {
                            return Mapping.MapPerson(lhkrz);
                        }
                    }
                    break;

                case PersonArt.Schueler:
                    using (ModelDBSchild context = new ModelDBSchild())
                    {
                        int tmpID;
                        if (int.TryParse(idLeihnehmer, out tmpID))
                        {
                            var sch = context.DbSchueler.Where(i => i.id == tmpID).FirstOrDefault();

                            if (sch != null)
                            {
                                return Mapping.MapPerson(sch);
                            }
                        }

                        var schgu = context.DbSchueler.Where(i => i.GU_ID == idLeihnehmer).FirstOrDefault();

                        if (schgu != null)
                        {
                            return Mapping.MapPerson(schgu);
                        }

                        // Third and last key for pupils: the ID card number.
                        var schaw = context.DbSchueler.Where(i => i.Ausweisnummer == idLeihnehmer).FirstOrDefault();

                        if (schaw != null)
                        {
                            return Mapping.MapPerson(schaw);
                        }
                    }
                    break;

                case PersonArt.Praktikant:
                    using (ModelDBInventory context = new ModelDBInventory())
                    {
                        int intVal;
                        // Trainees are looked up only when the id parses as an int; the match
                        // itself compares the id column with the original string.
                        if (int.TryParse(idLeihnehmer, out intVal))
                        {
                            var prakt = context.BU_Praktikant.Where(i => i.id == idLeihnehmer).FirstOrDefault();
                            if (prakt != null)
                            {
                                return Mapping.MapPerson(prakt);
                            }
                        }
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
        /// Delegates unchanged to GetPersonById; the school year plays no part in the lookup.
        /// </summary>
        public Person GetPersonByIdoSJahr(string idLeihnehmer, PersonArt personArt)
        {
            return GetPersonById(idLeihnehmer, personArt);
        }

        /// <summary>
        /// Matches on the ID card number alone; null is returned when no pupil has it.
        /// </summary>
        public Entities.Schueler GetSchuelerByIdAusweis(string Id)
        {
            using (ModelDBSchild context = new ModelDBSchild())
            {
                var sch = context.DbSchueler.Where(i => i.Ausweisnummer == Id).FirstOrDefault();

                if (sch != null)
                {
                    return Mapping.MapPerson(sch);
                }
            }
            return null;
        }

        /// <summary>
        /// Tries the abbreviation before the numeric id, the reverse of the Lehrer branch in
        /// GetPersonById. An all-digit abbreviation therefore wins over a teacher whose id has the
        /// same value.
        /// </summary>
        public Lehrer GetLehrerById(string Id)
        {
            using (ModelDBSchild context = new ModelDBSchild())
            {
                var lh = context.DbLehrer.Where(i => i.LIDKrz == Id).FirstOrDefault();

                if (lh != null)
                {
                    return Mapping.MapPerson(lh);
                }

                int idLehrer;
                if (int.TryParse(Id, out idLehrer))
                {
                    var lhid = context.DbLehrer.Where(i => i.id == idLehrer).FirstOrDefault();

                    if (lhid != null)
                    {
                        return Mapping.MapPerson(lhid);
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Fills the Personen of one class node with its pupils for the node's Jahrgang, mapping
        /// each one and stamping KlassenKZ with the node name. Group nodes and the trainee node are
        /// left untouched, because their members are loaded when those nodes are built.
        /// </summary>
        public void InitSchuelerLazyLoad(ref MetaKlasse tmpKL)
        {
            MetaKlasse klasse = tmpKL;

            // Groups are detected by comparing the exact runtime type name, so only objects whose
            // type is exactly Entities.Gruppe are skipped.
            if (tmpKL.GetType().ToString() == "Entities.Gruppe")
            {
                return;
            }

            if (tmpKL.Bezeichnung == InventoryDBLib.helper.hlpNamePraktikantenKnoten)
            {
                return;
            }
            int cnt = 0;

            using (ModelDBSchild context = new ModelDBSchild())
            {
                // Pupils with status 8 or 9 are excluded. The school year is compared as text
                // against Jahrgang, which InitKlassenLazyLoad sets from the same short value.
                List<SISchueler> schuelerListe = context.DbSchueler.Where
                    (s => s.Klasse == klasse.Bezeichnung
                    &&
                    s.AktSchuljahr.ToString() == klasse.Jahrgang
                    &&
                    s.Status != 8
                    &&
                    s.Status != 9).ToList();

                foreach (var schueler in schuelerListe)
                {
                    // A failure while mapping one pupil is logged and that pupil is skipped; the
                    // rest are still added.
                    try
                    {
                        if (PushStatusBar != null)
                        {
                            PushStatusBar(schuelerListe.Count, cnt);
                        }
                        if (schueler != null)
                        {
                            var mas = Mapping.MapPerson(schueler);
                            mas.KlassenKZ = tmpKL.Bezeichnung;
                            tmpKL.Personen.Add(mas);
                        }
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex);
                    }
                }

                // OrderBy is stable, so the second ordering by Name keeps the Vorname order among
                // equal names, giving surname then first name.
                tmpKL.Personen = tmpKL.Personen.OrderBy(o => o.Vorname).OrderBy(o => o.Name).ToList();
            }
        }

        /// <summary>
        /// Takes the first pupil of the class in that year and matches its Lehrer value against a
        /// teacher's LIDKrz or Kuerzel. If that value matches no teacher, the other pupils are
        /// tried in turn, skipping those with the same Lehrer value, and the first match wins.
        /// Returns null if nothing matches or the class has no pupils.
        /// </summary>
        private Lehrer GetKlassenLehrer(ModelDBSchild context, string IdKlasse, short sj)
        {
            var personItem = context.DbSchueler.Where(x => x.AktSchuljahr == sj && x.Klasse == IdKlasse).FirstOrDefault();
            if (personItem != null)
            {
                var kl = context.DbLehrer.Where(i => i.LIDKrz == personItem.Lehrer || i.Kuerzel == personItem.Lehrer).FirstOrDefault();
                if (kl != null)
                {
                    return Mapping.MapPerson(kl);
                }
                else
                {
                    foreach (var item in context.DbSchueler.Where(x => x.AktSchuljahr == sj && x.Klasse == IdKlasse).ToList())
                    {
                        if (item.Lehrer != personItem.Lehrer)
                        {
                            kl = context.DbLehrer.Where(i => i.LIDKrz == item.Lehrer || i.Kuerzel == item.Lehrer).FirstOrDefault();
                            if (kl != null)
                            {
                                return Mapping.MapPerson(kl);
                            }
                        }
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// Returns a list holding only the trainee node; the school year argument is not used.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahr(string Schuljahr)
        {
            List<MetaKlasse> res = new List<MetaKlasse>();

            InitPraktikanten(ref res);

            return res;
        }

        /// <summary>
        /// Builds the "Lehrer" group with Id "1" from all teachers marked visible with "+",
        /// resolves each one's town from the postcode, and inserts the group at index 0 of res.
        /// SetContainer must have been called beforehand, since the options object is resolved from
        /// _container under the name "optio".
        /// </summary>
        private void InitLehrer(InventoryBibliothek.Schule aktuelleSchule, InventoryBibliothek.Schuljahr aktuellesSchuljahr, List<MetaKlasse> res)
        {
            Entities.Gruppe gr = new Entities.Gruppe();
            var optsys = _container.Resolve<OptionenObj>("optio");

            gr.Bezeichnung = "Lehrer";
            gr.Id = "1";
            using (ModelDBSchild context = new ModelDBSchild())
            {
                List<SILehrer> lehrerList = context.DbLehrer.Where(o => o.Sichtbar == "+").OrderBy(o => o.Vorname).OrderBy(s => s.Nachname).ToList();
                foreach (var item in lehrerList)
                {
                    // With the filter option on, an entry whose first or last name equals one of
                    // the fixed values below is left out. An exception for one entry drops only
                    // that entry.
                    if (optsys.optSchildLehrerFilter)
                    {
                        try
                        {
                            if ((item.Vorname != "aix") && (item.Nachname != "Anhalt"))
                            {
                                AddLehrer(item, context);
                            }
                        }
                        catch (System.Exception)
                        {
                        }

                    }
                    else
                    {
                        AddLehrer(item, context);
                    }
                }
                gr.hasChanges = false;
            }
            res.Insert(0, gr);

            // Local function that captures gr; the town is filled in only when the postcode is
            // non-empty and a matching DbOrt row exists.
            void AddLehrer(SILehrer lehrerEintrag, ModelDBSchild db)
            {
                var lehrer = Mapping.MapPerson(lehrerEintrag);

                if (!string.IsNullOrEmpty(lehrer.PLZ))
                {
                    var ort = db.DbOrt.FirstOrDefault(s => s.PLZ.Equals(lehrer.PLZ));

                    if (ort != null)
                    {
                        lehrer.Ort = ort.Bezeichnung;
                    }
                }

                gr.Personen.Add(lehrer);
            }
        }

        /// <summary>
        /// Adds one node holding every trainee, placed at index 0 of res with Index 1 and a fixed
        /// Id. The node's name is the helper constant that InitSchuelerLazyLoad checks in order to
        /// skip it.
        /// </summary>
        private void InitPraktikanten(ref List<MetaKlasse> res)
        {
            Entities.Klasse pktknoten = new Entities.Klasse();

            using (ModelDBInventory context = new ModelDBInventory())
            {
                // Inserting before the properties are set is harmless, because the list holds the
                // same object reference.
                res.Insert(0, pktknoten);
                pktknoten.Bezeichnung = InventoryDBLib.helper.hlpNamePraktikantenKnoten;
                pktknoten.Id = "PraktikantenMaster";
                pktknoten.Index = 1;

                foreach (var item in context.BU_Praktikant.ToList())
                {
                    var prakt = Mapping.MapPerson(item);

                    // Copies the raw konfession value into the mapped person's KonfessKnz.Id.
                    prakt.KonfessKnz.Id = item.konfession;
                    pktknoten.Personen.Add(prakt);
                }
            }
        }

        /// <summary>
        /// Uses the school and school year stored statically on ConfigurationDatabase and passes
        /// true as the licence flag.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Action progressBarAction, Action<Double> setProgressBarMaxValue)
        {
            return GetNavigatorSchuljahrLazyLoad(ConfigurationDatabase.aktuelleSchule, ConfigurationDatabase.aktuellesSchuljahr, true, progressBarAction, setProgressBarMaxValue);
        }
        /// <summary>
        /// progressBarAction is invoked once before each of the four stages. Each later stage
        /// inserts at index 0, so the final order is teachers, trainees, groups, then the naturally
        /// sorted classes.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(InventoryBibliothek.Schule aktuelleSchule, InventoryBibliothek.Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction, Action<Double> setProgressBarMaxValue)
        {
            List<MetaKlasse> res = new List<MetaKlasse>();

            progressBarAction();
            // InitKlassenLazyLoad returns a new sorted list, so res is reassigned rather than
            // relying on the ref parameter.
            res = InitKlassenLazyLoad(ref res, aktuelleSchule, aktuellesSchuljahr, lizenzValide, progressBarAction);

            progressBarAction();

            InitGruppen(ref res);

            progressBarAction();

            InitPraktikanten(ref res);

            progressBarAction();

            InitLehrer(aktuelleSchule, aktuellesSchuljahr, res);

            return res;
        }

        /// <summary>
        /// Adds one node per inventory group, resolving members through GetPersonById by their
        /// stored id and kind; members that resolve to null are dropped. Groups are read in
        /// descending name order and each is inserted at index 0, so they end up in ascending order
        /// at the front of res. The return value is null; results come back only through res.
        /// </summary>
        private List<Gruppe> InitGruppen(ref List<MetaKlasse> res)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                List<est_Gruppe> Gruppslist = context.BU_Gruppe.OrderByDescending(s => s.bezeichnung).ToList();

                foreach (var item in Gruppslist)
                {
                    List<est_Gruppe_Personen> Personenlist = context.BU_Gruppe_Personen.Where(P => P.gruppe.id == item.id).ToList();

                    var grnode = Mapping.MapGruppe(item);
                    foreach (var personItem in Personenlist)
                    {
                        // Each call opens its own context, so every member costs at least one
                        // separate query.
                        var person = GetPersonById(personItem.personid, personItem.personArt);

                        if (person != null)
                        {
                            grnode.Personen.Add(person);
                        }
                    }

                    res.Insert(0, grnode);
                }
            }

            return null;
        }
        /// <summary>
        /// Returns the trainee node built by InitPraktikanten, which is the single entry at index
        /// 0.
        /// </summary>
        public MetaKlasse InitGaeste()
        {
            List<MetaKlasse> res = new List<MetaKlasse>();
            
            InitPraktikanten(ref res);

            return res[0];
        }


        /// <summary>
        /// Returns an empty list after storing it in _listSchulen.
        /// </summary>
        public List<InventoryBibliothek.Schule> InitSchulen()
        {
            _listSchulen = new List<InventoryBibliothek.Schule>();


            return _listSchulen;
        }


        /// <summary>
        /// Lists every distinct non-null school year among pupils, newest first, with Ids numbered
        /// from 1 in that order; schu is stored in aktuelleSchule.
        /// </summary>
        public List<InventoryBibliothek.Schuljahr> InitSchuljahr(InventoryBibliothek.Schule schu)
        {
            aktuelleSchule = schu;
            int cnt = 0;
            List<InventoryBibliothek.Schuljahr> allist = new List<InventoryBibliothek.Schuljahr>();

            using (ModelDBSchild context = new ModelDBSchild())
            {
                
                    var gr = context.DbSchueler.Select(x => x.AktSchuljahr).Distinct().OrderByDescending(x => x.Value).ToList();

                    foreach (var item in gr)
                    {
                        if (item != null)
                        {
                            cnt++;
                            InventoryBibliothek.Schuljahr schul = new InventoryBibliothek.Schuljahr();
                            schul.Bezeichnung = item.ToString();
                            schul.Id = cnt.ToString();
                            allist.Add(schul);
                        }
                    }
            }
            return allist;
        }

        /// <summary>
        /// Creates a node from the id alone, without database access; Id and Bezeichnung both get
        /// the given value.
        /// </summary>
        public Entities.Klasse GetKlassebyId(string KlassenId)
        {
            Entities.Klasse result = new Entities.Klasse();

            result.Id = KlassenId;
            result.Bezeichnung = KlassenId;

            return result;
        }

        /// <summary>
        /// Works like GetKlassebyId: the person id becomes both Id and Bezeichnung, and no lookup
        /// is done.
        /// </summary>
        public Entities.Klasse GetKlassebyPersonenId(string PersonenId)
        {
            Entities.Klasse result = new Entities.Klasse();

            result.Id = PersonenId;
            result.Bezeichnung = PersonenId;

            return result;
        }


        public void SchuelerUpdateToDBSync(System.Data.DataTable schimp)
        {
        }

        private void CreateKlaSch(ModelDBSchild context, List<EFEntities.SAwerteliste> wertelisteSpr, List<EFEntities.SAwerteliste> wertelisteRel, System.Data.DataRow item, EFEntities.SASchueler sch)
        {
        }

        public void BestandImportToDBBasis(System.Data.DataTable schimp)
        {
        }

        public void SchuelerImportToDBBasis(System.Data.DataTable schimp)
        {
        }

        public void LehrerImportToDBBasisSync(System.Data.DataTable dataTable)
        {
        }


        public void LehrerImportToDBBasis(System.Data.DataTable schimp)
        {
        }

        public void KlasseSchImportToDBBasis(System.Data.DataTable schimp)
        {
        }

        public void BestandImportToDBBasisSK(System.Data.DataTable schimp)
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

        public Person GetLernmittelLostPersonNurImSchuljahr(string personid, PersonArt personart)
        {
            return null;
        }
    }
}
