/*
 * Holds the database settings, the option object and the working folders of the inventory program,
 * and builds the query adapter that fits the configured school administration backend. The
 * constructor stores the configuration and options, registers itself on mapInventoryObj and runs
 * InitPaths. InitPaths picks the roaming folder and the shared all-users folder, creates
 * subfolders through CreateEnvironmentFolders and rebinds the error manager to the log folder.
 * GetAdapter reads the static Schulverwaltung selector to build a connection string and adapter.
 * SetPlausi hands that adapter and the folder paths to a new Plausibilitaet kept in db.
 * SetOptionenPlausi must run after SetPlausi, because it writes into db.
 */
using Entities;
using InventoryBibliothek;
using InventoryDBLib;
using log4net;
using System;
using System.IO;
using System.Reflection;

namespace WpfInventory.Common.Services
{
    public class BaseDBData
    {
        /// <summary>
        /// Null until SetPlausi runs, and SetOptionenPlausi dereferences it without a check.
        /// </summary>
        public Plausibilitaet db { get; set; }
        /// <summary>
        /// These folder fields are filled by CreateEnvironmentFolders only when
        /// _CreateSystemFolders is true; otherwise they stay null.
        /// </summary>
        public string _folderLernmittelPics;
        public string _folderSchuelerPics;
        public string _folderLehrerPics;
        public string _folderDrucklisten;
        public string _folderTabellen;
        public string _folderProtokolle;
        public string _folderSounds;
        /// <summary>
        /// Set by InitPaths to the application base directory. GetAdapter appends "Inventory.mdb"
        /// with no separator, so the template file is looked up directly inside this directory.
        /// </summary>
        public string _folderApplicationStartupPath;
        string _roamingFolderm;
        /// <summary>
        /// Backing field of AllUsersEstrellaPath, written by InitPaths and overwritten by
        /// GetAdapter with the base directory when system folders are switched off.
        /// </summary>
        private string _AllUsersEstrellaPath;
        private ErrorManager em;
        /// <summary>
        /// Rebuilt by the SVP and Access branches of GetAdapter. The Schild branch and a SPLAN call
        /// whose file is missing leave the previous value in place.
        /// </summary>
        public string _ConnectionString;
        public ConfigurationDatabase _configDB;
        public bool _CreateSystemFolders;
        public OptionenObj _Optionen;

        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        public string _roamingFolder
        { get { return _roamingFolderm; }
        set { _roamingFolderm = value; } }
        
        public BaseDBData(ConfigurationDatabase cDB, OptionenObj option)
        {
            // Must be set before InitPaths, which reads it to choose between system-wide folders
            // and folders local to the application.
            _CreateSystemFolders = true;
            _configDB = cDB;
            _Optionen = option;
            mapInventoryObj._bdbd = this;
            // A placeholder error manager with empty paths keeps EM non-null until InitPaths
            // replaces it, once the log folder is known.
            EM = new ErrorManager(false,"", "");
            InitPaths();
        }
        
        /// <summary>
        /// Picks the adapter by comparing the static ConfigurationDatabase.Schulverwaltung string,
        /// case-sensitively, so "standalone" falls into the final branch. SVP builds a pooled
        /// key=value connection string from user, password, host, port and database. STANDALONE and
        /// unknown values use a local Access file, SPLAN uses an Access file under the network
        /// path, and Schild hands the whole configuration to its adapter. ATLANTIS and OTHER throw,
        /// and SPLAN returns null when its file is missing.
        /// </summary>
        public IExecQuery GetAdapter()
        {
            IExecQuery ieq = null;

            if (ConfigurationDatabase.Schulverwaltung == "SVP")
            {
                _ConnectionString = "User ID=" + _configDB.Benutzer +
                                                    ";Password=" + _configDB.Passwort +
                                                    ";Host=" + _configDB.Server +
                                                    ";Port=" + _configDB.Port +
                                                    ";Database=" + _configDB.Datenbank +
                                                    ";Pooling=true;";
                ieq = new DataAdapterSVP(_ConnectionString, EM);

            }

            else if (ConfigurationDatabase.Schulverwaltung == "STANDALONE")
            {
                // With system folders on, the template database is copied into the shared folder
                // only when no Inventory.mdb exists there yet, so an existing database is never
                // overwritten. Copy or directory errors are only logged, and the connection string
                // is still built, so the adapter may point at a missing file.
                if (_CreateSystemFolders)
                {
                    if (AllUsersEstrellaPath != null)
                        if (!File.Exists(AllUsersEstrellaPath + @"\Inventory.mdb"))
                        {
                            try
                            {
                                if (!Directory.Exists(AllUsersEstrellaPath))
                                {
                                    Directory.CreateDirectory(AllUsersEstrellaPath);
                                }
                                File.Copy(_folderApplicationStartupPath + @"Inventory.mdb", AllUsersEstrellaPath + @"\Inventory.mdb");
                            }
                            catch (Exception ex)
                            {
                                log.Error(ex);
                            }
                        }
                }
                else
                { _AllUsersEstrellaPath = AppDomain.CurrentDomain.BaseDirectory; }
                // The Access file is always Inventory.mdb inside _AllUsersEstrellaPath, opened
                // through the Jet OLE DB provider wrapped by MSDataShape.
                _ConnectionString = "Provider=MSDataShape;" +
                   "Data Provider=Microsoft.Jet.OLEDB.4.0;" +
                   "Jet OLEDB:Database Password=<DB_PASSWORD>;" +
                   "Data Source=" + _AllUsersEstrellaPath + @"\Inventory.mdb;";
                ieq = new DataAdapterAccess(_ConnectionString, EM);
            }

            else if (ConfigurationDatabase.Schulverwaltung == "SPLAN")
            {
                string szDBNamentlich = "";
                // Accepts either a folder or a full file path. Lower-casing and removing
                // "inventory.mdb" leaves the folder, and Path.Combine adds the file name back. For
                // example, "\\srv\Inv\Inventory.mdb" becomes "\\srv\inv\" and then
                // "\\srv\inv\Inventory.mdb". A null Netzwerkpfad throws here.
                szDBNamentlich = Path.Combine(_configDB.Netzwerkpfad.ToLower().Replace("inventory.mdb", ""), "Inventory.mdb");
                // When the file is absent, no adapter is created and the method returns null.
                if (File.Exists(szDBNamentlich))
                {
                    _ConnectionString = "Provider=MSDataShape;" +
                                "Data Provider=Microsoft.Jet.OLEDB.4.0;" +
                                "Jet OLEDB:Database Password=<DB_PASSWORD>;" +
                                "Data Source=" + szDBNamentlich + ";";
                    ieq = new DataAdapterAccess(_ConnectionString, EM);
                }
            }
            else if (ConfigurationDatabase.Schulverwaltung == "Schild")
            {
                ieq = new DataAdapterSchild(EM, _configDB);
            }
            else if (ConfigurationDatabase.Schulverwaltung == "ATLANTIS")
            {
                throw new NotImplementedException("Kein Datenadapter gefunden");
            }
            else if (ConfigurationDatabase.Schulverwaltung == "OTHER")
            {
                throw new NotImplementedException("Kein Datenadapter gefunden");
            }
            else
            {
                // An empty or unknown selector is rewritten globally to STANDALONE, so later calls
                // go straight to the STANDALONE branch; the steps below repeat that branch.
                ConfigurationDatabase.Schulverwaltung = "STANDALONE";
                if (_CreateSystemFolders)
                {
                    if (AllUsersEstrellaPath != null)
                        if (!File.Exists(AllUsersEstrellaPath + @"\Inventory.mdb"))
                        {
                            try
                            {

                                if (!Directory.Exists(AllUsersEstrellaPath))
                                {
                                    Directory.CreateDirectory(AllUsersEstrellaPath);
                                }
                                File.Copy(_folderApplicationStartupPath + @"Inventory.mdb", AllUsersEstrellaPath + @"\Inventory.mdb");
                            }
                            catch (Exception ex)
                            {
                                log.Error(ex);
                            }
                        }
                }
                else
                { _AllUsersEstrellaPath = AppDomain.CurrentDomain.BaseDirectory; }
                _ConnectionString = "Provider=MSDataShape;" +
                   "Data Provider=Microsoft.Jet.OLEDB.4.0;" +
                   "Jet OLEDB:Database Password=<DB_PASSWORD>;" +
                   "Data Source=" + _AllUsersEstrellaPath + @"\Inventory.mdb;";
                ieq = new DataAdapterAccess(_ConnectionString, EM);
            }
            return ieq;
        }

        /// <summary>
        /// Only swaps the reference. db keeps the old values until SetOptionenPlausi runs, and a
        /// changed storage path takes effect only after InitPaths runs again.
        /// </summary>
        public void SetOptionen(OptionenObj optio)
        {
            _Optionen = optio;
        }

        /// <summary>
        /// Builds a new Plausibilitaet from the current EM, folder paths, flag, adapter and
        /// progress callbacks, replacing any earlier one. Call it after InitPaths, so the paths are
        /// filled.
        /// </summary>
        public void SetPlausi(OptionenObj optio, ConfigurationDatabase cDB, IExecQuery ieq, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue)
        {
            db = new Plausibilitaet(optio, EM, AllUsersEstrellaPath, ieq, _roamingFolder,_folderApplicationStartupPath, 
                _CreateSystemFolders, SetProgressBarValue, SetProgressBarMaxValue, cDB);
        }

        /// <summary>
        /// Copies the school's contact fields from _Optionen into db, turning null text into empty
        /// strings. db and _Optionen must both be non-null.
        /// </summary>
        public void SetOptionenPlausi()
        {
            db._optionen = _Optionen;
            db.m_Schfax = _Optionen.Fax == null ? "" : _Optionen.Fax;
            db.m_SchMail = _Optionen.Email == null ? "" : _Optionen.Email;
            db.m_SchOrt = _Optionen.Ort == null ? "" : _Optionen.Ort;
            db.m_Schplz = _Optionen.PLZ == null ? "" : _Optionen.PLZ;
            // A null Strasse gives an empty street even when Hausnr is set. Otherwise the result
            // is "Strasse Hausnr", with a trailing space when Hausnr is empty.
            db.m_SchStr = _Optionen.Strasse == null ? "" : _Optionen.Strasse + " " + _Optionen.Hausnr;
            db.m_Schtel = _Optionen.Telefon == null ? "" : _Optionen.Telefon;
            db.m_Schulname = _Optionen.Schulname == null ? "" : _Optionen.Schulname;
            // Zero days means one year ahead. For example, 30 gives today plus 30 days, while a
            // negative value gives a date in the past.
            db.m_RueckgabedatumIdealDate = _Optionen.mwTageRDatZukunft == 0 ? DateTime.Now.AddDays(365) : DateTime.Now.AddDays(_Optionen.mwTageRDatZukunft);
        }

        #region ERROR_MANAGER

        public ErrorManager EM
        {
            get { return em; }
            set { em = value; }
        }

        public string AllUsersEstrellaPath
        {
            get { return _AllUsersEstrellaPath; }
        }

        #region Initialisierung

        /// <summary>
        /// Roaming folder priority: a non-blank optSpeicherpfadMapping, given a trailing backslash
        /// ("D:\Daten" becomes "D:\Daten\"), else an AppData subfolder whose name depends on
        /// _CreateSystemFolders. A null _Optionen or a null mapping also takes the AppData path.
        /// </summary>
        public void InitPaths()
        {
            _folderApplicationStartupPath = AppDomain.CurrentDomain.BaseDirectory;
            if(_Optionen != null)
                if (_Optionen.optSpeicherpfadMapping!= null) 
                { 
                // A mapping of only whitespace counts as empty.
                if (string.IsNullOrEmpty(_Optionen.optSpeicherpfadMapping.Trim()))
                {
                    if (_CreateSystemFolders)
                    { _roamingFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create) + @"\estrella\"; }
                    else
                    { _roamingFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create) + @"\WpfInventory\Inventory\2.0.0.9\"; }
                }
                else
                {
                    _roamingFolder = _Optionen.optSpeicherpfadMapping.EndsWith(@"\") ? _Optionen.optSpeicherpfadMapping : _Optionen.optSpeicherpfadMapping + @"\";
                    // A custom folder is created only in system-folder mode; otherwise it may not
                    // exist.
                    if(!Directory.Exists(_roamingFolder))
                    {
                        if (_CreateSystemFolders)
                        Directory.CreateDirectory(_roamingFolder);
                    }
                }
                }
                else
                {
                    if (_CreateSystemFolders)
                    { _roamingFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create) + @"\estrella\"; }
                    else
                    { _roamingFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create) + @"\WpfInventory\Inventory\2.0.0.9\"; }
                }
            else
            {
                if (_CreateSystemFolders)
                { _roamingFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create) + @"\estrella\"; }
                else
                { _roamingFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.Create) + @"\WpfInventory\Inventory\2.0.0.9\"; }
            }
            if (_CreateSystemFolders)
            {
                // The first 8 characters of the profile path are kept and "\All Users\estrella" is
                // added, so "C:\Users\x" becomes "C:\Users\All Users\estrella". A profile path
                // shorter than 8 characters makes Substring throw.
                _AllUsersEstrellaPath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile, Environment.SpecialFolderOption.Create);
                _AllUsersEstrellaPath = _AllUsersEstrellaPath.Substring(0, 8) + @"\All Users\estrella";
                CreateEnvironmentFolders();
            }
            else
            {
                // In application-local mode CreateEnvironmentFolders creates nothing, so the
                // folder fields stay null.
                _AllUsersEstrellaPath = _folderApplicationStartupPath + @"\AllUsers\";
                CreateEnvironmentFolders();
            }
            // The error manager is rebuilt after the folders are set; _folderProtokolle is null
            // when system folders are off.
            EM = new ErrorManager(false, _folderProtokolle, _AllUsersEstrellaPath);
        }

        /// <summary>
        /// Works only in system-folder mode. Each subfolder is the roaming folder plus a name and a
        /// backslash, which relies on InitPaths always ending _roamingFolder with a backslash.
        /// </summary>
        public void CreateEnvironmentFolders()
        {
            if (_CreateSystemFolders)
            {
                if (!Directory.Exists(_roamingFolder))
                {
                    Directory.CreateDirectory(_roamingFolder);
                }

                _folderLernmittelPics = _roamingFolder + @"LM" + @"\";

                if (!Directory.Exists(_folderLernmittelPics))
                {
                    Directory.CreateDirectory(_folderLernmittelPics);
                }

                _folderSchuelerPics = _roamingFolder + @"Schueler\";

                if (!Directory.Exists(_folderSchuelerPics))
                {
                    Directory.CreateDirectory(_folderSchuelerPics);
                }

                _folderLehrerPics = _roamingFolder + @"Lehrer\";

                if (!Directory.Exists(_folderLehrerPics))
                {
                    Directory.CreateDirectory(_folderLehrerPics);
                }

                _folderDrucklisten = _roamingFolder + @"Listen\";

                if (!Directory.Exists(_folderDrucklisten))
                {
                    Directory.CreateDirectory(_folderDrucklisten);
                }

                _folderSounds = _roamingFolder + @"Sounds\";

                if (!Directory.Exists(_folderSounds))
                {
                    Directory.CreateDirectory(_folderSounds);
                }

                _folderTabellen = _roamingFolder + @"Tabellen\";

                if (!Directory.Exists(_folderTabellen))
                {
                    Directory.CreateDirectory(_folderTabellen);
                }

                _folderProtokolle = _roamingFolder + @"Protokolle\";

                if (!Directory.Exists(_folderProtokolle))
                {
                    Directory.CreateDirectory(_folderProtokolle);
                }
            }
        }

        #endregion

        #endregion
    }
}
