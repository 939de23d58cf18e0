/*
 * Moves inventory data between the Entity Framework database, files on disk and a mobile scanner.
 * Backup and restore requests are passed to ImportServiceMapping. Backups stored in the database
 * are first written as files under _allUserPath and then restored from there. The phone export
 * writes persons, titles and copies as '#'-separated lines ending in '~' into an InventoryMobil
 * folder. The import reads scanvorgaenge.inv back, groups the scanned bookings by borrower and
 * then applies title edits from lernmittelmobil.inv; reading the scan header records a BU_Mobil
 * row and caches it in _tmpBU_MOBIL, which the title import and insertMobilExportData reuse for
 * user and version, so the header must be read first.
 */
using Business;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace EFDBConnection.GetData
{
    public class ImportServiceEF : IImportService
    {
        /// <summary>
        /// Folder below the machine-wide application data directory. It is the root for daily
        /// backups, the place where personenmobil.inv is written before it is moved, and the target
        /// for backups restored from the database.
        /// </summary>
        string _allUserPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\edithek";

        /// <summary>
        /// Logger for this class; exceptions that are swallowed rather than shown in a dialog are
        /// written here.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Collaborators set once by the constructor. Several methods report failures through the
        /// dialog service and return normally instead of throwing.
        /// </summary>
        readonly IDialogService serviceDialog;
        readonly ILernmittelService serviceLernmittel;
        readonly IPictureProvider servicePicture;
        readonly IPersonenService servicePerson;
        readonly IOrteService serviceOrte;
        readonly IInfoMsgRepository serviceMSG;

        /// <summary>
        /// Header of the last scan file read, set by CheckHeaderLegacy. SplitFileInfosLernmittel
        /// and insertMobilExportData read its Benutzer and Version, so they depend on a header
        /// having been processed earlier on this instance.
        /// </summary>
        private BU_MOBIL _tmpBU_MOBIL;

        public ImportServiceEF(IDialogService dlgs, ILernmittelService ils,
            IPictureProvider ipp, IOrteService ios, IPersonenService sp,
            IInfoMsgRepository iir)
        {
            serviceMSG = iir;
            servicePerson = sp;
            serviceOrte = ios;
            serviceDialog = dlgs;
            serviceLernmittel = ils;
            servicePicture = ipp;
        }

        #region setup_data encryption extern
        /// <summary>
        /// Native entry point with no parameters and no result. MobilPhoneDataExport calls it after
        /// personenmobil.inv is written under _allUserPath and before that file is moved. The DLL
        /// is located through the normal native library search when the call first runs.
        /// </summary>
        [DllImport("inventorycrypt.dll")]

        public static extern void startencrypt();

        #endregion setup_data encrypten decrypten

        #region I/O

        /// <summary>
        /// Restores from a backup folder by passing the folder and both progress callbacks to
        /// ImportServiceMapping and returning its result.
        /// </summary>
        public bool BestandsdatenRuecksicherung(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            var mapping = new ImportServiceMapping(PathSourceDirectory, SetProgressBarValue, SetProgressBarMaxValue);
            return mapping.StartImportRuecksicherung();
        }

        /// <summary>
        /// Same as BestandsdatenRuecksicherung but runs the ASV restore path;
        /// BestandsdatenRuecksicherungFromDB ends by calling this on _allUserPath.
        /// </summary>
        public bool BestandsdatenRuecksicherungASV(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            var mapping = new ImportServiceMapping(PathSourceDirectory, SetProgressBarValue, SetProgressBarMaxValue);

            return mapping.StartImportRuecksicherungASV();
        }

        /// <summary>
        /// Creates a backup in the given folder through ImportServiceMapping. The info message is
        /// posted before the backup runs, so it appears even when StartImportSicherung then returns
        /// false.
        /// </summary>
        public bool BestandsdatenSicherung(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            var mapping = new ImportServiceMapping(PathSourceDirectory, SetProgressBarValue, SetProgressBarMaxValue);

            serviceMSG.SetInfoMessage(new InfoMsg("Datensicherung erzeugt!", enumErrorIcons.Information));
            return mapping.StartImportSicherung();
        }

        /// <summary>
        /// Makes at most one backup per day. The folder is _allUserPath plus the current short date
        /// in the current culture's format plus "InvDS". If that folder already exists, true is
        /// returned and no new backup is made.
        /// </summary>
        bool IImportService.BestandsdatenSicherung(Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            try
            {
                var pathsource = $"{_allUserPath}\\{DateTime.Now.ToShortDateString()}InvDS";

                if (Directory.Exists(pathsource))
                    return true;//Datensicherung wurde heute schon gemacht

                // The folder is created before the backup runs. A later call on the same day
                // therefore sees it and skips, whatever the backup below returned.
                Directory.CreateDirectory(pathsource);


                return BestandsdatenSicherung(pathsource, SetProgressBarValue, SetProgressBarMaxValue);
            }
            catch (Exception ex)
            {
                // Any exception, including one from creating the folder, is logged and reported as
                // false.
                log.Error(ex);
                return false;
            }
        }

        public void ImportLernmittelSVP()
        {
            serviceDialog.ShowMessage("Ein Fehler ist aufgetreten!\n#wkn3z", "Fehler", DialogButton.OK, DialogImage.Exclamation);
        }

        public bool insertMobilExportData(int eingecheckt, string Beschreibung)
        {
            serviceDialog.ShowMessage("Ein Fehler ist aufgetreten!\n#wkn2nu", "Fehler", DialogButton.OK, DialogImage.Exclamation);
            return true;
        }

        /// <summary>
        /// Applies the phone's title edits from lernmittelmobil.inv, then copies every picture in
        /// PIC\LM into the picture store. The steps are independent: an error while reading or
        /// parsing the file is shown but the picture copy still runs, while an error in the copy
        /// loop returns false.
        /// </summary>
        public bool ImportLMDataFromFile(string PathToDirectoryRoot)
        {
            try
            {
                // SplitFileInfosLernmittel writes BU_Mobil rows using _tmpBU_MOBIL, so the scan
                // header must already have been read.
                SplitFileInfosLernmittel(GetFileData(PathToDirectoryRoot + "\\lernmittelmobil.inv"));
            }
            catch (Exception ex)
            {
                serviceDialog.ShowException(ex.Message, DialogImage.Exclamation);
            }

            try
            {
                // EnumerateFiles throws when PIC\LM does not exist; the catch below then shows the
                // error and returns false.
                foreach (string file in Directory.EnumerateFiles(PathToDirectoryRoot + "\\PIC\\LM"))
                {
                    // Thumbs.db is the Windows Explorer thumbnail cache that can sit in picture
                    // folders, not an image.
                    if (file != string.Empty && Path.GetFileName(file) != "Thumbs.db")
                        servicePicture.CopyImageLernmittel(file);
                }
            }
            catch (Exception ex)
            {
                serviceDialog.ShowException(ex.Message, DialogImage.Exclamation);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Stores one BU_Mobil row. With null, the header values cached in _tmpBU_MOBIL are stored
        /// again. Otherwise an empty user or a version of 0 in obj is replaced by the cached value:
        /// obj {Benutzer "", Version 0, Eingecheckt 2} is stored with the cached user and version
        /// and Eingecheckt 2.
        /// </summary>
        public bool insertMobilExportData(BU_MOBIL obj)
        {
            try
            {
                if (obj == null)
                    insertDB_BU_MOBIL(_tmpBU_MOBIL.Benutzer, _tmpBU_MOBIL.Version, _tmpBU_MOBIL.Eingecheckt, _tmpBU_MOBIL.Beschreibung);
                else
                {
                    string name = obj.Benutzer;
                    int version = obj.Version;


                    if (string.IsNullOrEmpty(name))
                        name = _tmpBU_MOBIL.Benutzer;
                    if (version == 0)
                        version = _tmpBU_MOBIL.Version;

                    insertDB_BU_MOBIL(name, version, obj.Eingecheckt, obj.Beschreibung);
                }

                return true;
            }
            catch (Exception ex)
            {
                serviceDialog.ShowException(ex.Message, DialogImage.Exclamation);
                return false;
            }

        }

        /// <summary>
        /// Builds the phone export folder. The maximum is set to 6 and SetProgressBarValue is
        /// called six times, one call per step, including an empty step after WriteBuIndi. The same
        /// callbacks also go to the person service through WritePersonen.
        /// </summary>
        public bool MobilPhoneDataExport(string PathSourceDirectory, string SchuljahrId, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue, int VersionsNr)
        {
            SetProgressBarMaxValue(6);

            // Contains matches anywhere in the path, so a path such as C:\InventoryMobil\Sub is
            // used as it is; any other path gets \InventoryMobil appended.
            if (!PathSourceDirectory.Contains("InventoryMobil"))
                PathSourceDirectory += "\\InventoryMobil";

            Directory.CreateDirectory(PathSourceDirectory);
            Directory.CreateDirectory($"{PathSourceDirectory}\\PIC\\LM");

            // File.Delete does nothing when the file is absent, so a first export works. An older
            // copy has to be removed because File.Move below throws when the target already
            // exists.
            File.Delete($"{PathSourceDirectory}\\personenmobil.inv");
            SetProgressBarValue();

            // Persons are written under _allUserPath, not into the export folder. The native
            // routine runs next, and only then is the file moved over.
            WritePersonen(_allUserPath, SetProgressBarValue, SetProgressBarMaxValue);

            startencrypt();

            File.Move($"{_allUserPath}\\personenmobil.inv", $"{PathSourceDirectory}\\personenmobil.inv");
            SetProgressBarValue();

            // Each writer catches and shows its own errors, so the export continues and returns
            // true even when one of them fails.
            WriteBestand(PathSourceDirectory, VersionsNr);
            SetProgressBarValue();

            WriteBuIndi(PathSourceDirectory, VersionsNr);
            SetProgressBarValue();

            SetProgressBarValue();

            CopyPictures($"{PathSourceDirectory}\\PIC\\LM");
            SetProgressBarValue();


            return true;
        }

        /// <summary>
        /// Loads all BU_Mobil rows and folds them into one entry per version. The first row of each
        /// version is returned, and the Beschreibung of every later row of that version is added to
        /// that entry's Lernmittel list. For example, three rows with version 5 give one BU_MOBIL
        /// whose Lernmittel holds the second and third descriptions. No ordering is requested, so
        /// "first" follows the order in which the database returns the rows.
        /// </summary>
        public List<BU_MOBIL> ReadAllMobilExportData()
        {
            List<BU_MOBIL> lstold = new List<BU_MOBIL>();
            using (var mod = new ModelDBInventory())
            {
                var x = mod.BU_Mobil.ToList();

                if (x != null)
                {
                    foreach (var item in x)
                    {
                        lstold.Add(MapBu_Mobil(item));
                    }
                }
            }
            var grpd = (from s in lstold
                        group s by s.Version
                into g
                        select g).ToList();

            List<BU_MOBIL> lst = new List<BU_MOBIL>();
            foreach (var grp in grpd)
            {
                int Index = 0;

                BU_MOBIL BUM = null;
                foreach (var item in grp)
                {
                    Index++;
                    if (Index == 1)
                    {
                        BUM = item;

                        lst.Add(BUM);
                    }
                    else
                    {
                        BUM.Lernmittel.Add(item.Beschreibung);
                    }
                }
            }

            return lst;
        }

        /// <summary>
        /// Reads the scan bookings from scanvorgaenge.inv, grouped per borrower, and then imports
        /// title edits and pictures. If the scan file cannot be read or split, null is returned and
        /// the title import is skipped.
        /// </summary>
        public List<List<VorgangBuchenObj>> ReadExterneDatenBuchungen(string PathToDirectoryRoot)
        {
            List<List<VorgangBuchenObj>> lst = null;
            string fileData = PathToDirectoryRoot + "\\scanvorgaenge.inv";
            try
            {

                lst = SplitFileInfos(GetFileData(fileData));
            }
            catch (Exception ex)
            {
                string msg = ex.Message;
                msg += "\n Vielleicht haben Sie keine Daten auf dem Handy editiert";
                serviceDialog.ShowException(msg, DialogImage.Exclamation);
                return null;
            }
            // then the phone's title edits and pictures, as the ADO ImportService does here
            ImportLMDataFromFile(PathToDirectoryRoot);
            return lst;
        }

        #endregion I/O

        /// <summary>
        /// Erzeugung von List/Array des Scannervorgangs im Alten Format
        /// </summary>
        /// <param name="strarr"></param>
        /// <returns></returns>
        private List<List<VorgangBuchenObj>> SplitFileInfos(string[] strarr)
        {
            // The first line is the header. Every other non-empty line is one booking split on
            // '#': [0] a number that must be above zero, [1] title id, [2] borrower id, [3] copy
            // id, [4] date, [5] action word, [6] condition ending in '~'. The result holds one
            // inner list per borrower, in order of each borrower's first booking.
            List<List<VorgangBuchenObj>> outputLstList = new List<List<VorgangBuchenObj>>();
            List<VorgangBuchenObj> lst = new List<VorgangBuchenObj>();

            var index = 0;
            foreach (string arrayItem in strarr)
            {
                index++;
                // Each line has its own try, so a malformed line (too few fields or a non-numeric
                // first field) is logged and skipped while later lines are still read.
                try
                {
                    //Header
                    if (index == 1)
                    {
                        // The expected header is "#Version:<n>#User:<name>~", the form the export
                        // writers use. Splitting on '#' leaves an empty field 0, so the version is
                        // field 1 and the user is field 2, with their prefixes and the '~'
                        // removed.
                        string headerstring = arrayItem.Trim();

                        if (headerstring != string.Empty)
                        {
                            string[] ln = headerstring.Split('#');

                            var versionstring = ln[1].ToString().Replace("Version:", "");
                            var version = 1;
                            // When parsing fails, TryParse sets version to 0, not the 1 assigned
                            // above, so the lookup below searches for version-0 rows.
                            int.TryParse(versionstring, out version);
                            //versions checken
                            using (var mod = new ModelDBInventory())
                            {
                                var lstold = new BU_MOBIL();
                                // The row with the highest count wins, so a file read before
                                // is seen as such. If none match, a fresh BU_MOBIL with
                                // Eingecheckt 0 is used.
                                foreach (var item in mod.BU_Mobil.Where(u => u.version == version).OrderBy(u => u.eingecheckt).ToList())
                                {
                                    lstold = MapBu_Mobil(item);
                                }

                                lstold.Benutzer = ln[2].ToString().Replace("User:", "").Replace("~", "");
                                // Convert.ToInt32 throws for a non-numeric version; the per-line
                                // catch logs it and no header row is recorded.
                                lstold.Version = Convert.ToInt32(versionstring);

                                // Inserts a BU_Mobil row with Eingecheckt raised by one and caches
                                // the header in _tmpBU_MOBIL for the title import that follows.
                                CheckHeaderLegacy(lstold);
                            }
                        }
                    }
                    else
                    {
                        //Inhalt
                        string contentstring = arrayItem.Trim();
                        if (contentstring != string.Empty)
                        {
                            string[] ln = contentstring.Split('#');
                            // A line whose first field parses to 0 or less is dropped; a
                            // non-number throws and the catch skips the line.
                            if (Convert.ToInt64(ln[0]) > 0)
                            {
                                VorgangBuchenObj item = new VorgangBuchenObj();

                                item.IdLeihnehmer = ln[2];
                                item.IdLernmittel = ln[1];
                                item.IdExemplar = ln[3];

                                try
                                {
                                    // TryParse does not throw, so an unparsable date gives
                                    // DateTime.MinValue plus one year. The catch is reached only
                                    // if AddYears overflows, for example for a date in year 9999.
                                    DateTime dtm = new DateTime();
                                    DateTime.TryParse(ln[4], out dtm);
                                    item.RueckgabeAm = dtm.AddYears(1);
                                }
                                catch (Exception idate)
                                {
                                    log.Error(idate);
                                    item.hasErrors = true;
                                }

                                // An unknown action word leaves Vorgang at its default value.
                                switch (ln[5].Trim())
                                {
                                    case "ausgabe":
                                        item.Vorgang = VorgangAusgabeScanner.Ausgabe;
                                        break;
                                    case "kauf":
                                        item.Vorgang = VorgangAusgabeScanner.Verkauf;
                                        break;
                                    case "ruecknahme":
                                        item.Vorgang = VorgangAusgabeScanner.Ruecknahme;
                                        break;


                                }
                                // Condition words still carry the line's trailing '~', which is
                                // why the cases include it; any other text leaves Zustand at its
                                // default.
                                switch (ln[6].Trim())
                                {
                                    case "gut~":
                                        item.Zustand = enumLernmittelZustand.Gut;
                                        break;
                                    case "mittel~":
                                        item.Zustand = enumLernmittelZustand.Mittel;
                                        break;
                                    case "schlecht~":
                                        item.Zustand = enumLernmittelZustand.Schlecht;
                                        break;
                                    case "neu~":
                                        item.Zustand = enumLernmittelZustand.Neu;
                                        break;
                                    case "unbekannt~":
                                        item.Zustand = enumLernmittelZustand.Unbekannt;
                                        break;
                                    case "unzureichend~":
                                        item.Zustand = enumLernmittelZustand.Unzureichend;
                                        break;
                                }

                            
                                // A fixed marker text for rows from the phone, not the real title.
                                item.Titel = "Phoneimport!";

                                // Bookings without a borrower id are dropped, because the result
                                // is grouped by borrower.
                                if (!string.IsNullOrEmpty(item.IdLeihnehmer))
                                    lst.Add(item);
                            }
                        }
                    }

                }


                catch (Exception ex)
                {
                    log.Error(ex);
                }
            }

            var query = from x in lst
                        group x by x.IdLeihnehmer
                        into g
                        select g;

            foreach (var item in query)
            {
                outputLstList.Add(item.ToList());
            }

            return outputLstList;
        }

        /// <summary>
        /// Import Neuer Lernmittel/ Update
        /// </summary>
        /// <param name="strarr"></param>
        /// <returns></returns>
        private int SplitFileInfosLernmittel(string[] strarr)
        {
            // Handles only lines whose field 1 contains "neu" in any case. If the rest of that
            // field is not an integer, the line is a new title (for example "neu"); if it is, the
            // line updates that id (for example "neu123" updates 123). Fields 2 to 5 are title,
            // author, publisher (also stored as Verlag) and ISBN with '~' removed. Returns the
            // number of new titles. An exception, such as from a line without '#', ends the loop
            // and reaches ImportLMDataFromFile's catch.
            int raus = 0;//neue Lernmittel
            int rein = 0;//updated neue Einträge

            foreach (string arrayItem in strarr)
            {
                string[] ln = arrayItem.Split('#');
                if (ln[1].ToLower().Contains("neu"))
                {
                    Lernmittel lm;
                    int td = 0;
                    if (!int.TryParse(ln[1].ToLower().Replace("neu", ""), out td))
                    {
                        // A new title is created only when no title with this ISBN exists;
                        // otherwise the line is logged and skipped.
                        if (!serviceLernmittel.CheckLMexistsISBN(ln[5].Replace("~", "")))
                        {
                            raus++;
                            // Looked up by the id text without "neu". If nothing is found, a fresh
                            // Lernmittel is filled in, so the line is saved either way.
                            lm = serviceLernmittel.GetLernmittelById(ln[1].Replace("neu", ""));
                            if (lm == null)
                                lm = new Lernmittel();

                            lm.Titel1 = ln[2];
                            lm.Verlag = ln[4];
                            lm.Herausgeber = ln[4];
                            lm.Autor = ln[3];
                            lm.ISBN = ln[5].Replace("~", "");
                          
                            lm.Id = serviceLernmittel.SaveUpdateLernmittel(lm);
                            // Every created or updated title adds a BU_Mobil row with Eingecheckt
                            // 250 and the cached header's user and version.
                            insertDB_BU_MOBIL(_tmpBU_MOBIL.Benutzer, _tmpBU_MOBIL.Version, 250, "Neuanlage: " + lm.Titel1);
                        }
                        else
                            log.Error("Das Lernmittel existiert bereits und wird nicht neu angelegt:" + ln[5]);
                    }
                    else
                    {
                        //update
                        rein++;
                        lm = serviceLernmittel.GetLernmittelById(ln[1].Replace("neu", ""));
                        if (lm != null)
                        {
                            lm.Titel1 = ln[2];
                            lm.Verlag = ln[4];
                            lm.Herausgeber = ln[4];
                            lm.Autor = ln[3];
                            lm.ISBN = ln[5].Replace("~", "");
                             lm.Id = serviceLernmittel.SaveUpdateLernmittel(lm);
                            insertDB_BU_MOBIL(_tmpBU_MOBIL.Benutzer, _tmpBU_MOBIL.Version, 250, "Update: " + lm.Titel1);
                        }
                        else
                            serviceDialog.ShowException("Das Lernmittel wurde nicht gefunden und deswegen nicht upgedated." + ln[2], DialogImage.Exclamation);
                    }
                }
            }

            return raus;
        }


        #region private

        /// <summary>
        /// Copies an est_Mobil row into a BU_MOBIL and picks its icon. Eingecheckt 0 gives the
        /// outgoing picture, a value above 0 the incoming one, and a negative value leaves
        /// imgVorgangArt unset.
        /// </summary>
        private BU_MOBIL MapBu_Mobil(est_Mobil item)
        {
            BU_MOBIL BU = new BU_MOBIL();

            BU.Benutzer = item.benutzer;
            BU.Datum = item.datum;
            BU.Eingecheckt = Convert.ToInt32(item.eingecheckt);
            BU.Version = Convert.ToInt32(item.version);
            BU.Id = Convert.ToInt32(item.id);
            BU.Beschreibung = item.beschreibung;

            if (BU.Eingecheckt == 0)
                BU.imgVorgangArt = servicePicture.LoadBU_MOBILVorgangPicture(VorgangMobil.Ausgehend);
            if (BU.Eingecheckt > 0)
                BU.imgVorgangArt = servicePicture.LoadBU_MOBILVorgangPicture(VorgangMobil.Eingehend);

            return BU;
        }

        public bool updateMobilExportData(BU_MOBIL obj)
        {
            try
            {
                return true;
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return false;

            }
        }

        /// <summary>
        /// File.ReadAllLines throws when the file is missing; the callers catch this and show it in
        /// a dialog.
        /// </summary>
        private string[] GetFileData(string pathtofile)
        {
            return ReadFile(pathtofile);
        }

        private string[] ReadFile(string pathtofile)
        {
            return File.ReadAllLines(pathtofile);
        }

        /// <summary>
        /// Marks a scan header as read. If the header was already checked in (Eingecheckt above 0),
        /// a notice is shown and the description becomes "Mehrfach gelesen...". The count then goes
        /// up by one and a new row is inserted, not an update. For example, an earlier highest row
        /// with Eingecheckt 1 gives the notice and a new row with 2.
        /// </summary>
        private void CheckHeaderLegacy(BU_MOBIL bm)
        {
            //Update des Headers der externen Mobil Versionsdatei

            bm.Beschreibung = "Datensichtung: " + DateTime.Now.ToString();

            if (bm.Eingecheckt > 0)
            {
                serviceDialog.ShowException("Paket wurde bereits eingereicht.", DialogImage.Information);
                bm.Beschreibung = "Mehrfach gelesen...";
            }
            bm.Datum = DateTime.Now;
            bm.Eingecheckt += 1;

            insertDB_BU_MOBIL(bm.Benutzer, bm.Version, bm.Eingecheckt, bm.Beschreibung);

            // Cached after the insert; the title import takes user and version from here.
            _tmpBU_MOBIL = bm;
        }

        private void CopyPictures(string PathSourceDirectory)
        {
            // The trailing backslash is added here so the picture service receives a folder path
            // that ends in a separator.
            servicePicture.CopyBU_MOBILAllLMPictures($"{PathSourceDirectory}\\");
        }

        /// <summary>
        /// Writes lernmittelmobil.inv. It starts with the header "#Version:n#User:Inventory~", then
        /// one line per title as "#id#Titel1#Autor#Herausgeber#ISBN#", followed by each copy id
        /// with a trailing comma and a closing '~', for example "...#ISBN#7,8,~".
        /// </summary>
        private void WriteBestand(string PathSourceDirectory, int VersionsNr)
        {
            try
            {
                List<Lernmittel> lstAll = GetBestandAlles();

                PathSourceDirectory += "\\lernmittelmobil.inv";

                using (FileStream fs = File.Create(PathSourceDirectory))
                {
                    // One space byte is written first. Because the stream is then no longer at
                    // position 0, the UTF-8 writer adds no byte-order mark, and the file starts
                    // with a space. The reader's Trim and '#' split cope with that space.
                    fs.WriteByte(0x20);
                    using (StreamWriter sw = new StreamWriter(fs, Encoding.UTF8))
                    {

                        sw.WriteLine($"#Version:{VersionsNr.ToString()}#User:Inventory~");
                        foreach (Lernmittel item in lstAll)
                        {
                            var aus = "";


                            //Lernmittel
                            aus = "#" + helpers.AddNulls(item.Id);
                            aus += "#" + item.Titel1;
                            aus += "#" + item.Autor;
                            aus += "#" + item.Herausgeber;
                            aus += "#" + item.ISBN + "#";


                            foreach (var itemexemplar in item.Exemplare)
                            {
                                aus += itemexemplar.IdExemplar.ToString() + ",";
                            }

                            aus += "~";

                            sw.WriteLine(aus);
                        }

                        sw.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                serviceDialog.ShowException(ex.Message, DialogImage.Exclamation);
            }
        }

        /// <summary>
        /// Writes ausgabemobil.inv with one line per copy. Each line holds the title and copy ids
        /// through AddNulls, the borrower id, the person type, the loaned, sold and missing flags,
        /// the loan and return dates, a one-letter condition, a fixed "0", and every copy id of the
        /// same title with a trailing comma. The line ends with the borrower prefixed by L for
        /// teachers or S otherwise (nothing if there is no borrower), then '~'.
        /// </summary>
        private void WriteBuIndi(string PathSourceDirectory, int VersionsNr)
        {
            try
            {
                List<Exemplar> lstAll = GetBuIndiAlles();

                PathSourceDirectory += "\\ausgabemobil.inv";

                // CreateText replaces an existing file, so each export starts the file afresh.
                StreamWriter mobil = File.CreateText(PathSourceDirectory);
                mobil.WriteLine($"#Version:{VersionsNr.ToString()}#User:Inventory~");
                foreach (Exemplar item in lstAll)
                {
                    var aus = "";

                    //BU_Indi							
                    aus = "#" + helpers.AddNulls(item.IdLernmittel);
                    aus += "#" + helpers.AddNulls(item.IdExemplar);
                    aus += "#" + item.IdLeihnehmer;
                    aus += "#" + item.personArt.ToString();
                    aus += "#" + item.ausgeliehen.ToString();
                    aus += "#" + item.verkauft.ToString();
                    aus += "#" + item.verschwunden.ToString();
                    aus += "#" + item.AusleihDatum.ToString();
                    aus += "#" + item.RueckgabeDatum.ToString();

                    switch (item.Zustand)
                    {
                        case enumLernmittelZustand.Gut:
                            aus += "#G";
                            break;
                        case enumLernmittelZustand.Mittel:
                            aus += "#M";
                            break;
                        case enumLernmittelZustand.Neu:
                            aus += "#N";
                            break;
                        case enumLernmittelZustand.Schlecht:
                            aus += "#S";
                            break;
                        case enumLernmittelZustand.Unbekannt:
                            aus += "#U";
                            break;
                        case enumLernmittelZustand.Unzureichend:
                            aus += "#Z";
                            break;

                    }

                    aus += "#0#";

                    // One service call per copy, fetching all copies of that copy's title.
                    var exe = serviceLernmittel.GetExemplareDesLernmittels(item.IdLernmittel);

                    foreach (var itemexemplar in exe)
                    {
                        aus += itemexemplar.IdExemplar.ToString() + ",";
                    }
                    if (string.IsNullOrEmpty(item.IdLeihnehmer))
                        aus += "~";
                    else
                    {
                        string leihnehmer = item.personArt == PersonArt.Lehrer ? "L" : "S";
                        leihnehmer += item.IdLeihnehmer;
                        aus += leihnehmer + "~";
                    }

                    mobil.WriteLine(aus);
                }
                mobil.Close();
            }
            catch (Exception ex)
            {
                serviceDialog.ShowException(ex.Message, DialogImage.Exclamation);
            }
        }

        /// <summary>
        /// Writes personenmobil.inv with one line per person in every class: "L" or "S" plus the id
        /// through AddNulls, then "#Name, Vorname", then "#" plus the class name and '~'. The class
        /// "Praktikanten" is written as "Gast". The teacher prefix depends on the class name
        /// "Lehrer", not on any field of the person. No header line is written.
        /// </summary>
        private void WritePersonen(string PathSourceDirectory, Action pgb, Action<double> pgbSetMax)
        {
            try
            {
                List<MetaKlasse> lstAll = GetStructureNavigatorKlassenSchueler(pgb, pgbSetMax);


                PathSourceDirectory += "\\personenmobil.inv";

                using (FileStream fs = File.Create(PathSourceDirectory))
                {
                    // Same leading space byte as in WriteBestand, which keeps the UTF-8 writer
                    // from adding a byte-order mark.
                    fs.WriteByte(0x20);
                    using (StreamWriter sw = new StreamWriter(fs, Encoding.UTF8))
                    {
                        foreach (MetaKlasse item in lstAll)
                        {
                            foreach (Person item2 in item.Personen)
                            {
                                var aus = "";
                                //Schueler=S
                                //Lehrer=L

                                if (item.Bezeichnung == "Lehrer")
                                {
                                    aus += "L" + helpers.AddNulls(item2.Id);

                                }
                                else
                                {
                                    aus += "S" + helpers.AddNulls(item2.Id);
                                }


                                aus += "#" + item2.Name + ", " + item2.Vorname;
                                if (item.Bezeichnung == "Praktikanten")
                                    aus += "#Gast~";
                                else
                                    aus += "#" + item.Bezeichnung + "~";

                                sw.WriteLine(aus);
                            }

                        }


                        sw.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                serviceDialog.ShowException(ex.Message, DialogImage.Exclamation);
            }
        }

        #region Database

        private List<Praktikant> GetDB_BU_Praktikanten_ALLE()
        {
            var result = new List<Praktikant>();
            using (var mod = new ModelDBInventory())
            {
                // ToList ends the query before mapping, so each row is mapped while the context is
                // still open.
                mod.BU_Praktikant.ToList().ForEach(s => { result.Add(Mapping.MapPerson(s)); });
            }

            return result;
        }

        /// <summary>
        /// Loads the class navigator and then fills each class with its pupils; a null result from
        /// the service is returned as null.
        /// </summary>
        private List<MetaKlasse> GetStructureNavigatorKlassenSchueler(Action pgb, Action<double> pgbSetMax)
        {
            List<MetaKlasse> result = new List<MetaKlasse>();

            result = servicePerson.GetNavigatorSchuljahrLazyLoad(pgb, pgbSetMax);

            if (result != null)
            {
                foreach (var item in result)
                {
                    // A foreach variable cannot be passed by ref, hence the local copy. If the
                    // service replaces the object, the list keeps the old one; only changes made
                    // to the existing object show up in the result.
                    var tmp = item;
                    servicePerson.InitSchuelerLazyLoad(ref tmp);
                }
            }

            return result;
        }

        private List<Lernmittel> GetBestandAlles()
        {
            var result = new List<Lernmittel>();
            using (var mod = new ModelDBInventory())
            {
                // Reads every stock row into memory first, then maps each row to a Lernmittel.
                mod.BU_Besta.ToList().ForEach(s => { result.Add(Mapping.MapLernmittel(s)); });
            }

            return result;
        }

        private List<Exemplar> GetBuIndiAlles()
        {
            var result = new List<Exemplar>();
            using (var mod = new ModelDBInventory())
            {
                // Reads every copy row into memory first, then maps each row to an Exemplar.
                mod.BU_Indi.ToList().ForEach(s => { result.Add(Mapping.MapExemplar(s)); });
            }

            return result;
        }

        /// <summary>
        /// Inserts a new row stamped with the current time and never updates an existing one. Each
        /// call uses its own context and SaveChanges, so each row is committed on its own.
        /// </summary>
        private void insertDB_BU_MOBIL(string benutzer, int version, int eingecheckt, string beschreibung)
        {
            using (ModelDBInventory mod = new ModelDBInventory())
            {
                var val = new est_Mobil();

                val.benutzer = benutzer;
                val.beschreibung = beschreibung;
                val.datum = DateTime.Now;
                val.eingecheckt = eingecheckt;
                val.version = version;

                mod.BU_Mobil.Add(val);

                mod.SaveChanges();
            }
        }

        /// <summary>
        /// List of datasaves from database as string
        /// </summary>
        /// <returns></returns>
        public List<string> GetAllDatasavesFromDB()
        {
            // Gives one entry per distinct backup version, formatted "Version:n | Savedate:t" from
            // the first row the database returns for that version. Each version costs one more
            // query. Errors are logged, and the entries collected so far are returned.
            List<string> lst = new List<string>();
            try
            {
                using (ModelDBInventory mod = new ModelDBInventory())
                {

                    foreach (var item in mod.BU_Datensicherung.Select(x => x.version).Distinct().ToList())
                    {
                        EFEntities.est_Datensicherung ds = mod.BU_Datensicherung.Where(x => x.version == item).First();
                        string ausgabe = "Version:" + ds.version.ToString() + " | Savedate:" + ds.savetime.ToString();
                        lst.Add(ausgabe);
                    }

                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return lst;
        }

        /// <summary>
        /// Removes every backup row of the given version with a single SaveChanges. An unknown
        /// version removes nothing, and errors are only logged.
        /// </summary>
        public void DeleteBestandsdatensicherung(int selectedVersion)
        {
            try
            {
                using (ModelDBInventory mod = new ModelDBInventory())
                {

                    var lst = mod.BU_Datensicherung.Where(s => s.version == selectedVersion).ToList();
                    mod.BU_Datensicherung.RemoveRange(lst);
                    mod.SaveChanges();

                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

        }


        /// <summary>
        /// Restores a backup held in the database. Each row of the version is written as a file,
        /// named by its filename, into _allUserPath, overwriting files with the same name. The ASV
        /// restore then runs on that folder. A version with no rows shows a notice and returns
        /// false.
        /// </summary>
        public bool BestandsdatenRuecksicherungFromDB(int Version, Action setProgressBarValue, Action<double> setProgressBarMaxValue)
        {
            try
            {
                using (ModelDBInventory mod = new ModelDBInventory())
                {

                    var lst = mod.BU_Datensicherung.Where(s => s.version == Version).ToList();
                    
                    if (lst.Count > 0)
                    {
                        foreach (EFEntities.est_Datensicherung item in lst)
                        {
                            File.WriteAllBytes(Path.Combine(_allUserPath, item.filename), item.savedfile);
                        }

                    }
                    else
                    {
                        serviceDialog.ShowException("Keine Daten vorhanden!", DialogImage.Exclamation);
                        return false;
                    }

                }
                return BestandsdatenRuecksicherungASV(_allUserPath, setProgressBarValue, setProgressBarMaxValue);
            }
            catch (Exception ex)
            {
                log.Error(ex);
                return false;
            }
        }


        #endregion Database

        #endregion private
    }
}
