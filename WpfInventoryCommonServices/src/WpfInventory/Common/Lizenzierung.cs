/*
 * Decides whether the program may run by combining the license lookup of the configuration service
 * with a fixed expiry cutoff. It keeps the reason for the last result in FehlerGrundCheckLizenz
 * and shows it in a message box when the cutoff has passed. Static helpers turn a DateTime into a
 * rounded formula string, compare against one, and accept license dates from the current year or
 * the first two months of the previous year.
 */
using InventoryBibliothek;
using InterfacesService;
using log4net;
using System;
using System.Collections.Generic;
using System.Windows;
using Unity;

namespace WpfInventory.Common
{
    public class Lizenzierung
    {
        private readonly ConfigurationDatabase _configurationDatabase;
        public readonly IConfigurationService _serviceConfiguration;
        private readonly IInventoryServerLookup _serviceInventoryServer;

        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        public Lizenzierung(IConfigurationService ics, IInventoryServerLookup iisl, ConfigurationDatabase cD) 
        {
            _configurationDatabase = cD;
            _serviceConfiguration = ics;
            _serviceInventoryServer = iisl;
        }

        private string fehlerGrundCheckLizenz;
        public string FehlerGrundCheckLizenz
        {
            get { return this.fehlerGrundCheckLizenz; }
            set { this.fehlerGrundCheckLizenz = value; }
        }
        
        /// <summary>
        /// Uses the default double formatting, so the producing and comparing sides must run under
        /// the same culture for the strings to match.
        /// </summary>
        public static string EncryptDateTime(DateTime dt)
        {
            return EncryptDateTimeFormula(dt.Ticks).ToString();
        }

        private static double EncryptDateTimeFormula(long valueDT)
        {
            return Math.Round(Math.Sqrt(valueDT) * 2.485, 2);
        }

        public static bool CompareEncryptedDateTime(DateTime dt, string encryptDT)
        {
            if (string.IsNullOrEmpty(encryptDT)) { return false; }

            string strCompare = EncryptDateTimeFormula(dt.Ticks).ToString();
            if (encryptDT == strCompare) { return true; }

            return false;
        }


        /// <summary>
        /// With the current year Y, any date in Y passes and January or February of Y-1 pass. March
        /// of Y-1, earlier dates and later years fail.
        /// </summary>
        public static bool CompareLizenzDatumValid(DateTime dt)
        {
            if (dt.Year == DateTime.Now.Year) { return true; }
            if (dt.AddYears(1).Year == System.DateTime.Now.Year) 
            {
                if (dt.Month == 1)
                    return true;
                if (dt.Month == 2)
                    return true;
            }
            return false;
        }

        public List<string> CheckDLLForUpdate()
        {
            return _serviceConfiguration.DownloadNewVersion();
        }

        /// <summary>
        /// A missing license returns false without a message. When a license exists, a failed age
        /// check shows the reason. Exceptions are logged and give false.
        /// </summary>
        public bool CheckLizenz()
        {
            bool temp = false;
            try
            {
                temp = CheckLizenzVorhanden();

                if (temp)
                {
                    temp = CheckProgrammAge();

                    if (!temp)
                    {
                        MessageBox.Show(FehlerGrundCheckLizenz); 
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                temp = false;
                log.Error(ex);
            }

            return temp;
        }

        /// <summary>
        /// Compares the current time against a fixed cutoff and, once it has passed, stores the
        /// update notice as the reason.
        /// </summary>
        public bool CheckProgrammAge()
        {
            DateTime gh = new DateTime(2028, 4, 30);
            if (System.DateTime.Now.Ticks > gh.Ticks)
            {
                FehlerGrundCheckLizenz = "Die Programm Version ist abgelaufen.\n Bitte Update unter www.Elnonix.example ausführen!\n Service: +49 000 0000 0000";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Sets the reason text in both cases so that callers can display it.
        /// </summary>
        private bool CheckLizenzVorhanden()
        {
            if (_serviceConfiguration.CheckLizenzVorhanden())
            {
                FehlerGrundCheckLizenz = "Lizenz valide!";
                return true;
            }
            else
            {
                FehlerGrundCheckLizenz = "Keine gültige Lizenz gefunden";
            }
            return false;
        }

        public void StarteFreischaltung(string pincode)
        {
            _serviceConfiguration.StarteFreischaltung(pincode);
        }
    }
}
