/*
 * Implements ILernmittelService for book titles (Lernmittel) and their physical copies (Exemplar)
 * on top of the database wrapper b.db from BaseDBData. Read methods map DataRows through
 * mapInventoryObj and reset hasChanges, so freshly loaded objects do not count as edited.
 * Exceptions go to b.EM.ErrorHandling with a short code, and the method then returns an empty or
 * default value instead of rethrowing. Bulk operations drive a progress bar by calling
 * m_SetProgressBarMaxValue once and then m_SetProgressBarValue once per row. The two InetLookup
 * members ask a remote book service by ISBN, fill only empty fields, and store a returned cover
 * image under b._folderLernmittelPics. Several interface members only return fixed empty values.
 */
using EFEntities;
using Entities;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using WpfInventory.Common;
using WpfInventory.Common.Services;
using InventoryBibliothek;

namespace WpfInventory.Common.Services
{
    public class LernmittelService : ILernmittelService
    {
        public static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Source of every database call (b.db), of error handling (b.EM), of options (b._Optionen)
        /// and of the picture folder.
        /// </summary>
        private BaseDBData b;
        /// <summary>
        /// Used for single-title loads in GetLernmittelForPaket and for row mapping in
        /// GetLernmittelForOrt, so those paths depend on it, not on this class's own loaders.
        /// </summary>
        private IDataService _dataService;
        private IPictureProvider _PictureService;
        /// <summary>
        /// Needed by DeleteExemplar to close open dunning processes before a lent copy is deleted.
        /// </summary>
        private IMahnService _Mahnservice;
        private Action<int, int> pushStatusBar;

        public LernmittelService(BaseDBData u_base, IDataService dataService, IPictureProvider ipp, IMahnService ims)
        {
            b = u_base;
            _dataService = dataService;
            _PictureService = ipp;
            _Mahnservice = ims;
        }

        public bool ExecuteSQLSkripts()
        {
            return false;
        }

        /// <summary>
        /// Returns null when no row exists for the id. When an exception occurs, it returns the
        /// fresh, unmapped Lernmittel instead, so callers cannot tell an error from an empty record
        /// by a null check.
        /// </summary>
        public Lernmittel GetLernmittelById(string Id)
        {   
            Lernmittel l = new Lernmittel();
            try
            {
                DataRow dr = b.db.GetDB_BU_BESTA_DATA(Id);
                if (dr == null)
                {
                    return null;
                }
                mapInventoryObj.MapLernmittel(dr, ref l);
                l.hasChanges = false;
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"dfgsdf657432");
            }
            return l;
        }
        
        /// <summary>
        /// Same contract as GetLernmittelById: null for a missing row, a blank object after an
        /// error.
        /// </summary>
        public Lernmittel GetLernmittelByISBN(string ISBN)
        {
            Lernmittel l = new Lernmittel();
            try
            {
                DataRow dt = b.db.GetDB_BU_BESTA_ElementviaISBN(ISBN);
                if (dt == null)
                {
                    return null;
                }
                mapInventoryObj.MapLernmittel(dt, ref l);
                l.hasChanges = false;
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"dfgsdf657432");
            }
            return l;
        }

        public Lernmittel GetLernmittelByTitel(string Titel)
        {
            return null;
        }

        /// <summary>
        /// Each package row's Besta_id is loaded through _dataService, and the row's sort value is
        /// applied on top. Rows with an empty id or an id that loads as null are skipped. An
        /// exception mid-loop returns the titles gathered so far.
        /// </summary>
        public List<Lernmittel> GetLernmittelForPaket(string PaketId)
        {
            
            List<Lernmittel> erg = new List<Lernmittel>();
            try
            {
                DataTable dt = b.db.getDB_bu_paket_besta(PaketId);
                b.db.m_SetProgressBarMaxValue(dt.Rows.Count);
                foreach (DataRow dr in dt.Rows)
                {
                    b.db.m_SetProgressBarValue();
                    if (!string.IsNullOrEmpty(dr["Besta_id"].ToString()))
                    {
                        Lernmittel btemp = _dataService.GetLernmittelById(dr["Besta_id"].ToString());
                        if (btemp != null)
                        {
                            int sort = 0;
                            // A sort value that does not parse as int leaves btemp.sort as loaded.
                            // For example, "3" sets 3, while "" keeps the existing value.
                            if(int.TryParse(dr["sort"].ToString(),out sort))
                            {
                                btemp.sort = sort;
                            }
                            erg.Add(btemp);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"ghuk678");
            }
            return erg;
        }

        /// <summary>
        /// Maps every row of the location query directly, without filtering and without progress
        /// updates. An error returns the rows mapped up to that point.
        /// </summary>
        public List<Lernmittel> GetLernmittelForOrt(string OrtId)
        {
            List<Lernmittel> erg = new List<Lernmittel>();
            try
            {
                DataTable dt = b.db.getDB_bu_Ort_besta(OrtId);
                foreach (DataRow dr in dt.Rows)
                {
                    erg.Add(_dataService.MapLernmittelFromDataRow(dr));
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"vchjg79865");
            }
            return erg;
        }

        /// <summary>
        /// With delAlways the lending check is skipped. Otherwise a title with a lent copy is kept
        /// and false is returned. A null argument or a failing database call also returns false,
        /// and true is returned only after the delete call ran.
        /// </summary>
        public bool DeleteLernmittel(Lernmittel lm, bool delAlways)
        {
            if (lm != null)
            {
                try
                {
                    if (delAlways)
                    {
                        b.db.deleteDB_BU_BESTA(lm.Id);
                    }
                    else
                    {
                        if (!b.db.CheckBuchEntliehen(lm.Id))
                        {
                            b.db.deleteDB_BU_BESTA(lm.Id);
                        }
                        else
                        {
                            return false;
                        }
                    }
                    
                }
                catch (Exception ex)
                {
                   b.EM.ErrorHandling(ex,"dsgtr457567");
                    return false;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// An empty l.Id inserts a new row, and the id returned by the insert becomes the result.
        /// Otherwise the existing row is updated and l.Id is returned. aktFach, aktSchulart and
        /// DatumEingang must be non-null, or the exception is handled and the method returns an
        /// empty string for an insert or the existing id for an update.
        /// </summary>
        public string SaveUpdateLernmittel(Lernmittel l)
        {
            string Id = string.Empty;
            try
            {
                // Clears the cached BU_BESTA data set on the wrapper before writing.
                b.db.m_dsBU_BESTA = null;

                string OrtId = string.Empty;
                if (l.aktOrt != null)
                {
                    OrtId = l.aktOrt.Id;
                }
                string ProfilID = string.Empty;
                if (l.ProfilLM != null)
                {
                    ProfilID = l.ProfilLM.Id;
                }
                if (string.IsNullOrEmpty(l.Id))
                {
                    // The many empty strings fill positional columns this service does not manage.
                    // Insert and update take the same order up to DatumEingang, but the update
                    // adds l.Id before OrtId, and longLast goes as a string here but as-is in the
                    // update.
                    Id = b.db.insertDB_BU_BESTA(l.ISBN.ToString(), l.Titel1, l.Titel2, l.Herausgeber, l.Bemerkung, l.aktFach.Bezeichnung, l.Auflage, l.Jahrgang, l.PreisListe, l.PreisSchule, l.PreisSchueler, l.aktSchulart.Bezeichnung, "", l.MindestbestellMenge, "", l.BestellNr, "", "", "", l.JahrgangAb, l.JahrgangBis, "", "", "", "", "", "", "", l.Autor, l.InventurJN, l.DatumEingang.Value.ToShortDateString(), OrtId, ProfilID,l.longLast.ToString());
                }
                else
                {
                    Id = l.Id;
                    b.db.updateDB_BU_BESTA(l.ISBN, l.Titel1, l.Titel2, l.Herausgeber, l.Bemerkung, l.aktFach.Bezeichnung, l.Auflage, l.Jahrgang, l.PreisListe, l.PreisSchule, l.PreisSchueler, l.aktSchulart.Bezeichnung, "", l.MindestbestellMenge, "", l.BestellNr, "", "", "", l.JahrgangAb, l.JahrgangBis, "", "", "", "", "", "", "", l.Autor, l.InventurJN, l.DatumEingang.Value.ToShortDateString(), l.Id, OrtId, ProfilID,l.longLast);
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"sdfg46758");
            }
            // Runs after the try block, so the full stock reload happens even when the save
            // failed.
            b.db.GetBestandAlles();
            return Id;
        }

        public bool CheckLMexistsISBN(string ISBN)
        {
            return b.db.CheckIfISBNExists(ISBN);
        }

        public string GetExemplarMaxId()
        {
            return "000000000";
        }

        /// <summary>
        /// After mapping, the joined title columns Buchtitel1, ISBNnr and Fach overwrite the copy's
        /// Titel, ISBN and Fach.
        /// </summary>
        public List<Exemplar> GetExemplareSchueler(string schuelerId)
        {
            List<Exemplar> erg = new List<Exemplar>();
            try
            {
                foreach (DataRow dr in b.db.getDB_BU_INDIBooksGeliehenMitBesta(schuelerId).Rows)
                {
                    Exemplar ex = new Exemplar();
                    mapInventoryObj.MapExemplar(dr, ref ex);
                    ex.Titel = dr["Buchtitel1"].ToString();
                    ex.ISBN = dr["ISBNnr"].ToString();
                    ex.Fach = dr["Fach"].ToString();
                    ex.hasChanges = false;
                    erg.Add(ex);
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex, "789zhjt");
            }
            return erg;
        }

        /// <summary>
        /// The flag picks the copies whose stocktaking mark is 'J' or 'N'. Unlike the student
        /// query, Fach is not copied here.
        /// </summary>
        public List<Exemplar> GetExemplareInventur(bool markiertJN)
        {
            List<Exemplar> erg = new List<Exemplar>();
            try
            {
                DataTable dtte = null;
                if (markiertJN)
                {
                    dtte = b.db.getDB_BU_INDIBooksInventurMitBesta('J');
                }
                else
                {
                    dtte = b.db.getDB_BU_INDIBooksInventurMitBesta('N');
                }

                foreach (DataRow dr in dtte.Rows)
                {
                    Exemplar ex = new Exemplar();
                    mapInventoryObj.MapExemplar(dr, ref ex);
                    ex.Titel = dr["Buchtitel1"].ToString();
                    ex.ISBN = dr["ISBNnr"].ToString();
                    ex.hasChanges = false;
                    erg.Add(ex);
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex, "324agu6876");
            }
            return erg;
        }

        /// <summary>
        /// Converts the flags to 'J'/'N' and the condition to one letter before the update. An enum
        /// value outside the listed cases falls back to 'U', the same as Unbekannt.
        /// </summary>
        public void SetExemplarInventurSaveItem(Exemplar exemplar)
        {
            try
            {
                char bausgeliehenjn = exemplar.ausgeliehen ? 'J' : 'N';
                char bverkauftjn = exemplar.verkauft ? 'J' : 'N';
                char verschwundenjn = exemplar.verschwunden ? 'J' : 'N';
                char bzustand;
                switch (exemplar.Zustand)
                {
                    case enumLernmittelZustand.Gebraucht: bzustand = 'G'; break;
                    case enumLernmittelZustand.Mangelexemplar: bzustand = 'M'; break;
                    case enumLernmittelZustand.Neu: bzustand = 'N'; break;
                    case enumLernmittelZustand.Schlecht: bzustand = 'S'; break;
                    case enumLernmittelZustand.Unbekannt: bzustand = 'U'; break;
                    case enumLernmittelZustand.Zerlesen: bzustand = 'Z'; break;
                    default: bzustand = 'U'; break;
                }
                b.db.updateDB_BU_INDI_InventurSaveItem(exemplar.IdExemplar, bzustand, bausgeliehenjn, bverkauftjn, verschwundenjn);
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"dtr457567");
            }
        }

        /// <summary>
        /// Stores the flag as the string "J" or "N" for a single copy.
        /// SetAllExemplarsInventurStatus does the same for every copy.
        /// </summary>
        public void SetExemplarInventurStatus(string ExemplarId, bool InventurJN)
        {
            try
            {
                if (InventurJN)
                {
                    b.db.updateDB_BU_INDI_InventurJN(ExemplarId, "J");
                }
                else
                {
                    b.db.updateDB_BU_INDI_InventurJN(ExemplarId, "N");
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"dsgt67");
            }
        }

        /// <summary>
        /// Marks every returned copy as lent to a teacher, taking IdLeihnehmer from the
        /// leihlehrerid column. DeleteExemplar and SaveUpdateExemplar rely on this pairing.
        /// </summary>
        public List<Exemplar> GetExemplareLehrer(string lehrerId)
        {
            List<Exemplar> erg = new List<Exemplar>();
            try
            {
                foreach (DataRow dr in b.db.getDB_BU_INDIBooksGeliehenMitBestaLeh(lehrerId).Rows)
                {
                    Exemplar ex = new Exemplar();
                    mapInventoryObj.MapExemplar(dr, ref ex);
                    ex.Titel = dr["Buchtitel1"].ToString();
                    ex.ISBN = dr["ISBNnr"].ToString();
                    ex.isLeiheSchueler = false;
                    ex.IdLeihnehmer = dr["leihlehrerid"].ToString();
                    ex.hasChanges = false;
                    erg.Add(ex);
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"adf567878");
            }
            return erg;
        }

        /// <summary>
        /// Null means no table or no row. Only the first row is mapped. An exception returns a new
        /// blank Exemplar instead of null.
        /// </summary>
        public Exemplar GetExemplarById(string Id)
        {
            try
            {
                DataTable dt = b.db.getDB_BU_INDIBooksGeliehenMitBestaExemplar(Id);
                if (dt == null)
                {
                    return null;
                }
                if (dt.Rows.Count == 0)
                {
                    return null;
                }
                else
                {
                    Exemplar ex = new Exemplar();
                    mapInventoryObj.MapExemplar(dt.Rows[0], ref ex);

                    DateTime dummydt;
                    // An empty or unparsable beschdat leaves BeschaffungsDatum at the value set by
                    // MapExemplar.
                    if (DateTime.TryParse(dt.Rows[0]["beschdat"].ToString(), out dummydt))
                    {
                        ex.BeschaffungsDatum = dummydt;
                    }

                    ex.Titel = dt.Rows[0]["Buchtitel1"].ToString();
                    ex.ISBN = dt.Rows[0]["ISBNnr"].ToString();
                    ex.hasChanges = false;
                    return ex;
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"GetExemplarById!");
            }
            return new Exemplar();
        }

        public void SetAllExemplarsInventurStatus(bool InventurJN)
        {
            try
            {
                if (InventurJN)
                {
                    b.db.updateDB_BU_INDI_InventurJN_alleBuecher("J");
                }
                else
                {
                    b.db.updateDB_BU_INDI_InventurJN_alleBuecher("N");
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandling(ex,"dsg457567");
            }
        }

        /// <summary>
        /// An empty or null id returns an empty list without touching the database or the progress
        /// bar.
        /// </summary>
        public List<Exemplar> GetExemplareDesLernmittels(string LernmittelId)
        {
            List<Exemplar> erg = new List<Exemplar>();
            if (!string.IsNullOrEmpty(LernmittelId))
            {
                try
                {
                    DataTable dt = b.db.getDB_BU_INDIBooksAll(LernmittelId);
                    b.db.m_SetProgressBarMaxValue(dt.Rows.Count);
                    foreach (DataRow dr in dt.Rows)
                    {
                        b.db.m_SetProgressBarValue();

                        Exemplar lm = new Exemplar();
                        mapInventoryObj.MapExemplar(dr, ref lm);
                        erg.Add(lm);
                    }
                }
                catch (Exception ex)
                {
                    b.EM.ErrorHandling(ex, "Fehler beim Laden der Exemplare des Lernmittels.");
                }
            }
            return erg;
        }

        /// <summary>
        /// A copy without a borrower is deleted by its trimmed id. For a lent copy, the matching
        /// dunning processes are closed first, and then the copy is deleted together with the
        /// borrower id. Returns false for null input or any exception, and true once the deletes
        /// ran.
        /// </summary>
        public bool DeleteExemplar(Exemplar ex)
        {
            try
            {
                if (ex != null)
                {
                    if (string.IsNullOrEmpty(ex.IdLeihnehmer))
                    {
                        b.db.deleteDB_BU_INDI_Dummy(ex.IdExemplar.Trim());
                    }
                    else
                    {
                        // The person is built only to carry the borrower id for the dunning
                        // lookup. isLeiheSchueler decides whether it is a Schueler or a Lehrer.
                        Person p = null;

                        if(ex.isLeiheSchueler)
                        {
                            p = new Entities.Schueler();
                        }
                        else
                        {
                            p = new Entities.Lehrer();
                        }

                        p.Id = ex.IdLeihnehmer;
                        var mahnVorgaenge = _Mahnservice.GetMahnVorgangAlle(p);
                        List<MahnwesenObj> lstmw = new List<MahnwesenObj>();
                        // Only the collection at index 1 of the lookup result is searched for
                        // processes of this copy. The other entries are not closed here.
                        foreach(MahnwesenObj mwo in mahnVorgaenge[1])
                        {
                            if(mwo.ExemplarId == ex.IdExemplar)
                            {
                                lstmw.Add(mwo);
                            }
                        }
                        _Mahnservice.CloseVorgang(lstmw, enumMahnwesenStatusFinishVorgang.loeschen);
                        b.db.deleteDB_BU_INDI_Dummy(ex.IdExemplar, ex.IdLeihnehmer);
                    }
                    return true;
                }
            }
            catch (Exception exc)
            {
                b.EM.ErrorHandling(exc,"DeleteExemplar!");
            }
            return false;
        }

        /// <summary>
        /// The borrower id goes into either the student slot or the teacher slot according to
        /// isLeiheSchueler, and the other slot stays empty. The result is always an empty string,
        /// whether the update succeeded or failed.
        /// </summary>
        public string SaveUpdateExemplar(Exemplar ex)
        {
            try
            {
                string ausgelSchülerId = string.Empty;
                string ausgelLehrerId = string.Empty;
                if (ex.isLeiheSchueler)
                {
                    ausgelSchülerId = ex.IdLeihnehmer;
                }
                else
                {
                    ausgelLehrerId = ex.IdLeihnehmer;
                }
                b.db.updateDB_BU_INDI(ex.IdExemplar,
                    InventoryBibliothek.helpers.BoolToChar(ex.verkauft),
                    InventoryBibliothek.helpers.BoolToChar(ex.ausgeliehen),
                    InventoryBibliothek.helpers.ConvertZustandZuChar(ex.Zustand), ex.AusleihDatum,
                    ex.RueckgabeDatum,
                    InventoryBibliothek.helpers.BoolToChar(ex.InventurJN), 
                    InventoryBibliothek.helpers.BoolToChar(ex.BCdruckJN), 
                    ausgelLehrerId, ausgelSchülerId,
                    InventoryBibliothek.helpers.BoolToChar(ex.verschwunden));
            }
            catch (Exception exc)
            {
                b.EM.ErrorHandling(exc,"ghdgj687");
            }
            return string.Empty;
        }

        public string CreateNewExemplar(string LernmittelId)
        {
            return b.db.CreateNewBU_IndiDummy(LernmittelId);
        }

        public bool CreateNewExemplar(string LernmittelId, string WunschExemplarID)
        {
            return b.db.CreateNewBU_IndiDummy(LernmittelId, WunschExemplarID);
        }

        /// <summary>
        /// Creates copies one at a time. If any creation throws, false is returned, and the copies
        /// made before the failure remain in the database.
        /// </summary>
        public bool CreateNewExemplar(string LernmittelId, int anzahlExemplare)
        {
            try
            {
                b.db.m_SetProgressBarMaxValue(anzahlExemplare);
                for (int i = 0; i < anzahlExemplare; i++)
                {
                    b.db.m_SetProgressBarValue();
                    b.db.CreateNewBU_IndiDummy(LernmittelId);
                }
            }
            catch(Exception)
            {
                return false;
            }
            return true;
        }

        public void SetOptionen(OptionenObj opt)
        {
        }
        
        public List<Lernmittel> GetInitBestandLernmittel()
        {
           return _dataService.GetInitBestandLernmittel();
        }

        public List<Lernmittel> GetLernmittelVerbleib(Verbleib verbleib)
        {
            return null;
        }

        public bool UpdateLernmittelPreiseViaISBN(Lernmittel lm, bool neueAnlegen)
        {
            return false;
        }

        /// <summary>
        /// Only lehrer uses the teacher query. schueler, abschluss and any other value read the
        /// student loans.
        /// </summary>
        public List<Exemplar> GetExemplarePerson(string personId, PersonArt personArt)
        {
            switch(personArt)
            {
                case PersonArt.lehrer: return GetExemplareLehrer(personId);
                case PersonArt.schueler: return GetExemplareSchueler(personId);
                case PersonArt.abschluss: return GetExemplareSchueler(personId);
                default: return GetExemplareSchueler(personId);
            }
        }

        public void UpdateExemplar(Exemplar ex)
        {
            SaveUpdateExemplar(ex);
        }

        public Exemplar CreateNewExemplarImport(DataRow dr)
        {
            return null;
        }

        /// <summary>
        /// Returns a status string: "88" when the service gives no result, Titel2 when the Titel
        /// field is "Fehler", "2" when neither title nor image came back, "Ok" after filling, or
        /// the exception message.
        /// </summary>
        string ILernmittelService.InetLookup(ref Lernmittel tmpLernmittel)
        {
            try
            {
                var clientSoftware = new ServerEntities.ClientIdentification() { SchulName = b._Optionen.Schulname, TransferIdent = "Schild request" };
                // The pin code field is given the same value as TransferIdent.
                clientSoftware.pincodeeingabe = clientSoftware.TransferIdent;
                var proxybook = new InvClient.InvWCFSrvCommunication(clientSoftware);
                var ServerErg = proxybook.DoISBNgetBookTi(tmpLernmittel.ISBN, tmpLernmittel.Titel1);
                if (ServerErg == null)
                {
                    return "88";
                }
                else
                {
                    if (ServerErg.Titel == "Fehler")
                    {
                        return (ServerErg.Titel2);
                    }
                    else if (string.IsNullOrEmpty(ServerErg.Titel) && ServerErg.Image == null)
                    {
                        return "2";
                    }
                    else
                    {
                        if (ServerErg.Image != null)
                        {
                            // The file is named after the raw ISBN. GetLernmittelPicPath throws
                            // for characters invalid in file names, and the catch below then
                            // returns that message as the status.
                            System.IO.File.WriteAllBytes(GetLernmittelPicPath(tmpLernmittel.ISBN), ServerErg.Image);
                        }
                        if (string.IsNullOrEmpty(tmpLernmittel.Autor))
                        {
                            tmpLernmittel.Autor = ServerErg.Autor;
                        }
                        // Besides an empty title, a title equal to standartitel is also replaced,
                        // so a placeholder gets the server title.
                        if (string.IsNullOrEmpty(tmpLernmittel.Titel1) || (tmpLernmittel.Titel1 == tmpLernmittel.standartitel))
                        {
                            tmpLernmittel.Titel1 = ServerErg.Titel;
                        }
                        if (string.IsNullOrEmpty(tmpLernmittel.Verlag))
                        {
                            tmpLernmittel.Verlag = ServerErg.Verlag;
                        }
                        if (string.IsNullOrEmpty(tmpLernmittel.Titel2))
                        {
                            tmpLernmittel.Titel2 = ServerErg.Titel2;
                        }
                        log.Info("Bild-Info download:" + tmpLernmittel.ISBN);
                        return "Ok";
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return ex.Message;
            }
        }

        /// <summary>
        /// Follows the same request and filling steps as InetLookup but returns the server
        /// container on success. Every failure case, including exceptions, gives null.
        /// </summary>
        ServerEntities.BookContainer ILernmittelService.InetLookupBC(ref Lernmittel tmpLernmittel)
        {
            try
            {
                var clientSoftware = new ServerEntities.ClientIdentification() { SchulName = b._Optionen.Schulname, TransferIdent = "Schild request" };
                clientSoftware.pincodeeingabe = clientSoftware.TransferIdent;
                var proxybook = new InvClient.InvWCFSrvCommunication(clientSoftware);
                var ServerErg = proxybook.DoISBNgetBookTi(tmpLernmittel.ISBN, tmpLernmittel.Titel1);
                if (ServerErg == null)
                {
                    return null;
                }
                else
                {
                    if (ServerErg.Titel == "Fehler")
                    {
                        return null;
                    }
                    else if (string.IsNullOrEmpty(ServerErg.Titel) && ServerErg.Image == null)
                    {
                        return null;
                    }
                    else
                    {
                        if (ServerErg.Image != null)
                        {
                            System.IO.File.WriteAllBytes(GetLernmittelPicPath(tmpLernmittel.ISBN), ServerErg.Image);
                        }
                        if (string.IsNullOrEmpty(tmpLernmittel.Autor))
                        {
                            tmpLernmittel.Autor = ServerErg.Autor;
                        }
                        if (string.IsNullOrEmpty(tmpLernmittel.Titel1) || (tmpLernmittel.Titel1 == tmpLernmittel.standartitel))
                        {
                            tmpLernmittel.Titel1 = ServerErg.Titel;
                        }
                        if (string.IsNullOrEmpty(tmpLernmittel.Verlag))
                        {
                            tmpLernmittel.Verlag = ServerErg.Verlag;
                        }
                        if (string.IsNullOrEmpty(tmpLernmittel.Titel2))
                        {
                            tmpLernmittel.Titel2 = ServerErg.Titel2;
                        }
                        log.Info("Bild-Info download:" + tmpLernmittel.ISBN);
                        return ServerErg;
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return null;
            }
        }

        /// <summary>
        /// Rejects an ISBN containing any character invalid in a file name with an
        /// ArgumentException. For example, "978/3" is refused because of '/'. A null ISBN passes
        /// the check and yields the folder plus ".jpg". The folder and name are joined by
        /// concatenation, so the folder value has to end with a separator.
        /// </summary>
        private string GetLernmittelPicPath(string isbn)
        {
            if (isbn != null && isbn.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0)
            {
                throw new ArgumentException("Ungültige ISBN für den Bildnamen: " + isbn, nameof(isbn));
            }
            return b._folderLernmittelPics + isbn + ".jpg";
        }

        /// <summary>
        /// The isAlphanumeric flag is ignored, and the plain single-copy creation runs.
        /// </summary>
        public string CreateNewExemplar(string LernmittelId, bool isAlphanumeric)
        {
            return CreateNewExemplar(LernmittelId);
        }

        public bool CreateNewExemplar(string LernmittelId, int anzahlExemplare, bool isAlphanumeric)
        {
            return CreateNewExemplar(LernmittelId, anzahlExemplare);
        }

        /// <summary>
        /// auflage and bemerkung are ignored. Only the creation with the requested copy id runs.
        /// </summary>
        public bool CreateNewExemplar(string LernmittelId, string WunschExemplarID, string auflage, string bemerkung)
        {
            return CreateNewExemplar(LernmittelId, WunschExemplarID);
        }

        /// <summary>
        /// Performs the same hard delete as DeleteExemplar(Exemplar), closing dunning processes
        /// included.
        /// </summary>
        public bool DeleteExemplarSoft(Exemplar ex)
        {
            return DeleteExemplar(ex);
        }

        /// <summary>
        /// Returns a new empty list whatever anzahl is.
        /// </summary>
        public List<ExemplarDeleted> GetExemplareSoftDelete(int anzahl)
        {
            return new List<ExemplarDeleted>();
        }

        /// <summary>
        /// Always returns false without a database call. DeleteExemplar(string) below does the
        /// same.
        /// </summary>
        public bool DeleteUndoExemplarSoft(string IdExemplar)
        {
            return false;
        }

        public bool DeleteExemplar(string IdExemplar)
        {
            return false;
        }

        public List<Lernmittel> GetLernmittelVerbleibausgemustert()
        {
            return new List<Lernmittel>();
        }

        public List<Lernmittel> GetLernmittelderKlasse(MetaKlasse mk)
        {
            return new List<Lernmittel>();
        }

        public int LernmittelderKlasseVerschenken(MetaKlasse mk, string LMId)
        {
            return 0;
        }

        public int LernmittelderPersonVerschenken(Person mk, string LMId)
        {
            return 0;
        }

        public List<LernmittelKlaSch> GetLernmittelVerbleibInclKlassenSchueler(Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden)
        {
            return new List<LernmittelKlaSch>();
        }

        public List<LernmittelKlaSch> GetLernmittelVerbleibInclKlassenSchuelerDistinct(Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden)
        {
            return new List<LernmittelKlaSch>();
        }

        public List<Lernmittel> GetDemodata()
        {
            return new List<Lernmittel>();
        }


        public void LookupDeleteIcon(Lernmittel tmpLernmittel)
        {
        }

        public List<LernmittelKlaSch> GetLernmittelVerbleibNurSchueler(Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden, string schuelerid, PersonArt pa)
        {
            return new List<LernmittelKlaSch>();
        }

        public void SetExemplarRueckDatToNow(string id, PersonArt personArt)
        {
        }

        public void SetExemplarBemerkung(string ExemplarId, string Bemerkung)
        {
        }

        public List<Exemplar> GetLernmittelLostPerson()
        {
            return new List<Exemplar>();
        }

        public List<Exemplar> GetLernmittelLostPersonNichImSchuljahr()
        {
            return new List<Exemplar>();
        }

        public List<Exemplar> GetLernmittelLostPersonNurImSchuljahr()
        {
            return new List<Exemplar>();
        }

        public List<Exemplar> GetLernmittelDesJahrgangs(int Jahrgang)
        {
            return new List<Exemplar>();
        }

        public List<int> GetLernmittelAlleJahrgaengeBeschaffung()
        {
            return new List<int>();
        }

        public int LernmittelLostPersonAusbuchen(string mk, string exemplId)
        {
            return 0;
        }

        public List<Exemplar> GetExemplareLeihname(bool verliehenJN)
        {
            return new List<Exemplar>();
        }

        /// <summary>
        /// Gets and sets the pushStatusBar field directly, with no checks on the assigned delegate.
        /// </summary>
        public Action<int, int> PushStatusBar { get => pushStatusBar; set => pushStatusBar = value; }
    }
}
