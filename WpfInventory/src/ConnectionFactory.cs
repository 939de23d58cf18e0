using System;
using InterfacesService;
using InventoryBibliothek;

namespace WpfInventory
{
    /// <summary>
    /// Tests the connections of the start: the inventory database and the database of the school
    /// administration program, through the configuration service of the running program.
    /// </summary>
    public class ConnectionFactory
    {
        private readonly IConfigurationService _configurationService;
        private readonly ConfigurationDatabase _configurationDatabase;

        public ConnectionFactory(IConfigurationService configurationService, ConfigurationDatabase configurationDatabase)
        {
            _configurationService = configurationService;
            _configurationDatabase = configurationDatabase;
        }

        /// <summary>
        /// Returns String.Empty when both databases answer, otherwise the reason; "Download update"
        /// when the inventory database needs a newer program. The services report progress
        /// (splash steps) through the given action.
        /// </summary>
        public string TryGetConnection(Action<int, string> progress)
        {
            // SCHILD keeps both databases as Access files on the configured network paths.
            if (ConfigurationDatabase.Schulverwaltung.ToUpper() == "SCHILD")
            {
                if (!_configurationService.CheckDBConnectionInventoryAccess(progress, _configurationDatabase))
                {
                    return "Inventory-Datenbank nicht gefunden: " + _configurationDatabase.NetzwerkpfadInventory;
                }
                if (!_configurationService.CheckDBConnectionFremdDBSchild(progress, _configurationDatabase))
                {
                    return "Schild-Datenbank nicht gefunden: " + _configurationDatabase.NetzwerkpfadSchild;
                }
                return string.Empty;
            }

            string inventory = _configurationService.CheckDBConnectionInventory(progress, _configurationDatabase.startupDB);
            if (!string.IsNullOrEmpty(inventory))
            {
                return inventory;
            }
            if (!_configurationService.CheckDBConnectionFremdDB(progress, _configurationDatabase.startupDB))
            {
                return "Keine Verbindung zur Datenbank der Schulverwaltung";
            }
            return string.Empty;
        }
    }
}
