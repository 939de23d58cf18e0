/*
 * Creates and checks licence keys of the form XXXX-XXXX-XXXX-XXXX-N. GenerateKey fills four groups
 * with random characters from a fixed alphabet, using NextRandom, which is backed by the
 * cryptographic random generator. It then overwrites one position in each group with a fixed
 * marker character. It appends a checksum, computed by GenerateChecksum from the 20-character
 * prefix and a pincode. VerifyKey repeats the same steps in reverse: it rejects letters outside
 * the alphabet, checks each group for its marker, and recomputes the checksum with the same
 * pincode.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.Entity;
using System.Security.Cryptography;

namespace EFDBConnection.GetData
{
    public class LizenzVerifier
    {
        //***********************************************************************
        # region Lizenz Key generation

        public string GenerateKey(string pincode)
        {
            // The 29-entry alphabet leaves out the letters B, D, I, J, N, O and S. VerifyKey
            // rejects any key that contains one of those letters.
            var lets = new List<string>()
            {
                "A","C","E","F","G","H","K","L","M","P","Q","R","T","U","V","W","X","Y","Z","0","1","2","3","4","5","6","7","8","9"
            };

            // Holds exactly the 20-character prefix: four groups of four characters, each followed
            // by a dash at index 4, 9, 14 or 19. The checksum digits are appended to the string
            // later, not stored in this array.
            char[] values = new char[20];
            int idx;
            string strKey;
            int intChk;

            //' random generate out of ascii
            //' ZZZZ-ZZZZ-ZZZZ-ZZZZ
            for (var i = 0; i <= 3; i++)
            {
                var zufall = lets[NextRandom(0, lets.Count)];
                values[i] = Conversions.ToChar(zufall);
            }

            values[4] = '-';

            for (var i = 5; i <= 8; i++)
            {
                var zufall = lets[NextRandom(0, lets.Count)];
                values[i] = Conversions.ToChar(zufall);
                System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(100));
            }

            values[9] = '-';

            for (var i = 10; i <= 13; i++)
            {
                var zufall = lets[NextRandom(0, lets.Count)];
                values[i] = Conversions.ToChar(zufall);
                System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(100));
            }

            values[14] = '-';

            for (var i = 15; i <= 18; i++)
            {
                var zufall = lets[NextRandom(0, lets.Count)];
                values[i] = Conversions.ToChar(zufall);
                System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(100));
            }

            //' insert values
            idx = NextRandom(0, 1);
            // NextRandom excludes its upper bound, so NextRandom(0, 1) always yields 0 and 'F'
            // lands at index 0.
            values[idx] = 'F';
            System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(50));

            idx = NextRandom(2, 3);
            // NextRandom(2, 3) likewise yields 2, so 'K' sits at index 2. That puts both 'F' and
            // 'K' in the first group, which is what VerifyKey checks for.
            values[idx] = 'K';
            System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(50));

            idx = NextRandom(5, 8);
            // The index is drawn from 5 to 7, because 8 is the exclusive bound.
            values[idx] = 'C';
            System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(50));

            idx = NextRandom(10, 13);
            // The index is drawn from 10 to 12 for the third group's marker.
            values[idx] = '2';
            System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(50));

            idx = NextRandom(15, 18);
            // The index is drawn from 15 to 17 for the fourth group's marker.
            values[idx] = '7';
            System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(50));

            values[19] = '-';

            strKey = new string(values);
            // The checksum covers the whole prefix, including the trailing dash at index 19, so
            // VerifyKey must pass key.Substring(0, 20) to match. With an empty pincode the
            // checksum is 0 and the key ends in "-0".
            intChk = GenerateChecksum(strKey, ref pincode);
            strKey += intChk.ToString();
            return strKey;
        }

        /// <summary>
        /// Returns a value in [minValue, maxValue) by rejection sampling. A 32-bit random value at
        /// or above the largest multiple of the range is redrawn, so that the modulo does not
        /// favour low results.
        /// </summary>
        private static int NextRandom(int minValue, int maxValue)
        {
            uint range = (uint)(maxValue - minValue);
            // This check runs before range is used, so a reversed or empty interval never reaches
            // the division.
            if (maxValue <= minValue) return minValue;
            var buffer = new byte[4];
            // Worked example for the 29-letter alphabet: uint.MaxValue % 29 is 15, so limit is
            // 4294967280. Draws from 4294967280 up to the maximum are retried, and every residue
            // from 0 to 28 stays equally likely.
            uint limit = uint.MaxValue - (uint.MaxValue % range);
            uint value;
            using (var rng = RandomNumberGenerator.Create())
            {
                do
                {
                    rng.GetBytes(buffer);
                    value = BitConverter.ToUInt32(buffer, 0);
                } while (value >= limit);
            }
            return minValue + (int)(value % range);
        }
        # endregion
        //***********************************************************************
        # region Lizenz Key verification
        public bool VerifyKey(string key, string pincode)
        {
            // Only these seven uppercase letters are tested; each is absent from the generation
            // alphabet.
            if (key.Contains("S") | key.Contains("N") | key.Contains("B") |
                key.Contains("O") | key.Contains("D") | key.Contains("J") |
                key.Contains("I")
            )

            return false;


            // A generated key splits into five parts, the fifth holding the checksum. With fewer
            // than four dashes, indexing values[4] throws IndexOutOfRangeException.
            string[] values = key.Split(new char[] { '-' });

            // validate id part of the key
            if (!values[0].Contains("F")) return false;
            if (!values[0].Contains("K")) return false;
            if (!values[1].Contains("C")) return false;
            if (!values[2].Contains("2")) return false;
            if (!values[3].Contains("7")) return false;

            var intChecksum = GenerateChecksum(key.Substring(0, 20), ref pincode);

            //' validate  checksum
            if(Conversions.ToDouble(values[4]) != intChecksum)
            {
                return false;
            }

            return true;
        }
        #endregion
        /// <summary>
        /// Adds the character codes of the key prefix and of the pincode, then moves the sum into
        /// the range 1000 to 10000. The pincode is passed by ref but is not modified here.
        /// </summary>
        private int GenerateChecksum(string keyfragment, ref string pincode)
        {
            int intPinCode;
            int intKeyFragment;
            int checksum;

            intKeyFragment = 0;

            for (var i = 1; i <= Strings.Len(keyfragment); i++)
            {
                intKeyFragment += Strings.Asc(Strings.Mid(keyfragment, i, 1));
            }

            // An empty pincode returns 0 even though the key sum has already been computed, so
            // keys made without a pin all carry checksum 0.
            if (string.IsNullOrEmpty(pincode))
            {
                return 0;
            }

            intPinCode = 0;

            for (var i = 1; i <= Strings.Len(pincode); i++)
            {
                intPinCode += Strings.Asc(Strings.Mid(pincode, i, 1));
            }

            checksum = intKeyFragment + intPinCode;

            // Steps up by 17 until the value reaches at least 1000; for example, 950 becomes 967,
            // then 984, then 1001. The loop below steps down by 97; for example, 10050 becomes
            // 9953.
            while (checksum < 1000)
            {
                checksum += 17;
            }

            while (checksum > 10000)
            {
                checksum -= 97;
            }

            return checksum;
        }
        #region Constructors
        public LizenzVerifier()
        {

        }
        #endregion
    }
}
