/*
 * Declares backup and restore of stock data to a directory or the database, import of textbook
 * titles, and the exchange of data with the mobile phone export.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IImportService
    {
        /// <summary>
        /// The progress callbacks come in pairs: one Action advances the bar, an
        /// Action&lt;double&gt; sets its maximum.
        /// </summary>
        bool BestandsdatenSicherung(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue);
        List<string> GetAllDatasavesFromDB();
        bool BestandsdatenRuecksicherung(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue);
        bool BestandsdatenRuecksicherungASV(string PathSourceDirectory, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue);
        /// <summary>
        /// Restore and delete address a backup in the database by an int version.
        /// </summary>
        bool BestandsdatenRuecksicherungFromDB(int Version, Action setProgressBarValue, Action<double> setProgressBarMaxValue);
        void DeleteBestandsdatensicherung(int selectedVersion);
        void ImportLernmittelSVP();
        List<Entities.BU_MOBIL> ReadAllMobilExportData();
        /// <summary>
        /// This overload takes no path and both callbacks default to null, so callers may omit
        /// them.
        /// </summary>
        bool BestandsdatenSicherung(Action SetProgressBarValue = null, Action<double> SetProgressBarMaxValue = null);
        bool MobilPhoneDataExport(string PathSourceDirectory, string SchuljahrId, Action SetProgressBarValue, Action<double> SetProgressBarMaxValue, int VersionsNr);
        /// <summary>
        /// Returns nested lists of VorgangBuchenObj lines read from the directory.
        /// </summary>
        List<List<Entities.VorgangBuchenObj>> ReadExterneDatenBuchungen(string PathToDirectoryRoot);
        bool insertMobilExportData(Entities.BU_MOBIL obj);
    }
}
