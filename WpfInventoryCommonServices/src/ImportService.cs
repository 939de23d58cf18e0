/*
 * Moves inventory data between the desktop database and a phone app through '#'-separated,
 * '~'-terminated text files, and passes the Bestandsdaten methods on to ImportManagerSicherung.
 * MobilPhoneDataExport writes the person, stock and ausgabe files and the Lernmittel pictures into
 * an InventoryMobil folder. ReadExterneDatenBuchungen reads the phone's scanvorgaenge.inv back as
 * bookings grouped by borrower, then applies edits from lernmittelmobil.inv and the returned
 * pictures. Reading the scan file header writes a check-in row to the BU_MOBIL log and keeps that
 * row in _tmpBU_MOBIL. Later log writes in SplitFileInfosLernmittel and insertMobilExportData take
 * user and version from it, so they depend on a header having been read by the same instance.
 * ReadAllMobilExportData rebuilds that log as one entry per version.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Entities;
using System.IO;
using InventoryDBLib;
using InventoryBibliothek;
using InterfacesService;
using System.Text;

namespace WpfInventory.Common.Services
{
    public class ImportService : IImportService
    {
        /// <summary>
        /// Shared base that supplies the database access (b.db), the error logger (b.EM), the
        /// Lernmittel picture folder and the _CreateSystemFolders switch used throughout.
        /// </summary>
        private BaseDBData b;
        private IDialogService _dialogService;
        private ILernmittelService _lernmittelService;
        private IPictureProvider _PictureService;

        /// <summary>
        /// Set only by CheckHeaderLegacy and null until a scan file header has been read; its
        /// Benutzer and Version tag every later log row this instance writes.
        /// </summary>
        private BU_MOBIL _tmpBU_MOBIL;

        public ImportService(BaseDBData u_base, IDialogService dlgs, ILernmittelService ils, IPictureProvider ipp)
        {
            b = u_base;
            _dialogService = dlgs;
            _lernmittelService = ils;
            _PictureService = ipp;
        }

        #region Members

        /// <summary>
        /// Builds a new ImportManagerSicherung for the given directory on each call and returns the
        /// result of StartImportRuecksicherung; nothing is kept between calls.
        /// </summary>
        public bool BestandsdatenRuecksicherung(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            ImportManagerSicherung _mgr = new ImportManagerSicherung(b.db, PathSourceDirectory, SetProgressBarValue, SetProgressBarMaxValue);
            return _mgr.StartImportRuecksicherung(false);
        }

        /// <summary>
        /// Without a directory argument, the manager gets b.db.m_AllUser as its directory.
        /// </summary>
        public bool BestandsdatenSicherung(Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            ImportManagerSicherung _mgr = new ImportManagerSicherung(b.db, b.db.m_AllUser, SetProgressBarValue, SetProgressBarMaxValue);
            return _mgr.StartImportSicherung();
        }

        public bool BestandsdatenSicherung(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            ImportManagerSicherung _mgr = new ImportManagerSicherung(b.db, PathSourceDirectory, SetProgressBarValue, SetProgressBarMaxValue);
            return _mgr.StartImportSicherung();

        }

        public void ImportLernmittelSVP()
        {
            b.db.GetLernmittelSVP();
        }
        /// <summary>
        /// Datenexport für App
        /// </summary>
        /// <param name="PathSourceDirectory"></param>
        /// <param name="SchuljahrId"></param>
        /// <param name="SetProgressBarValue"></param>
        /// <param name="SetProgressBarMaxValue"></param>
        /// <param name="VersionsNr"></param>
        /// <returns></returns>
        public bool MobilPhoneDataExport(string PathSourceDirectory, string SchuljahrId, System.Action SetProgressBarValue, Action<double> SetProgressBarMaxValue, int VersionsNr)
        {
            // The database's own progress callback is ticked six times in this method, which
            // matches this maximum; the caller's callback gets two of those steps.
            const double numberOfFiles = 6;
            SetProgressBarMaxValue.Invoke(numberOfFiles);
            b.db.m_SetProgressBarMaxValue(numberOfFiles);
            // This is a substring test, not a suffix test: a path such as ...\Export becomes
            // ...\Export\InventoryMobil, while a path that already contains InventoryMobil
            // anywhere is used as given.
            if (!PathSourceDirectory.Contains("InventoryMobil"))
            {
                PathSourceDirectory += "\\InventoryMobil";
            }
            // The folder is created and the previous personenmobil.inv removed only when
            // _CreateSystemFolders is set; the removal matters because File.Move below throws if
            // the target file already exists.
            if (b._CreateSystemFolders)
            {
                Directory.CreateDirectory(PathSourceDirectory);
                File.Delete(PathSourceDirectory + "\\personenmobil.inv");
            }
            b.db.m_SetProgressBarValue.Invoke();
            SetProgressBarValue.Invoke();
            // The person file is first written into b.db.m_AllUser, then
            // NativeMethods.startencrypt is called, and only then is the file moved into the
            // export folder. The move is not inside a try, so a missing source or an existing
            // target ends the export with an exception.
            WritePersonen(b.db.m_AllUser, SchuljahrId);
            NativeMethods.startencrypt();
            File.Move(b.db.m_AllUser + "\\personenmobil.inv", PathSourceDirectory + "\\personenmobil.inv");
            b.db.m_SetProgressBarValue.Invoke();
            SetProgressBarValue.Invoke();
            // WriteBestand, WriteBuIndi and WritePersonen each catch and show their own errors, so
            // one failing file does not stop the export and the method still returns true.
            WriteBestand(PathSourceDirectory, VersionsNr);
            b.db.m_SetProgressBarValue.Invoke();
            WriteBuIndi(PathSourceDirectory, VersionsNr);
            b.db.m_SetProgressBarValue.Invoke();
            b.db.m_SetProgressBarValue.Invoke();
            // Pictures go into PIC\LM under the export folder, the same subfolder that
            // ReadExterneDatenBuchungen and ImportLMDataFromFile read back.
            CopyPictures(PathSourceDirectory + "\\PIC\\LM");
            b.db.m_SetProgressBarValue.Invoke();

            return true;
        }

        /// <summary>
        /// Copies each file lying directly in b._folderLernmittelPics (subfolders are not included)
        /// into the target, overwriting files of the same name. A failed copy is logged silently
        /// and the loop goes on; with _CreateSystemFolders false nothing is copied.
        /// </summary>
        private void CopyPictures(string PathSourceDirectory)
        {
            if (b._CreateSystemFolders)
            {
                Directory.CreateDirectory(PathSourceDirectory);
                foreach (string dir in Directory.EnumerateFiles(b._folderLernmittelPics))
                {
                    // The last segment of the split path is the bare file name, e.g. ...\LM\a.jpg
                    // gives a.jpg.
                    string[] file = dir.Split(System.IO.Path.DirectorySeparatorChar);
                    try
                    {
                        File.Copy(dir, PathSourceDirectory + "\\" + file[file.Length - 1], true);

                    }
                    catch (Exception ex)
                    {
                        b.EM.ErrorHandlingSilent(ex, "Could not copy File " + file[file.Length - 1]);
                    }
                }
            }
        }

        /// <summary>
        /// Writes lernmittelmobil.inv: a header line '#Version:&lt;n&gt;#User:Inventory~', then one
        /// line per row of GetBestandAlles. Errors are shown in a dialog and not rethrown.
        /// </summary>
        private void WriteBestand(string PathSourceDirectory, int VersionsNr)
        {
            try
            {
                DataTable Verzeichnis = b.db.GetBestandAlles();
                PathSourceDirectory += "\\lernmittelmobil.inv";
                using (FileStream fs = File.Create(PathSourceDirectory))
                {
                    // This single space byte (32) leaves the stream at position 1, so the
                    // StreamWriter below writes no UTF-8 byte-order mark; the file therefore
                    // starts with a space before the header.
                    fs.WriteByte(32);
                    using (StreamWriter w = new StreamWriter(fs, Encoding.UTF8))
                    {
                        w.WriteLine("#Version:" + VersionsNr.ToString() + "#User:Inventory~"); // Automatisch Vorgang Einchecken + Eingecheckt, Datum generieren
                        foreach (DataRow item in Verzeichnis.Rows)
                        {
                            // Line layout is #buchid#title#authors#herausgeber#isbn#~. Split on
                            // '#', this gives an empty field 0 and the ISBN in field 5, which are
                            // the indexes SplitFileInfosLernmittel reads when the phone returns
                            // the file.
                            string myStrItem = "";
                            myStrItem = "#" + InventoryBibliothek.helpers.AddNulls(item["buchid"].ToString()).Trim();
                            myStrItem += "#" + item["buchtitel1"].ToString().Trim();
                            myStrItem += "#" + item["autoren"].ToString().Trim();
                            myStrItem += "#" + item["herausgeber"].ToString().Trim();
                            myStrItem += "#" + item["isbnnr"].ToString().Trim();
                            myStrItem += "#" + "~"; //BildArt
                            w.WriteLine(myStrItem);
                        }
                        w.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
            }
        }

        /// <summary>
        /// Writes ausgabemobil.inv with the same header as the stock file and one line per row of
        /// GetBuIndiAlles. File.CreateText writes UTF-8 without a byte-order mark, and no space
        /// byte is written first here.
        /// </summary>
        private void WriteBuIndi(string PathSourceDirectory, int VersionsNr)
        {
            try
            {
                DataTable Verzeichnis = b.db.GetBuIndiAlles();
                PathSourceDirectory += "\\ausgabemobil.inv";
                // CreateText replaces an existing file, so each export starts the file afresh.
                StreamWriter writer = File.CreateText(PathSourceDirectory);
                writer.WriteLine("#Version:" + VersionsNr.ToString() + "#User:Inventory~"); // Automatisch Vorgang Einchecken + Eingecheckt, Datum generieren
                foreach (DataRow item in Verzeichnis.Rows)
                {
                    string myStrItem = ""; // "1:5;"
                    // Each line holds ten database fields (buchid, id, leihschuelerid,
                    // leihlehrerid, ausgeliehen, verkauft, verschwunden, ausleihdatum, rueckdatum,
                    // zustand), each led by '#', then the fixed ending '#0#~'.
                    myStrItem = "#" + InventoryBibliothek.helpers.AddNulls(item["buchid"].ToString()).Trim();
                    myStrItem += "#" + InventoryBibliothek.helpers.AddNulls(item["id"].ToString().Trim());
                    myStrItem += "#" + item["leihschuelerid"].ToString().Trim();
                    myStrItem += "#" + item["leihlehrerid"].ToString().Trim();
                    myStrItem += "#" + item["ausgeliehen"].ToString().Trim();
                    myStrItem += "#" + item["verkauft"].ToString().Trim();
                    myStrItem += "#" + item["verschwunden"].ToString().Trim();
                    myStrItem += "#" + item["ausleihdatum"].ToString().Trim();
                    myStrItem += "#" + item["rueckdatum"].ToString().Trim();
                    myStrItem += "#" + item["zustand"].ToString().Trim();
                    myStrItem += "#0#"; //Android requires an extra Character
                    myStrItem += "~";
                    writer.WriteLine(myStrItem);
                }
                writer.Close();
            }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
            }
        }

        /// <summary>
        /// Writes personenmobil.inv into the given folder: teachers first, then Praktikanten, then
        /// the pupils of the school year, one line each. Unlike the other files, lines do not start
        /// with '#'; a teacher with ID 12 gives '12#&lt;Name&gt;, &lt;Vorname&gt;#Lehrer~'.
        /// </summary>
        private void WritePersonen(string PathSourceDirectory, string SchuljahrId)
        {
            try
            {
                DataTable SchuelerListe = this.b.db.GetStructureNavigatorKlassenSchueler(SchuljahrId, "");
                PathSourceDirectory += "\\personenmobil.inv";
                using (FileStream fs = File.Create(PathSourceDirectory))
                {
                    // This is the same space byte as in WriteBestand, so this file also gets no
                    // byte-order mark.
                    fs.WriteByte(32);
                    using (StreamWriter sw = new StreamWriter(fs, Encoding.UTF8))
                    {
                        //Lehrerlist
                        foreach (DataRow item2 in b.db.GetLehrerPrintData(SchuljahrId).Rows)
                        {
                            string myStrItem = "";
                            myStrItem += item2["LehrerID"].ToString();
                            myStrItem += "#" + item2["LehrerName"].ToString().Trim() + ", " + item2["LehrerVorname"].ToString();
                            myStrItem += "#" + "Lehrer";
                            myStrItem += "~";
                            sw.WriteLine(myStrItem);
                        }

                        //Praktikanten
                        foreach (DataRow item2 in b.db.GetDB_BU_Praktikanten_ALLE().Rows)
                        {
                            string myStrItem = "";
                            myStrItem += item2["PR_ID"].ToString();
                            myStrItem += "#" + item2["PR_NAME"].ToString() + ", " + item2["PR_VORNAME"].ToString();
                            myStrItem += "#" + "Gast~";

                            sw.WriteLine(myStrItem);
                        }

                        ////Andere Schüler
                        int Source = 0;
                        // The pupil query can return different column sets, and the id column
                        // decides the layout. 'schueler.id' gives 0; otherwise the layout is 1
                        // (column id1); 'schueler_stamm_id' overrides both with 2, which also
                        // reads the label from bezeichnungKL. A table with both schueler.id and
                        // schueler_stamm_id therefore uses layout 2.
                        if (SchuelerListe.Columns.Contains("schueler.id"))
                        {
                            Source = 0;
                        }
                        else
                        {
                            Source = 1;
                        }
                        if (SchuelerListe.Columns.Contains("schueler_stamm_id"))
                        {
                            Source = 2;
                        }

                        foreach (DataRow item2 in SchuelerListe.Rows)
                        {
                            string myStrItem = "";
                            if (Source == 1)
                            {
                                myStrItem += item2["id1"].ToString();
                                myStrItem += "#" + item2["name"].ToString() + ", " + item2["vorname"].ToString();
                                myStrItem += "#" + item2["bezeichnung"].ToString() + "~";
                            }
                            else if (Source == 0)
                            {
                                myStrItem += item2["schueler.id"].ToString();
                                myStrItem += "#" + item2["name"].ToString() + ", " + item2["vorname"].ToString();
                                myStrItem += "#" + item2["bezeichnung"].ToString() + "~";
                            }
                            else if (Source == 2)
                            {
                                myStrItem += item2["schueler_stamm_id"].ToString();
                                myStrItem += "#" + item2["name"].ToString() + ", " + item2["vorname"].ToString();
                                myStrItem += "#" + item2["bezeichnungKL"].ToString() + "~";
                            }
                            sw.WriteLine(myStrItem);
                        }
                        sw.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
            }
        }

        /// <summary>
        /// Reads a phone return folder: scanvorgaenge.inv becomes the booking lists, then edits
        /// from lernmittelmobil.inv and the PIC\LM pictures are applied. Only a failure on the scan
        /// file returns null; failures in the later two steps are shown, and the bookings are still
        /// returned.
        /// </summary>
        public List<List<VorgangBuchenObj>> ReadExterneDatenBuchungen(string PathToDirectoryRoot)
        {

            List<List<VorgangBuchenObj>> Result = null;
            // Parsing the header also records the check-in and sets _tmpBU_MOBIL, which the
            // Lernmittel step below needs for its log rows, so this step has to come first.
            try
            {
                //scanvorgaenge.inv einlesen
                Result = SplitFileInfos(GetFileData(PathToDirectoryRoot + "\\scanvorgaenge.inv"));
            }
            catch (Exception ex)
            {
                string m = ex.Message;
                m += "\n Vielleicht haben Sie keine Daten auf dem Handy editiert";
                _dialogService.ShowException(m, DialogImage.Stop);
                return null;
            }
            //LM Daten lesen

            try
            {
                SplitFileInfosLernmittel(GetFileData(PathToDirectoryRoot + "\\lernmittelmobil.inv"));
            }
            catch (Exception ex)
            {

                _dialogService.ShowException(ex.Message, DialogImage.Stop);
            }

            try
            {
                // Each file in PIC\LM, Thumbs.db included, is passed to CopyImageLernmittel. A
                // missing folder, or one copy that throws, stops the remaining copies.
                foreach (string file in Directory.EnumerateFiles(PathToDirectoryRoot + "\\PIC\\LM"))
                {
                    if (!string.IsNullOrEmpty(file))
                    {
                        _PictureService.CopyImageLernmittel(file);
                    }
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
            }

            return Result;
        }

        /// <summary>
        /// Applies only the Lernmittel file and the pictures, without reading a scan file. It
        /// returns false only when picture copying fails; a failure on lernmittelmobil.inv is shown
        /// and the method still returns true. Log rows for changed Lernmittel use _tmpBU_MOBIL, so
        /// without an earlier header read they throw and land in the first catch.
        /// </summary>
        public bool ImportLMDataFromFile(string PathToDirectoryRoot)
        {
            try
            {
                SplitFileInfosLernmittel(GetFileData(PathToDirectoryRoot + @"\lernmittelmobil.inv"));
            }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
            }

            try
            {
                foreach (string file in Directory.EnumerateFiles(PathToDirectoryRoot + "\\PIC\\LM"))
                {
                    if (!string.IsNullOrEmpty(file) && Path.GetFileName(file) != "Thumbs.db")
                    {
                        _PictureService.CopyImageLernmittel(file);
                    }
                }
            }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Applies phone edits from lernmittelmobil.inv lines laid out as WriteBestand writes them
        /// (field 1 id, 2 title, 3 authors, 4 herausgeber, 5 ISBN). Only lines whose id field
        /// contains 'neu', in any case, are handled, so the header and unchanged rows are skipped.
        /// Returns the number of newly created Lernmittel.
        /// </summary>
        private int SplitFileInfosLernmittel(string[] v)
        {
            int c = 0;
            int d = 0;

            foreach (string item in v)
            {
                var stringArray = item.Split('#');
                // A line with fewer than two fields, such as an empty line, throws here and ends
                // the whole loop; the caller's catch reports it, and later lines stay unapplied.
                if (stringArray[1].ToLower().Contains("neu"))
                {
                    int id;
                    // What remains of the id after 'neu' is removed decides the path.
                    // 'neu0000000123' leaves 0000000123, which parses, so the existing Lernmittel
                    // is updated; 'neu' alone leaves an empty string, which does not parse, so a
                    // new one is created.
                    if (!int.TryParse(stringArray[1].ToLower().Replace("neu", ""), out id))
                    {
                        // A new Lernmittel is created only if none exists with this ISBN (with '~'
                        // removed); otherwise the line is just logged and skipped.
                        if (!_lernmittelService.CheckLMexistsISBN(stringArray[5].Replace("~", "")))
                        {
                            c++;
                            //Neues LM anlegen
                            Lernmittel LMneu = _lernmittelService.GetLernmittelById(stringArray[1].Replace("neu", ""));
                            if (LMneu == null) { LMneu = new Lernmittel(); }
                            LMneu.Titel1 = stringArray[2];
                            // Verlag and Herausgeber both take field 4, the single herausgeber
                            // field the export writes.
                            LMneu.Verlag = stringArray[4];
                            LMneu.Herausgeber = stringArray[4];
                            LMneu.Autor = stringArray[3];
                            LMneu.ISBN = stringArray[5].Replace("~", "");
                            LMneu.Id = _lernmittelService.SaveUpdateLernmittel(LMneu);
                            b.db.insertDB_BU_MOBIL(_tmpBU_MOBIL.Benutzer, _tmpBU_MOBIL.Version, 250, "Neuanlage: " + LMneu.Titel1);
                        }
                        else
                        {
                            b.EM.InfoHandlingSilent("Das Lernmittel existiert bereits und wird nicht neu angelegt.");
                        }
                    }
                    else
                    {
                        // Vorhandenes Lernmittel updaten
                        d++;
                        Lernmittel LMupdate = _lernmittelService.GetLernmittelById(stringArray[1].Replace("neu", ""));
                        if (LMupdate != null)
                        {
                            LMupdate.Titel1 = stringArray[2];
                            LMupdate.Verlag = stringArray[4];
                            LMupdate.Herausgeber = stringArray[4];
                            LMupdate.Autor = stringArray[3];
                            LMupdate.ISBN = stringArray[5].Replace("~", "");
                            LMupdate.Id = _lernmittelService.SaveUpdateLernmittel(LMupdate);
                            b.db.insertDB_BU_MOBIL(_tmpBU_MOBIL.Benutzer, _tmpBU_MOBIL.Version, 250, "Update: " + LMupdate.Titel1);
                        }
                        else
                        {
                            // A Lernmittel that is not found is both shown in a dialog, with its
                            // title, and logged; the loop then continues with the next line.
                            _dialogService.ShowException("Das Lernmittel wurde nicht gefunden und deswegen nicht upgedated." + stringArray[2], DialogImage.Stop);
                            b.EM.InfoHandlingSilent("Das Lernmittel wurde nicht gefunden und deswegen nicht upgedated.");
                        }
                    }
                }
            }
            return c;
        }

        /// <summary>
        /// Reads all lines of the file; a missing file makes File.ReadAllLines throw, and each
        /// caller catches that and shows it.
        /// </summary>
        string[] GetFileData(string pathtofile)
        {
            return ReadFile(pathtofile);
        }

        private string[] ReadFile(string pathtofile)
        {
            return File.ReadAllLines(pathtofile);
        }

        /// <summary>
        /// Records that a return package was read. The description becomes a timestamped
        /// 'Datensichtung' note, or 'Mehrfach gelesen...' with a notice if the version was already
        /// checked in; a new log row is then inserted with the count raised by one. For example, a
        /// version with Eingecheckt 1 shows the notice and logs Eingecheckt 2, and the object is
        /// then kept in _tmpBU_MOBIL.
        /// </summary>
        private void CheckHeaderLegacy(BU_MOBIL bm)
        {
            bm.Beschreibung = "Datensichtung: " + DateTime.Now.ToString();
            if (bm.Eingecheckt > 0) { _dialogService.ShowException("Paket wurde bereits eingereicht.", DialogImage.Information); bm.Beschreibung = "Mehrfach gelesen..."; }

            bm.Datum = DateTime.Now;
            bm.Eingecheckt = bm.Eingecheckt + 1;
            b.db.insertDB_BU_MOBIL(bm.Benutzer, bm.Version, bm.Eingecheckt, bm.Beschreibung);
            _tmpBU_MOBIL = bm;
        }

        /// <summary>
        /// Turns the scan file into bookings: the first line is the header, each later non-empty
        /// line is one booking, and the result holds one list per borrower id.
        /// </summary>
        private List<List<VorgangBuchenObj>> SplitFileInfos(string[] strarr)
        {
            List<List<VorgangBuchenObj>> result = new List<List<VorgangBuchenObj>>();
            List<VorgangBuchenObj> resultinput = new List<VorgangBuchenObj>();

            int i = 0;
            foreach (var item in strarr)
            {
                i++;
                try
                {
                    // i counts every line, empty ones included, so only the first line is treated
                    // as the header; if that line is empty, no header is processed and
                    // _tmpBU_MOBIL keeps its earlier value.
                    if (i == 1)
                    {
                        // Ausgaben einchecken
                        string result1 = item.Trim();
                        if (!string.IsNullOrEmpty(result1))
                        {
                            var resultarr = result1.Split('#');
                            // Header example: '#Version:7#User:Inventory~' splits into '',
                            // 'Version:7' and 'User:Inventory~', which gives version 7 and user
                            // Inventory.
                            string versionnumber = resultarr[1].ToString().Replace("Version:", "");
                            BU_MOBIL bm = new BU_MOBIL();
                            // With several log rows for the version, the last mapped row (the
                            // highest count) wins; with none, a fresh BU_MOBIL with Eingecheckt 0
                            // is used.
                            foreach (DataRow row in b.db.getDBBU_MOBILVersion(versionnumber).Rows)
                            {
                                bm = MapBu_Mobil(row);
                            }
                            bm.Benutzer = (resultarr[2]).ToString().Replace("User:", "").Replace("~", "");
                            bm.Version = Convert.ToInt32(versionnumber);
                            CheckHeaderLegacy(bm);
                        }
                    }
                    else
                    {
                        string result1 = item.Trim();
                        if (!string.IsNullOrEmpty(result1))
                        {
                            var resultarr = result1.Split('#');
                            //Check ob nulle vorhanden sind. wenn nicht dann führen nullen ein
                            if (string.IsNullOrEmpty(resultarr[0]))
                            {
                                // An empty first field becomes 0 and fails the > 0 test, so that
                                // line is skipped; a non-numeric first field makes Convert.ToInt64
                                // throw, and the outer catch logs and skips the line.
                                resultarr[0] = "0";
                            }
                            if (Convert.ToInt64(resultarr[0]) > 0)
                            {
                                // Booking line fields are: 1 IdLernmittel, 2 IdExemplar, 3
                                // borrower id, 4 borrower kind ('L' sets isLeiheSchueler false,
                                // any other value true), 5 date, 6 action, 7 condition with the
                                // trailing '~'.
                                var obj = new VorgangBuchenObj();
                                obj.IdLeihnehmer = resultarr[3];
                                if (resultarr[4] == "L")
                                {
                                    obj.isLeiheSchueler = false;
                                }
                                else
                                {
                                    obj.isLeiheSchueler = true;
                                }
                                obj.IdLernmittel = resultarr[1];
                                obj.IdExemplar = resultarr[2];
                                try
                                {
                                    DateTime ausgabeDatum;
                                    ausgabeDatum = new DateTime();
                                    // A date that does not parse leaves DateTime.MinValue, so
                                    // RueckgabeAm becomes one year after it; the catch only marks
                                    // the booking with hasErrors and does not drop it.
                                    DateTime.TryParse(resultarr[5], out ausgabeDatum);
                                    obj.RueckgabeAm = ausgabeDatum.AddYears(1);
                                }
                                catch (Exception ex)
                                {
                                    b.EM.ErrorHandlingSilent(ex, "Error Importing this mobil Line");
                                    obj.hasErrors = true;
                                }
                                // An unknown action leaves Vorgang as the new object set it, while
                                // an unknown condition becomes Unbestimmt. The condition cases
                                // include the '~' line end because Trim removes only whitespace.
                                switch (resultarr[6].Trim())
                                {
                                    case "ausgabe":
                                        obj.Vorgang = VorgangAusgabeScanner.Ausgeben;
                                        break;
                                    case "kauf":
                                        obj.Vorgang = VorgangAusgabeScanner.Kauf;
                                        break;
                                    case "ruecknahme":
                                        obj.Vorgang = VorgangAusgabeScanner.Ruecknahme;
                                        break;
                                    default:
                                        break;
                                }
                                switch (resultarr[7].Trim())//zustand
                                {
                                    case "G~":
                                        obj.Zustand = enumLernmittelZustand.Gut;
                                        break;
                                    case "M~":
                                        obj.Zustand = enumLernmittelZustand.Normal;
                                        break;
                                    case "S~":
                                        obj.Zustand = enumLernmittelZustand.Schlecht;
                                        break;
                                    case "N~":
                                        obj.Zustand = enumLernmittelZustand.Neu;
                                        break;
                                    case "U~":
                                        obj.Zustand = enumLernmittelZustand.Unbestimmt;
                                        break;
                                    case "Z~":
                                        obj.Zustand = enumLernmittelZustand.Zerrissen;
                                        break;
                                    default:
                                        obj.Zustand = enumLernmittelZustand.Unbestimmt;
                                        break;
                                }
                                obj.Titel = "Phoneimport!";
                                // Bookings without a borrower id are dropped.
                                if (!string.IsNullOrEmpty(obj.IdLeihnehmer))
                                {
                                    resultinput.Add(obj);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    b.EM.ErrorHandlingSilent(ex, "Error Importing this mobil Line");
                }
            }
            // GroupBy keeps the order in which borrowers first appear: lines for borrowers A, B, A
            // give [[A, A], [B]].
            foreach (var group in resultinput.GroupBy(x => x.IdLeihnehmer))//x ist reference für den ausdruck zwischen .groupby und (...)
            {
                result.Add(group.ToList());//Result ist liste aus Liste
            }
            return result;
        }

        /// <summary>
        /// Builds one entry per version from the BU_MOBIL log. The first row of each version, in
        /// the order the database returns them, becomes the entry, and the Beschreibung of each
        /// later row is added to its Lernmittel list; rows 'Datensichtung…' and 'Update: X' for
        /// version 7 give one entry with Lernmittel ['Update: X'].
        /// </summary>
        public List<BU_MOBIL> ReadAllMobilExportData()
        {
            List<BU_MOBIL> result = new List<BU_MOBIL>();
            DataTable dt = b.db.getDBBU_MOBILAlle();
            if (dt != null)
            {
                foreach (DataRow dr in dt.Rows)
                {
                    result.Add(MapBu_Mobil(dr));
                }
            }

            var group_result = result.GroupBy(s => s.Version).ToList();
            List<BU_MOBIL> loop = new List<BU_MOBIL>();
            foreach (IGrouping<int, BU_MOBIL> item_all in group_result)
            {
                int i = 0;
                BU_MOBIL current_item = null;
                foreach (BU_MOBIL item_sub in item_all)
                {
                    i++;
                    if (i == 1)
                    {
                        current_item = item_sub;
                        loop.Add(current_item);
                    }
                    else
                    {
                        current_item.Lernmittel.Add(item_sub.Beschreibung);
                    }
                }
            }
            return loop;
        }

        /// <summary>
        /// Maps one log row. The picture is the outgoing one for Eingecheckt 0 and the incoming one
        /// for anything above, so a negative count gets no picture; the casts throw on DBNull
        /// values.
        /// </summary>
        private BU_MOBIL MapBu_Mobil(System.Data.DataRow item)
        {
            BU_MOBIL myBu_Mobil = new BU_MOBIL();
            myBu_Mobil.Benutzer = item["Benutzer"].ToString();
            myBu_Mobil.Datum = (DateTime)item["Datum"];
            myBu_Mobil.Eingecheckt = Convert.ToInt32(item["Eingecheckt"]);
            myBu_Mobil.Version = Convert.ToInt32(item["Version"]);
            myBu_Mobil.Id = Convert.ToInt32(item["ID"]);
            myBu_Mobil.Beschreibung = item["Beschreibung"].ToString();
            if (myBu_Mobil.Eingecheckt == 0)
            {
                myBu_Mobil.imgVorgangArt = _PictureService.LoadBU_MOBILVorgangPicture(VorgangMobil.Ausgehend);
            }
            if (myBu_Mobil.Eingecheckt > 0)
            {
                myBu_Mobil.imgVorgangArt = _PictureService.LoadBU_MOBILVorgangPicture(VorgangMobil.Eingehend);
            }
            return myBu_Mobil;
        }


        /// <summary>
        /// Writes a log row under the user and version of the last header read. Before any header
        /// has been read, _tmpBU_MOBIL is null; the resulting exception is shown and the method
        /// returns false.
        /// </summary>
        public bool insertMobilExportData(int eingecheckt, string Beschreibung)
        {
            try { b.db.insertDB_BU_MOBIL(_tmpBU_MOBIL.Benutzer, _tmpBU_MOBIL.Version, eingecheckt, Beschreibung); }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
                return false;
            }
            return true;
        }

        /// <summary>
        /// With null, the last header's row is written again as stored. Otherwise the given
        /// object's values are used, but an empty Benutzer or a Version of 0 is taken from the last
        /// header.
        /// </summary>
        public bool insertMobilExportData(BU_MOBIL obj)
        {
            try
            {
                if (obj == null)
                {
                    b.db.insertDB_BU_MOBIL(_tmpBU_MOBIL.Benutzer, _tmpBU_MOBIL.Version, _tmpBU_MOBIL.Eingecheckt, _tmpBU_MOBIL.Beschreibung);
                }
                else
                {
                    string benutzer = obj.Benutzer;
                    int version = obj.Version;
                    if (string.IsNullOrEmpty(benutzer))
                    {
                        benutzer = _tmpBU_MOBIL.Benutzer;
                    }
                    if (version == 0)
                    {
                        version = _tmpBU_MOBIL.Version;
                    }
                    b.db.insertDB_BU_MOBIL(benutzer, version, obj.Eingecheckt, obj.Beschreibung);
                }
                return true;
            }
            catch (Exception ex)
            {
                _dialogService.ShowException(ex.Message, DialogImage.Stop);
                return false;
            }
        }

        /// <summary>
        /// Unlike the insert methods, a failure here is only logged silently, not shown.
        /// </summary>
        public bool updateMobilExportData(BU_MOBIL obj)
        {
            try
            {
                b.db.updateDB_BU_MOBIL(obj);
                return true;
            }
            catch (Exception ex)
            {
                b.EM.ErrorHandlingSilent(ex, "Error updateMobilExportData");
                return false;
            }
        }

        /// <summary>
        /// Performs exactly the same restore as BestandsdatenRuecksicherung.
        /// </summary>
        public bool BestandsdatenRuecksicherungASV(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            return this.BestandsdatenRuecksicherung(PathSourceDirectory, SetProgressBarValue, SetProgressBarMaxValue);
        }

        public bool BestandsdatenRuecksicherungFromDB(int Version, Action setProgressBarValue, Action<double> setProgressBarMaxValue)
        {
            return false;
        }

        public List<string> GetAllDatasavesFromDB()
        {
            return null;
        }

        public void DeleteBestandsdatensicherung(int selectedVersion)
        {
        }
        #endregion
    }
}
