using System;
using System.IO;

namespace InventoryBibliothek
{
    /// <summary>
    /// Connection settings of the running program. The host program (Schulverwaltung), the
    /// selected school and school year are static: one per process.
    /// </summary>
    public class ConfigurationDatabase
    {
        public static string Schulverwaltung { get; set; }
        public static bool pgASVDualflag { get; set; }
        public static Schule aktuelleSchule { get; set; }
        public static Schuljahr aktuellesSchuljahr { get; set; }
        public static bool _isAPIASV;

        /// <summary>
        /// The host program named by Schulverwaltung (case ignored). ASVDUAL is ASV (dual mode is
        /// pgASVDualflag), SCHILDSQL is Schild; an unknown name throws.
        /// </summary>
        public static helpers.HostProgramm GetSVPrg()
        {
            switch ((Schulverwaltung ?? string.Empty).ToUpper())
            {
                case "SVP": return helpers.HostProgramm.SVP;
                case "ASV":
                case "ASVDUAL": return helpers.HostProgramm.ASV;
                case "STANDALONE": return helpers.HostProgramm.Standalone;
                case "SPLAN": return helpers.HostProgramm.SPlan;
                case "SCHILD":
                case "SCHILDSQL": return helpers.HostProgramm.Schild;
                case "ATLANTIS": return helpers.HostProgramm.Atlantis;
                case "SAXSVS": return helpers.HostProgramm.SaxSVS;
                case "SCHULKARTEI": return helpers.HostProgramm.Schulkartei;
                case "MAGELLAN": return helpers.HostProgramm.Magellan;
                default: throw new NotSupportedException("Schulverwaltung unbekannt: " + Schulverwaltung);
            }
        }

        public string SV { get; set; }
        public string startupDB { get; set; }
        public bool getConstrFromAppConfig { get; set; }
        public bool LizenzValide { get; set; }

        // host database
        public string Server { get; set; }
        public int Port { get; set; }
        public string Datenbank { get; set; }
        public string Schema { get; set; }
        public string Benutzer { get; set; }
        public string Passwort { get; set; }
        public string conASVInventoryDBName { get; set; }

        // inventory database on its own server (ASV dual)
        public string pgServerInv { get; set; }
        public string pgPortInv { get; set; }
        public string pgDBNameInv { get; set; }
        public string pgUserInv { get; set; }
        public string pgPasswortInv { get; set; }

        public string ConnectionStrASV { get; set; }
        public string ConnectionStrInventory { get; set; }
        public string ConnectionStrASVDBLogin { get; set; }
        public string ConnectionStrInventoryDBLogin { get; set; }
        public string ConnectionStrInventoryStartUpDBLogin { get; set; }

        public string Netzwerkpfad { get; set; }
        public string NetzwerkpfadInventory { get; set; }
        public string NetzwerkpfadSchild { get; set; }
        public bool Multiserver { get; set; }
        public bool blFileCopy { get; set; }
        public bool optLockDBConfig { get; set; }
        public string optLockDBPw { get; set; }

        // ASV web API
        public bool isAPIASV { get { return _isAPIASV; } set { _isAPIASV = value; } }
        public bool isAPIASVEnc { get; set; }
        public bool isAPIAccess { get { return isAPIASV; } }
        public string APIURI { get; set; }
        public string APIToken { get; set; }

        // folders, each ending with a separator; the program's own folders are made when first asked for
        public string folderAppStart { get { return AppDomain.CurrentDomain.BaseDirectory; } }
        public string folderRoaming
        {
            get { return Folder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Inventory")); }
        }
        public string folderPicturesLM { get { return Folder(Path.Combine(folderRoaming, "Pictures", "Lernmittel")); } }
        public string folderPicturesPerson { get { return Folder(Path.Combine(folderRoaming, "Pictures", "Personen")); } }

        private static string Folder(string path)
        {
            Directory.CreateDirectory(path);
            return path + Path.DirectorySeparatorChar;
        }

        public ConfigurationDatabase copy()
        {
            return (ConfigurationDatabase)MemberwiseClone();
        }
    }
}
