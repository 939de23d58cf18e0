/*
 * Random id helpers built on one shared System.Random, which is not a cryptographic generator.
 */
using System;
using System.Linq;

namespace ASVApiClient
{
    public class helpersASVApi
    {
        private static Random random = new Random();
        public static string RndStringID(int length)
        {
            return new string(Enumerable.Repeat("0123456789ABCDEFGHIJKLMNOPQRSTUVWxyzabcdefghijklmnopq", length)
              .Select(s => s[random.Next(s.Length)]).ToArray());
        }

        /// <summary>
        /// Returns 0 when parsing fails: length 0 gives an empty string, and any length above 19
        /// digits overflows long.
        /// </summary>
        public static long RndIntID(int length)
        {
            if (long.TryParse(new string(Enumerable.Repeat("0123456789", length).Select(s => s[random.Next(s.Length)]).ToArray()), out long result))
            {
                return result;
            }
            return 0;
        }
    }
}
