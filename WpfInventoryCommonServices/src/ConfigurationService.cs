/*
 * Implements the configuration service on top of BaseDBData. It reads and writes the single
 * configuration row through b.db, maps it into OptionenObj and ConfigurationDatabase, forwards
 * license checks and activation to the database, and fetches license data through a remote client.
 * The Unity container passed to SetConfigurationDatabase is used to resolve a fresh BaseDBData
 * when db is missing, the shared "optio" options and the picture and print services for
 * thumbnails. That call must therefore come before any method that resolves from the container.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;
using Entities;
using InterfacesService;
using log4net;
using Unity;
using InventoryBibliothek;
using InvClient;
using ServerEntities;

namespace WpfInventory.Common.Services
{
    public class ConfigurationService : IConfigurationService
    {
        #region private

        /// <summary>
        /// GetConfigurationOptionen may replace this with the container's instance.
        /// </summary>
        public BaseDBData b { get; set; }

        #endregion

        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        
        public ConfigurationDatabase _configurationDatabase
        {
            get;
            set;
        }

        public OptionenObj _optionen
        {
            get;
            set;
        }

        public ConfigurationService(BaseDBData u_base)
        {
            b = u_base;
        }

        /// <summary>
        /// Null until SetConfigurationDatabase runs; every Resolve call depends on it.
        /// </summary>
        IUnityContainer _container;

        /// <summary>
        /// Only the configuration is checked for null; the container is stored as given.
        /// </summary>
        public void SetConfigurationDatabase(ConfigurationDatabase config, IUnityContainer u_container)
        {
            if (config == null)
                throw new ArgumentNullException("ConfigurationService error");
            _configurationDatabase = config;
            _container = u_container;
        }

        public bool CreateDrucklistenDataExport(string Exportpath)
        {

            return false;

        }

        /// <summary>
        /// Reads only the first row of the config table, so an empty table throws
        /// IndexOutOfRangeException. msm3 holds the lock password, and msm4 counts as true only
        /// when it reads "true" in any casing.
        /// </summary>
        public ConfigurationDatabase GetConfigurationDB()
        {
            var dc = new ConfigurationDatabase();

            DataRow q = b.db.GetAllBu_config().Rows[0];

            dc.optLockDBPw = q["msm3"].ToString();
            string msm4 = q["msm4"].ToString();
            dc.optLockDBConfig = msm4.ToLower() == "true" ? true : false; 

            return dc;
        }

        public OptionenObj GetConfigurationOptionen()
        {
            var optionen = new OptionenObj();

            // When db is missing, b is swapped for the container's BaseDBData, and the next line
            // needs that instance's db to be set.
            if(b.db == null)
            {
                BaseDBData bd = _container.Resolve<BaseDBData>();
                b = bd;
            }
            DataTable dt = b.db.GetAllBu_config();

            MapOptionenToObj(optionen, dt);
            return optionen;
        }

        /// <summary>
        /// Maps the contact columns plus the login password (msm1) and its switch (msm2, parsed
        /// like msm4). Hausnr is not read from the table.
        /// </summary>
        private void MapOptionenToObj(OptionenObj result, DataTable dt)
        {
            DataRow q = dt.Rows[0];

            result.Schulname = q["schulname"].ToString();
            result.Strasse = q["schstr"].ToString();
            result.PLZ = q["schplz"].ToString();
            result.Ort = q["schort"].ToString();
            result.Fax = q["schfax"].ToString();
            result.Telefon = q["schtel"].ToString();
            result.Email = q["schmail"].ToString();
            result.PasswortAnmeldung = q["msm1"].ToString();
            string msm2 = q["msm2"].ToString();
            result.optLogOnPasswordAktiv = msm2.ToLower() == "true" ? true : false;
        }

        /// <summary>
        /// The arguments are positional: fixed "1", "1", "odbc" and empty strings fill columns that
        /// are not used, and their order must match the parameters of UpdateBu_config. Booleans are
        /// written through ToString as "True" or "False", which the readers accept because they
        /// lower-case before comparing. Returns false when b or db is null, or when the update
        /// throws.
        /// </summary>
        public bool SetConfigurationOptionen(OptionenObj config, bool DBaktiv, string DBPW)
        {
            try
            {
                var result = config;

                if (b != null)
                {
                    if (b.db != null)
                    {
                        b.db.UpdateBu_config("1", "1", "odbc", "", "", "", result.PasswortAnmeldung,
                            result.optLogOnPasswordAktiv.ToString(), DBPW, DBaktiv.ToString(), "", "", "", "", "", "", "", "", "",
                            result.Schulname, result.Strasse, result.PLZ, result.Ort, result.Telefon,
                            result.Fax, result.Email);
                    }
                    else
                        return false;
                }
                else
                    return false;

            }
            catch (Exception e)
            {
                log.Error(e);
                return false;
            }

            return true;
        }

        public void CreateDrucklistenData(DrucklistenVorschau dlv)
        {
        }

        public string CheckDBConnectionInventory(Action<int, string> pgpower, string mandant)
        {
            return "";
        }

        public bool CheckDBConnectionFremdDB(Action<int, string> pgpower, string mandant)
        {
            return true;
        }

        /// <summary>
        /// True only when the path is non-empty and the file exists; the progress callback is not
        /// called.
        /// </summary>
        public bool CheckDBConnectionInventoryAccess(Action<int, string> pgpower, ConfigurationDatabase cdb)
        {

            if (!string.IsNullOrEmpty(cdb.NetzwerkpfadInventory))
                if (File.Exists(cdb.NetzwerkpfadInventory))
                    return true;

            return false;
        }

        public bool CheckDBConnectionFremdDBSchild(Action<int, string> pgpower, ConfigurationDatabase cdb)
        {

            if (!string.IsNullOrEmpty(cdb.NetzwerkpfadSchild))
                if (File.Exists(cdb.NetzwerkpfadSchild))
                    return true;

            return false;
        }

        public ConfigurationDatabase GetConfigurationDatabase()
        {
            return GetConfigurationDB();
        }

        /// <summary>
        /// Reads the current lock settings first so that saving options keeps them. If that read
        /// fails, the error is logged and nothing is written.
        /// </summary>
        public void SetConfigurationOptionen(OptionenObj optio)
        {
            ConfigurationDatabase cdb;
            try
            {
                cdb = GetConfigurationDB();
            }
            catch (Exception e)
            {
                log.Error(e);
                return;
            }
            SetConfigurationOptionen(optio, cdb.optLockDBConfig, cdb.optLockDBPw);
        }

        public bool CreateDrucklistenDataAddOneFile(string PathAndFile)
        {
            log.Debug("not implemented hvjh345fjh");
            return false;
        }



        public bool CheckLizenzVorhanden()
        {
            return b.db.CheckLizenzVorhanden();
        }

        /// <summary>
        /// Uses Email and Schulname from b._Optionen, so a null _Optionen throws.
        /// </summary>
        public bool StarteFreischaltung(string pincode)
        {
            return b.db.InsertKeyToDBest_lizenzen(b._Optionen.Email, b._Optionen.Schulname, pincode);
        }


        public string GetPinCode()
        {
            log.Debug("not implemented 987kxsd");
            return "";
        }

        public void CreateBenutzerverwaltungData()
        {
            log.Debug("CreateBenutzerverwaltungData not implemented 987kjhfsd");
        }

        /// <summary>
        /// Builds the identification from _optionen, which is distinct from b._Optionen, and from
        /// GetPinCode. On a non-null result it copies the address fields into the container's
        /// shared "optio" instance, so every holder of that instance sees them. Nothing is written
        /// to the database here.
        /// </summary>
        public bool GetLizenzWCFPincode(string pincodeeingabe)
        {
            var ident = new ClientIdentification();
            ident.SchulName = _optionen == null ? null : _optionen.Schulname;
            ident.TransferIdent = GetPinCode();
            ident.pincodeeingabe = pincodeeingabe;

            LicenseContainer retValue;
            retValue = (new InvWCFSrvCommunication(ident)).DoLicensing(ident);

            if (retValue == null)
            { return false; }

            OptionenObj aa = _container.Resolve<OptionenObj>("optio");
            aa.Schulname = retValue.schulname;
            aa.PLZ = retValue.plz;
            aa.Ort = retValue.ort;
            aa.Strasse = retValue.strasse;
            aa.Telefon = retValue.telefon;
            aa.Email = retValue.email1;
            aa.Hausnr = retValue.hausnr;

            return true;
        }


        public List<string> DownloadNewVersion() {

            log.Debug("not implemented 987kxvsdfjhfsd");
            return null;
        }


        public bool UploadErrorPages()
        {
            log.Debug("not implemented 98xvgsdfjhfsd");
            return false;
        }

        public bool CreateDrucklistenThumbnail(DrucklistenVorschau dlv)
        {
            log.Debug("not implemented 9dfggsdfjhfsd");
            return false;
        }

        public bool DeleteAllDrucklistenThumbnail()
        {
            log.Debug("not implemented 9rtzrtzfjhfsd");
            return false;
        }

        /// <summary>
        /// Looks for an exact, case-insensitive file name in the first icon group. If none matches,
        /// it builds a preview under "Listen\" and borrows an Id from a similar list. It then
        /// prints a thumbnail with the class as subject when BedarfNav is Klasse, otherwise with
        /// the person. It returns whether an exact match was found, and printing happens either
        /// way.
        /// </summary>
        public bool GenerateDrucklistenThumbnail(string drListFilename, int drListVersion, MetaKlasse AktuelleKlasse, Person AktuellePerson)
        {
            bool retvalue = false;

            var pic = _container.Resolve<IPictureProvider>();
            var print = _container.Resolve<IPrintService>();

            List<List<DrucklistenVorschau>> listlDrucklistenIcons = pic.GetDrucklistenIcons();

            DrucklistenVorschau dlVorschau = null;

            // Only index 0 is searched, so an empty outer list throws.
            foreach (var dl in listlDrucklistenIcons[0])
            {
                if (drListFilename.ToLower() == dl.FileName.ToLower())
                {
                    dlVorschau = dl;
                    retvalue = true;
                    break;
                }
            }

            if (!retvalue)
            {
                dlVorschau = new DrucklistenVorschau(0);
                dlVorschau.FileName = drListFilename;
                dlVorschau.RelativPath = @"Listen\" + drListFilename;
                FindAehnlicheDruckliste(drListFilename, listlDrucklistenIcons, dlVorschau);
            }

                dlVorschau.version = drListVersion;
                dlVorschau.printThumbnail = true;
            if(dlVorschau.BedarfNav == InventoryBibliothek.enumDrucklisteBedarfNav.Klasse)
            print.PrintDruckliste(dlVorschau, AktuelleKlasse, AktuelleKlasse);
            else
            print.PrintDruckliste(dlVorschau, AktuellePerson, AktuelleKlasse);

            return retvalue;
        }

        /// <summary>
        /// Strips every ".lst" and ".lbl" and compares case-sensitively, unlike the exact match. It
        /// first looks for a stored name containing the requested one, then for one contained in
        /// it. For example, "Ausleihe.lst" matches a stored "Ausleihe_Klasse.lst" by the first
        /// test. A name that is empty after stripping matches the first entry. With no match, the
        /// Id keeps its constructor value.
        /// </summary>
        private static void FindAehnlicheDruckliste(string drListFilename, List<List<DrucklistenVorschau>> listlDrucklistenIcons, DrucklistenVorschau foundDLVorschau)
        {
            DrucklistenVorschau result = listlDrucklistenIcons[0].Where(s => s.FileName.Replace(".lst", "").Replace(".lbl", "").Contains(drListFilename.Replace(".lst", "").Replace(".lbl", ""))).FirstOrDefault();
            DrucklistenVorschau result2 = listlDrucklistenIcons[0].Where(s => drListFilename.Replace(".lst", "").Replace(".lbl", "").Contains(s.FileName.Replace(".lst", "").Replace(".lbl", ""))).FirstOrDefault();
            if (result != null)
            {
                foundDLVorschau.Id = result.Id;
            }
            else
            {
                if (result2 != null)
                {
                    foundDLVorschau.Id = result2.Id;
                }
            }
        }

        public bool CreateDrucklistenThumbnail(DrucklistenVorschau dlv, byte[] arrayByte)
        {
            return false;
        }

        public List<InvConfigListe> GetConfigParameter(string identgruppe)
        {
            return null;
        }

        public void SetConfigParameter(List<InvConfigListe> icl)
        {
        }
    }
}
