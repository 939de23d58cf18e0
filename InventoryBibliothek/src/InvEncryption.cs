using System;
using System.Security.Cryptography;
using System.Text;

namespace InventoryBibliothek
{
    /// <summary>
    /// Protects stored passwords with DPAPI for the current user, the same way as the VB
    /// library's helper.secEncryptString, so either side reads what the other wrote.
    /// </summary>
    public static class InvEncryption
    {
        private static readonly byte[] entropy = Encoding.Unicode.GetBytes("ENTROPY_PLACEHOLDER");

        /// <summary>
        /// A password that was never set (null) is stored like an empty one.
        /// </summary>
        public static string secEncryptString(string input)
        {
            return Convert.ToBase64String(ProtectedData.Protect(Encoding.Unicode.GetBytes(input ?? ""), entropy, DataProtectionScope.CurrentUser));
        }

        /// <summary>
        /// A value that is not protected for this user (a setting shipped as plain text, such as the
        /// mail settings' password) is taken as it stands; null gives the empty string.
        /// </summary>
        public static string secDecryptString(string encryptedData)
        {
            try
            {
                return Encoding.Unicode.GetString(ProtectedData.Unprotect(Convert.FromBase64String(encryptedData), entropy, DataProtectionScope.CurrentUser));
            }
            catch (Exception)
            {
                return encryptedData ?? "";
            }
        }
    }
}
