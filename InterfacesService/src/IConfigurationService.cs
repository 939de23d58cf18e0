/*
 * Declares the configuration operations the program calls: database and option settings,
 * print-list (Druckliste) thumbnails and data, licence activation by PIN, download of a new
 * version and connection checks. SetConfigurationDatabase takes the database settings together
 * with the Unity container, and the _configurationDatabase property exposes the settings object.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IConfigurationService
    {
        void SetConfigurationDatabase(InventoryBibliothek.ConfigurationDatabase config, Unity.IUnityContainer u_container);
        bool GenerateDrucklistenThumbnail(string drListFilename, int drListVersion, Entities.MetaKlasse AktuelleKlasse, Entities.Person AktuellePerson);
        bool CreateDrucklistenThumbnail(Entities.DrucklistenVorschau dlv, byte[] arrayByte);
        void CreateDrucklistenData(Entities.DrucklistenVorschau dlv);
        void SetConfigurationOptionen(InventoryBibliothek.OptionenObj optio);
        string GetPinCode();
        bool StarteFreischaltung(string pincode);
        bool CheckLizenzVorhanden();
        bool CreateDrucklistenDataAddOneFile(string PathAndFile);
        bool CreateDrucklistenDataExport(string Exportpath);
        List<string> DownloadNewVersion();
        bool GetLizenzWCFPincode(string pincodeeingabe);
        InventoryBibliothek.ConfigurationDatabase _configurationDatabase { get; set; }
        /// <summary>
        /// Config parameters are read per ident group as a list and written back as a list through
        /// SetConfigParameter.
        /// </summary>
        List<Entities.InvConfigListe> GetConfigParameter(string identgruppe);
        void SetConfigParameter(List<Entities.InvConfigListe> icl);
        /// <summary>
        /// The connection checks take a progress callback with an int and a string; this one
        /// returns a string, while the other three return bool.
        /// </summary>
        string CheckDBConnectionInventory(Action<int, string> pgpower, string mandant);
        bool CheckDBConnectionFremdDB(Action<int, string> pgpower, string mandant);
        bool CheckDBConnectionInventoryAccess(Action<int, string> pgpower, InventoryBibliothek.ConfigurationDatabase cdb);
        bool CheckDBConnectionFremdDBSchild(Action<int, string> pgpower, InventoryBibliothek.ConfigurationDatabase cdb);
    }
}
