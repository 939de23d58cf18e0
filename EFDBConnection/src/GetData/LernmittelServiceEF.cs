/*
 * Manages learning materials (BU_Besta rows) and their physical copies (BU_Indi rows) through
 * Entity Framework. It creates copies under generated or chosen IDs, deletes them softly or for
 * good, keeps inventory flags, builds loan and whereabouts reports and looks books up through an
 * online ISBN service. Database work runs in short-lived ModelDBInventory contexts opened in using
 * blocks, so no tracked entity outlives a call. Person data comes from IPersonenService,
 * user-visible errors go to IInfoMsgRepository, and deletions and giveaways are written through
 * ILogbuchService. SetOptionen must run before the online lookups, because they read the school
 * name from the options. Many methods catch and log exceptions and return an empty list, null,
 * false or a fallback ID.
 */
using InterfacesService;
using System.Linq;
using System.Collections.Generic;
using EFEntities;
using Entities;
using InventoryBibliothek;
using System.IO;
using System;
using System.Data;
using Business;
using ServerEntities;
using MimeKit;
using MailKit.Net.Smtp;
using MailKit.Security;
using InvClient;
using System.Data.Entity;
using System.Xml.Serialization;
using System.Reflection;
using Npgsql;
using System.Data.Entity.Infrastructure;
using System.Data.SqlClient;
using System.Runtime.Remoting;

namespace EFDBConnection.GetData
{
    public class LernmittelServiceEF : ILernmittelService
    {

        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IInfoMsgRepository _imr;
        private readonly ConfigurationDatabase _configurationDatabase;
        private readonly IPictureProvider _servicePictureP;
        private OptionenObj _optionen;
        private readonly IPersonenService _personenService;
        private readonly ILogbuchService _logbuchService;
        /// <summary>
        /// 1 January 1900 stands in for "no date" in copy date columns. New copies get it for
        /// ausleihdatum and rueckdatum, and UpdateExemplar writes it in place of null or
        /// DateTime.MinValue. DeleteUndoExemplarSoft resets deldatum to it, and the unpaid report
        /// filters treat a bezahltdatum in 1900 as not paid.
        /// </summary>
        static DateTime localDBMinVal = new System.DateTime(1900, 1, 1);

        /// <summary>
        /// Progress callback taking (total, current). GetExemplarePerson calls it once per copy it
        /// processes. The bulk overload of CreateNewExemplar reports through the person service's
        /// own callback instead of this one.
        /// </summary>
        private Action<int, int> pushStatusBar;

        public Action<int, int> PushStatusBar
        {
            get { return pushStatusBar; }
            set { pushStatusBar = value; }
        }

        /// <summary>
        /// Only stores the collaborators. _optionen stays unset until SetOptionen runs, and
        /// LookupDeleteIcon, InetLookup and InetLookupBC read _optionen.Schulname, so calling them
        /// earlier ends in their catch blocks.
        /// </summary>
        public LernmittelServiceEF(ConfigurationDatabase cd, IPictureProvider ipp, IInfoMsgRepository imr, IPersonenService ips, ILogbuchService logbuchService)
        {
            _servicePictureP = ipp;
            _logbuchService = logbuchService;
            _personenService = ips;
            _configurationDatabase = cd;
            _imr = imr;
        }
        //******************************************************
        public void SetOptionen(InventoryBibliothek.OptionenObj opt)
        {
            // Has to be called before any of the web service lookups, since they build the client
            // identity from these options.
            _optionen = opt;
        }
        //******************************************************
        //SQL Skripts aus Datei abarbeiten
        public bool ExecuteSQLSkripts()
        {
            try
            {
                // Runs each line of a script file in the application base directory as a separate
                // SQL command, each in its own fresh context. There is no transaction across
                // lines: a failing line stops the remaining ones, while the lines already run stay
                // applied. Returns true when no file exists or every line ran, and false after the
                // first error.
                String fileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElnonixSQL.txt");

                if (File.Exists(fileName))
                {
                    try
                    {
                        string[] _SQLlines = File.ReadAllLines(fileName);
                        foreach (var tmpSQLstr in _SQLlines)
                        {
                            log.Warn("SQL Skript Executed..." + tmpSQLstr);
                            using (var db = new ModelDBInventory())
                            {
                                // ExecuteSqlCommand returns the number of affected rows; the value
                                // is only logged, and zero rows is not treated as an error.
                                int result = db.Database.ExecuteSqlCommand(tmpSQLstr);
                                log.Warn("SQL Skript Executed result..." + result.ToString());
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        log.Error(e);
                        return false;
                    }
                    finally
                    {
                        // The finally block deletes the script whether its lines succeeded or
                        // failed, so a script is executed at most once and the next start does not
                        // repeat it.
                        File.Delete(fileName);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return false;
            }
            return true;
        }
        //******************************************************
        public bool CreateNewExemplar(string LernmittelId, int anzahlExemplare, bool isAlphanumeric)
        {
            try
            {
                // Creates anzahlExemplare copies one at a time through the overload that generates
                // the ID, and each copy is saved in its own context. Progress goes to the person
                // service's callback as (total, done); for example, three copies report (3,1),
                // (3,2) and (3,3). That overload catches its own exceptions and reports failed ID
                // generation itself, so the loop keeps going after a failed copy.
                for (int i = 0; i < anzahlExemplare; i++)
                {
                    CreateNewExemplar(LernmittelId, isAlphanumeric);
                    if (_personenService.PushStatusBar != null)
                    {
                        _personenService.PushStatusBar(anzahlExemplare, i + 1);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return false;
            }
            return true;
        }

        //essenziel
        public bool CreateNewExemplar(string LernmittelId, string WunschExemplarID, string auflage, string bemerkung)
        {
            // Creates one copy under a caller-chosen ID, edition and remark. The ID is looked up
            // first so an existing copy is never overwritten, and false is returned only in that
            // case. MapExemplarProperties sets the defaults, then auflage and bemerkung override
            // them. If no book matches, nothing is added and an error message goes to the info
            // repository.
            if (!string.IsNullOrEmpty(LernmittelId) && !string.IsNullOrEmpty(WunschExemplarID))
            {
                using (var db = new ModelDBInventory())
                {
                    var ex = db.BU_Indi.Where(i => i.id == WunschExemplarID).FirstOrDefault();
                    if (ex == null)
                    {
                        EFEntities.est_exemplar tmpExemplar = new EFEntities.est_exemplar();

                        MapExemplarProperties(LernmittelId, tmpExemplar);

                        tmpExemplar.id = WunschExemplarID;
                        tmpExemplar.ausleihdatum = localDBMinVal;
                        tmpExemplar.beschdat = DateTime.Now;
                        tmpExemplar.rueckdatum = localDBMinVal;
                        tmpExemplar.auflage = auflage;
                        tmpExemplar.bemerkungen = bemerkung;
                        tmpExemplar.geloeschtjn = false;

                        // The book lookup uses tmpExemplar.buchid, which MapExemplarProperties has
                        // just set to LernmittelId.
                        EFEntities.est_lernmittel tmpLernmittel = db.BU_Besta.Where(x => x.buchid == tmpExemplar.buchid).FirstOrDefault();

                        if (tmpLernmittel != null)
                        {
                            tmpExemplar.lernmittel = tmpLernmittel;

                            db.BU_Indi.Add(tmpExemplar);
                            db.SaveChanges();
                        }
                        else
                        {
                            _imr.SetInfoMessage(new InfoMsg("Fehler: LernmittelId existiert nicht." + tmpExemplar.buchid, InventoryBibliothek.enumErrorIcons.Error));
                        }
                        return true;
                    }
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        //essenziel
        public bool CreateNewExemplar(string LernmittelId, string WunschExemplarID)
        {
            // Unlike the four-argument overload, this one looks the book up before building the
            // copy. It returns false when the book is missing instead of posting an info message.
            // The edition stays at the default "1" from MapExemplarProperties, and no remark is
            // set.
            if (!string.IsNullOrEmpty(LernmittelId) && !string.IsNullOrEmpty(WunschExemplarID))
            {
                using (var db = new ModelDBInventory())
                {
                    var ex = db.BU_Indi.Where(i => i.id == WunschExemplarID).FirstOrDefault();
                    if (ex == null)
                    {
                        var lm = db.BU_Besta.Where(i => i.buchid == LernmittelId).FirstOrDefault();
                        if (lm != null)
                        {
                            EFEntities.est_exemplar tmpExemplar = new EFEntities.est_exemplar();
                            tmpExemplar.lernmittel = lm;

                            MapExemplarProperties(LernmittelId, tmpExemplar);

                            tmpExemplar.id = WunschExemplarID;
                            tmpExemplar.ausleihdatum = localDBMinVal;
                            tmpExemplar.beschdat = DateTime.Now;
                            tmpExemplar.rueckdatum = localDBMinVal;
                            tmpExemplar.geloeschtjn = false;
                            tmpExemplar.lernmittel = lm;
                            db.BU_Indi.Add(tmpExemplar);
                            db.SaveChanges();
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Builds a copy from an import row with the columns id, buchid, leihschuelerid and
        /// leihlehrerid. The copy is saved only when its book exists; otherwise an error message is
        /// posted. Which person column is filled, after trimming, decides the borrower kind.
        /// </summary>
        public Exemplar CreateNewExemplarImport(DataRow rowEx)
        {
            try
            {
                using (var db = new ModelDBInventory())
                {
                    EFEntities.est_exemplar tmpExemplar = new EFEntities.est_exemplar();
                    tmpExemplar.geloeschtjn = false;
                    tmpExemplar.id = rowEx["id"].ToString();
                    tmpExemplar.buchid = rowEx["buchid"].ToString();
                    // Both person columns are blank, so the copy is unassigned: empty personid and
                    // PersonArt.Keine.
                    if (string.IsNullOrEmpty(rowEx["leihschuelerid"].ToString().Trim()) && string.IsNullOrEmpty(rowEx["leihlehrerid"].ToString().Trim()))
                    {
                        tmpExemplar.personid = string.Empty;
                        tmpExemplar.personart = PersonArt.Keine;
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(rowEx["leihlehrerid"].ToString().Trim()))
                        {
                            // Only a student ID is present. It is parsed as a number: 9000000000
                            // or more marks a Praktikant, a smaller value a Schueler, so
                            // "9000000012" gives Praktikant and "1234" gives Schueler. A
                            // non-numeric value makes Double.Parse throw, which the outer catch
                            // logs, so that row is not saved.
                            if (Double.Parse(rowEx["leihschuelerid"].ToString()) >= 9000000000)
                            {
                                tmpExemplar.personid = rowEx["leihschuelerid"].ToString();
                                tmpExemplar.personart = PersonArt.Praktikant;
                            }
                            else
                            {
                                tmpExemplar.personid = rowEx["leihschuelerid"].ToString();
                                tmpExemplar.personart = PersonArt.Schueler;
                            }
                        }
                        else
                        {
                            // This is the only case that assigns a teacher. When both columns are
                            // filled, no branch sets personid or personart, and they keep the
                            // values the new entity starts with.
                            if (string.IsNullOrEmpty(rowEx["leihschuelerid"].ToString().Trim()))
                            {
                                tmpExemplar.personid = rowEx["leihlehrerid"].ToString();
                                tmpExemplar.personart = PersonArt.Lehrer;
                            }
                        }
                    }

                    EFEntities.est_lernmittel tmpLernmittel = db.BU_Besta.Where(x => x.buchid == tmpExemplar.buchid).FirstOrDefault();
                    if (tmpLernmittel != null)
                    {
                        tmpExemplar.lernmittel = tmpLernmittel;

                        db.BU_Indi.Add(tmpExemplar);
                        db.SaveChanges();
                    }
                    else
                    {
                        _imr.SetInfoMessage(new InfoMsg("Fehler: LernmittelId existiert nicht." + tmpExemplar.buchid, InventoryBibliothek.enumErrorIcons.Error));
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return null;
        }

        //essenziel

        public string CreateNewExemplar(string LernmittelId, bool isAlphanumeric)
        {
            // Generates a copy ID and stores an unassigned copy under it. The alphanumeric form is
            // "EX" plus eight random hex characters; the numeric form is ten zero-padded digits.
            // The generated ID is returned even when nothing was saved, for example when the book
            // does not exist. "0000000000" is what the numeric generator yields on failure, so
            // that value, or an empty LernmittelId, posts an error message instead of writing
            // anything.
            string Result = string.Empty;
            string tmpID = string.Empty;
            try
            {
                if (isAlphanumeric)
                {
                    tmpID = GenerateExemplarIDAlphanumeric();
                }
                else
                {
                    tmpID = GenerateExemplarIDNumeric();
                }

                Result = tmpID;

                if (tmpID != "0000000000" && !string.IsNullOrEmpty(LernmittelId))
                {

                    using (var db = new ModelDBInventory())
                    {
                        EFEntities.est_exemplar tmpExemplar = new EFEntities.est_exemplar();

                        MapExemplarProperties(LernmittelId, tmpExemplar);

                        tmpExemplar.id = tmpID;
                        tmpExemplar.personart = PersonArt.Keine;
                        tmpExemplar.personid = "";
                        tmpExemplar.geloeschtjn = false;

                        EFEntities.est_lernmittel tmpLernmittel = db.BU_Besta.Where(x => x.buchid == LernmittelId).FirstOrDefault();

                        if (tmpLernmittel != null)
                        {
                            tmpExemplar.lernmittel = tmpLernmittel;
                            db.BU_Indi.Add(tmpExemplar);
                            db.SaveChanges();
                        }
                        else
                        {
                            _imr.SetInfoMessage(new InfoMsg("Fehler: LernmittelId existiert nicht." + Result, InventoryBibliothek.enumErrorIcons.Error));
                        }
                    }
                }
                else
                {
                    _imr.SetInfoMessage(new InfoMsg("Fehler bei erzeugen der ID:" + Result, InventoryBibliothek.enumErrorIcons.Error));
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return tmpID;
        }

        /// <summary>
        /// Fills the defaults shared by the creating methods: bcdruckjn false, condition OK,
        /// whereabouts Eingang, edition "1", purchase date now, and the 1900 placeholder for loan
        /// and return dates. buchid is set here as well; callers set id themselves and may
        /// overwrite any of these afterwards.
        /// </summary>
        private static void MapExemplarProperties(string LernmittelId, EFEntities.est_exemplar tmp)
        {
            tmp.bcdruckjn = false;
            tmp.beschdat = DateTime.Now;
            tmp.zustand = enumLernmittelZustand.OK;
            tmp.verbleib = Verbleib.Eingang;
            tmp.rueckdatum = localDBMinVal;
            tmp.auflage = "1";
            tmp.ausleihdatum = localDBMinVal;
            tmp.buchid = LernmittelId;
        }

        //essenziel
        public bool DeleteExemplar(Entities.Exemplar ex)
        {
            try
            {
                // Removes the copy and the first BU_Mahnwesen row referencing it, and commits both
                // in a single SaveChanges. A logbook entry follows, made with the loaded entity
                // and the condition the caller passed in ex.Zustand. Any exception is logged and
                // yields false.
                var res = false;

                using (var db = new ModelDBInventory())
                {
                    var exmp = db.BU_Indi.Where(i => i.id == ex.IdExemplar).FirstOrDefault();

                    db.BU_Indi.Remove(exmp);

                    // Only the first matching BU_Mahnwesen row is removed; the query uses
                    // FirstOrDefault.
                    var mw = db.BU_Mahnwesen.Where(i => i.exemplar.id == ex.IdExemplar).FirstOrDefault();

                    if (mw != null)
                    {
                        db.BU_Mahnwesen.Remove(mw);
                    }
                    res = true;
                    db.SaveChanges();

                    _logbuchService.WriteLogMessage(exmp, VorgangVergabe.LoeschenExemplNehmer, ex.Zustand);
                }
                return res;
            }
            catch (Exception e)
            {
                log.Error(e);
            }
            return false;
        }

        //essenziel
        public bool DeleteExemplarSoft(Entities.Exemplar ex)
        {
            try
            {
                // Soft delete: the row stays, but geloeschtjn is set, and the listing queries
                // filter on that flag. The caller's Bemerkung replaces the stored remark. deldatum
                // records the time, which GetExemplareSoftDelete sorts by. The logbook entry
                // follows SaveChanges and uses the stored condition. An unknown ID returns false.
                using (var db = new ModelDBInventory())
                {
                    var exmp = db.BU_Indi.Where(i => i.id == ex.IdExemplar).FirstOrDefault();

                    if (exmp != null)
                    {
                        exmp.geloeschtjn = true;
                        exmp.bemerkungen = ex.Bemerkung;
                        exmp.deldatum = DateTime.Now;
                        db.SaveChanges();

                        _logbuchService.WriteLogMessage(exmp, VorgangVergabe.LoeschenExemplNehmer, exmp.zustand);
                    }
                    else
                    {
                        return false;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                log.Error(e);
            }
            return false;
        }
        //essenziel
        public bool DeleteUndoExemplarSoft(string IdExemplar)
        {
            try
            {
                // Reverses a soft delete by clearing the flag and resetting deldatum to the 1900
                // placeholder. Here the logbook entry is written before SaveChanges, not after it
                // as in DeleteExemplarSoft. False means the ID is unknown or an exception was
                // logged.
                log.Info("DeleteUndoExemplarSoft" + DateTime.Now.ToString());

                using (var db = new ModelDBInventory())
                {
                    var exmp = db.BU_Indi.Where(i => i.id == IdExemplar).FirstOrDefault();
                    if (exmp != null)
                    {
                        exmp.geloeschtjn = false;
                        exmp.deldatum = localDBMinVal;
                        _logbuchService.WriteLogMessage(exmp, VorgangVergabe.ZurueckGeholtExemplNehmer, exmp.zustand);
                        db.SaveChanges();
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return false;
        }


        //essenziel
        public bool DeleteExemplar(string IdExemplar)
        {
            try
            {
                // Removes the copy by ID together with the first BU_Mahnwesen row that points at
                // it, in one SaveChanges. Unlike the overload that takes an Exemplar, it writes no
                // logbook entry. An unknown ID returns false.
                using (var db = new ModelDBInventory())
                {
                    var exmp = db.BU_Indi.Where(i => i.id == IdExemplar).FirstOrDefault();

                    if (exmp != null)
                    {
                        var mw = db.BU_Mahnwesen.Where(i => i.exemplar.id == IdExemplar).FirstOrDefault();

                        if (mw != null)
                        {
                            db.BU_Mahnwesen.Remove(mw);
                        }

                        db.BU_Indi.Remove(exmp);
                        db.SaveChanges();
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return false;
        }

        //essenziel
        public Exemplar GetExemplarById(string Id)
        {
            Exemplar tmpExemplar = null;
            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Loads every row with this ID rather than the first one, so duplicates can be
                    // detected. More than one match posts a warning and logs an error, and the
                    // loop then leaves the last mapped row as the result. No match, or an
                    // exception, returns null.
                    List<EFEntities.est_exemplar> tmpExemplareDel = db.BU_Indi.Where(i => i.id == Id).ToList();

                    if (tmpExemplareDel != null)
                    {
                        if (tmpExemplareDel.Count > 1)
                        {
                            _imr.SetInfoMessage(new InfoMsg("Doppelte ExemplarId:" + Id + "Anzahl:" + tmpExemplareDel.Count.ToString(), DateTime.Now, InventoryBibliothek.enumErrorIcons.Warning));
                            log.Error("Doppelte ExemplarId:" + Id + "Anzahl:" + tmpExemplareDel.Count.ToString());
                        }

                        foreach (EFEntities.est_exemplar tmp in tmpExemplareDel)
                        {
                            tmpExemplar = Mapping.MapExemplar(tmp);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return tmpExemplar;
        }

        //essenziel

        public List<ExemplarDeleted> GetExemplareSoftDelete(int anzahl)
        {
            List<ExemplarDeleted> listEx = new List<ExemplarDeleted>();
            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Returns the anzahl most recently soft-deleted copies, newest deldatum first,
                    // with their books eagerly included; anzahl 20 yields at most 20 entries. Each
                    // entry gets its title, ISBN and book ID, and empty strings replace missing
                    // values.
                    List<EFEntities.est_exemplar> tmpExemplareDel = db.BU_Indi.Include("lernmittel").Where(i => i.geloeschtjn == true).OrderByDescending(i => i.deldatum).Take(anzahl).ToList();

                    foreach (EFEntities.est_exemplar tmp in tmpExemplareDel)
                    {
                        ExemplarDeleted tmpExemp = Mapping.MapExemplarDEl(tmp);
                        if (tmp.lernmittel == null)
                        {
                            // If the include left the navigation empty, the book is looked up by
                            // buchid. Copies with no book keep whatever Mapping.MapExemplarDEl put
                            // into those fields.
                            tmp.lernmittel = db.BU_Besta.Where(l => l.buchid == tmp.buchid).FirstOrDefault();
                        }

                        if (tmp.lernmittel != null)
                        {
                            if (string.IsNullOrEmpty(tmp.lernmittel.buchtitel1))
                            {
                                tmpExemp.Titel = string.Empty;
                            }
                            else
                            {
                                tmpExemp.Titel = tmp.lernmittel.buchtitel1;
                            }
                            if (string.IsNullOrEmpty(tmp.lernmittel.isbnnr))
                            {
                                tmpExemp.ISBN = string.Empty;
                            }
                            else
                            {
                                tmpExemp.ISBN = tmp.lernmittel.isbnnr;
                            }
                            if (string.IsNullOrEmpty(tmp.lernmittel.buchid))
                            {
                                tmpExemp.IdLernmittel = string.Empty;
                            }
                            else
                            {
                                tmpExemp.IdLernmittel = tmp.lernmittel.buchid;
                            }
                        }
                        listEx.Add(tmpExemp);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return listEx;
        }

        //essenziel
        public List<Exemplar> GetExemplareDesLernmittels(string LernmittelId)
        {
            List<Exemplar> res = new List<Exemplar>();

            try
            {
                using (var db = new ModelDBInventory())
                {
                    // geloeschtjn is nullable, so false and null both count as not deleted. The
                    // same test recurs in the listing queries below, so a row written without the
                    // flag still appears in them.
                    List<EFEntities.est_exemplar> tmpExemplare = db.BU_Indi.Where(i => ((i.buchid == LernmittelId) && ((i.geloeschtjn == false) || (i.geloeschtjn == null)))).ToList();

                    foreach (EFEntities.est_exemplar tmp in tmpExemplare)
                    {
                        res.Add(Mapping.MapExemplar(tmp));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return res;
        }

        //essenziel
        public List<Exemplar> GetExemplareInventur(bool markiertJN)
        {
            List<Exemplar> res = new List<Exemplar>();
            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Returns copies whose inventurjn equals markiertJN, excluding deleted ones.
                    // They are sorted by book ID, so copies of one book are adjacent, and the book
                    // is included for mapping.
                    List<EFEntities.est_exemplar> tmpExemplare = db.BU_Indi.Include("lernmittel").Where(i => ((i.inventurjn == markiertJN) && ((i.geloeschtjn == false) || (i.geloeschtjn == null)))).OrderBy(i => i.buchid).ToList();

                    foreach (EFEntities.est_exemplar tmp in tmpExemplare)
                    {
                        res.Add(Mapping.MapExemplar(tmp));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return res;
        }

        //essenziel
        public List<Exemplar> GetExemplareLeihname(bool verliehenJN)
        {
            List<Exemplar> res = new List<Exemplar>();

            try
            {
                using (var db = new ModelDBInventory())
                {
                    List<EFEntities.est_exemplar> tmpExemplare = new List<EFEntities.est_exemplar>();

                    // A copy counts as lent when personart is anything but Keine; personid is not
                    // checked here.
                    if (verliehenJN)
                    {
                        tmpExemplare = db.BU_Indi.Include("lernmittel").Where(i => ((i.personart != PersonArt.Keine) && ((i.geloeschtjn == false) || (i.geloeschtjn == null)))).OrderBy(i => i.buchid).ToList();
                    }
                    else
                    {
                        tmpExemplare = db.BU_Indi.Include("lernmittel").Where(i => ((i.personart == PersonArt.Keine) && ((i.geloeschtjn == false) || (i.geloeschtjn == null)))).OrderBy(i => i.buchid).ToList();
                    }


                    foreach (EFEntities.est_exemplar tmp in tmpExemplare)
                    {
                        res.Add(Mapping.MapExemplar(tmp));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return res;
        }

        //essenziel
        public List<Exemplar> GetExemplareLehrer(string lehrerId)
        {
            List<Exemplar> res = new List<Exemplar>();

            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Matches personid and personart together. Unlike the student variant, it
                    // neither includes the book nor fills title and ISBN.
                    List<EFEntities.est_exemplar> tmpExemplare = db.BU_Indi.Where(l => (l.personid == lehrerId && l.personart == EFEntities.PersonArt.Lehrer) && ((l.geloeschtjn == false) || (l.geloeschtjn == null))).ToList();

                    foreach (EFEntities.est_exemplar tmp in tmpExemplare)
                    {
                        res.Add(Mapping.MapExemplar(tmp));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return res;
        }
        //essenziel
        public List<Exemplar> GetExemplareSchueler(string schuelerId)
        {
            List<Exemplar> res = new List<Exemplar>();

            try
            {
                using (var db = new ModelDBInventory())
                {
                    List<EFEntities.est_exemplar> tmpExemplare = db.BU_Indi.Include("lernmittel").Where(l => (l.personid == schuelerId && l.personart == EFEntities.PersonArt.Schueler) && ((l.geloeschtjn == false) || (l.geloeschtjn == null))).ToList();

                    foreach (EFEntities.est_exemplar tmp in tmpExemplare)
                    {
                        Exemplar tmpExempl = Mapping.MapExemplar(tmp);
                        // The null-conditional operators leave Titel and ISBN null when the copy
                        // has no book.
                        tmpExempl.Titel = tmp.lernmittel?.buchtitel1;
                        tmpExempl.ISBN = tmp.lernmittel?.isbnnr;
                        res.Add(tmpExempl);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return res;
        }

        /// <summary>
        /// State for a one-second result cache in GetExemplarePerson: the last list, when it was
        /// computed, and for which person ID and kind.
        /// </summary>
        List<Exemplar> _GEPListeExemplare = new List<Exemplar>();
        DateTime _GEPTimestamp = DateTime.Now;
        String _GEPpersonId = String.Empty;
        PersonArt _GEPpersonArt = PersonArt.Keine;
        //essenziel
        public List<Exemplar> GetExemplarePerson(string personId, PersonArt personArt)
        {
            // A repeated request for the same person within one second returns the cached list
            // object itself. For example, a call at 10:00:00.2 after one at 10:00:00.0 gets the
            // earlier list, while a call at 10:00:01.1 queries again. A caller that changes the
            // returned list therefore changes the cached one.
            if (personArt == _GEPpersonArt && personId == _GEPpersonId)
            {
                if (_GEPTimestamp.AddSeconds(1).Ticks > DateTime.Now.Ticks)
                {
                    return _GEPListeExemplare;
                }
            }
            // The key and time are stored before the query runs, so the one-second window is
            // measured from the start of the computation.
            _GEPTimestamp = DateTime.Now;
            _GEPpersonId = personId;
            _GEPpersonArt = personArt;


            int currCount = 0;
            List<Exemplar> res = new List<Exemplar>();
            using (var db = new ModelDBInventory())
            {
                var tmpExemplare = db.BU_Indi.Include("lernmittel").Where(l => (l.personid == personId && l.personart == personArt) && ((l.geloeschtjn == false) || (l.geloeschtjn == null))).ToList();
                foreach (EFEntities.est_exemplar tmp in tmpExemplare)
                {
                    currCount++;
                    // Reports progress as (total copies, copies handled so far) through the
                    // callback set via PushStatusBar.
                    PushStatusBar(tmpExemplare.Count, currCount);

                    Exemplar tmpExempl = Mapping.MapExemplar(tmp);

                    if (tmp.lernmittel == null)
                    {
                        tmp.lernmittel = db.BU_Besta.Where(l => (l.buchid == tmp.buchid)).FirstOrDefault();
                    }


                    if (tmp.lernmittel != null)
                    {
                        tmpExempl.Titel = tmp.lernmittel.buchtitel1;
                        tmpExempl.ISBN = tmp.lernmittel.isbnnr;

                        // The current value is computed in one of two ways. A copy without its own
                        // price passes its purchase date and the book's preis_leiher to
                        // ExemplarAbschreibung.GetAbschreibewertStr. A copy with its own preis
                        // passes DateTime.Now and that price.
                        if (string.IsNullOrEmpty(tmp.preis))
                        {
                            tmpExempl.AktuellerPreis = ExemplarAbschreibung.GetAbschreibewertStr(tmp.beschdat, tmp.lernmittel.preis_leiher);
                        }
                        else
                        {
                            tmpExempl.AktuellerPreis = ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, tmp.preis);
                        }
                        tmpExempl.Fach = tmp.lernmittel.fach?.bezeichnung;
                    }
                    res.Add(tmpExempl);
                }
            }

            // The list is sorted by title before being cached, so cached and fresh results come in
            // the same order.
            _GEPListeExemplare = res.OrderBy(s => s.Titel).ToList();
            return _GEPListeExemplare;
        }
        //essenziel
        public List<Exemplar> GetExemplarePraktikant(string id)
        {
            List<Exemplar> res = new List<Exemplar>();
            using (var db = new ModelDBInventory())
            {
                // Same filter as the teacher query, but for PersonArt.Praktikant. It has no
                // try/catch, so database errors reach the caller.
                List<EFEntities.est_exemplar> tmpExemplare = db.BU_Indi.Where(l => (l.personid == id && l.personart == EFEntities.PersonArt.Praktikant) && ((l.geloeschtjn == false) || (l.geloeschtjn == null))).ToList();

                foreach (EFEntities.est_exemplar tmp in tmpExemplare)
                {
                    res.Add(Mapping.MapExemplar(tmp));
                }
            }
            return res;
        }

        //essenziel
        public List<Lernmittel> GetInitBestandLernmittel()
        {
            List<Lernmittel> res = new List<Lernmittel>();

            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Loads and maps every book row. On an exception, the list holds the books
                    // mapped so far.
                    List<EFEntities.est_lernmittel> lernmittels = db.BU_Besta.ToList();

                    foreach (EFEntities.est_lernmittel tmp in lernmittels)
                    {
                        res.Add(Mapping.MapLernmittel(tmp));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return res;
        }

        //essenziel
        public List<Entities.Lernmittel> GetDemodata()
        {
            List<Lernmittel> res = new List<Lernmittel>();
            using (var db = new ModelDBInventory())
            {
                // Takes the first three book rows in the order the database returns them. Each one
                // is mapped with all of its copies attached, including soft-deleted ones.
                List<EFEntities.est_lernmittel> lernmittels = db.BU_Besta.Take(3).ToList();

                foreach (EFEntities.est_lernmittel tmp in lernmittels)
                {
                    tmp.exemplare = db.BU_Indi.Where(s => s.buchid == tmp.buchid).ToList();

                    res.Add(Mapping.MapLernmittel(tmp));
                }
            }
            return res;
        }
        //essenziel
        public bool DeleteLernmittel(Entities.Lernmittel lm, bool delAlways)
        {
            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Deletes a book and its copies. A lent copy, one with personart other than
                    // Keine or a non-empty personid, is removed only when delAlways is set;
                    // otherwise it stays and the book row is kept too. Unlent copies are always
                    // removed. Each removed copy gets a logbook entry with condition Entsorgt and
                    // loses its first BU_Mahnwesen row. Example: three copies, one lent, delAlways
                    // false gives two removed copies, a kept book and the result true.
                    EFEntities.est_lernmittel tmp = db.BU_Besta.Where(i => i.buchid == lm.Id).FirstOrDefault();
                    List<EFEntities.est_exemplar> allExem = db.BU_Indi.Where(i => i.buchid == lm.Id).ToList();

                    bool LernmittelDelok = true;
                    foreach (var exmp in allExem)
                    {
                        if (exmp.personart != PersonArt.Keine || !string.IsNullOrEmpty(exmp.personid))
                        {
                            if (delAlways)
                            {
                                _logbuchService.WriteLogMessage(exmp, VorgangVergabe.LoeschenExemplNehmer, enumLernmittelZustand.Entsorgt);

                                var mw = db.BU_Mahnwesen.Where(i => i.exemplar.id == exmp.id).FirstOrDefault();

                                if (mw != null)
                                {
                                    db.BU_Mahnwesen.Remove(mw);
                                }
                                db.BU_Indi.Remove(exmp);
                            }
                            else
                            {
                                LernmittelDelok = false;
                            }
                        }
                        else
                        {
                            _logbuchService.WriteLogMessage(exmp, VorgangVergabe.LoeschenExemplNehmer, enumLernmittelZustand.Entsorgt);
                            var mw = db.BU_Mahnwesen.Where(i => i.exemplar.id == exmp.id).FirstOrDefault();

                            if (mw != null)
                            {
                                db.BU_Mahnwesen.Remove(mw);
                            }
                            db.BU_Indi.Remove(exmp);
                        }
                    }

                    if (LernmittelDelok)
                    {
                        db.BU_Besta.Remove(tmp);
                    }

                    // All removals are committed together here; the logbook entries were already
                    // written inside the loop.
                    db.SaveChanges();
                }
                return true;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return false;
        }

        //essenziel
        public List<Lernmittel> GetLernmittelVerbleib(Verbleib verbleib)
        {
            List<Lernmittel> listLernmittel = new List<Lernmittel>();
            using (var db = new ModelDBInventory())
            {
                // Produces one Lernmittel entry per non-deleted copy with the given whereabouts,
                // each holding only that copy, so a book with three such copies appears three
                // times. The book is queried once per copy, and copies without a book are skipped.
                var listEx = db.BU_Indi.Where(b => b.verbleib == verbleib && ((b.geloeschtjn == false) || (b.geloeschtjn == null))).ToList();
                if (listEx != null)
                {
                    foreach (EFEntities.est_exemplar exemp in listEx)
                    {
                        var lm = db.BU_Besta.Where(b => b.buchid == exemp.buchid).FirstOrDefault();
                        if (lm != null)
                        {
                            Lernmittel tmpLM = Mapping.MapLernmittel(lm);
                            tmpLM.Exemplare.Add(Mapping.MapExemplar(exemp));
                            listLernmittel.Add(tmpLM);
                        }
                    }
                    return listLernmittel;
                }
                else
                {
                    return listLernmittel;
                }
            }
        }

        //essenziel
        public List<LernmittelKlaSch> GetLernmittelVerbleibNurSchueler(Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden, string schuelerid, PersonArt pa)
        {
            List<LernmittelKlaSch> res = new List<LernmittelKlaSch>();

            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Widens the window in place: datumbis moves one day later, and a window of a
                    // single day also starts one day earlier.
                    GetLernmittelVerbleibGetDatum(ref datumvon, ref datumbis);

                    List<EFEntities.est_exemplar> listEx = null;
                    // With bezahlteLaden, the report lists copies paid inside the window.
                    // Otherwise it lists copies lent inside the window and not yet paid, meaning
                    // bezahltdatum is null or falls in 1900. The query filters on personid only;
                    // pa decides only how the person is loaded.
                    if (bezahlteLaden)
                    {
                        // The payment range is checked in memory on the loaded rows, after ToList.
                        listEx = db.BU_Indi.Where(b => b.personid == schuelerid && b.verbleib == verbleib && ((b.geloeschtjn == false) || (b.geloeschtjn == null)) && (b.bezahltdatum != null)).ToList<EFEntities.est_exemplar>().Where(b => b.bezahltdatum >= datumvon && b.bezahltdatum <= datumbis).ToList();
                    }
                    else
                    {
                        listEx = db.BU_Indi.Where(b => b.personid == schuelerid && b.verbleib == verbleib && ((b.geloeschtjn == false) || (b.geloeschtjn == null)) && b.ausleihdatum >= datumvon && b.ausleihdatum <= datumbis && ((b.bezahltdatum == null) || (b.bezahltdatum.Value.Year == 1900))).ToList();
                    }

                    Person schueler = _personenService.GetPersonById(schuelerid, pa);

                    foreach (EFEntities.est_exemplar itemExempl in listEx)
                    {
                        EFEntities.est_lernmittel lm = db.BU_Besta.Where(b => b.buchid == itemExempl.buchid).FirstOrDefault();

                        if (lm != null)
                        {
                            LernmittelKlaSch tmpLMS = new LernmittelKlaSch(Mapping.MapLernmittel(lm));

                            GetLernmittelVerbleibAddMappingToData(itemExempl, lm, tmpLMS);

                            if (schueler != null)
                            {
                                tmpLMS.PersonName = schueler.Name;
                                tmpLMS.PersonVorname = schueler.Vorname;
                                // The cast follows the copy's personart, so for those kinds the
                                // person service has to return a Schueler or Praktikant object.
                                // Otherwise the cast throws, and the catch returns the ungrouped
                                // rows collected so far.
                                if (itemExempl.personart == PersonArt.Schueler)
                                {
                                    tmpLMS.Klassenbezeichnung = ((Schueler)schueler).KlassenKZ;
                                }
                                if (itemExempl.personart == PersonArt.Praktikant)
                                {
                                    tmpLMS.Klassenbezeichnung = ((Praktikant)schueler).KlassenKZ;
                                }
                            }
                            else
                            {
                                // With no person record, the row shows "unbekannt" and an empty
                                // first name.
                                tmpLMS.PersonName = "unbekannt";
                                tmpLMS.PersonVorname = "";
                            }
                            res.Add(tmpLMS);
                        }
                    }
                    return ElementVonPersonGruppieren(res);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return res;
        }

        /// <summary>
        /// Copies one copy's data into a report row. The mapped copy is added to Exemplare, and
        /// Preis takes the book's preis_leiher when that is set. PreisAbschreibung and the copy's
        /// AktuellerPreis get the same depreciated value, computed as in GetExemplarePerson.
        /// KaufDatum holds the loan date as text.
        /// </summary>
        private static void GetLernmittelVerbleibAddMappingToData(EFEntities.est_exemplar itemExempl, EFEntities.est_lernmittel lm, LernmittelKlaSch tmpLMS)
        {
            Exemplar tmpEx = Mapping.MapExemplar(itemExempl);
            tmpLMS.DatumEingang = tmpEx.BeschaffungsDatum;
            tmpLMS.Exemplare.Add(tmpEx);
            if (!string.IsNullOrEmpty(lm.preis_leiher))
            {
                tmpLMS.Preis = lm.preis_leiher;
            }

            if (string.IsNullOrEmpty(itemExempl.preis))
            {
                tmpLMS.PreisAbschreibung = ExemplarAbschreibung.GetAbschreibewertStr(itemExempl.beschdat, lm.preis_leiher);
                tmpEx.AktuellerPreis = tmpLMS.PreisAbschreibung;
            }
            else
            {
                tmpLMS.PreisAbschreibung = ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, itemExempl.preis);
                tmpEx.AktuellerPreis = tmpLMS.PreisAbschreibung;
            }
            tmpLMS.KaufDatum = itemExempl.ausleihdatum.ToString();
            // Bezahlt is only set when bezahltdatum has a value. A 1900 date means unpaid with an
            // empty BezahltDatum, any other date means paid, and null leaves both fields as the
            // row object has them.
            if (itemExempl.bezahltdatum.HasValue)
            {
                if (itemExempl.bezahltdatum.Value.Year == 1900)
                {
                    tmpLMS.Bezahlt = false;
                    tmpLMS.BezahltDatum = string.Empty;
                }
                else
                {
                    tmpLMS.Bezahlt = true;
                    tmpLMS.BezahltDatum = itemExempl.bezahltdatum.Value.ToString();
                }
            }
            tmpLMS.personArt = itemExempl.personart;
            tmpLMS.PersonId = itemExempl.personid;
        }

        /// <summary>
        /// datumbis always moves one day later, so time stamps during the end day pass the
        /// inclusive comparison. When both dates are equal, datumvon also moves one day earlier:
        /// von = bis = 10 March 00:00 becomes 9 March to 11 March. The returned 1 January 1900 is
        /// used by one caller as the cut-off for unpaid entries.
        /// </summary>
        private static DateTime GetLernmittelVerbleibGetDatum(ref DateTime datumvon, ref DateTime datumbis)
        {
            DateTime datmini = System.DateTime.Parse("01.01.1900");
            if (datumvon == datumbis)
            {
                datumvon = datumvon.AddDays(-1);
            }
            datumbis = datumbis.AddDays(1);
            return datmini;
        }

        //essenziel
        public List<Entities.LernmittelKlaSch> GetLernmittelVerbleibInclKlassenSchueler(Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden)
        {
            List<LernmittelKlaSch> res = new List<LernmittelKlaSch>();
            using (var db = new ModelDBInventory())
            {
                DateTime datmini = GetLernmittelVerbleibGetDatum(ref datumvon, ref datumbis);
                List<EFEntities.est_exemplar> listEx = null;
                // Same window and paid/unpaid split as the single-person report, but over all
                // persons and without try/catch. Here unpaid means bezahltdatum is null or no
                // later than 2 January 1900, which is datmini plus one day.
                if (bezahlteLaden)
                {
                    listEx = db.BU_Indi.Where(b => b.verbleib == verbleib && ((b.geloeschtjn == false) || (b.geloeschtjn == null)) && (b.bezahltdatum != null)).ToList<EFEntities.est_exemplar>().Where(b => b.bezahltdatum >= datumvon && b.bezahltdatum <= datumbis).ToList();
                }
                else
                {
                    DateTime datmini2 = datmini.AddDays(1);

                    listEx = db.BU_Indi.Where(b => b.verbleib == verbleib && ((b.geloeschtjn == false) || (b.geloeschtjn == null)) && b.ausleihdatum >= datumvon && b.ausleihdatum <= datumbis && ((b.bezahltdatum == null) || (b.bezahltdatum <= datmini2))).ToList();

                }

                Person tmpp = null;
                foreach (EFEntities.est_exemplar itemExempl in listEx)
                {

                    EFEntities.est_lernmittel lm = db.BU_Besta.Where(b => b.buchid == itemExempl.buchid).FirstOrDefault();


                    if (lm != null)
                    {
                        LernmittelKlaSch tmpLMS = new LernmittelKlaSch(Mapping.MapLernmittel(lm));

                        GetLernmittelVerbleibAddMappingToData(itemExempl, lm, tmpLMS);

                        // tmpp keeps the last loaded person, and the person service is called
                        // again only when the next copy's personid differs. The list is not
                        // sorted, so this saves calls only for consecutive copies of the same
                        // person, and personart is not part of the comparison.
                        if ((tmpp == null) || (tmpp.Id != itemExempl.personid))
                        {
                            tmpp = _personenService.GetPersonById(itemExempl.personid, itemExempl.personart);
                        }

                        if (tmpp != null)
                        {
                            tmpLMS.PersonName = tmpp.Name;
                            tmpLMS.PersonVorname = tmpp.Vorname;
                            if (itemExempl.personart == PersonArt.Schueler)
                            {
                                tmpLMS.Klassenbezeichnung = ((Schueler)tmpp).KlassenKZ;
                            }
                            if (itemExempl.personart == PersonArt.Praktikant)
                            {
                                tmpLMS.Klassenbezeichnung = ((Praktikant)tmpp).KlassenKZ;
                            }
                            if (itemExempl.personart == PersonArt.Lehrer)
                            {
                                tmpLMS.Klassenbezeichnung = "Lehrer";
                            }
                        }
                        else
                        {
                            // Without a person record, the name stored on the copy is used. If
                            // there is none, the row shows "unbekannt" with the person kind's enum
                            // name as first name.
                            if (string.IsNullOrEmpty(itemExempl.personname))
                            {
                                tmpLMS.PersonName = "unbekannt";
                                tmpLMS.PersonVorname = itemExempl.personart.ToString();
                            }
                            else
                            {
                                tmpLMS.PersonName = itemExempl.personname;
                                tmpLMS.PersonVorname = itemExempl.personnamev;
                            }
                        }
                        res.Add(tmpLMS);
                    }
                }
                return res;

            }
        }

        //essenziel
        public List<Entities.LernmittelKlaSch> GetLernmittelVerbleibInclKlassenSchuelerDistinct(Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden)
        {
            List<LernmittelKlaSch> res = GetLernmittelVerbleibInclKlassenSchueler(verbleib, datumvon, datumbis, bezahlteLaden);
            // Merges the report into one row per person through ElementVonPersonGruppieren, and
            // falls back to an empty list.
            if (res != null)
            {
                return ElementVonPersonGruppieren(res);
            }
            return new List<LernmittelKlaSch>();
        }

        /// <summary>
        /// gruppiert die Element nach Personenid usw
        /// </summary>
        /// <param name="result"></param>
        /// <returns></returns>
        private List<Entities.LernmittelKlaSch> ElementVonPersonGruppieren(List<LernmittelKlaSch> result)
        {
            // Sorts rows by PersonId so each person's rows are adjacent, then folds each run into
            // its first row. Later rows contribute their first copy and add their depreciation
            // value to a running sum. Example: two rows for one person, whose values
            // helpers.convertPreisToDouble turns into 3.5 and 2, become one row with two copies
            // and PreisAbschreibung "5.5 €", with the number formatted in the current culture. A
            // single row keeps its own value, reformatted the same way.
            List<LernmittelKlaSch> LernmittelNachIdSortiert = result.OrderBy(s => s.PersonId).ToList();
            LernmittelKlaSch AltesElement = null;
            double AbschreibeWertAddiert = 0.0;
            List<LernmittelKlaSch> finalResult = new List<LernmittelKlaSch>();
            try
            {
                foreach (var item in LernmittelNachIdSortiert)
                {
                    if (item.PersonId == AltesElement?.PersonId)
                    {
                        // Only the first copy of a merged row is carried over into the kept row.
                        AltesElement.Exemplare.Add(item.Exemplare[0]);
                        AbschreibeWertAddiert += helpers.convertPreisToDouble(item.PreisAbschreibung);
                        AltesElement.PreisAbschreibung = AbschreibeWertAddiert.ToString() + " €";
                    }
                    else
                    {
                        finalResult.Add(item);
                        AbschreibeWertAddiert = helpers.convertPreisToDouble(item.PreisAbschreibung);
                        AltesElement = item;
                        AltesElement.PreisAbschreibung = AbschreibeWertAddiert.ToString() + " €";

                    }
                    // Re-sorting after each step keeps the kept row's copies ordered by title.
                    AltesElement.Exemplare = AltesElement.Exemplare.OrderBy(s => s.Titel).ToList();
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            // Enumerable.OrderBy is stable, so the last call sets the primary key. Rows end up
            // ordered by Klassenbezeichnung, then PersonName, then PersonVorname.
            return finalResult.OrderBy(s => s.PersonVorname).OrderBy(s => s.PersonName).OrderBy(s => s.Klassenbezeichnung).ToList();

        }

        /// <summary>
        /// Lists every soft-deleted copy as its own Lernmittel entry, like GetLernmittelVerbleib
        /// but selected only by geloeschtjn. Copies without a book are logged and skipped.
        /// </summary>
        public List<Lernmittel> GetLernmittelVerbleibausgemustert()
        {
            List<Lernmittel> listLernmittel = new List<Lernmittel>();
            using (var db = new ModelDBInventory())
            {
                var listEx = db.BU_Indi.Where(b => b.geloeschtjn == true).ToList();
                foreach (EFEntities.est_exemplar exemp in listEx)
                {
                    var lm = db.BU_Besta.Where(b => b.buchid == exemp.buchid).FirstOrDefault();
                    if (lm != null)
                    {
                        Lernmittel tmpLM = Mapping.MapLernmittel(lm);
                        tmpLM.Exemplare.Add(Mapping.MapExemplar(exemp));
                        listLernmittel.Add(tmpLM);
                    }
                    else
                    {
                        log.Error("No lernmittel found with ID: " + exemp.buchid);
                    }
                }
            }
            return listLernmittel;
        }

        //essenziel
        public Lernmittel GetLernmittelById(string Id)
        {
            Lernmittel tmpLernmittel = null;
            using (var db = new ModelDBInventory())
            {
                // Returns the first book with this buchid mapped to the entity type; a missing
                // book is logged and gives null.
                var result = db.BU_Besta.Where(b => b.buchid == Id).FirstOrDefault();
                if (result != null)
                {
                    tmpLernmittel = Mapping.MapLernmittel(result);
                }
                else
                {
                    log.Error("No lernmittel found with ID: " + Id);
                }
            }
            return tmpLernmittel;
        }

        //essenziel
        public string GetLernmittelByIdOnlyTitel(string Id)
        {
            using (var db = new ModelDBInventory())
            {
                // Projects only buchtitel1, so the whole row is not loaded. A missing book or a
                // null title both give an empty string.
                var lm = db.BU_Besta.Where(b => b.buchid == Id).Select(u => u.buchtitel1).FirstOrDefault();
                if (lm != null)
                {
                    return lm;
                }
            }
            return string.Empty;
        }


        /// <summary>
        /// Matches isbnnr exactly, so the ISBN has to be written the same way as it is stored;
        /// ClearISBN strips separators. The first match wins, and no match gives null.
        /// </summary>
        public Lernmittel GetLernmittelByISBN(string ISBN)
        {
            using (var db = new ModelDBInventory())
            {
                var lm = db.BU_Besta.Where(b => b.isbnnr == ISBN).FirstOrDefault();
                if (lm != null)
                {
                    return Mapping.MapLernmittel(lm);
                }
                else
                {
                    log.Error("No lernmittel found with ISBN: " + ISBN);
                }
            }
            return null;
        }

        //essenziel
        public Lernmittel GetLernmittelByTitel(string Titel)
        {
            using (var db = new ModelDBInventory())
            {
                // Sorting by index means that among books with the same title, the one with the
                // lowest index is returned. Duplicates are only logged.
                var lm = db.BU_Besta.Where(b => b.buchtitel1 == Titel).OrderBy(s => s.index).ToList();
                if (lm.Count > 1)
                {
                    log.Error("Lernmittel mit gleichem Namen vorhanden.");
                    return Mapping.MapLernmittel(lm[0]);
                }
                if (lm != null && lm.Count > 0)
                {
                    return Mapping.MapLernmittel(lm[0]);
                }
                else
                {
                    log.Error("No lernmittel found with Titel: " + Titel);
                }
            }
            return null;
        }

        /// <summary>
        /// holt Lernmittel von einem Schrank
        /// </summary>
        /// <param name="OrtId"></param>
        /// <returns></returns>
        //essenziel
        public List<Lernmittel> GetLernmittelForOrt(String OrtId)
        {
            int id = 0;
            // OrtId is parsed into the integer key. A non-numeric value leaves 0, which is then
            // looked up like any other ID. The books come from the location's lernmittel
            // navigation collection.
            int.TryParse(OrtId, out id);

            List<Lernmittel> listLernMittel = new List<Lernmittel>();
            using (var db = new ModelDBInventory())
            {
                var result = db.BU_Ort.Where(i => i.id == id).FirstOrDefault();

                if (result != null)
                {
                    foreach (var lm in result.lernmittel)
                    {
                        listLernMittel.Add(Mapping.MapLernmittel(lm));
                    }
                }
                else
                {
                    log.Error("No ort found with ID: " + OrtId);
                }
            }
            return listLernMittel;
        }

        /// <summary>
        /// holt Lernmittel vom Päckchen die normale Mapping
        /// </summary>
        /// <param name="PaketId"></param>
        /// <returns></returns>
        //essenziel
        public List<Lernmittel> GetLernmittelForPaket(String PaketId)
        {
            List<Lernmittel> listLernMittel = new List<Lernmittel>();
            using (var db = new ModelDBInventory())
            {
                var result = db.BU_Paket.Where(i => i.id == PaketId).FirstOrDefault();

                if (result != null)
                {
                    // Das Sortierung abfragen und anpassen.
                    foreach (var lm1 in result.lernmittel.OrderBy(x => x.sort))
                    {
                        // The package's own sort gives the first order. Each book's position is
                        // then replaced by paket_sort when BU_Paket_Lernmittel_sort has a row for
                        // this package and book, and the mapped list is re-sorted on it. lm1.sort
                        // is changed on a tracked entity but never saved, so the change only
                        // affects this result.
                        string lmid = lm1.buchid;
                        EFEntities.est_pakete_sort pakSort = db.BU_Paket_Lernmittel_sort.Where(i => i.paket_id == PaketId && i.lernmittel_id == lmid).FirstOrDefault();
                        if (pakSort != null)
                        {
                            lm1.sort = pakSort.paket_sort;
                        }

                        listLernMittel.Add(Mapping.MapLernmittel(lm1));
                    }
                }
                else
                {
                    log.Error("No paket found with ID: " + PaketId);
                }
            }
            return listLernMittel.OrderBy(s => s.sort).ToList();
        }

        /// <summary>
        /// löscht das Icon zur Isbn
        /// </summary>
        /// <param name="tmpLernmittel"></param>
        public void LookupDeleteIcon(Entities.Lernmittel tmpLernmittel)
        {
            // Asks the inventory web service to delete the cover image for the book's ISBN. The
            // client identity is the school name from the options plus the PIN from GetPinCode,
            // which is also copied into pincodeeingabe. Errors are only logged.
            try
            {
                //Service Aufruf
                ServerEntities.ClientIdentification tmp = new ServerEntities.ClientIdentification()
                {
                    SchulName = _optionen.Schulname,
                    TransferIdent = GetPinCode()
                };
                tmp.pincodeeingabe = tmp.TransferIdent;
                InvClient.InvWCFSrvCommunication proxybook = new InvClient.InvWCFSrvCommunication(tmp);
                proxybook.DoISBNIconDelete(tmpLernmittel);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }
        //essenziel
        public string InetLookup(ref Entities.Lernmittel tmpLernmittel)
        {
            try
            {
                //Service Aufruf
                ServerEntities.ClientIdentification tmp = new ServerEntities.ClientIdentification()
                {
                    SchulName = _optionen.Schulname,
                    TransferIdent = GetPinCode()
                };
                tmp.pincodeeingabe = tmp.TransferIdent;
                InvClient.InvWCFSrvCommunication proxybook = new InvClient.InvWCFSrvCommunication(tmp);
                // Fetches book data by ISBN and title and merges it into the passed object. The
                // results are: "88" when the service returns nothing, the service's Titel2 when
                // its Titel is "Fehler", "2" when neither a title nor an image came back, "Ok" on
                // success, and the exception message on failure. A received image is stored for
                // the ISBN under "LM".
                ServerEntities.BookContainer result = proxybook.DoISBNgetBookTi(tmpLernmittel.ISBN, tmpLernmittel.Titel1);

                if (result == null)
                {
                    return "88";
                }

                if (result.Titel == "Fehler")
                {
                    return result.Titel2;
                }

                if ((string.IsNullOrEmpty(result.Titel)) && result.Image == null)
                {
                    return "2";
                }
                if (result.Image != null)
                {
                    _servicePictureP.SaveImageLernmittelToDB(helpers.ConvertByteArrayToBitmapImage(result.Image), tmpLernmittel.ISBN, "LM");
                }
                // Author, publisher and student price are filled only when empty. Both titles are
                // always replaced by the service's values, or by empty strings when those are
                // missing.
                if (string.IsNullOrEmpty(tmpLernmittel.Autor))
                    tmpLernmittel.Autor = result.Autor == null ? "" : result.Autor;

                tmpLernmittel.Titel1 = result.Titel == null ? "" : result.Titel;

                if (string.IsNullOrEmpty(tmpLernmittel.Verlag))
                    tmpLernmittel.Verlag = result.Verlag == null ? "" : result.Verlag;

                tmpLernmittel.Titel2 = result.Titel2 == null ? "" : result.Titel2;

                if (string.IsNullOrEmpty(tmpLernmittel.PreisSchueler))
                    tmpLernmittel.PreisSchueler = result.Preis == null ? "" : result.Preis;

                log.Info("Bild-Info download:" + tmpLernmittel.ISBN);
                return "Ok";
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return ex.Message;
            }
        }

        /// <summary>
        /// Same request, checks and image handling as InetLookup, but more careful about existing
        /// data.
        /// </summary>
        public BookContainer InetLookupBC(ref Entities.Lernmittel tmpLernmittel)
        {
            try
            {
                //Service Aufruf
                ServerEntities.ClientIdentification tmp = new ServerEntities.ClientIdentification()
                {
                    SchulName = _optionen.Schulname,
                    TransferIdent = GetPinCode()
                };
                tmp.pincodeeingabe = tmp.TransferIdent;
                InvClient.InvWCFSrvCommunication proxybook = new InvClient.InvWCFSrvCommunication(tmp);
                ServerEntities.BookContainer result = proxybook.DoISBNgetBookTi(tmpLernmittel.ISBN, tmpLernmittel.Titel1);

                if (result == null)
                {
                    return null;
                }

                if (result.Titel == "Fehler")
                {
                    return null;
                }

                if ((string.IsNullOrEmpty(result.Titel)) && result.Image == null)
                {
                    return null;
                }
                if (result.Image != null)
                {
                    _servicePictureP.SaveImageLernmittelToDB(helpers.ConvertByteArrayToBitmapImage(result.Image), tmpLernmittel.ISBN, "LM");
                }
                if (string.IsNullOrEmpty(tmpLernmittel.Autor))
                    tmpLernmittel.Autor = result.Autor == null ? "" : result.Autor;

                // Titel1 is replaced only when it is empty or still equal to standartitel, and
                // Titel2 only when it is empty, so titles typed by hand are kept.
                if (string.IsNullOrEmpty(tmpLernmittel.Titel1) || (tmpLernmittel.Titel1 == tmpLernmittel.standartitel))
                    tmpLernmittel.Titel1 = result.Titel == null ? "" : result.Titel;

                if (string.IsNullOrEmpty(tmpLernmittel.Verlag))
                    tmpLernmittel.Verlag = result.Verlag == null ? "" : result.Verlag;

                if (string.IsNullOrEmpty(tmpLernmittel.Titel2))
                    tmpLernmittel.Titel2 = result.Titel2 == null ? "" : result.Titel2;

                if (string.IsNullOrEmpty(tmpLernmittel.PreisSchueler))
                    tmpLernmittel.PreisSchueler = result.Preis == null ? "" : result.Preis;

                log.Info("Bild-Info download:" + tmpLernmittel.ISBN);
                return null;
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return null;
            }
        }

        //essenziel
        public void UpdateExemplar(Entities.Exemplar ex)
        {
            EFEntities.est_exemplar tmpExePerson = null;
            using (var db = new ModelDBInventory())
            {
                // Mapping.MapExemplar(ex, result) receives the tracked row, and the dates are
                // corrected on what it returns before saving. An unknown ID is only logged.
                var result = db.BU_Indi.Where(i => i.id == ex.IdExemplar).FirstOrDefault();
                if (result != null)
                {
                    tmpExePerson = Mapping.MapExemplar(ex, result);
                    // Each date that is null or DateTime.MinValue becomes the 1900 placeholder new
                    // copies also receive. For example, a return date of DateTime.MinValue is
                    // stored as 1 January 1900.
                    if (tmpExePerson.ausleihdatum == null || tmpExePerson.ausleihdatum == DateTime.MinValue)
                    {
                        tmpExePerson.ausleihdatum = localDBMinVal;
                    }
                    if (tmpExePerson.rueckdatum == null || tmpExePerson.rueckdatum == DateTime.MinValue)
                    {
                        tmpExePerson.rueckdatum = localDBMinVal;
                    }
                    if (tmpExePerson.deldatum == null || tmpExePerson.deldatum == DateTime.MinValue)
                    {
                        tmpExePerson.deldatum = localDBMinVal;
                    }
                    if (tmpExePerson.bezahltdatum == null || tmpExePerson.bezahltdatum == DateTime.MinValue)
                    {
                        tmpExePerson.bezahltdatum = localDBMinVal;
                    }
                    db.SaveChanges();
                }
                else
                {
                    log.Error("Exemplar not found with ID: " + ex.IdExemplar);
                }
            }
            return;
        }

        /// <summary>
        /// Trims surrounding whitespace and removes the separators - . : / and \, so differently
        /// punctuated inputs become the same string: " 978-3-12.345/6 " becomes "9783123456". Inner
        /// spaces are kept. A null argument throws inside the try, is logged, and null is returned.
        /// </summary>
        public string ClearISBN(string ISBN)
        {
            try
            {
                ISBN = ISBN.Trim();
                ISBN = ISBN.Replace("-", "");
                ISBN = ISBN.Replace(".", "");
                ISBN = ISBN.Replace(":", "");
                ISBN = ISBN.Replace("/", "");
                ISBN = ISBN.Replace(@"\", "");
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return ISBN;
        }

        //essenziel
        public bool UpdateLernmittelPreiseViaISBN(Entities.Lernmittel lm, bool neueAnlegen)
        {
            using (var db = new ModelDBInventory())
            {
                string tmpISBN = lm.ISBN;
                // Matches the book by exact ISBN. PreisSchueler goes into both preis_leiher and
                // schuelerekpreis, PreisSchule into preis_ms, and PreisListe into preis_schule.
                // There is no try/catch, so lm.aktSchulart and lm.aktFach must be set or the
                // method throws.
                var tmpLernmittel = db.BU_Besta.Where(i => i.isbnnr == tmpISBN).FirstOrDefault();
                if (tmpLernmittel != null)
                {
                    tmpLernmittel.preis_leiher = lm.PreisSchueler;
                    tmpLernmittel.preis_ms = lm.PreisSchule;
                    tmpLernmittel.preis_schule = lm.PreisListe;
                    tmpLernmittel.schuelerekpreis = lm.PreisSchueler;

                    // School type and subject are matched by name. An unknown name creates a new
                    // entity, which Entity Framework inserts on SaveChanges because the tracked
                    // book references it.
                    var tm = db.BU_Schulart.Where(i => i.bezeichnung == lm.aktSchulart.Bezeichnung).FirstOrDefault();
                    if (tm != null)
                        tmpLernmittel.schulart = tm;
                    else
                    {
                        EFEntities.est_Schulart tmpSchulart = new EFEntities.est_Schulart();
                        tmpSchulart.bezeichnung = lm.aktSchulart.Bezeichnung;
                        tmpLernmittel.schulart = tmpSchulart;
                    }
                    var tf = db.BU_Fach.Where(i => i.bezeichnung == lm.aktFach.Bezeichnung).FirstOrDefault();
                    if (tf != null)
                        tmpLernmittel.fach = tf;
                    else
                    {
                        EFEntities.est_Fach tmpFach = new EFEntities.est_Fach();
                        tmpFach.bezeichnung = lm.aktFach.Bezeichnung;
                        tmpLernmittel.fach = tmpFach;
                    }

                    db.SaveChanges();
                }
                else if (neueAnlegen && !string.IsNullOrEmpty(lm.ISBN))
                {
                    // A new book without a title gets standartitel. SaveUpdateLernmittel returns
                    // the stored buchid, which the copy creation below uses as lm.Id.
                    if (!string.IsNullOrEmpty(lm.Titel1))
                    {
                        lm.Id = SaveUpdateLernmittel(lm);
                    }
                    else
                    {
                        lm.Titel1 = lm.standartitel;
                        lm.Id = SaveUpdateLernmittel(lm);
                    }
                }
                else
                {
                    // No book was found or created, so no copies are made for lm.Id.
                    return true;
                }
                // A numeric order number is read as the count of copies to create with
                // alphanumeric IDs.
                int BestellNrAnz = 0;
                int.TryParse(lm.BestellNr, out BestellNrAnz);

                if (BestellNrAnz > 0)
                {
                    CreateNewExemplar(lm.Id, BestellNrAnz, true);
                }
            }
            return true;
        }


        //essenziel
        public string SaveUpdateLernmittel(Entities.Lernmittel lm)
        {
            EFEntities.est_lernmittel tmpResult = null;

            using (var db = new ModelDBInventory())
            {
                // Updates the book with lm.Id, or inserts a new one when none exists. Subject and
                // school type are resolved by name through MapFachDB and MapSchulartDB, which
                // reuse existing entries or create new ones.
                var result = db.BU_Besta.Where(i => i.buchid == lm.Id).FirstOrDefault();

                if (result != null)
                {
                    tmpResult = Mapping.MapLernmittel(lm, result);
                    tmpResult.fach = MapFachDB(db, lm.aktFach.Bezeichnung);
                    tmpResult.schulart = MapSchulartDB(db, lm.aktSchulart.Bezeichnung);
                    // The location is handled only on the update path. An existing Ort with the
                    // same name is reused; otherwise a new one with name and remark is attached.
                    if (lm.aktOrt != null)
                    {
                        EFEntities.est_Ort ef = db.BU_Ort.Where(i => i.bezeichnung == lm.aktOrt.Bezeichnung).FirstOrDefault();
                        if (ef == null)
                        {
                            result.ort = new EFEntities.est_Ort() { bemerkung = lm.aktOrt.Bemerkung, bezeichnung = lm.aktOrt.Bezeichnung };
                        }
                        else
                        {
                            result.ort = ef;
                        }
                    }
                }
                else
                {
                    tmpResult = Mapping.MapLernmittel(lm, null);
                    tmpResult.fach = MapFachDB(db, lm.aktFach.Bezeichnung);
                    tmpResult.schulart = MapSchulartDB(db, lm.aktSchulart.Bezeichnung);
                    db.BU_Besta.Add(tmpResult);
                }

                // A failing SaveChanges is logged but not rethrown, and the buchid of the mapped
                // entity is still returned.
                try
                {
                    db.SaveChanges();
                }
                catch (System.Exception ex)
                {
                    log.Error(ex);
                }
            }
            return tmpResult.buchid;
        }

        /// <summary>
        /// Returns the school type with exactly this name, or a new one with sort 0 that is not
        /// added to any set. Entity Framework inserts it once a tracked book that references it is
        /// saved.
        /// </summary>
        private static EFEntities.est_Schulart MapSchulartDB(ModelDBInventory context, string nameSchulart)
        {
            EFEntities.est_Schulart tmpResult = context.BU_Schulart.Where(s => s.bezeichnung == nameSchulart).FirstOrDefault();
            if (tmpResult != null)
            {
                return tmpResult;
            }
            return new EFEntities.est_Schulart() { bezeichnung = nameSchulart, sort = 0 };
        }

        /// <summary>
        /// Same as MapSchulartDB but for subjects, whose new entities carry only the name.
        /// </summary>
        private EFEntities.est_Fach MapFachDB(ModelDBInventory context, string nameFach)
        {
            EFEntities.est_Fach tmpResult = context.BU_Fach.Where(s => s.bezeichnung == nameFach).FirstOrDefault();
            if (tmpResult != null)
            {
                return tmpResult;
            }
            return new EFEntities.est_Fach() { bezeichnung = nameFach};
        }

        //essenziel
        public void SetAllExemplarsInventurStatus(bool InventurJN)
        {
            using (var db = new ModelDBInventory())
            {
                // Loads only non-deleted copies whose flag differs from InventurJN, so copies
                // already in that state are not touched. All changes are committed in one
                // SaveChanges.
                var result = db.BU_Indi.Where(s => (s.inventurjn != InventurJN) && ((s.geloeschtjn == false) || (s.geloeschtjn == null))).ToList();
                if (result != null)
                {
                    foreach (var tmpExemplar in result)
                    {
                        tmpExemplar.inventurjn = InventurJN;
                    }
                }
                db.SaveChanges();
            }
        }
        //essenziel
        public void SetExemplarInventurSaveItem(Entities.Exemplar exemplar)
        {
            using (var db = new ModelDBInventory())
            {
                // Stores the condition and inventory flag of one copy. Unknown IDs are ignored.
                var tmp = db.BU_Indi.Where(s => s.id == exemplar.IdExemplar).FirstOrDefault();
                if (tmp != null)
                {
                    tmp.zustand = exemplar.Zustand;
                    tmp.inventurjn = exemplar.InventurJN;

                    db.SaveChanges();
                }
            }
        }

        //essenziel
        public void SetExemplarInventurStatus(string ExemplarId, bool InventurJN)
        {
            using (var db = new ModelDBInventory())
            {
                // Sets the inventory flag of a single copy. Unknown IDs are ignored, and nothing
                // is saved for them.
                var result = db.BU_Indi.Where(s => s.id == ExemplarId).FirstOrDefault();
                if (result != null)
                {
                    result.inventurjn = InventurJN;
                    db.SaveChanges();
                }
            }
        }

        //essenziel
        public bool CheckLMexistsISBN(string isbn)
        {
            using (var db = new ModelDBInventory())
            {
                // True when at least one book has exactly this ISBN; only a count query is sent.
                if (db.BU_Besta.Where(s => s.isbnnr == isbn).Count() > 0)
                    return true;
            }
            return false;
        }

        //essenziel
        public string GetExemplarMaxId()
        {
            string MaxNr = "-1";
            using (var db = new ModelDBInventory())
            {
                try
                {
                    // Max on strings compares text, which matches numeric order only for
                    // zero-padded IDs of equal length, so "0000000042" beats "0000000009". A
                    // numeric maximum is returned as it is. When a non-numeric ID such as "EX…" is
                    // the textual maximum, every row is loaded and the largest numeric ID is
                    // formatted to ten digits. An empty table or an error gives "0000000000".
                    string MaxNrNumericOrø = db.BU_Indi.Select(s => s.id).Max<string>();
                    if (MaxNrNumericOrø != null)
                    {
                        long tmpl = 0;
                        if (long.TryParse(MaxNrNumericOrø, out tmpl))
                        {
                            MaxNr = MaxNrNumericOrø;
                        }
                        else
                        {
                            long maxNrNum = 0;

                            List<EFEntities.est_exemplar> listExe = db.BU_Indi.ToList();

                            foreach (var exmp in listExe)
                            {
                                long tmpl2 = 0;
                                bool res = long.TryParse(exmp.id, out tmpl2);
                                if (res)
                                {
                                    if (maxNrNum < tmpl2)
                                    {
                                        maxNrNum = tmpl2;
                                    }
                                }
                            }
                            MaxNr = maxNrNum.ToString("0000000000");
                        }
                        return MaxNr;
                    }
                }
                catch (System.Exception ex)
                {
                    log.Error(ex);
                }
            }
            return "0000000000";
        }

        /// <summary>
        /// Holt die letzte ExemplarId die genutzt wird.
        /// nur explizit für numerisch Prüfung
        /// </summary>
        /// <returns></returns>
        //essenziel
        public string GetExemplarMaxIdexplizit()
        {
            using (var db = new ModelDBInventory())
            {
                try
                {
                    // Always scans every copy and ignores IDs that do not parse as long. It
                    // returns the largest numeric ID plus one, padded to ten digits: "0000000041",
                    // "17" and "EX1A2B3C4D" give "0000000042". With no numeric IDs it returns
                    // "0000000001".
                    long maxNrNum = 0;

                    List<EFEntities.est_exemplar> listExe = db.BU_Indi.ToList();

                    foreach (var exmp in listExe)
                    {
                        long tmpl2 = 0;
                        bool res = long.TryParse(exmp.id, out tmpl2);
                        if (res)
                        {
                            if (maxNrNum < tmpl2)
                            {
                                maxNrNum = tmpl2;
                            }
                        }
                    }
                    maxNrNum = maxNrNum + 1;
                    return maxNrNum.ToString("0000000000");
                }
                catch (System.Exception ex)
                {
                    log.Error(ex);
                }
            }
            return "0000000000";
        }

        /// <summary>
        /// sammelt alle Lernmittel deren Person nicht in der Personendatenbank vorhanden ist.
        /// </summary>
        /// <returns></returns>
        //essenziel
        public List<Exemplar> GetLernmittelLostPerson()
        {
            List<Exemplar> result = new List<Exemplar>();
            try
            {
                using (var db = new ModelDBInventory())
                {
                    //dadurch kann ich schon mal kein Schüler oder lehrer obkplot löschen werden..

                    List<EFEntities.est_exemplar> alleExemp = db.BU_Indi.Where(s => s.personid != "" && s.geloeschtjn == false).ToList();

                    // Collects non-deleted copies that have a personid but for which
                    // GetPersonByIdoSJahr finds no person. The comparison with false excludes rows
                    // whose geloeschtjn is null. Each title comes from GetLernmittelByIdOnlyTitel,
                    // which opens its own context per copy.
                    foreach (var tmpExemp in alleExemp)
                    {
                        if (!string.IsNullOrEmpty(tmpExemp.personid))
                        {
                            if (_personenService.GetPersonByIdoSJahr(tmpExemp.personid, tmpExemp.personart) == null)
                            {
                                Entities.Exemplar exist = Mapping.MapExemplar(tmpExemp);
                                exist.Titel = GetLernmittelByIdOnlyTitel(tmpExemp.buchid);
                                result.Add(exist);
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return result;
        }

        /// <summary>
        /// sammelt alle Lernmittel die nicht im aktuellen Schuljahr vorhanden ist.
        /// </summary>
        /// <returns></returns>
        //essenziel
        public List<Exemplar> GetLernmittelLostPersonNichImSchuljahr()
        {
            List<Exemplar> result = new List<Exemplar>();
            try
            {
                using (var db = new ModelDBInventory())
                {
                    //dadurch kann ich schon mal kein Schüler oder lehrer obkplot löschen werden..

                    List<EFEntities.est_exemplar> alleExemp = db.BU_Indi.Where(s => s.personid != "" && s.geloeschtjn == false).ToList();

                    // Same collection as GetLernmittelLostPerson, but the person check uses
                    // GetPersonById.
                    foreach (var tmpExemp in alleExemp)
                    {
                        if (!string.IsNullOrEmpty(tmpExemp.personid))
                        {
                            if (_personenService.GetPersonById(tmpExemp.personid, tmpExemp.personart) == null)
                            {
                                Entities.Exemplar exist = Mapping.MapExemplar(tmpExemp);
                                exist.Titel = GetLernmittelByIdOnlyTitel(tmpExemp.buchid);
                                result.Add(exist);
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return result;
        }

        /// <summary>
        /// Liefert die angeliehenen Lernmittel, welche nicht im aktuellen Schuljahr vorhanden sind
        /// </summary>
        /// <returns></returns>
        //essenziel
        public List<Exemplar> GetLernmittelLostPersonNurImSchuljahr()
        {
            List<Exemplar> result = new List<Exemplar>();
            try
            {
                using (var db = new ModelDBInventory())
                {
                    //dadurch kann ich schon mal kein Schüler oder lehrer obkplot löschen werden..

                    List<EFEntities.est_exemplar> alleExemp = db.BU_Indi.Where(s => s.personid != string.Empty && s.geloeschtjn == false).ToList();

                    foreach (var tmpExemp in alleExemp)
                    {
                        if (!string.IsNullOrWhiteSpace(tmpExemp.personid))
                        {

                            // Inverse test: a copy is reported when
                            // GetLernmittelLostPersonNurImSchuljahr does return a person for it.
                            // Person IDs that are only whitespace were skipped just above.
                            if (_personenService.GetLernmittelLostPersonNurImSchuljahr(tmpExemp.personid, tmpExemp.personart) != null)
                            {
                                Entities.Exemplar exist = Mapping.MapExemplar(tmpExemp);
                                exist.Titel = GetLernmittelByIdOnlyTitel(tmpExemp.buchid);
                                result.Add(exist);
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return result;
        }

        //essenziel
        public List<Exemplar> GetLernmittelDesJahrgangs(int Jahrgang)
        {
            List<Exemplar> result = new List<Exemplar>();
            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Copies bought in the given year, ordered by book ID, so a book is queried
                    // only when the ID changes from the previous copy; copies of books A, A, B
                    // cause two lookups. Rows without beschdat do not match the year comparison.
                    List<EFEntities.est_exemplar> lernmittelExem = db.BU_Indi.Where(x => x.beschdat.Value.Year == Jahrgang && x.geloeschtjn == false).OrderBy(s => s.buchid).ToList();

                    EFEntities.est_lernmittel le = null;
                    foreach (var lm1 in lernmittelExem)
                    {
                        if (le == null || le.buchid != lm1.buchid)
                        {
                            le = db.BU_Besta.Where(x => x.buchid == lm1.buchid).FirstOrDefault();
                        }
                        Exemplar ex = Mapping.MapExemplar(lm1);
                        ex.Titel = le.buchtitel1;

                        result.Add(ex);
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return result;
        }
        //essenziel
        public List<int> GetLernmittelAlleJahrgaengeBeschaffung()
        {
            List<int> result = new List<int>();
            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Distinct purchase years. Sorting by their text form matches numeric order
                    // for four-digit years.
                    result = db.BU_Indi.Select(x => x.beschdat.Value.Year).Distinct().OrderBy(s => s.ToString()).ToList();

                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return result;
        }

        //essenziel
        public List<Lernmittel> GetLernmittelderKlasse(MetaKlasse mk)
        {
            List<Lernmittel> result = new List<Lernmittel>();

            List<string> idLm = new List<string>();

            try
            {
                using (var db = new ModelDBInventory())
                {
                    // Gathers the distinct book IDs of all copies held by the class's persons, in
                    // first-seen order, then loads each book by ID. GetExemplarePerson is used per
                    // person, so its one-second cache and its status-bar callback apply here as
                    // well.
                    foreach (Person per in mk.Personen)
                    {
                        var lms = GetExemplarePerson(per.Id, per.personArt);

                        foreach (var ex in lms)
                        {
                            if (!idLm.Contains(ex.IdLernmittel))
                            {
                                idLm.Add(ex.IdLernmittel);
                            }
                        }
                    }
                    foreach (string tmp in idLm)
                    {
                        result.Add(GetLernmittelById(tmp));
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return result;
        }

        //essenziel
        public int LernmittelderKlasseVerschenken(MetaKlasse mk, string LMId)
        {
            try
            {
                int res = 0;
                using (var db = new ModelDBInventory())
                {
                    foreach (Person per in mk.Personen)
                    {
                        var lms = GetExemplarePerson(per.Id, per.personArt);

                        foreach (Exemplar exempl in lms)
                        {
                            if (LMId == exempl.IdLernmittel)
                            {
                                // Every copy of book LMId held by a class member is soft-deleted
                                // as a gift, logged, and saved on its own. The return value counts
                                // these copies. After an exception, copies saved earlier stay
                                // changed, but 0 is returned.
                                var Ex4Del = db.BU_Indi.Where(s => s.id == exempl.IdExemplar).FirstOrDefault();
                                if (Ex4Del != null)
                                {
                                    res++;
                                    Ex4Del.geloeschtjn = true;
                                    Ex4Del.deldatum = DateTime.Now;

                                    // The gift note becomes the first remark or is appended on a
                                    // new line, so earlier remarks are kept.
                                    if (string.IsNullOrEmpty(Ex4Del.bemerkungen))
                                    {
                                        Ex4Del.bemerkungen = "An Schüler verschenkt.";
                                    }
                                    else
                                    {
                                        Ex4Del.bemerkungen = Ex4Del.bemerkungen + "\nAn Schüler verschenkt.";
                                    }

                                    _logbuchService.WriteLogMessage(Ex4Del, VorgangVergabe.LoeschenExemplNehmer, Ex4Del.zustand);

                                    db.SaveChanges();
                                }
                            }
                        }
                    }
                }
                return res;
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
            return 0;
        }

        //essenziel
        public void SetExemplarRueckDatToNow(String id, PersonArt personArt)
        {
            try
            {
                // Changes data only when ConfigurationDatabase.Schulverwaltung is "ASV" or
                // "ASVDUAL", compared in upper case. For those values, every copy of the person
                // with verbleib Leihname, soft-deleted ones included, gets a return date two days
                // before now.
                if (ConfigurationDatabase.Schulverwaltung.ToUpper() == "ASV" || ConfigurationDatabase.Schulverwaltung.ToUpper() == "ASVDUAL")//spezial anpassung für Listen 
                {
                    using (var db = new ModelDBInventory())
                    {
                        var exemplereDesNehmers = db.BU_Indi.Where(s => s.personid == id && s.personart == personArt).ToList();
                        if (exemplereDesNehmers != null)
                        {
                            foreach (var tmp in exemplereDesNehmers)
                            {
                                if (tmp.verbleib == Verbleib.Leihname)
                                {
                                    tmp.rueckdatum = DateTime.Now.AddDays(-2);
                                }
                            }
                            db.SaveChanges();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        //essenziel
        public void SetExemplarBemerkung(string ExemplarId, string Bemerkung)
        {
            try
            {
                using (var db = new ModelDBInventory())
                {
                    var result = db.BU_Indi.Where(s => s.id == ExemplarId).FirstOrDefault();
                    if (result != null)
                    {
                        // Replaces the remark outright, unlike the giveaway and write-off methods,
                        // which append to it. Unknown IDs are ignored.
                        result.bemerkungen = Bemerkung;
                        db.SaveChanges();
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.Error(ex);
            }
        }

        //essenziel
        public static string RndStringID(int length)
        {
            // Draws each of the length characters independently from the sixteen characters 0-9
            // and A-F using the shared static random, so length 8 yields strings such as
            // "3F0A9C12".
            return new string(Enumerable.Repeat("0123456789ABCDEF", length)
              .Select(s => s[random.Next(s.Length)]).ToArray());
        }

        //essenziel
        private string GenerateExemplarIDNumeric()
        {
            string generatedExemplarID = string.Empty;

            using (var db = new ModelDBInventory())
            {
                bool neueIdGebraucht = true;
                int countIter = 0;
                // Starts from GetExemplarMaxId and tries max+1, max+2 and so on, formatted to ten
                // digits, until an ID no copy uses is found. For example, the maximum "0000000041"
                // first tries "0000000042". If the maximum does not parse, or more than ten rounds
                // are needed, the result is "0000000000", which CreateNewExemplar treats as
                // failure.
                string MaxNr = GetExemplarMaxId();

                while (neueIdGebraucht)
                {
                    if (long.TryParse(MaxNr, out long tmpl))
                    {
                        countIter++;
                        // countIter grows every round, so the offset from the maximum grows too:
                        // round 1 adds 1, round 2 adds 2.
                        tmpl = tmpl + countIter;
                        generatedExemplarID = tmpl.ToString("0000000000");
                        List < EFEntities.est_exemplar > vorhandeneExemplare = db.BU_Indi.Where(i => i.id == generatedExemplarID).ToList();
                        if (vorhandeneExemplare.Count == 0)
                        {
                            neueIdGebraucht = false;
                        }
                        else if (vorhandeneExemplare.Count == 1)
                        {//ein Eintrag wurde gefunden, die id ist schon vergeben
                            // If exactly one copy already uses the candidate, the method switches
                            // to GetExemplarMaxIdexplizit, which rescans the numeric IDs. That
                            // value is accepted if it is free.
                            generatedExemplarID = GetExemplarMaxIdexplizit();
                            if (db.BU_Indi.Where(i => i.id == generatedExemplarID).ToList().Count == 0)
                            {
                                neueIdGebraucht = false;
                            }
                        }
                        else
                        {
                            log.Debug("GenerateExemplarIDNumeric-IDmismatch double" + generatedExemplarID);
                        }

                        // The limit is checked after a free candidate has been found as well, so
                        // only a candidate found within the first ten rounds is returned.
                        if (countIter > 10)
                        {
                            return "0000000000";
                        }
                    }
                    else
                    {
                        log.Debug("GenerateExemplarIDNumeric-ParseError");
                        neueIdGebraucht = false;
                        generatedExemplarID = "0000000000";
                    }
                }
            }
            return generatedExemplarID;
        }
        //essenziel
        private static string GenerateExemplarIDAlphanumeric()
        {
            string generatedExemplarID = string.Empty;
            using (var db = new ModelDBInventory())
            {
                bool neueIdGebraucht = true;
                while (neueIdGebraucht)
                {
                    // Repeats until "EX" plus eight random hex characters matches no existing
                    // copy, with one existence query per round. There are 16^8, about 4.3 billion,
                    // possible suffixes, so a repeat is rare and usually one round suffices.
                    generatedExemplarID = "EX" + RndStringID(8);
                    List<EFEntities.est_exemplar> vorhandeneExemplare = db.BU_Indi.Where(i => i.id == generatedExemplarID).ToList();
                    if (vorhandeneExemplare.Count == 0)
                    {
                        neueIdGebraucht = false;
                    }
                }
            }
            return generatedExemplarID;
        }

        //essenziel
        public string GetPinCode()
        {
            string tmppin = "";

            using (var db = new ModelDBInventory())
            {
                // Returns the bezeichnung of the newest licence row by datum that has a non-empty
                // one, or an empty string. The web service calls send this value as TransferIdent
                // and pincodeeingabe.
                var result = db.BU_lizenzen.OrderByDescending(s => s.datum).ToList();

                foreach (var tmp in result)
                {
                    if (!string.IsNullOrEmpty(tmp.bezeichnung))
                    {
                        tmppin = tmp.bezeichnung;
                        break;
                    }
                }
            }
            return tmppin;
        }


        /// <summary>
        /// Shared by every RndStringID call. .NET Framework seeds a new Random from the tick count,
        /// so instances created in quick succession could repeat the same sequence.
        /// </summary>
        static Random random = new Random();
        /// <summary>
        /// verschenkt ein Exemplar an einen Schüler
        /// </summary>
        /// <param name="mk"></param>
        /// <param name="exemplId"></param>
        /// <returns></returns>
        //essenziel
        public int LernmittelderPersonVerschenken(Person mk, string exemplId)
        {
            try
            {
                int res = 0;
                using (var db = new ModelDBInventory())
                {
                    // Soft-deletes one copy by ID as a gift, with the same remark, logbook and
                    // save steps as the class variant. Returns 1 when that is done, and 0 for an
                    // unknown ID or after an exception.
                    var Ex4Del = db.BU_Indi.Where(s => s.id == exemplId).FirstOrDefault();
                    if (Ex4Del != null)
                    {
                        res++;
                        Ex4Del.geloeschtjn = true;
                        Ex4Del.deldatum = DateTime.Now;

                        if (string.IsNullOrEmpty(Ex4Del.bemerkungen))
                        {
                            Ex4Del.bemerkungen = "An Schüler verschenkt.";
                        }
                        else
                        {
                            Ex4Del.bemerkungen = Ex4Del.bemerkungen + "\nAn Schüler verschenkt.";
                        }

                        _logbuchService.WriteLogMessage(Ex4Del, VorgangVergabe.LoeschenExemplNehmer, Ex4Del.zustand);

                        db.SaveChanges();
                    }
                    else
                    {
                        return 0;
                    }

                }
                return res;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return 0;
        }

        //essenziel
        public int LernmittelLostPersonAusbuchen(String Bemerkung, string exemplId)
        {
            try
            {
                int res = 0;
                using (var db = new ModelDBInventory())
                {
                    // Writes off one copy. It is soft-deleted, the caller's remark becomes the
                    // only remark or is appended on a new line, a LoeschenExemplNehmer entry with
                    // the stored condition is logged, and the change is saved. Returns 1 on
                    // success and 0 for an unknown ID or an error.
                    var Ex4Del = db.BU_Indi.Where(s => s.id == exemplId).FirstOrDefault();
                    if (Ex4Del != null)
                    {
                        res++;
                        Ex4Del.geloeschtjn = true;
                        Ex4Del.deldatum = DateTime.Now;

                        if (string.IsNullOrEmpty(Ex4Del.bemerkungen))
                        {
                            Ex4Del.bemerkungen = Bemerkung;
                        }
                        else
                        {
                            Ex4Del.bemerkungen = Ex4Del.bemerkungen + "\n" + Bemerkung;
                        }

                        _logbuchService.WriteLogMessage(Ex4Del, VorgangVergabe.LoeschenExemplNehmer, Ex4Del.zustand);

                        db.SaveChanges();
                    }
                    else
                    {
                        return 0;
                    }

                    
                }
                return res;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return 0;
        }
    }
}
