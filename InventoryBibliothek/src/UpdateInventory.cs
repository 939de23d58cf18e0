namespace InventoryBibliothek
{
    /// <summary>
    /// Keeps the connection settings across a program update: they are written to the roaming
    /// folder before the installer starts and taken back on the next start.
    /// </summary>
    public class UpdateInventory
    {
        public void PrepareInventoryUpdate(ConfigurationDatabase cfg)
        {
            helpers.SettingsFromLocalDiscWrite(cfg);
        }

        /// <summary>
        /// The registry entries read before the settings (SchildSQL only) are written again.
        /// </summary>
        public void ReloadAfterInventoryUpdate(ConfigurationDatabase cfg)
        {
            if (cfg.SV == "SchildSQL")
            {
                EditRegistry.SetKey("SchulverwaltungPRG", cfg.SV);
                EditRegistry.SetKey("InitViaAppConfig", cfg.getConstrFromAppConfig);
                EditRegistry.SetKey("InvDBConnection", cfg.ConnectionStrInventory);
                EditRegistry.SetKey("SVPDBConnection", cfg.ConnectionStrASV);
            }
        }
    }
}
