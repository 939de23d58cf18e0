/*
 * Reads school inventory data through the database layer in b.db and maps DataTable rows into
 * entity objects: learning materials, copies, students, teachers, interns, classes, groups and
 * lookup lists. When a database is present, the constructor preloads the religion-lessons and
 * language value lists and the profile list and runs the table and column checks; later mapping
 * calls pass these cached tables and lists into mapInventoryObj. Each navigator builder fills one
 * List of MetaKlasse in a fixed node order. Either GetNavigatorSchuljahrLazyLoad or
 * GetNavigatorSchuljahr must run before InitSchuelerLazyLoad, because they store the school-year
 * name in _schuljahrLoc, which the lazy student query reads. Most failures go to the silent
 * handlers on b.EM and produce empty, default or partial results instead of exceptions.
 */
using InterfacesService;
using InventoryBibliothek;
using InventoryDBLib;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using Unity;
using static InventoryDBLib.helper;
using HostProgramm = InventoryDBLib.helper.HostProgramm;


namespace WpfInventory.Common.Services
{
    public class DataService : IDataService
    {
        /// <summary>
        /// Shared base object: b.db answers every query in this class and b.EM receives handled
        /// errors and info messages. Outside the constructor's guard, methods dereference b.db
        /// directly.
        /// </summary>
        public BaseDBData b;
        /// <summary>
        /// Religion table, loaded lazily by whichever student or navigator method needs it first
        /// and reused afterwards. InitPraktikanten, InitKlammerKlassen and InitAbgangsKlassen read
        /// this field but do not load it themselves. If it is still null when GetKonfessKnz runs,
        /// the Select call throws, the error is logged and an empty key-value object is returned.
        /// </summary>
        private DataTable dtReligionen = null;
        /// <summary>
        /// Loaded once in the constructor and passed to every MapSchueler call. It stays null when
        /// b.db was null at construction.
        /// </summary>
        private DataTable dtWertelisteSprache = null;
        private DataTable dtWertelisteRegligionsunterricht = null;
        private DataTable dtProfile = null;
        /// <summary>
        /// Filled by MapProfile and handed out as-is by GetWLProfile. It is also passed to
        /// mapInventoryObj.MapLernmittelFromDataRow for every learning material.
        /// </summary>
        List<Entities.Profil> _listProfile = null;
        /// <summary>
        /// Loaded from _OrteService on the first MapLernmittelFromDataRow call and then kept for
        /// the lifetime of this instance, so later changes to the places are not seen here.
        /// </summary>
        private List<Entities.Ort> _listOrte;
        private IOrteService _OrteService;
        private IUnityContainer _Container;
        /// <summary>
        /// Shared cache for GetWLFaecher and GetInventoryFaecher: whichever runs first fills it,
        /// and both then return the same list instance.
        /// </summary>
        private List<Entities.Fach> _listFach;
        private List<Entities.Schulart> _listSchulart;
        private List<Entities.ListeMapKeyValue> _listLmArt = null;

        /// <summary>
        /// School-year name used by InitSchuelerLazyLoad for its query. It is an empty string until
        /// InitKlassenLazyLoad or GetNavigatorSchuljahr sets it.
        /// </summary>
        private string _schuljahrLoc = "";

        public DataService(BaseDBData u_base, IOrteService u_os)
        {
            b = u_base;
            _OrteService = u_os;

            // Die folgenden Services werden auch in TESTS abgegrasst, deshalb hier Schutz, sonst gibt es
            // nachher Probleme in Tests, z.B. unter reinem Bliothekszugriff oder einfach nur DBDataImport
            if(b.db != null)
            {
                // Without a database, none of these loads run. The value-list fields and
                // _listProfile then stay null, so GetWLProfile returns null rather than an empty
                // list.
                dtWertelisteRegligionsunterricht = b.db.GetWertelisteRegligionsunterricht();
                dtWertelisteSprache = b.db.getWertelisteSprache();
                MapProfile();
                CheckExistingTables();
                CheckExistingColumns();
            }

        }


        public void SetContainer(IUnityContainer cont)
        {
            _Container = cont;
        }

        /// <summary>
        /// Builds a fresh profile list from getDTProfile. Each row's key and abbreviation are
        /// copied, the short label goes to Bezeichnung and the value-list id goes to Id. If the
        /// table is null, the list stays empty but not null.
        /// </summary>
        private void MapProfile()
        {
            _listProfile = new List<Entities.Profil>();
            dtProfile = b.db.getDTProfile();
            if (dtProfile != null)
            {
                foreach (DataRow item in dtProfile.Rows)
                {
                    Entities.Profil prof = new Entities.Profil();
                    prof.wl_schluessel = item["wl_schluessel"].ToString();
                    prof.wl_kuerzel = item["wl_kuerzel"].ToString();
                    prof.Bezeichnung = item["wl_kurz_bezeichnung"].ToString();
                    prof.Id = item["wl_werteliste_id"].ToString();
                    _listProfile.Add(prof);
                }
            }
            
        }

        private void CheckExistingTables()
        {
            b.db.CheckOrteExists();
        }

        private void CheckExistingColumns()
        {
            b.db.CheckPraktikantenDatumAnlageExists();
            b.db.CheckPaketSortExists();
        }
        /// <summary>
        /// The returned host value selects the branches in GetLehrerById, InitLehrer,
        /// InitSchuelerLazyLoad and GetKonfessKnz.
        /// </summary>
        public HostProgramm GetHostProgram()
        {
            return b.db.m_HostAnwendung;
        }

        public bool DownloadActualInventoryVersion(string PathToSave)
        {
            return true;
        }
        
        public List<Entities.Profil> GetWLProfile()
        {
            return _listProfile;
        }

        /// <summary>
        /// Returns null when no base row exists. Id, Titel1 and Titel2 are read by column position
        /// 0, 2 and 3, while ISBN is read by name, so the column order of the underlying query must
        /// stay stable.
        /// </summary>
        public Entities.Lernmittel GetLernmittelById(string Id)
        {
            Entities.Lernmittel lernm = new Entities.Lernmittel();
            DataRow lernmBasis = b.db.GetDB_BU_BESTA_DATA(Id);
            if (lernmBasis == null)
                return null;
            lernm = new Entities.Lernmittel();
            lernm.Id = lernmBasis.ItemArray[0].ToString();
            lernm.Titel1 = lernmBasis.ItemArray[2].ToString();
            lernm.Titel2 = lernmBasis.ItemArray[3].ToString();
            lernm.ISBN = lernmBasis["isbnnr"].ToString();
            return lernm;
        }

        /// <summary>
        /// A null table and a table with zero rows both give null, and only the first row is
        /// mapped. If MapExemplar throws, the error is logged and the Exemplar object is still
        /// returned with whatever fields were set before the failure, not null.
        /// </summary>
        public Entities.Exemplar GetExemplarById(string Id)
        {
            DataTable dtEx = b.db.getDB_BU_INDIBooksGeliehenMitBestaExemplar(Id);
            Entities.Exemplar exemplar = new Entities.Exemplar();
            {

                try
                {
                    if (dtEx == null)
                    {
                        return null;
                    }
                    if (dtEx.Rows.Count == 0)
                    {
                        return null;
                    }

                    mapInventoryObj.MapExemplar(dtEx.Rows[0], ref exemplar);
                    return exemplar;
                }
                catch (Exception ex)
                {
                    b.EM.ErrorHandlingSilent(ex, "");
                }
                return exemplar;
            }
        }

        /// <summary>
        /// The Id passes through helpers.RemoveNulls before the query. If no row matches, an info
        /// message is logged and null is returned. If several rows match, only the first is mapped.
        /// </summary>
        public Entities.Schueler GetSchuelerById(string Id)
        {
            Entities.Schueler schueler;
            DataTable dtSchuEi = b.db.getDBSchueler(helpers.RemoveNulls(Id));
            if (dtSchuEi == null || dtSchuEi.Rows.Count == 0)
            {
                b.EM.InfoHandlingSilent(string.Format("SchülerId nicht gefunden{0}", Id));
                return null;
            }
            else
            {
                schueler = new Entities.Schueler();
                // The religion table is loaded on first use here so that MapSchueler receives it
                // along with the two value lists from the constructor.
                if (dtReligionen == null)
                {
                    dtReligionen = b.db.getDTReligionen();
                }

                mapInventoryObj.MapSchueler(dtSchuEi.Rows[0], dtReligionen,dtWertelisteRegligionsunterricht,dtWertelisteSprache, ref schueler);
            }
            return schueler;
        }
        
        /// <summary>
        /// Works like GetSchuelerById but looks the student up with getDBSchuelerAusweis. It logs
        /// the same not-found message and returns null in that case.
        /// </summary>
        public Entities.Schueler GetSchuelerByIdAusweis(string Id)
        {
            Entities.Schueler schueler;
            DataTable dtSchuEi = b.db.getDBSchuelerAusweis(helpers.RemoveNulls(Id));
            if (dtSchuEi == null || dtSchuEi.Rows.Count == 0)
            {
                b.EM.InfoHandlingSilent(string.Format("SchülerId nicht gefunden{0}", Id));
                return null;
            }
            else
            {
                schueler = new Entities.Schueler();
                if(dtReligionen == null)
                {
                    dtReligionen = b.db.getDTReligionen();
                }
                mapInventoryObj.MapSchueler(dtSchuEi.Rows[0], dtReligionen, dtWertelisteRegligionsunterricht, dtWertelisteSprache, ref schueler);
            }
            return schueler;
        }
        
        /// <summary>
        /// A null or empty Id returns a new, empty Lehrer, not null. A missing row returns null. On
        /// the Atlantis host the row is not mapped: GetLehrer_ID_Map_ASV is called and the unfilled
        /// Lehrer is returned. Exceptions are logged and the Lehrer is returned as far as it was
        /// filled.
        /// </summary>
        public Entities.Lehrer GetLehrerById(string Id)
        {
            Entities.Lehrer lehrer = new Entities.Lehrer();
            try
            {
                if(!string.IsNullOrEmpty(Id))
                {
                    DataTable dtLehr = b.db.getDBLehrer(helpers.RemoveNulls(Id));

                    if (dtLehr == null || dtLehr.Rows.Count == 0)
                        return null;

                    if (b.db.m_HostAnwendung == HostProgramm.Atlantis)
                    {
                        b.db.GetLehrer_ID_Map_ASV();
                    }
                    else
                    {
                        mapInventoryObj.MapLehrer(dtLehr.Rows[0], ref lehrer);
                    }
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "GetLehrerById");
            }
            return lehrer;
        }
        
    
        /// <summary>
        /// Every row goes through MapLernmittelFromDataRow, so the place list is fetched on the
        /// first row. If any row throws, the loop stops, the error is logged and the items mapped
        /// so far are returned.
        /// </summary>
        public List<Entities.Lernmittel> GetInitBestandLernmittel()
        {
            List<Entities.Lernmittel> listLernm = new List<Entities.Lernmittel>();
            try
            {
                b.db.m_dsBU_BESTA = null;
                DataTable dtBestan = b.db.GetBestandAlles();
                foreach (DataRow item in dtBestan.Rows)
                {
                    listLernm.Add(MapLernmittelFromDataRow(item));
                }
               
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "#3468765il");
            }
            return listLernm;
        }

        /// <summary>
        /// Result order is the teacher group (plus the hidden-teacher group when present), then the
        /// groups, the interns node, the classes, the bracket classes and the leaving classes.
        /// Regular classes come back without students; InitSchuelerLazyLoad fills them later. The
        /// religion table is loaded first because several of these helpers read the field.
        /// </summary>
        public List<Entities.MetaKlasse> GetNavigatorSchuljahrLazyLoad(Schuljahr _Schuljahr, bool lizenzValide)
        {
            List<Entities.MetaKlasse> res = new List<Entities.MetaKlasse>();
            if (dtReligionen == null)
            {
                dtReligionen = b.db.getDTReligionen();
            }

            InitLehrer(_Schuljahr, res);

            InitGruppen(res);
            InitPraktikanten(res);
            InitKlassenLazyLoad(res, _Schuljahr, dtReligionen, lizenzValide);
            InitKlammerKlassen(res, _Schuljahr);
            InitAbgangsKlassen(res, _Schuljahr, dtReligionen);
            
            return res;
        }

        /// <summary>
        /// Rows are grouped by consecutive klasse_id: a new class starts whenever the id differs
        /// from the previous row. For example, ids 7, 7, 9 give class "K7" with two students and
        /// "K9" with one. Rows of one class that are not consecutive produce a second node with the
        /// same Id. An empty name becomes "Zugangsklasse".
        /// </summary>
        private void InitKlammerKlassen(List<Entities.MetaKlasse> res, Schuljahr _Schuljahr)
        {
            DataTable dtKlaSchuAbgangsKlassen = b.db.NavigInitKlammerKlassen(res, _Schuljahr);

            string tmpid = string.Empty;
            Entities.Klasse tmpKL = null;
            foreach (DataRow item in dtKlaSchuAbgangsKlassen.Rows)
            {
                string id = item["klasse_id"].ToString();
                if (id != tmpid)
                {
                    tmpid = id;

                    string be = item["bezeichnung"].ToString();
                    
                    if (string.IsNullOrEmpty(be))
                    {
                        tmpKL = new Entities.Klasse();
                        tmpKL.Bezeichnung = "Zugangsklasse";
                        tmpKL.Id = "K" + id;
                        res.Add(tmpKL); 
                        
                    }
                    else
                    {
                        tmpKL = new Entities.Klasse();
                        tmpKL.Bezeichnung = be;
                        tmpKL.Id = "K" + id;
                        res.Add(tmpKL);
                    }
                }

                Entities.Schueler schue = new Entities.Schueler();

                mapInventoryObj.MapSchueler(item, dtReligionen, dtWertelisteRegligionsunterricht, dtWertelisteSprache, ref schue);
                schue.KlassenKZ = tmpKL.Bezeichnung;
                tmpKL.Personen.Add(schue);
            }
        }

        /// <summary>
        /// Uses the same consecutive-id grouping, but a class with an empty name gets no node. Its
        /// students are still mapped and then skipped by the continue. The query and MapSchueler
        /// read the dtReligionen field.
        /// </summary>
        private void InitAbgangsKlassen(List<Entities.MetaKlasse> res, Schuljahr _Schuljahr, DataTable dtReligonen)
        {
            DataTable dtKlaSchuAbgangsKlassen = b.db.NavigInitAbgangsKlassen(_Schuljahr, dtReligionen);

            string tmpid = string.Empty;
            Entities.Klasse tmpKL = null;
            foreach (DataRow item in dtKlaSchuAbgangsKlassen.Rows)
            {
                string id = item["klasse_id"].ToString();
                if (id != tmpid)
                {
                    tmpid = id;
                    
                    string be = item["bezeichnung"].ToString();
                    
                    tmpKL = null;
                    if (! string.IsNullOrEmpty(be))
                    {
                        tmpKL = new Entities.Klasse();
                        tmpKL.Bezeichnung = be;
                        tmpKL.Id = "K" + id;
                        res.Add(tmpKL);
                    }
                }

                Entities.Schueler schue = new Entities.Schueler();

                mapInventoryObj.MapSchueler(item, dtReligionen, this.dtWertelisteRegligionsunterricht, this.dtWertelisteSprache, ref schue);
                if (tmpKL == null)
                    continue;
                // The Id is overwritten from the schueler_Id column after mapping, so this column
                // decides the student's Id in leaving classes.
                schue.Id = item["schueler_Id"].ToString();
                
                schue.KlassenKZ = tmpKL.Bezeichnung;
                tmpKL.Personen.Add(schue);
            }
        }

        /// <summary>
        /// Maps only class rows, not students. It sets _schuljahrLoc, which InitSchuelerLazyLoad
        /// needs later. A row that throws is logged and skipped, and the loop goes on with the next
        /// row.
        /// </summary>
        private void InitKlassenLazyLoad(List<Entities.MetaKlasse> res, Schuljahr _Schuljahr, DataTable dtReligonen, bool lizenzValide)
        {
            string tmpid = string.Empty;
            Entities.Klasse tmpKL = null;
            _schuljahrLoc = _Schuljahr.Bezeichnung;

            DataTable dtKlaSchu = b.db.NavigLazyLoadGetStructureKlassen(_Schuljahr);

            int j = 0;
            foreach (DataRow item in dtKlaSchu.Rows)
            {
                try
                {
                    j++;
                    // Without a valid licence, the counter j stops the loop at the sixth row. j
                    // counts rows, including rows that threw, so at most five classes are added.
                    if(!lizenzValide)
                    {
                        if (j > 5)
                            return;
                    }
                    if (tmpid != item["id"].ToString())
                    {
                        tmpid = item["id"].ToString();
                        tmpKL = mapInventoryObj.MapKlasseFromDataRow(item);
                        tmpKL.Klassenlehrer = GetKlassenLehrer(tmpKL.Id, _Schuljahr.Bezeichnung);
                        // hasChanges is cleared after Klassenlehrer is set, so a freshly loaded
                        // class starts out unchanged.
                        tmpKL.hasChanges = false;
                        res.Add(tmpKL);
                    }
                }
                catch (Exception ex)
                {
                    b.EM.ErrorHandlingSilent(ex, "");
                }
            }
        }

        /// <summary>
        /// Builds only the interns node. InitPraktikanten adds that node as the first element of
        /// the empty list, so res[0] is it.
        /// </summary>
        public Entities.MetaKlasse InitGaeste()
        {
            List<Entities.MetaKlasse> res = new List<Entities.MetaKlasse>();
            InitPraktikanten(res);
            return res[0];
        }

        /// <summary>
        /// Optional progress callback, invoked as (total rows, current row) once per student in
        /// InitSchuelerLazyLoad. When it is null, only the b.db progress bar is advanced.
        /// </summary>
        public Action<int, int> PushStatusBar { get => pushStatusBar; set => pushStatusBar = value; }

        public void InitSchuelerLazyLoad(ref Entities.MetaKlasse tmpKL)
        {
            // Groups are matched by their runtime type name and skipped, since InitGruppen has
            // already filled their persons. Personen is not cleared for other nodes, so each call
            // appends the query's students again.
            if(tmpKL.GetType().ToString() == "Entities.Gruppe")
            {
                return;
            }

            if (dtReligionen == null)
            {
                dtReligionen = b.db.getDTReligionen();
            }
            DataTable dtKlaSchu = b.db.NavigLazyLoadGetStructureSchueler(tmpKL.Id, _schuljahrLoc);
            if (dtKlaSchu != null)
            {
                int j = 0;
                int totRows = dtKlaSchu.Rows.Count;
                // The progress bar maximum is set to the row count, and m_SetProgressBarValue runs
                // once per row below.
                b.db.m_SetProgressBarMaxValue(totRows);
                foreach (DataRow item in dtKlaSchu.Rows)
                {
                    j++;
                    if (PushStatusBar != null)
                    {
                        PushStatusBar(totRows, j);
                    }
                    b.db.m_SetProgressBarValue();
                    Entities.Schueler schue = new Entities.Schueler();
                    mapInventoryObj.MapSchueler(item, dtReligionen, this.dtWertelisteRegligionsunterricht, this.dtWertelisteSprache, ref schue);

                    if (b.db.m_HostAnwendung == HostProgramm.Atlantis)
                    {
                        // Sonderfälle
                        DataTable dtASVSchuEx = b.db.NavigLazyLoadGetSchuelerASVProps(item["schueler_stamm_id"].ToString());

                        // Each extra row fills only fields that are still empty, so the first
                        // non-empty value wins. Telefon and eMail are taken only from rows whose
                        // wl_kommunikationstyp_id equals the literal compared, and never from the
                        // same row for both.
                        foreach (DataRow itemko in dtASVSchuEx.Rows)
                        {

                            if (string.IsNullOrEmpty(schue.Strasse))
                            {
                                schue.Strasse = itemko["strasse"].ToString();
                            }
                            if (string.IsNullOrEmpty(schue.Ort))
                            {
                                schue.Ort = itemko["ort"].ToString();
                            }
                            if (string.IsNullOrEmpty(schue.PLZ))
                            {
                                schue.PLZ = itemko["plz"].ToString();
                            }
                            if (string.IsNullOrEmpty(schue.HausNr))
                            {
                                schue.HausNr = itemko["hausnr"].ToString();
                            }
                            if (string.IsNullOrEmpty(schue.Telefon) && itemko["wl_kommunikationstyp_id"].ToString() == "2087_1")
                            {
                                schue.Telefon = itemko["kommunikationsadresse"].ToString();
                            }
                            if (string.IsNullOrEmpty(schue.eMail) && itemko["wl_kommunikationstyp_id"].ToString() == "2087_7")
                            {
                                schue.eMail = itemko["kommunikationsadresse"].ToString();
                            }
                        }
                    } else if (b.db.m_HostAnwendung == HostProgramm.StudiPlaner)
                    {
                        // Status is set only when the column text parses as an int; otherwise the
                        // mapped value stays. HausNr is blanked for this host.
                        if(int.TryParse(item["Status"].ToString(), out var intval)) {
                            schue.Status = intval;
                        }
                        schue.HausNr = "";
                    }
                    
                    schue.KlassenKZ = tmpKL.Bezeichnung;
                    tmpKL.Personen.Add(schue);
                }
            }
        }

        /// <summary>
        /// A GruppenService built on the same base and this service supplies all groups. Each
        /// group's persons are appended to Personen, and the group is added to res in service
        /// order. The same groups are also returned as a list.
        /// </summary>
        private List<Entities.Gruppe> InitGruppen(List<Entities.MetaKlasse> res)
        {
            GruppenService apiG = new GruppenService(b, this);
            List<Entities.Gruppe> listGr = apiG.GetGruppeAlle();
            foreach (Entities.Gruppe item in listGr)
            {
                apiG.GetPersonenDerGruppe(item.Id);
                foreach (Entities.Person schu in apiG.GetPersonenDerGruppe(item.Id))
                {
                    item.Personen.Add(schu);
                }
                res.Add(item);
            }
            return listGr;
        }

        /// <summary>
        /// Eager variant: stores the school-year string for later lazy loads and returns the
        /// interns node first, followed by every class with its students already mapped.
        /// </summary>
        public List<Entities.MetaKlasse> GetNavigatorSchuljahr(string Schuljahr)
        {
            _schuljahrLoc = Schuljahr;
            List<Entities.MetaKlasse> res = new List<Entities.MetaKlasse>();
            if (dtReligionen == null)
            {
                dtReligionen = b.db.getDTReligionen();
            }

            InitPraktikanten(res);
            InitKlassenUndSchueler(res, Schuljahr);
            return res;
        }

        /// <summary>
        /// GetLehrer_ID_Map_ASV runs for every host. On Atlantis no rows are mapped, so an empty
        /// "Lehrer" group is added. Elsewhere, if the table has a "Sichtbar" column, rows marked
        /// "-" go to the hidden group, which is appended after the main group. With that column but
        /// zero rows, the hidden group is not added.
        /// </summary>
        private void InitLehrer(Schuljahr Schuljahr, List<Entities.MetaKlasse> res)
        {
            DataTable dtLehrer = b.db.GetStructureNavigatorLehrer(Schuljahr);

            b.db.GetLehrer_ID_Map_ASV();

            Entities.Gruppe gr = new Entities.Gruppe();
            Entities.Gruppe grAusgeblendet = new Entities.Gruppe();
            gr.Bezeichnung = "Lehrer";
            gr.Id = "0000000000";

            grAusgeblendet.Bezeichnung = "Lehrer ausgeblendet";
            grAusgeblendet.Id = "1200000000";

            bool bAusgeblendetSetzen = false;
            foreach (DataRow lehrbasis in dtLehrer.Rows)
            {
                Entities.Lehrer lehr = new Entities.Lehrer();

                if (b.db.m_HostAnwendung != HostProgramm.Atlantis) {
                    {
                        mapInventoryObj.MapLehrer(lehrbasis, ref lehr);

                        if (dtLehrer.Columns.Contains("Sichtbar"))
                        {
                            bAusgeblendetSetzen = true;
                            if (lehrbasis["Sichtbar"].ToString() == "-")
                            {
                                grAusgeblendet.Personen.Add(lehr);
                            }
                            else
                            {
                                gr.Personen.Add(lehr);
                            }
                        }
                        else
                        {
                            gr.Personen.Add(lehr);
                        }
                    }
                }
            }
            grAusgeblendet.hasChanges = false;
            gr.hasChanges = false;
            res.Add(gr);

            if (bAusgeblendetSetzen)
            {
                res.Add(grAusgeblendet);
            }
        }

        /// <summary>
        /// The node is added to res before it is filled, so it is the first entry when res starts
        /// empty. An unparseable birthday becomes 1900-01-01. Datum_Anlage is read only if the
        /// column exists, and parse failures leave its default. The confession lookup depends on
        /// dtReligionen already being loaded.
        /// </summary>
        private void InitPraktikanten(List<Entities.MetaKlasse> res)
        {
            DataTable dtPraktikanten = b.db.GetDB_BU_Praktikanten_ALLE();
            Entities.Klasse tmpKL = new Entities.Klasse();
            res.Add(tmpKL);
            tmpKL.Bezeichnung = InventoryDBLib.helper.hlpNamePraktikantenKnoten;
            tmpKL.Id = "0";
            tmpKL.Klassenlehrer = null;

            foreach (DataRow item in dtPraktikanten.Rows)
            {
                Entities.Praktikant schue = new Entities.Praktikant();

                schue.KlassenKZ = tmpKL.Bezeichnung;
                schue.Vorname = item["pr_vorname"].ToString();
                schue.Name = item["pr_name"].ToString();
                schue.Geschlecht = helpers.MapGeschlechtWaufWeiblich(item["pr_geschlecht"].ToString());
                schue.Id = item["pr_id"].ToString();
                schue.isMahnwesen = false;
                schue.Strasse = item["pr_strasse"].ToString();
                schue.HausNr = item["pr_hausnr"].ToString();
                schue.Ort = item["pr_ort"].ToString();
                schue.PLZ = item["pr_plz"].ToString();
                schue.Telefon = item["pr_telefon_1"].ToString();
                if (DateTime.TryParse(item["pr_geburtstag"].ToString(), out DateTime dtVal))
                {
                    schue.GebDat = dtVal;
                }
                else
                {
                    schue.GebDat = new DateTime(1900, 1, 1);
                }

                schue.eMail = item["pr_email"].ToString();

                if(dtPraktikanten.Columns.Contains("pr_anlagedatum"))
                {
                    try
                    {
                        schue.Datum_Anlage = DateTime.Parse(item["pr_anlagedatum"].ToString());
                    }
                    catch(Exception) { }
                }
                
                schue.Sprache1 = item["pr_sprache_1"].ToString();
                schue.Sprache2 = item["pr_sprache_2"].ToString();
                schue.Sprache3 = item["pr_sprache_3"].ToString();

                schue.KonfessKnz = GetKonfessKnz(item["pr_konfession"].ToString(), dtReligionen);
                schue.ReliHJ1 = item["pr_religion_1_id"].ToString();
                schue.ReliHJ2 = item["pr_religion_2_id"].ToString();

                schue.hasChanges = false;
                tmpKL.Personen.Add(schue);
            }
        }

        /// <summary>
        /// Uses the same consecutive klasse_id grouping as the other class builders. Each new class
        /// gets its class teacher for this school year and a cleared change flag before students
        /// are appended.
        /// </summary>
        private void InitKlassenUndSchueler(List<Entities.MetaKlasse> res, string _Schuljahr)
        {
            string tmpid = string.Empty;
            Entities.Klasse tmpKL = null;
            DataTable dtKlaSchu = b.db.GetStructureNavigatorKlassenSchueler(_Schuljahr, "nameAtlantis");

            foreach (DataRow item in dtKlaSchu.Rows)
            {
                string id = item["klasse_id"].ToString();
                if (tmpid != id)
                {
                    tmpid = id;
                    tmpKL = mapInventoryObj.MapKlasseFromDataRow(item);
                    tmpKL.Klassenlehrer = GetKlassenLehrer(tmpKL.Id, _Schuljahr);
                    tmpKL.hasChanges = false;
                    res.Add(tmpKL);
                }
                Entities.Schueler schue = new Entities.Schueler();
                mapInventoryObj.MapSchueler(item, dtReligionen,this.dtWertelisteRegligionsunterricht, this.dtWertelisteSprache, ref schue);
                tmpKL.Personen.Add(schue);
            }
        }

        /// <summary>
        /// Public so other services can map stock rows the same way. The place list is loaded
        /// lazily and passed, together with the profile list, to mapInventoryObj; hasChanges is
        /// then cleared on the result.
        /// </summary>
        public Entities.Lernmittel MapLernmittelFromDataRow(DataRow item)
        {
            if (this._listOrte == null)
            {
                this._listOrte = this._OrteService.GetOrte();
            }

            Entities.Lernmittel res = mapInventoryObj.MapLernmittelFromDataRow(item, this._listOrte, this._listProfile);
            res.hasChanges = false;
            return res;
        }
        
        
        /// <summary>
        /// An empty id returns a pair with the id as both Id and Bezeichnung. Otherwise, for
        /// example, "3" becomes the filter "id = 3". A match reads "bezeichnung" for SchuCloud,
        /// FreesoftSchild3 and StudiPlaner and "wl_lang_bezeichnung" for other hosts. No match
        /// echoes the id as both fields. A filter that DataTable.Select cannot evaluate, or a null
        /// table, is logged and returns an empty pair.
        /// </summary>
        private Entities.ListeMapKeyValue GetKonfessKnz(string id, DataTable dtReligionen)
        {
            try
            {
                if (string.IsNullOrEmpty(id))
                {
                    return new Entities.ListeMapKeyValue() { Id = id, Bezeichnung = id};
                }

                DataRow[] rows = dtReligionen.Select("id = " + id);
                if (rows.Length > 0)
                {
                    //wenn hier ein Fehler kommt, ist wahrscheinlich die Konfiguration anders als sie im
                    //Table-Service programmiert wurde, hier sind wir komplett abhängig  
                    if(b.db.m_HostAnwendung == HostProgramm.SchuCloud ||
                        b.db.m_HostAnwendung == HostProgramm.FreesoftSchild3  || b.db.m_HostAnwendung == HostProgramm.StudiPlaner)
                    {
                        return new Entities.ListeMapKeyValue() { 
                            Bezeichnung = rows[0]["bezeichnung"].ToString(),
                            Id = id
                        };
                    }
                    return new Entities.ListeMapKeyValue() { Bezeichnung = rows[0]["wl_lang_bezeichnung"].ToString(), Id = id };
                }
                else
                {
                    return new Entities.ListeMapKeyValue() { Id = id, Bezeichnung = id };
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "");
            }           
            return new Entities.ListeMapKeyValue() ;
        }

        /// <summary>
        /// Starts from a placeholder with Id "0" and Name "No Data", which is returned when the
        /// lookup gives null or throws. A found teacher's DarstinLBX goes into both Name and
        /// LehrerKZ.
        /// </summary>
        private Entities.Lehrer GetKlassenLehrer(string IdKlasse, string Schuljahr)
        {
            Entities.Lehrer leh = new Entities.Lehrer() { Id = "0", Name = "No Data" };
            Entities.Lehrer lehrRetEnt = leh;

            try
            {
                objLehrer lehrRet = b.db.getDBKlassenlehrerViaKlaID(IdKlasse, Schuljahr);
                if (lehrRet != null)
                {
                    lehrRetEnt.Name = lehrRet.DarstinLBX;
                    lehrRetEnt.Id = lehrRet.ID;
                    lehrRetEnt.LehrerKZ = lehrRet.DarstinLBX;
                    lehrRetEnt.GebDat = lehrRet.GebDat;
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "#KL345gd56e5");
            }

            return lehrRetEnt;
        }

        /// <summary>
        /// Queries the language list on every call instead of reusing the table cached in the
        /// constructor. An error is logged and the entries mapped so far are returned.
        /// </summary>
        public List<Entities.ListeMapKeyValue> GetSprachfolge()
        {
            List<Entities.ListeMapKeyValue> listResult = new List<Entities.ListeMapKeyValue>();
            try
            {
                DataTable dtSprach = b.db.getWertelisteSprache();
                foreach (DataRow item in dtSprach.Rows)
                {
                    Entities.ListeMapKeyValue li = new Entities.ListeMapKeyValue();
                    li.Bezeichnung = item["uf_kurz_bezeichnung"].ToString();
                    li.Id = item["uf_unterrichtsfach_id"].ToString();
                    listResult.Add(li);
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "");
            }
            
            return listResult;
        }

        public List<Entities.ListeMapKeyValue> GetRegligionsunterricht()
        {
            List<Entities.ListeMapKeyValue> listResult = new List<Entities.ListeMapKeyValue>();
            try
            {
                DataTable dtSprach = b.db.GetWertelisteRegligionsunterricht();
                foreach (DataRow item in dtSprach.Rows)
                {
                    Entities.ListeMapKeyValue li = new Entities.ListeMapKeyValue();
                    // Either a "bezeichnung" or a "wl_lang_bezeichnung" column is accepted for the
                    // label, so both table shapes map. The Id always comes from "id".
                    if (dtSprach.Columns.Contains("bezeichnung"))
                    {
                        li.Bezeichnung = item["bezeichnung"].ToString();
                    }
                    else
                    {
                        li.Bezeichnung = item["wl_lang_bezeichnung"].ToString();
                    }


                    li.Id = item["id"].ToString();
                    listResult.Add(li);
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "");
            }
            return listResult;
        }

        public List<Entities.ListeMapKeyValue> GetKonfessionen()
        {
            List<Entities.ListeMapKeyValue> listResult = new List<Entities.ListeMapKeyValue>();
            try
            {
                DataTable dtSprach = b.db.getWertelisteKonfessionen();
                foreach (DataRow item in dtSprach.Rows)
                {
                    Entities.ListeMapKeyValue li = new Entities.ListeMapKeyValue();
                    // Uses the same column choice as GetRegligionsunterricht. A missing "id"
                    // column throws and is logged, leaving the list as filled so far.
                    if (dtSprach.Columns.Contains("bezeichnung"))
                    {
                        li.Bezeichnung = item["bezeichnung"].ToString();
                    }
                    else
                    {
                        li.Bezeichnung = item["wl_lang_bezeichnung"].ToString();
                    }

                    li.Id = item["id"].ToString();
                    listResult.Add(li);
                }
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "");
            }
            return listResult;
        }


        /// <summary>
        /// Only Bezeichnung is set on each Fach; Id stays at its default. The list is built once
        /// and then returned from cache.
        /// </summary>
        public List<Entities.Fach> GetWLFaecher()
        {
            if (_listFach == null)
            {
                _listFach = new List<Entities.Fach>();
                foreach (DataRow item in b.db.getDB_Facher().Rows)
                {
                    Entities.Fach prof = new Entities.Fach();
                    prof.Bezeichnung = item["Bezeichnung"].ToString();
                    _listFach.Add(prof);
                }
            }
            return _listFach;
        }
        public List<Entities.Fach> GetInventoryFaecher()
        {
            if (_listFach == null)
            {
                _listFach = new List<Entities.Fach>();
                foreach (DataRow item in b.db.getDB_Facher().Rows)
                {
                    Entities.Fach prof = new Entities.Fach();
                    prof.Bezeichnung = item["Bezeichnung"].ToString();
                    _listFach.Add(prof);
                }
            }
            return _listFach;
        }

        /// <summary>
        /// If reading throws part-way, _listSchulart is left non-null and partly filled, so later
        /// calls return that partial list. Only the failing call gets the single fallback entry.
        /// </summary>
        public List<Entities.Schulart> GetWLSchulart()
        {
            try
            {
                if (_listSchulart == null)
                {
                    _listSchulart = new List<Entities.Schulart>();
                    foreach (DataRow item in b.db.getDB_schulartkz().Rows)
                    {
                        Entities.Schulart prof = new Entities.Schulart();
                        prof.Bezeichnung = item["Bezeichnung"].ToString();

                        _listSchulart.Add(prof);
                    }
                }
                return _listSchulart;
            }
            catch (Exception)
            {

            }
            return new List<Entities.Schulart>() { new Entities.Schulart() { Bezeichnung = "Fehler bei Schulart", Id = "1" } };
        }
        /// <summary>
        /// Created empty on first call; nothing in this class adds entries, so callers receive an
        /// empty list.
        /// </summary>
        public List<Entities.ListeMapKeyValue> GetWLLmArt()
        {
            if (this._listLmArt == null)
            {
                this._listLmArt = new List<Entities.ListeMapKeyValue>();
            }
            return this._listLmArt;
        }

        public Users CreateUser(Users user)
        {
            return null;
        }

        public List<Users> GetAllUsers()
        {
            return new List<Users> { };
        }

        public void SetUserPasswort(Users user)
        {
        }

        /// <summary>
        /// The explicit interface members forward to the typed public methods, so their null
        /// results reach the caller as null InvBase.
        /// </summary>
        InvBase IDataService.GetLehrerById(string v)
        {
            return GetLehrerById(v);
        }

        InvBase IDataService.GetSchuelerByIdAusweis(string v)
        {
            return GetSchuelerByIdAusweis(v);
        }

        InvBase IDataService.GetSchuelerById(string v)
        {
            return GetSchuelerById(v);
        }


        InvBase IDataService.GetExemplarById(string val)
        {
            return GetExemplarById(val);
        }

        public void ResetUserPasswort(Users user)
        {
        }

        public Users GetUsersByName(string userName)
        {
            return new Users();
        }


        public Entities.Fach GetFachbyBez(string bezeichnung)
        {
            return new Entities.Fach();
        }

        public bool SetFach(Entities.Fach fa)
        {
            return false;
        }

        public bool SetSchulart(Entities.Schulart sa)
        {
            return false;
        }

        public Entities.Schulart GetSchulartbyBez(string bezeichnung)
        {
            return new Entities.Schulart();
        }

        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Backing field for PushStatusBar; null until a caller assigns a callback.
        /// </summary>
        private Action<int, int> pushStatusBar;
    }
}
