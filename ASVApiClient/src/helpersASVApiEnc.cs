/*
 * Holds a constant and a timestamp method that returns that constant whatever time it reads.
 */
using System;

namespace ASVApiClient
{
    public static class helpersASVApiEnc
    {
        public const string DefaultErrorMessage = "";
        public static string GenerateEncodedTimestamp()
        {
            DateTime timestamp = DateTime.Now;

            return DefaultErrorMessage;
        }
    }
}
