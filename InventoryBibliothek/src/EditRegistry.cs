using Microsoft.Win32;

namespace InventoryBibliothek
{
    /// <summary>
    /// Values under HKEY_CURRENT_USER\Software\Inventory that take precedence over the user
    /// settings at start (host program, connection strings).
    /// </summary>
    public static class EditRegistry
    {
        private const string keyPath = @"Software\Inventory";

        /// <summary>
        /// Null when the value (or the key) does not exist.
        /// </summary>
        public static string ReadKey(string valueName)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyPath))
            {
                return key?.GetValue(valueName)?.ToString();
            }
        }

        public static void SetKey(string valueName, string value)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(keyPath))
            {
                key.SetValue(valueName, value ?? string.Empty);
            }
        }

        public static void SetKey(string valueName, bool value)
        {
            SetKey(valueName, value.ToString());
        }

        public static void DeleteKey(string valueName)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyPath, true))
            {
                key?.DeleteValue(valueName, false);
            }
        }
    }
}
