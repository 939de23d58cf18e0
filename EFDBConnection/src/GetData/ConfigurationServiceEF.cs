/*
 * Holds the database configuration and the option set, and works as the application's
 * configuration service. It probes connections to the inventory database and to the external
 * school-administration database that the host program selects. It seeds a newly created inventory
 * database with default data. It stores print-list form files (.lbl/.lst) as versioned rows that
 * are deduplicated by content hash, and it records and checks license keys.
 * SetConfigurationDatabase must run before most members, because they read _configurationDatabase
 * and resolve services from _container. Connection checks assign the connection string to the
 * static myConnection of a model type before they create a context of that type. Database methods
 * open their own short-lived ModelDBInventory and save before disposing it.
 */
using ASVApiClient;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using InvClient;
using log4net;
using ServerEntities;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using Unity;
using WpfInventory.Common;
using MetaKlasse = Entities.MetaKlasse;
using Person = Entities.Person;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Implements IConfigurationService. The dialog service arrives through the constructor, while
    /// the database configuration and the container arrive later through SetConfigurationDatabase,
    /// so database and container work must wait for that call.
    /// </summary>
    public class ConfigurationServiceEF : IConfigurationService
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Receives every user-facing error, warning and yes/no question raised by the connection
        /// checks; it is assigned once in the constructor.
        /// </summary>
        public IDialogService _serviceDialog;
        public ConfigurationDatabase _configurationDatabase { get; set; }
        /// <summary>
        /// Set through SetConfigurationOptionen; only the school name is read from it, when client
        /// identifications are built for remote calls.
        /// </summary>
        public OptionenObj _optionen { get; set; }

        /// <summary>
        /// Used to resolve IUpdateService, IPictureProvider, IPrintService and the OptionenObj
        /// registered under the name "optio". It stays null until SetConfigurationDatabase supplies
        /// it.
        /// </summary>
        private IUnityContainer _container;
        public ConfigurationServiceEF(IDialogService ids)
        {
            this._serviceDialog = ids;
        }

        /// <summary>
        /// A null config is logged and rejected with ArgumentNullException. The container is stored
        /// without a check, so a null container only fails later, when the first Resolve call runs.
        /// </summary>
        public void SetConfigurationDatabase(ConfigurationDatabase config, IUnityContainer u_container)
        {
            if (config == null)
            {
                log.Error("ConfigurationService error. #9zghsdf");
                throw new ArgumentNullException("ConfigurationService error");
            }
            _configurationDatabase = config;
            _container = u_container;
        }
        /// <summary>
        /// Identifies the client by school name and by the stored PIN from GetPinCode, which is
        /// sent both as transfer ident and as entered pin code, then asks the communication object
        /// for a new version into the roaming folder and returns its list unchanged.
        /// </summary>
        public List<string> DownloadNewVersion()
        {
            ClientIdentification ci = new ClientIdentification();
            // The null-conditional means that a missing option set only leaves the school name
            // null here; GetLizenzWCFPincode and UploadErrorPages dereference _optionen directly
            // instead.
            ci.SchulName = _optionen?.Schulname;
            ci.TransferIdent = GetPinCode();
            ci.pincodeeingabe = ci.TransferIdent;

            InvWCFSrvCommunication wcom = new InvWCFSrvCommunication(ci);
            return wcom.GetNewVersionInventory(_configurationDatabase.folderRoaming, 4084);
        }

        public void SetConfigurationOptionen(OptionenObj optio)
        {
            _optionen = optio;
        }
        /// <summary>
        /// Runs in this order when a database has just been created: user administration data
        /// first, then the print lists imported from the Listen folder (null selects the folder
        /// import), then an update check through the IUpdateService resolved from the container.
        /// </summary>
        public void InsertDefaultDataToDB()
        {
            // Fall NEU!!
            CreateBenutzerverwaltungData();
            CreateDrucklistenData(null);
            IUpdateService updy = _container.Resolve<IUpdateService>();
            updy.CheckUpdates();
        }

        public void CreateBenutzerverwaltungData()
        {
            UpdateDB.CreateBenutzerverwaltungData upDBData = new UpdateDB.CreateBenutzerverwaltungData();
            upDBData.ExecCreateBenutzerverwaltungData();
        }
        /// <summary>
        /// Picks the import source. When there is no preview, or the preview carries no bytes,
        /// every file in the Listen folder under the application start folder is imported.
        /// Otherwise only the preview's bytes are stored, as a new version.
        /// </summary>
        public void CreateDrucklistenData(DrucklistenVorschau dlv)
        {
            if (dlv?.Druckliste == null)
            {
                string fromDir = System.IO.Path.Combine(this._configurationDatabase.folderAppStart, "Listen");
                if (System.IO.Directory.Exists(fromDir))
                {
                    this.ExecCreateDrucklistendata(System.IO.Directory.GetFiles(fromDir), dlv);
                }
                else log.Error("Der App Startpath existiert nicht. Fehler # sadkj349775erghkej");
            }
            else
            {
                ExecCreateDrucklistendataArray(dlv);
            }
        }

        /// <summary>
        /// Imports form files from paths and returns true only if every path was an accepted form
        /// file. Skipped temp files and other file endings set the result to false, but the loop
        /// still processes the remaining paths. Content that is already stored does not change the
        /// result.
        /// </summary>
        private bool ExecCreateDrucklistendata(IEnumerable<string> listPath, DrucklistenVorschau dlv)
        {
            string hashSource;
            string fileendingSource;
            bool FormularDatenImportiert = true;

            foreach (string listF in listPath)
            {
                // Takes the last backslash-separated segment as the file name; the name is later
                // compared with stored names without regard to case.
                var lF = listF.Split('\\');
                var filenameSource = lF[lF.Length - 1];
                // Names containing "tmp." are treated as temporary files and are not imported.
                if (!filenameSource.Contains("tmp."))
                {
                    // Uses the segment after the first dot as the file ending; for "Klasse.lst"
                    // that is "lst".
                    fileendingSource = filenameSource.Split('.')[1];
                    if (fileendingSource == "lbl" || fileendingSource == "lst")
                    {
                        byte[] imagefileSource = System.IO.File.ReadAllBytes(listF);
                        int fileversion = 1;

                        // The Base64 SHA-1 digest of the file content is the duplicate key that is
                        // compared with the stored hashFile column.
                        using (SHA1CryptoServiceProvider cryptoTransformSHA1 = new SHA1CryptoServiceProvider())
                        {
                            hashSource = Convert.ToBase64String(cryptoTransformSHA1.ComputeHash(imagefileSource));
                        }
                        // A row is written only when no stored row has both this hash and this
                        // name (compared case-insensitively). Changed content under a known name
                        // therefore gets a new version, and identical content under a new name
                        // gets its own row.
                        using (ModelDBInventory context = new ModelDBInventory())
                        {
                            //Do we have a copy of this image on our server
                            if (context.BU_Druckliste.Where(s => s.hashFile == hashSource && s.filename.ToLower() == filenameSource.ToLower()).Count() == 0)
                            {
                                fileversion = this.CreateDBEntryDruckliste(dlv, filenameSource, fileendingSource, imagefileSource, fileversion, hashSource, context);
                            }
                        }
                    }
                    else FormularDatenImportiert = false;
                }
                else FormularDatenImportiert = false;
            }
            return FormularDatenImportiert;
        }

        /// <summary>
        /// Builds and saves one form row. Its version is one above the highest stored version for
        /// the same name (compared case-insensitively), or 1 when the name is new. The method
        /// returns the preview's version when a preview is given, otherwise the fileversion passed
        /// in, and not the version it stored.
        /// </summary>
        private int CreateDBEntryDruckliste(DrucklistenVorschau dlv, string filenameSource, string fileendingSource, byte[] berichtSource, int fileversion, string hashSource, ModelDBInventory context)
        {
            // Neuen Formular eintragen
            est_Druckliste druckliste = new est_Druckliste()
            {
                datumanlage = DateTime.Now,
                hashFile = hashSource,
                filename = filenameSource,
                fileobj = berichtSource,
                fileending = fileendingSource,
                beschreibung = "ListnLabel"
            };
            if (dlv != null)
                fileversion = dlv.version;
            // Loads every earlier version of this name; for stored versions 1, 2 and 4 the steps
            // below give the new row version 5.
            List<est_Druckliste> listExisting = context.BU_Druckliste.Where(k => k.filename.ToLower() == filenameSource.ToLower()).OrderBy(o => o.version).ToList();
            int newVersion = 1;
            if (listExisting.Count > 0)
            {
                newVersion = GetHighestVersionnummer(listExisting);
                newVersion++;
            }
            druckliste.version = newVersion;
            // When a preview is given, its Id is recorded in getdataid so the stored form stays
            // linked to its preview entry.
            if (dlv != null)
                druckliste.getdataid = dlv.Id;
            context.BU_Druckliste.Add(druckliste);
            // Saves right away, so each imported file is committed separately and earlier files
            // stay saved if a later one fails.
            context.SaveChanges();
            return fileversion;
        }
        /// <summary>
        /// Stores the preview's bytes as a new active version. Deduplication here goes by hash
        /// alone: identical content stored under any name means nothing is written. The method
        /// returns true in every case where it completes.
        /// </summary>
        private bool ExecCreateDrucklistendataArray(DrucklistenVorschau dlv)
        {
            string hashSource;
            bool FormularDatenImportiert = true;

            var imagefileSource = dlv.Druckliste;
            using (var cryptoTransformSHA1 = new SHA1CryptoServiceProvider())
            {
                hashSource = Convert.ToBase64String(cryptoTransformSHA1.ComputeHash(imagefileSource));
            }
            using (ModelDBInventory context = new ModelDBInventory())
            {
                // ist von diesem Liste schon was in der Datenbank?
                var listExisting = context.BU_Druckliste.Where(s => s.hashFile == hashSource).FirstOrDefault();
                if (listExisting == null)
                {
                    est_Druckliste druckliste = new est_Druckliste()
                    {
                        datumanlage = DateTime.Now,
                        hashFile = hashSource,
                        filename = dlv.FileName,
                        fileobj = imagefileSource,
                        fileending = "",
                        beschreibung = "ListnLabel"
                    };
                    // Ordered by ascending version, so listD[0] is the oldest stored version of
                    // this name.
                    var listD = context.BU_Druckliste.Where(k => k.filename.ToLower() == dlv.FileName.ToLower()).OrderBy(o => o.version).ToList();
                    int newVersion = 1;
                    if (listD.Count > 0)
                    {
                        // The new row copies the ending and the exact stored spelling of the name
                        // from the oldest version, so all versions keep one name. Every older
                        // version is set inactive, which leaves only the new row active.
                        newVersion = GetHighestVersionnummer(listD) + 1;
                        druckliste.fileending = listD[0].fileending;
                        druckliste.filename = listD[0].filename;
                        foreach (est_Druckliste item in listD)
                        {
                            item.aktiv = false;
                        }
                    }
                    else // wenn es diese Entry namentlich noch nicht gibt
                    {
                        // Without an earlier version, the ending is taken from the name: ".lbl" is
                        // matched in lower or upper case, ".lst" only in lower case. Any other
                        // name keeps an empty ending.
                        if (dlv.FileName.Contains(".lbl") || dlv.FileName.Contains(".LBL"))
                            druckliste.fileending = "lbl";
                        else if (dlv.FileName.Contains(".lst")) druckliste.fileending = "lst";
                    }
                    // den neuen Entry immer als Aktiv einfügen
                    druckliste.aktiv = true;
                    // Links the new row to the preview it came from.
                    druckliste.getdataid = dlv.Id;
                    druckliste.version = newVersion;
                    context.BU_Druckliste.Add(druckliste);
                    log.Info("Drucklisten: Daten eingefügt für" + druckliste.filename);
                    // A single SaveChanges commits the deactivation of the older versions and the
                    // insert of the new row together.
                    context.SaveChanges();
                }
            }
            return FormularDatenImportiert;
        }

        /// <summary>
        /// Returns the largest version in the list but never less than 1. For versions 2, 5 and 3
        /// it returns 5; for an empty list, or for versions that are all 0, it returns 1.
        /// </summary>
        private int GetHighestVersionnummer(List<est_Druckliste> listExisting)
        {
            int newVersion = 1;

            foreach (est_Druckliste item in listExisting)
            {
                if (newVersion < item.version) newVersion = item.version;
            }
            return newVersion;
        }

        /// <summary>
        /// macht einen Thumbnail des Reports
        /// </summary>
        /// <param name="drListFilename"></param>
        /// <param name="drListVersion"></param>
        /// <param name="AktuelleKlasse"></param>
        /// <param name="AktuellePerson"></param>
        /// <returns></returns>
        public bool GenerateDrucklistenThumbnail(
            string drListFilename,
            int drListVersion,
            MetaKlasse AktuelleKlasse,
            Person AktuellePerson
            )
        {
            // The result tells whether the name was found among the existing print-list icons; it
            // does not say whether printing the thumbnail succeeded.
            bool foundReport = false;
            IPictureProvider pp = this._container.Resolve<IPictureProvider>();
            IPrintService ps = this._container.Resolve<IPrintService>();
            
            // da der Thumbnail jetzt aus den Drucklisten kommt werden nur die übergeben...
            List<List<DrucklistenVorschau>> listlDrucklistenIcons = pp.GetDrucklistenIcons();

            DrucklistenVorschau foundDLVorschau = null;
            // Only the first inner list from the picture provider is searched, by file name
            // without regard to case.
            foreach (DrucklistenVorschau item in listlDrucklistenIcons[0])
            {
                if (drListFilename.ToLower() == item.FileName.ToLower())
                {
                    foundDLVorschau = item;
                    foundReport = true;
                    break;
                }
            }
            if(foundReport==false)
            {
                // For an unknown form a preview with Id 0 is built, pointing at the file under the
                // relative Listen folder, and FindAehnlicheDruckliste may then lend it the Id of a
                // similarly named icon.
                foundDLVorschau = new DrucklistenVorschau(0);
                foundDLVorschau.FileName = drListFilename;
                foundDLVorschau.RelativPath = @"Listen\" + drListFilename;
                FindAehnlicheDruckliste(drListFilename, listlDrucklistenIcons, foundDLVorschau);
            }
            using (ModelDBInventory context = new ModelDBInventory())
            {
                // The requested version and the thumbnail flag are set on the preview before it
                // goes to the print service, so the printed thumbnail belongs to that version.
                foundDLVorschau.version=drListVersion;
                foundDLVorschau.printThumbnail=true;

                // The need-navigation value decides the data argument: Kategorien and Klasse both
                // pass the current class twice, and every other value passes the current person
                // together with the class.
                if (foundDLVorschau.BedarfNav == enumDrucklisteBedarfNav.Kategorien)
                {
                    ps.PrintDrucklistePre(foundDLVorschau, AktuelleKlasse, AktuelleKlasse);

                }
                else if (foundDLVorschau.BedarfNav == enumDrucklisteBedarfNav.Klasse)
                {
                    ps.PrintDrucklistePre(foundDLVorschau, AktuelleKlasse, AktuelleKlasse);
                }
                else
                    ps.PrintDrucklistePre(foundDLVorschau, AktuellePerson, AktuelleKlasse);

            }
            return foundReport;
        }

        /// <summary>
        /// sucht ein ähnlich vohandenes Listenformular und verwendet die icons
        /// </summary>
        /// <param name="drListFilename"></param>
        /// <param name="listlDrucklistenIcons"></param>
        /// <param name="foundDLVorschau"></param>
        private static void FindAehnlicheDruckliste(string drListFilename, List<List<DrucklistenVorschau>> listlDrucklistenIcons, DrucklistenVorschau foundDLVorschau)
        {
            // Both directions are tried after ".lst" and ".lbl" are removed from both names. With
            // request "Inventar.lst", icon "InventarKlasse.lst" matches first because
            // "InventarKlasse" contains "Inventar". Icon "Inv.lbl" would only match through the
            // reverse test. Replace is case-sensitive, so ".LST" stays in the name.
            var foundDL = listlDrucklistenIcons[0].Where(s => s.FileName.Replace(".lst", "").Replace(".lbl", "").Contains(drListFilename.Replace(".lst", "").Replace(".lbl", ""))).FirstOrDefault();
            var foundDLs = listlDrucklistenIcons[0].Where(s => drListFilename.Replace(".lst", "").Replace(".lbl", "").Contains(s.FileName.Replace(".lst", "").Replace(".lbl", ""))).FirstOrDefault();
            // Only the Id is copied, and the contained-name match wins over the containing one.
            // When neither matches, the Id stays 0.
            if (foundDL != null)
            {
                foundDLVorschau.Id = foundDL.Id;
            }
            else if (foundDLs != null)
            {
                foundDLVorschau.Id = foundDLs.Id;
            }
        }

        /// <summary>
        /// Writes every stored form row to the export folder. The version number is put in front of
        /// the name, so version 3 of "Klasse.lst" becomes "3Klasse.lst" and versions do not
        /// overwrite each other. Any exception is logged and gives false, and files already written
        /// stay in place.
        /// </summary>
        public bool CreateDrucklistenDataExport(string Exportpath)
        {
            try
            {
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    var lists = context.BU_Druckliste.ToList();
                    foreach (est_Druckliste item in lists)
                    {
                        System.IO.File.WriteAllBytes(System.IO.Path.Combine(Exportpath, item.version + item.filename), item.fileobj);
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

        /// <summary>
        /// Wraps one path in a list and runs the folder import without a preview, so the same rules
        /// apply: temp files and endings other than lbl and lst give false, and already stored
        /// content gives true without a new row.
        /// </summary>
        public bool CreateDrucklistenDataAddOneFile(string PathAndFile)
        {
            List<string> listR = new List<string>();
            listR.Add(PathAndFile);
            return this.ExecCreateDrucklistendata(listR, null);
        }


        /// <summary>
        /// Deletes only rows tagged "DLT" in beschreibung. Imported forms are tagged "ListnLabel"
        /// and are not touched. The method returns false after logging any exception.
        /// </summary>
        public bool DeleteAllDrucklistenThumbnail()
        {
            try
            {
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    // deleting the thumbnails of the lists
                    context.BU_Druckliste.Where(s => s.beschreibung == "DLT").ToList().ForEach(s => { context.BU_Druckliste.Remove(s); });
                    context.SaveChanges();
                }
                return true;
            }
            catch (Exception e)
            {
                log.Error(e);
            }
            return false;
        }



        /// <summary>
        /// Stores the given image as the thumbnail of the row matching the preview's name
        /// (case-insensitively) and its exact version, and links that row to the preview Id. With
        /// several matches only the first is changed. With no match nothing changes, yet the method
        /// still returns true.
        /// </summary>
        public bool CreateDrucklistenThumbnail(DrucklistenVorschau dlv, byte[] arrayByte)
        {
            try
            {
                string hashSource;
                using (var cryptoTransformSHA1 = new SHA1CryptoServiceProvider())
                {
                    hashSource = Convert.ToBase64String(cryptoTransformSHA1.ComputeHash(arrayByte));
                }
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    var listExisting = context.BU_Druckliste.Where(s => s.filename.ToLower() == dlv.FileName.ToLower() && s.version == dlv.version).ToList();
                    if (listExisting.Count > 0)
                    {
                        listExisting[0].fileobjthumbnail = arrayByte;
                        listExisting[0].getdataid = dlv.Id;
                        context.SaveChanges();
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
        /// <summary>
        /// Reads the thumbnail image from the preview's RelativPath, which resolves against the
        /// process's current directory. Unlike the other overload, getdataid is left alone, and a
        /// missing row makes the indexer throw, which is logged and gives false.
        /// </summary>
        public bool CreateDrucklistenThumbnail(DrucklistenVorschau dlv)
        {
            try
            {
                string hashSource;
                byte[] arrayByte = System.IO.File.ReadAllBytes(dlv.RelativPath);
                using (var cryptoTransformSHA1 = new SHA1CryptoServiceProvider())
                {
                    hashSource = Convert.ToBase64String(cryptoTransformSHA1.ComputeHash(arrayByte));
                }
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    var listExisting = context.BU_Druckliste.Where(s => s.filename.ToLower() == dlv.FileName.ToLower() && s.version == dlv.version).ToList();
                    listExisting[0].fileobjthumbnail = arrayByte;
                    context.SaveChanges();
                }
                return true;
            }
            catch (Exception e)
            {
                log.Error(e);
            }
            return false;
        }

        /// <summary>
        /// Returns an empty string when the inventory database can be reached. It returns "Download
        /// update" when a migration problem is reported, the exception message when the
        /// configuration asks for API access or when creating a new database fails, and "Keine
        /// Verbindung" in every other failure. The connection string is chosen first: the literal
        /// mandant "mandant" takes the login string as it is, and otherwise the login string is
        /// used if it is not blank and not the text "string" (in any case), else one is derived
        /// from ConnectionStrInventory.
        /// </summary>
        public string CheckDBConnectionInventory(Action<int, string> pgpower, string mandant)
        {
            if (mandant == "mandant")
                ModelDBInventory.myConnection = _configurationDatabase?.ConnectionStrInventoryDBLogin;
            else
            if (!string.IsNullOrWhiteSpace(_configurationDatabase?.ConnectionStrInventoryDBLogin) && _configurationDatabase?.ConnectionStrInventoryDBLogin.ToLower() != "string")
                ModelDBInventory.myConnection = _configurationDatabase?.ConnectionStrInventoryDBLogin;
            else
                ModelDBInventory.myConnection = GetMyConnectionStr.GetInventory(_configurationDatabase?.ConnectionStrInventory);

            // Stops before any context is built when the configuration or the chosen connection
            // string is missing, and tells the user through a dialog.
            if (this._configurationDatabase == null || ModelDBInventory.myConnection == null)
            {
                if (_configurationDatabase == null)
                    log.Error("Es ist keine connection Inventory-DB konfiguriert (_configurationDatabase==null)");
                if (ModelDBInventory.myConnection == null)
                    log.Error("Es ist keine connection Inventory-DB konfiguriert(ModelDBInventory.myConnection==null))");
                _serviceDialog.ShowException("Es ist keine connection Inventory-DB konfiguriert", DialogImage.Information);

                return "Keine Verbindung";
            }
            // Reports progress to the caller's callback before the connection attempt.
            pgpower.Invoke(16, "Connection Inventory");
            try
            {
                using (ModelDBInventory context = new ModelDBInventory())
                {

                    // Opening the connection proves the login. The first query also makes Entity
                    // Framework initialize its model against the database, which is where the
                    // migration exceptions handled below surface.
                    if (context.Database.Connection.State == System.Data.ConnectionState.Closed)
                    {
                        context.Database.Connection.Open();
                        est_lernmittel lernmittel = context.BU_Besta.FirstOrDefault();
                        log.Info("Connection established for Inventory DB!!");
                        pgpower.Invoke(25, "Connection Inventory DB");
                        return String.Empty;
                    }
                    else if (context.Database.Connection.State == System.Data.ConnectionState.Open
                        || context.Database.Connection.State == System.Data.ConnectionState.Connecting
                        || context.Database.Connection.State == System.Data.ConnectionState.Executing
                        || context.Database.Connection.State == System.Data.ConnectionState.Fetching)
                    {
                        pgpower.Invoke(25, "Connection SVDB");
                        return String.Empty;
                    }
                }
            }
            catch (System.Data.Entity.Migrations.Infrastructure.AutomaticDataLossException ade)
            {
                log.Error(ade);
                return "Download update";
            }
            catch (Exception f)
            {
                log.Info("---- Es konnte keine Verbindung zur Inventory - DB hergestellt werden.----");
                log.Error(f);
                // Error codes inside the message select the reaction. With the first code the user
                // is warned that the database seems outdated, and the method ends with "Keine
                // Verbindung". With the second code the user is asked whether to create a
                // database; Yes creates and seeds it and returns an empty string, while No falls
                // through to "Keine Verbindung".
                if (f.Message.Contains("42601"))
                {
                    _serviceDialog.ShowMessage("Ihre Datenbank scheint veraltet.\n Setzen Sie sich bitte mit Elnonix-Software in Verbindung", "Datenbank vorhanden!", DialogButton.OK, DialogImage.Warning);

                }
                else if (f.Message.Contains("3D000"))
                {
                    var resp = this._serviceDialog.ShowMessage("Wollen Sie eine neue Inventory-Datenbank erstellen?", "Keine Datenbank vorhanden!", DialogButton.YesNo, DialogImage.Warning);
                    if (resp == DialogResponse.Yes)
                    {
                        try
                        {
                            using (ModelDBInventory context = new ModelDBInventory())
                            {
                                context.Database.CreateIfNotExists();
                                pgpower.Invoke(22, "Create DB");
                            }
                            log.Info("New Database Created!!!");
                            // Seeding runs only after the new database was created, so user data,
                            // print lists and the update check land in the empty database.
                            this.InsertDefaultDataToDB();
                            pgpower.Invoke(25, "Insert Default Values");
                            return String.Empty;
                        }
                        catch (Exception e)
                        {
                            log.Error(e);
                            this._serviceDialog.ShowException(e);
                            return e.Message;
                        }
                    }
                }
                else
                {

                    // A message mentioning automatic migration returns "Download update" without a
                    // dialog; with API access the raw message is returned, also without a dialog.
                    if (f.Message.ToLower().Contains("automatic migration"))
                    {
                        return "Download update";
                    }
                    if (_configurationDatabase?.isAPIAccess == true)
                        return f.Message;

                    // Joins the messages of the whole exception chain from outer to inner, one per
                    // line; an outer "A" wrapping an inner "B" gives "A\nB\n".
                    var message = "";
                    Exception ex = f;
                    message += ex.Message + "\n";
                    while (ex.InnerException != null)
                    {
                        message += ex.InnerException.Message + "\n"; ;
                        ex = ex.InnerException;
                    }
                    _serviceDialog.ShowMessage(message, "*Verbindungsfehler! Inventory*", DialogButton.OK, DialogImage.Error);
                }
            }
            log.Info("No Connection! check login data for Inventory DB!");
            return "Keine Verbindung";
        }


        /// <summary>
        /// Überprüft die Verbindung zur externen Datenbank des Schulverwaltungsprogrammes 
        /// </summary>
        /// <param name="pgpower"></param>
        /// <param name="mandant"></param>
        /// <returns></returns>
        public bool CheckDBConnectionFremdDB(Action<int, string> pgpower, string mandant)
        {
            // Selects the external school-administration database by the host program from
            // ConfigurationDatabase.GetSVPrg. ASV, Schild and SAxSVS each open their own context
            // and read the first student to prove the connection. ASVDualapi is delegated, while
            // OnlyLocalData, Webuntis and API return true without any database. Failures show a
            // dialog and end in false, and mandant is only passed on in the ASVDualapi case.
            HostProgramm hSVP = ConfigurationDatabase.GetSVPrg();
            switch (hSVP)
            {
                case HostProgramm.ASV:
                    // The ASV branch uses ConnectionStrASV as it is, while the Schild branch below
                    // passes the same setting through GetFremdSVP first.
                    ModelDBSVP.myConnection = _configurationDatabase.ConnectionStrASV; ;
                    using (ModelDBSVP context = new ModelDBSVP())
                    {
                        try
                        {
                            {
                                if (context.Database.Connection.State == ConnectionState.Closed)
                                {
                                    context.Database.Connection.Open();
                                    // Reading one student forces a real query, so a login that
                                    // only opens the connection does not count as success.
                                    var schueler = context.DbSchueler.FirstOrDefault();
                                    log.Info("Connection established for SVP DB!!");
                                    pgpower.Invoke(35, "Connection SV-DB");
                                    return true;
                                }
                                else
                                    if (context.Database.Connection.State == ConnectionState.Open
                                        || context.Database.Connection.State == ConnectionState.Connecting
                                        || context.Database.Connection.State == ConnectionState.Executing
                                        || context.Database.Connection.State == ConnectionState.Fetching)
                                {
                                    pgpower.Invoke(35, "Connection Open");
                                    return true;
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            log.Error(e);
                            this._serviceDialog.ShowMessage(e.Message, "Verbindungsfehler!", DialogButton.OK, DialogImage.Error);
                        }
                    }
                    break;
                case HostProgramm.ASVDualapi:
                    return connectASVundDual(pgpower, mandant);
                case HostProgramm.Schild:
                    // Schild first checks that the database exists; when it does not, a dialog is
                    // shown and no open is attempted.
                    ModelDBSchild.myConnection = GetMyConnectionStr.GetFremdSVP(_configurationDatabase?.ConnectionStrASV);
                    using (ModelDBSchild context = new ModelDBSchild())
                    {
                        if (context.Database.Exists())
                        {
                            try
                            {
                                if (context.Database.Connection.State == ConnectionState.Closed)
                                {
                                    context.Database.Connection.Open();
                                    var schueler = context.DbSchueler.FirstOrDefault();
                                    log.Info("Connection established for Schild DB!!");
                                    pgpower.Invoke(30, "Connection Schild");
                                    return true;
                                }
                                else
                                    if (context.Database.Connection.State == ConnectionState.Open
                                        || context.Database.Connection.State == ConnectionState.Connecting
                                        || context.Database.Connection.State == ConnectionState.Executing
                                        || context.Database.Connection.State == ConnectionState.Fetching)
                                {
                                    pgpower.Invoke(30, "Connection Open");
                                    return true;
                                }
                            }
                            catch (Exception e)
                            {

                                // Builds the same outer-to-inner message chain, one message per
                                // line, so the dialog shows the root cause under the wrapper
                                // messages.
                                var message = "";
                                Exception ex = e;
                                message += ex.Message + "\n";
                                while (ex.InnerException != null)
                                {
                                    message += ex.InnerException.Message + "\n"; ;
                                    ex = ex.InnerException;
                                }
                                _serviceDialog.ShowMessage(message, "ModelDBSchild.myConnection Verbindungsfehler!", DialogButton.OK, DialogImage.Error);
                                log.Info("---- Es konnte keine Verbindung zur Schild - DB hergestellt werden.----");
                                log.Error(e);
                            }
                        }
                        else
                            _serviceDialog.ShowException("Keine Datenbank verfügbar für Schild!");
                    }
                    break;
                case HostProgramm.SAxSVS:
                    // The standalone variant also reads ConnectionStrASV directly. Its existence
                    // check uses null-conditionals, so a missing Database object counts as no
                    // database.
                    ModelDBStandalone.myConnection = _configurationDatabase.ConnectionStrASV; ;
                    using (ModelDBStandalone context = new ModelDBStandalone())
                    {
                        if (context.Database?.Exists() == true)
                        {
                            try
                            {
                                if (context.Database?.Connection?.State == ConnectionState.Closed)
                                {
                                    context.Database.Connection.Open();
                                    var schueler = context.DbSchueler.FirstOrDefault();
                                    log.Info("Connection established for SaxSv DB!!");
                                    pgpower.Invoke(30, "Connection SaxDB");
                                    return true;
                                }
                                else
                                    if (context.Database.Connection.State == ConnectionState.Open
                                        || context.Database.Connection.State == ConnectionState.Connecting
                                        || context.Database.Connection.State == ConnectionState.Executing
                                        || context.Database.Connection.State == ConnectionState.Fetching)
                                {
                                    pgpower.Invoke(30, "Connection Open");
                                    return true;
                                }
                            }
                            catch (Exception e)
                            {
                                var message = "";
                                Exception ex = e;
                                message += ex.Message + "\n";
                                while (ex.InnerException != null)
                                {
                                    message += ex.InnerException.Message + "\n"; ;
                                    ex = ex.InnerException;
                                }
                                _serviceDialog.ShowMessage(message, "ModelDBSaxSV.myConnection Verbindungsfehler!", DialogButton.OK, DialogImage.Error);
                                log.Info("---- Es konnte keine Verbindung zur SaxDB - DB hergestellt werden.----");
                                log.Error(e);
                            }
                        }
                        else
                        {
                            log.Error("helpers.HostProgramm.SaxSVS:Keine Datenbank verfügbar");
                            _serviceDialog.ShowException("SaxSVS:Keine Datenbank verfügbar!" + _configurationDatabase.ConnectionStrASV);
                        }

                    }
                    break;

                // Hosts without an external database always count as connected.
                case HostProgramm.OnlyLocalData:
                    return true;
                case HostProgramm.Webuntis:
                    return true;
                case HostProgramm.API:
                    return true;

                // An unknown host value is logged and shown, then ends in false.
                default:
                    log.Error("CheckDBConnectionFremdDB: SV nicht bekannt!");
                    _serviceDialog.ShowException("CheckDBConnectionFremdDB: SV nicht bekannt!");
                    break;
            }

            log.Info("No Connection! check login data for HostSV");
            return false;
        }

        /// <summary>
        /// With API access configured, only the API liveness check with URI and token decides the
        /// result, and any error text it collects is just logged. Without API access, the ASV
        /// database is opened directly.
        /// </summary>
        private bool connectASVundDual(Action<int, string> pgpower, string mandant)
        {
            if (this._configurationDatabase.isAPIASV)
            {
                CheckApiAlive access = new CheckApiAlive(this._configurationDatabase.APIURI, this._configurationDatabase.APIToken);
                bool _conn = access.ASVApiRequestConnectioAlive();
                if (!string.IsNullOrEmpty(access.ErrorMessage))
                {
                    log.Error(access.ErrorMessage);
                }
                return _conn;

            }

            return ConnectASVDualgegenDB(pgpower, mandant);
        }

        /// <summary>
        /// The literal mandant "mandant" selects the ASV login string, otherwise ConnectionStrASV
        /// is used. Success is proven by opening the connection and reading the first student, and
        /// any failure shows the joined message chain and returns false.
        /// </summary>
        private bool ConnectASVDualgegenDB(Action<int, string> pgpower, string mandant)
        {
            {
                if (mandant == "mandant")
                    ModelDBASV.myConnection = _configurationDatabase?.ConnectionStrASVDBLogin;
                else
                    ModelDBASV.myConnection = _configurationDatabase.ConnectionStrASV;

                using (ModelDBASV context = new ModelDBASV())
                {
                    try
                    {
                        if (context.Database.Connection.State == ConnectionState.Closed)
                        {
                            context.Database.Connection.Open();
                            var schueler = context.DbSchueler.FirstOrDefault();
                            log.Info("Connection established for ASV DB!!");
                            pgpower.Invoke(30, "Verbindung SV-DB");
                            return true;
                        }
                        else
                            if (context.Database.Connection.State == ConnectionState.Open
                                || context.Database.Connection.State == ConnectionState.Connecting
                                || context.Database.Connection.State == ConnectionState.Executing
                                || context.Database.Connection.State == ConnectionState.Fetching)
                        {
                            pgpower.Invoke(30, "Connection Open success");
                            return true;
                        }
                    }
                    catch (Exception e)
                    {

                        var message = "";
                        Exception ex = e;
                        message += ex.Message + "\n";
                        while (ex.InnerException != null)
                        {
                            message += ex.InnerException.Message + "\n"; ;
                            ex = ex.InnerException;
                        }
                        _serviceDialog.ShowMessage(message, "Verbindungsfehler!", DialogButton.OK, DialogImage.Error);
                        log.Info("---- Es konnte keine Verbindung zur ASV - DB hergestellt werden.----");
                        log.Error(e);
                    }
                }

            }
            return false;

        }


        /// <summary>
        /// Uses ConnectionStrInventory as it is, with none of the selection done in
        /// CheckDBConnectionInventory. On any failure, including a wrong login, it creates the
        /// database if it is missing and seeds default data without asking the user, and returns
        /// true when that succeeds.
        /// </summary>
        public bool CheckDBConnectionInventoryAccess(Action<int, string> pgpower, ConfigurationDatabase cdb)
        {
            {
                ModelDBInventory.myConnection = _configurationDatabase.ConnectionStrInventory;
                pgpower.Invoke(16, "Connection Inventory");
                try
                {
                    using (ModelDBInventory context = new ModelDBInventory())
                    {

                        if (context.Database.Connection.State == System.Data.ConnectionState.Closed)
                        {
                            context.Database.Connection.Open();
                            // Reading the first group forces a real query after opening, as the
                            // other checks do with their first row.
                            est_Gruppe gruppe = context.BU_Gruppe.FirstOrDefault();
                            log.Info("Connection established for Inventory DB!!");
                            pgpower.Invoke(25, "Connection SV DB");
                            return true;
                        }
                        else
                            if (context.Database.Connection.State == System.Data.ConnectionState.Open
                                || context.Database.Connection.State == System.Data.ConnectionState.Connecting
                                || context.Database.Connection.State == System.Data.ConnectionState.Executing
                                || context.Database.Connection.State == System.Data.ConnectionState.Fetching)
                        {
                            pgpower.Invoke(25, "Connection Open");
                            return true;
                        }
                    }
                }
                catch (Exception ea)
                {
                    log.Error(ea);
                    try
                    {
                        using (ModelDBInventory context = new ModelDBInventory())
                        {
                            context.Database.CreateIfNotExists();
                            pgpower.Invoke(22, "Create DB");
                        }
                        log.Info("New Database Created!!!");
                        this.InsertDefaultDataToDB();
                        pgpower.Invoke(25, "Insert Default Values");
                        return true;
                    }
                    catch (Exception e)
                    {
                        log.Error(e);
                        return false;
                    }

                }
            }
            log.Info("No Connection! check login data for Inventory DB!");
            return false;
        }

        /// <summary>
        /// ####################### ACHTUNG deprecated include for external Schild
        /// </summary>
        /// <param name="pgpower"></param>
        /// <param name="cdb"></param>
        /// <returns></returns>
        public bool CheckDBConnectionFremdDBSchild(Action<int, string> pgpower, ConfigurationDatabase cdb)
        {
            {
                // Assigns ConnectionStrASV to the Schild context directly, without the GetFremdSVP
                // step used in the Schild branch of CheckDBConnectionFremdDB. Success is proven by
                // reading the first student.
                ModelDBSchild.myConnection = _configurationDatabase.ConnectionStrASV;
                pgpower.Invoke(16, "Connection Schild");
                try
                {
                    using (ModelDBSchild context = new ModelDBSchild())
                    {

                        if (context.Database.Connection.State == System.Data.ConnectionState.Closed)
                        {
                            context.Database.Connection.Open();
                            SISchueler schueler = context.DbSchueler.FirstOrDefault();
                            log.Info("Connection established for Inventory-Schild DB!!");
                            pgpower.Invoke(25, "Connection Inventory");
                            return true;
                        }
                        else
                            if (context.Database.Connection.State == System.Data.ConnectionState.Open
                                || context.Database.Connection.State == System.Data.ConnectionState.Connecting
                                || context.Database.Connection.State == System.Data.ConnectionState.Executing
                                || context.Database.Connection.State == System.Data.ConnectionState.Fetching)
                        {
                            pgpower.Invoke(25, "Connection Open");
                            return true;
                        }
                    }
                }
                catch (Exception ea)
                {
                    log.Error(ea);
                    try
                    {
                        using (ModelDBInventory context = new ModelDBInventory())
                        {
                            context.Database.CreateIfNotExists();
                            pgpower.Invoke(22, "Create DB");
                        }
                        log.Info("New Database Created!!!");
                        this.InsertDefaultDataToDB();
                        pgpower.Invoke(25, "Insert Default Data");
                        return true;
                    }
                    catch (Exception e)
                    {
                        log.Error(e);
                        return false;
                    }

                }
            }
            log.Info("No Connection! check login data for Inventory DB!");
            return false;
        }

        /// <summary>
        /// Sends the school name, the stored PIN and the pin code the user entered to the licensing
        /// call. No license gives false. A license copies the school's name and address fields into
        /// the OptionenObj registered as "optio", which GetConfigurationOptionen also returns.
        /// _optionen must be set before this call, because it is dereferenced directly.
        /// </summary>
        public bool GetLizenzWCFPincode(string pincodeeingabe)
        {
            ClientIdentification ci = new ClientIdentification();
            ci.SchulName = _optionen.Schulname;
            ci.TransferIdent = GetPinCode();
            ci.pincodeeingabe = pincodeeingabe;
            InvWCFSrvCommunication wcom = new InvWCFSrvCommunication(ci);
            var license = wcom.DoLicensing(ci);

            if (license == null)
                return false;
            OptionenObj optio = _container.Resolve<OptionenObj>("optio");
            optio.Schulname = license.schulname;
            optio.PLZ = license.plz;
            optio.Ort = license.ort;
            optio.Strasse = license.strasse;
            optio.Telefon = license.telefon;
            optio.Email = license.email1;
            optio.Hausnr = license.hausnr;
            return true;
        }

        /// <summary>
        /// für den Eintag der Funktionen, in der Sax Version gibt es alle Funktionen frei????
        /// </summary>
        /// <returns></returns>
        public bool CheckLizenzVorhanden()
        {
            // Returns true as soon as any stored license row passes every check. The && chain
            // stops at the first failed check, so the date checks only run for rows whose key
            // verifies. An empty license table gives false. The date in datum and its encrypted
            // copy in bemerkung are the values StarteFreischaltung writes.
            using (ModelDBInventory context = new ModelDBInventory())
            {
                var key = context.BU_lizenzen.ToList();
                foreach (var lizenz in key)
                {
                    if (this.VerrifyKey(lizenz)
                        && CheckLizenzPincodeDate(lizenz.bezeichnung)
                        && CheckLizenzKeyAge(lizenz.datum)
                        && Lizenzierung.CompareLizenzDatumValid(lizenz.datum)
                        && Lizenzierung.CompareEncryptedDateTime(lizenz.datum, lizenz.bemerkung))
                        return true;

                }

            }

            return false;
        }


        /// <summary>
        /// Rows missing the pin in bezeichnung or the key in lizenz fail without the verifier being
        /// called; otherwise the key is verified against the pin.
        /// </summary>
        private bool VerrifyKey(EFEntities.est_lizenzen key)
        {
            bool retBool = false;

            if (key != null && key.bezeichnung != null && key.lizenz != null)
            {
                LizenzVerifier2 lizenzV = new LizenzVerifier2();
                retBool = lizenzV.VerifyKey(key.lizenz, key.bezeichnung);
            }
            return retBool;
        }
        /// <summary>
        /// Returns the bezeichnung of the newest license row by datum that has a non-empty one. If
        /// the newest row is empty, the next newer row is used. An empty table, or a database
        /// error, which is logged, gives an empty string.
        /// </summary>
        public string GetPinCode()
        {
            string retValue = "";

            using (ModelDBInventory context = new ModelDBInventory())
            {
                try
                {
                    var lizenzen = context.BU_lizenzen.OrderByDescending(s => s.datum).ToList();

                    foreach (var item in lizenzen)
                    {
                        if (!string.IsNullOrEmpty(item.bezeichnung))
                        {
                            retValue = item.bezeichnung;
                            break;
                        }
                    }

                }
                catch (Exception e)
                {
                    log.Error(e); ;
                }

            }


            return retValue;
        }
        private bool CheckLizenzPincodeDate(string pincode)
        {
            try
            {
                long unixTimeStampInTicks;
                long.TryParse(pincode, out unixTimeStampInTicks);

                DateTime dt = new DateTime(1970, 1, 1, 0, 0, 0, 0, System.DateTimeKind.Utc);
                dt = dt.AddSeconds(unixTimeStampInTicks).ToLocalTime();
                int jahr = dt.Year;
                int jahrAktuell = DateTime.Now.Year;

                return true;
            }
            catch (Exception e)
            {
                log.Error(e);
            }
            return false;
        }

        private bool CheckLizenzKeyAge(DateTime datum)
        {
            return true;
        }

        /// <summary>
        /// Local-only and Webuntis hosts store nothing and return true. Every other host stores a
        /// new license row with the pin, the current time, that time in encrypted form and a key
        /// generated from the pin; these are the fields CheckLizenzVorhanden checks later. Save
        /// errors are not caught and reach the caller.
        /// </summary>
        public bool StarteFreischaltung(string pincode)
        {
            var host = ConfigurationDatabase.GetSVPrg();
            switch (host)
            {
                case HostProgramm.OnlyLocalData:
                    return true;
                case HostProgramm.Webuntis:
                    return true;
                default:
                    using (ModelDBInventory context = new ModelDBInventory())
                    {
                        EFEntities.LizenzVerifier2 verifier = new EFEntities.LizenzVerifier2();
                        est_lizenzen lickey = new est_lizenzen();

                        lickey.bezeichnung = pincode;
                        lickey.datum = DateTime.Now;
                        lickey.programm = "Inventory 2024";
                        lickey.bemerkung = Lizenzierung.EncryptDateTime(lickey.datum);
                        lickey.lizenz = verifier.GenerateKey(pincode);
                        context.BU_lizenzen.Add(lickey);
                        context.SaveChanges();
                    }
                    return true;
            }



        }

        /// <summary>
        /// Returns the same field as GetConfigurationDB, which is null before
        /// SetConfigurationDatabase has run.
        /// </summary>
        public ConfigurationDatabase GetConfigurationDatabase()
        {
            return this._configurationDatabase;
        }
        public ConfigurationDatabase GetConfigurationDB()
        {
            return this._configurationDatabase;
        }

        /// <summary>
        /// Resolves the named "optio" registration from the container rather than returning
        /// _optionen, so it reflects what GetLizenzWCFPincode wrote there.
        /// </summary>
        public OptionenObj GetConfigurationOptionen()
        {
            return _container.Resolve<OptionenObj>("optio");
        }

        public bool UploadErrorPages()
        {
            ClientIdentification ci = new ClientIdentification();
            ci.SchulName = _optionen.Schulname;
            ci.TransferIdent = GetPinCode();
            ci.pincodeeingabe = ci.TransferIdent;

            return false;
        }

        /// <summary>
        /// Maps every configuration row of the given group. No rows give an empty list, while any
        /// exception is logged and gives null, so callers can tell the two apart.
        /// </summary>
        public List<InvConfigListe> GetConfigParameter(string identgruppe)
        {
            try
            {
                List<InvConfigListe> Liste = new List<InvConfigListe>();
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    foreach (est_config item in context.BU_Config.Where(s => s.identgruppe == identgruppe).ToList())
                    {
                        Liste.Add(Mapping.MapInvConfigListe(item));
                    }
                }
                return Liste;
            }
            catch (Exception e)
            {
                log.Error(e);
            }
            return null;
        }

        /// <summary>
        /// Inserts or updates configuration rows, keyed on the pair of value and identgruppe. A
        /// match gets the new ident and ident2, and a different value adds a new row even when the
        /// ident is the same. Each item is saved on its own, so earlier items stay saved when a
        /// later one fails. Exceptions are logged and not passed on.
        /// </summary>
        public void SetConfigParameter(List<InvConfigListe> icl)
        {
            try
            {
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    foreach (var item in icl)
                    {
                        est_config myconfig = context.BU_Config.Where(s => s.value == item.value && s.identgruppe == item.identgruppe).FirstOrDefault();
                        if (myconfig == null)
                        {
                            context.BU_Config.Add(Mapping.MapInvConfigListe(item));
                        }
                        else
                        {
                            myconfig.ident = item.ident;
                            myconfig.ident2 = item.ident2;
                            myconfig.value = item.value;
                            myconfig.identgruppe = item.identgruppe;
                        }
                        // Saving inside the loop also lets a duplicate pair later in the list find
                        // the row just added, so that item updates the row instead of adding a
                        // second one.
                        context.SaveChanges();
                    }
                }
            }
            catch (Exception e)
            {
                log.Error(e);
            }

        }
    }
}
