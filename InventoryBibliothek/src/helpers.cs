using System;
using System.Data;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Windows.Media.Imaging;
using System.Xml.Serialization;
using ServerEntities;

namespace InventoryBibliothek
{
    /// <summary>
    /// Conversions shared by the services: condition letters of the legacy tables, prices,
    /// scanner ids, pictures, and the settings kept on disc across a program update.
    /// </summary>
    public static class helpers
    {
        internal static readonly CultureInfo deDE = CultureInfo.GetCultureInfo("de-DE");

        /// <summary>
        /// State of a person in the dunning process (named helpers.enuStatusMahnwesen).
        /// </summary>
        public enum enuStatusMahnwesen
        {
            nix = 0,
            AutoVORG,
            Mahnung1,
            Mahnung2,
            MahnungNot,
            VerlustAnzeige,
            ClosedAndInvStatusNotify,
            Closed_RueckgabeMW,
            ErrorInEMailAdresse,

            UngueltigeMailAdresse = ErrorInEMailAdresse,
        }

        /// <summary>
        /// Host school administration program, as ConfigurationDatabase.GetSVPrg gives it.
        /// </summary>
        public enum HostProgramm
        {
            SVP = 1,
            Schulkartei,
            Magellan,
            Atlantis,
            Standalone,
            SPlan,
            ASV,
            Schild,
            SaxSVS,
            // GetSVPrg yields the values above; the ones below are only named by callers
            OnlyLocalData,
            Webuntis,
            Untis,
            Moodle,
            MoodleStammdatenPlugin,
            ASVStandalone,
            MUSS,
            SchILDWindows,
            SONDERDB,
            schildDual,
            schildDualLanmelio,
            WinSchuleStandard,
            WinSchuleSAXStandalone,
            ASVDualapi,
            API,
            Inventar,
            FreesoftSchild3,
            SchuCloud,
            StudiPlaner,
            ASV_IQES_Mvp3,
            LocalSAXDBASV,
            LocalSAXDBASVInventar,
            SAXDB,
            standaloneASV,
            Einwilligungsprozess,
            sp2,
            ASVBL,
            Edubase,
            Kitar,
            MDF,
            MSSQL,
            Navigator,
            Postgre,
            TER,
            demo,
            EF,

            // same programs, other spellings
            schildASV = ASV, asv = ASV,
            SchILD = Schild, schild = Schild,
            standAlone = Standalone,
            SAxSVS = SaxSVS, SAX = SaxSVS,
            // the local SaxSVS database (DataServiceSax, PersonServiceSax) that the import menu serves
            LokalASV = SaxSVS,
        }

        #region condition letters (N neu, G gut, M mittel, S schlecht, U unbekannt, Z unzureichend)
        public static char ConvertZustandZuChar(enumLernmittelZustand zustand)
        {
            switch (zustand)
            {
                case enumLernmittelZustand.neu: return 'N';
                case enumLernmittelZustand.gut: return 'G';
                case enumLernmittelZustand.mittel: return 'M';
                case enumLernmittelZustand.schlecht: return 'S';
                case enumLernmittelZustand.unzureichend: return 'Z';
                default: return 'U';
            }
        }

        public static string ConvertZustandZuString(enumLernmittelZustand zustand)
        {
            return ConvertZustandZuChar(zustand).ToString();
        }

        public static enumLernmittelZustand ConvertStringZuZustand(string zustand)
        {
            switch ((zustand ?? string.Empty).Trim().ToUpper())
            {
                case "N": return enumLernmittelZustand.neu;
                case "G": return enumLernmittelZustand.gut;
                case "M": return enumLernmittelZustand.mittel;
                case "S": return enumLernmittelZustand.schlecht;
                case "Z": return enumLernmittelZustand.unzureichend;
                default: return enumLernmittelZustand.unbekannt;
            }
        }

        /// <summary>
        /// The condition a scan booking gives a copy: its own when the booking keeps conditions.
        /// </summary>
        public static enumLernmittelZustand ConvertZustandDefaultzustand(enumLernmittelZustandScan zustandDefault, enumLernmittelZustand zustand)
        {
            return zustandDefault == enumLernmittelZustandScan.Reserviert ? enumLernmittelZustand.reserviert : zustand;
        }

        public static char BoolToChar(bool value)
        {
            return value ? 'J' : 'N';
        }

        public static bool charToBool(string value)
        {
            return (value ?? string.Empty).Trim().ToUpper() == "J";
        }
        #endregion

        /// <summary>
        /// "12,50 €", "12,50" and "12.50" give 12.5; no price (null or empty) gives 0; anything
        /// else throws FormatException.
        /// </summary>
        public static double convertPreisToDouble(string preis)
        {
            string p = (preis ?? string.Empty).Replace("€", "").Trim();
            if (p.Length == 0)
                return 0;
            if (p.Contains(".") && !p.Contains(","))
                return double.Parse(p, CultureInfo.InvariantCulture);
            return double.Parse(p, NumberStyles.Number, deDE);
        }

        /// <summary>
        /// Scanner ids: a number is padded with leading zeros to 10 digits, a prefixed id
        /// ("L123") gets the zeros after its first character up to 11 characters.
        /// </summary>
        public static string AddNulls(string ScannerValue)
        {
            if (double.TryParse(ScannerValue, out _))
            {
                while (ScannerValue.Length < 10)
                    ScannerValue = ScannerValue.Insert(0, "0");
            }
            else
            {
                while (ScannerValue.Length < 11 && ScannerValue.Length > 1)
                    ScannerValue = ScannerValue.Insert(1, "0");
            }
            return ScannerValue;
        }

        /// <summary>
        /// Strips leading characters until the rest is a number: "S0012" gives "0012".
        /// </summary>
        public static string RemoveNulls(string val)
        {
            while (val.Length > 0 && !int.TryParse(val, out _))
                val = val.Remove(0, 1);
            return val;
        }

        public static string ClearISBN(string ISBN)
        {
            return ISBN.Trim().Replace("-", "").Replace(".", "").Replace(":", "").Replace("/", "").Replace(@"\", "");
        }

        /// <summary>
        /// Gender codes of the host programs ("w", "weibl.", "2", "W") to "weiblich"/"männlich".
        /// </summary>
        public static string MapGeschlechtWaufWeiblich(string geschlecht)
        {
            switch ((geschlecht ?? string.Empty).Trim().ToLower())
            {
                case "w":
                case "weibl.":
                case "weiblich":
                case "2":
                    return "weiblich";
                case "m":
                case "männl.":
                case "männlich":
                case "1":
                    return "männlich";
                default:
                    return geschlecht;
            }
        }

        public static bool isEMailValid(string email)
        {
            return !string.IsNullOrWhiteSpace(email) && Regex.IsMatch(email.Trim(), @"^[^@\s]+@[^@\s]+\.[^@\s]+$");
        }

        /// <summary>
        /// The sheet reader delivers the header line as first row: its texts become the column
        /// names and the row is removed.
        /// </summary>
        public static void ReplaceColumnFirstRowProblem(ref DataSet ds)
        {
            DataTable t = ds.Tables[0];
            if (t.Rows.Count == 0) return;
            for (int i = 0; i < t.Columns.Count; i++)
            {
                string name = t.Rows[0][i].ToString().Trim();
                if (name.Length > 0 && !t.Columns.Contains(name))
                    t.Columns[i].ColumnName = name;
            }
            t.Rows.RemoveAt(0);
            t.AcceptChanges();
        }

        #region pictures
        public static BitmapImage ConvertByteArrayToBitmapImage(byte[] bytes)
        {
            if (bytes == null || bytes.Length == 0) return null;
            var image = new BitmapImage();
            using (var ms = new MemoryStream(bytes))
            {
                image.BeginInit();
                image.CacheOption = BitmapCacheOption.OnLoad;
                image.StreamSource = ms;
                image.EndInit();
            }
            image.Freeze();
            return image;
        }

        public static BitmapImage Bitmap2BitmapImage(System.Drawing.Bitmap bitmap)
        {
            using (var ms = new MemoryStream())
            {
                bitmap.Save(ms, ImageFormat.Png);
                return ConvertByteArrayToBitmapImage(ms.ToArray());
            }
        }

        public static byte[] BitmapImage2Array(BitmapImage image)
        {
            if (image == null) return null;
            var encoder = new JpegBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(image));
            using (var ms = new MemoryStream())
            {
                encoder.Save(ms);
                return ms.ToArray();
            }
        }
        #endregion

        #region messages to and from the book/licence service
        public static byte[] GetByteStreamIC2(InfoContainer ic)
        {
            using (var ms = new MemoryStream())
            {
                new DataContractSerializer(typeof(InfoContainer)).WriteObject(ms, ic);
                return ms.ToArray();
            }
        }

        public static InfoContainer GetICFromByteStream2(byte[] bytes)
        {
            using (var ms = new MemoryStream(bytes))
                return (InfoContainer)new DataContractSerializer(typeof(InfoContainer)).ReadObject(ms);
        }

        /// <summary>
        /// Protects a message for this machine (DPAPI, LocalMachine). The service stand-in reads the
        /// update check's request (the wrong-cover report it keeps unread); decryptArray reads its
        /// answers, which it protects the same way.
        /// </summary>
        public static byte[] encryptArray(byte[] data)
        {
            return ProtectedData.Protect(data, null, DataProtectionScope.LocalMachine);
        }

        public static byte[] decryptArray(byte[] data)
        {
            return ProtectedData.Unprotect(data, null, DataProtectionScope.LocalMachine);
        }
        #endregion

        #region settings kept on disc across an update (written by UpdateInventory)
        internal static string SettingsFile
        {
            get { return Path.Combine(new ConfigurationDatabase().folderRoaming, "InventorySettings.xml"); }
        }

        internal static void SettingsFromLocalDiscWrite(ConfigurationDatabase cfg)
        {
            var copy = cfg.copy();
            copy.Passwort = InvEncryption.secEncryptString(cfg.Passwort ?? "");
            copy.pgPasswortInv = InvEncryption.secEncryptString(cfg.pgPasswortInv ?? "");
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile));
            using (var fs = File.Create(SettingsFile))
                new XmlSerializer(typeof(ConfigurationDatabase)).Serialize(fs, copy);
        }

        /// <summary>
        /// The settings saved before an update, or null when there are none.
        /// </summary>
        public static ConfigurationDatabase SettingsFromLocalDiscRead()
        {
            if (!File.Exists(SettingsFile)) return null;
            ConfigurationDatabase cfg;
            using (var fs = File.OpenRead(SettingsFile))
                cfg = (ConfigurationDatabase)new XmlSerializer(typeof(ConfigurationDatabase)).Deserialize(fs);
            cfg.Passwort = InvEncryption.secDecryptString(cfg.Passwort);
            cfg.pgPasswortInv = InvEncryption.secDecryptString(cfg.pgPasswortInv);
            return cfg;
        }

        public static void SettingsFromLocalDiscDeleteFiles()
        {
            if (File.Exists(SettingsFile)) File.Delete(SettingsFile);
        }
        #endregion
    }
}
