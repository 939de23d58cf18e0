using System;
using System.Runtime.InteropServices;

namespace InventoryBibliothek
{
    /// <summary>
    /// The EF models take the stored connection strings as they are.
    /// </summary>
    public static class GetMyConnectionStr
    {
        public static string GetInventory(string connectionStr) { return connectionStr; }
        public static string GetFremdSVP(string connectionStr) { return connectionStr; }
    }

    public static class NativeMethods
    {
        [DllImport("gdi32.dll")]
        public static extern bool DeleteObject(IntPtr hObject);

        /// <summary>
        /// The native library that encrypts the setup data file (as in the EF import service).
        /// </summary>
        [DllImport("inventorycrypt.dll")]
        public static extern void startencrypt();
    }

    /// <summary>Named by an alias in DataServiceEF.</summary>
    public static class Common { }

    /// <summary>Imported with using static by EFEntities.SVPTelekommunikation.</summary>
    public static class clsAusleiher { }

    /// <summary>Imported with using static by EFEntities.SVPTelekommunikation.</summary>
    public static class clsDevice { }
}
