/*
 * A second licence-key scheme with the same XXXX-XXXX-XXXX-XXXX-N layout as LizenzVerifier but a
 * different 27-character alphabet. It plants the marker letters held in arr0 to arr4, pausing
 * treadsleep milliseconds between draws. GenerateKey and VerifyKey share _listWords and those
 * constants, so a change to either one alters which keys are valid. Keys from the two classes are
 * not interchangeable, because the markers differ. The checksum arithmetic is identical:
 * character-code sums of the prefix and pincode, shifted into the range 1000 to 10000.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;
using System;
using System.Threading;
using System.Security.Cryptography;

namespace EFEntities
{
    public class LizenzVerifier2
    {
        //***********************************************************************
        # region Lizenz Key generation

        const int treadsleep = 20;
        /// <summary>
        /// Marker letters: arr0 and arr1 go into the first group, and arr2, arr3 and arr4 go into
        /// the second, third and fourth groups. All five appear in _listWords, so they pass
        /// VerifyKey's alphabet check.
        /// </summary>
        const string arr0 = "L", arr1 = "J", arr2 = "A", arr3 = "V", arr4 = "Z";

        /// <summary>
        /// The list has 27 entries: 17 letters and 10 digits. It is both the source for random
        /// characters and the whitelist VerifyKey applies to every non-dash character, including
        /// the checksum digits.
        /// </summary>
        private List<string> _listWords = new List<string>()
            {
                "A", "B", "E", "F", "G", "I", "J", "L", "M", "P", "Q", "R", "S", "U", "V", "Y", "Z",
                "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
            };

        public string GenerateKey(string pincode)
        {

            // The 20-character prefix, with dashes at index 4, 9, 14 and 19. The checksum is
            // appended to the string after the array is turned into a string.
            var values = new char[20];

            //' random generate out of ascii
            //' ZZZZ-ZZZZ-ZZZZ-ZZZZ
            for (var i = 0; i <= 3; i++)
            {
                string zufall = _listWords[NextRandom(0, _listWords.Count)];
                values[i] = Conversions.ToChar(zufall);
            }

            values[4] = '-';

            for (var i = 5; i <= 8; i++)
            {
                string zufall = _listWords[NextRandom(0, _listWords.Count)];
                values[i] = Conversions.ToChar(zufall);
                Thread.Sleep(treadsleep);
            }

            values[9] = '-';

            for (var i = 10; i <= 13; i++)
            {
                var zufall = _listWords[NextRandom(0, _listWords.Count)];
                values[i] = Conversions.ToChar(zufall);
                Thread.Sleep(treadsleep);
            }

            values[14] = '-';

            for (var i = 15; i <= 18; i++)
            {
                var zufall = _listWords[NextRandom(0, _listWords.Count)];
                values[i] = Conversions.ToChar(zufall);
                Thread.Sleep(treadsleep);
            }

            //' insert values
            var idx = NextRandom(0, 1);
            // Because NextRandom excludes its upper bound, NextRandom(0, 1) yields 0, so arr0
            // always replaces the first character.
            values[idx] = char.Parse(arr0);
            Thread.Sleep(treadsleep);

            idx = NextRandom(2, 3);
            // NextRandom(2, 3) yields 2, so arr1 always sits at index 2.
            values[idx] = char.Parse(arr1);
            Thread.Sleep(treadsleep);

            idx = NextRandom(5, 8);
            // The index is drawn from 5 to 7; the same pattern covers 10 to 12 and 15 to 17 for
            // the next two markers.
            values[idx] = char.Parse(arr2);
            Thread.Sleep(treadsleep);

            idx = NextRandom(10, 13);
            values[idx] = char.Parse(arr3);
            Thread.Sleep(treadsleep);

            idx = NextRandom(15, 18);
            values[idx] = char.Parse(arr4);
            Thread.Sleep(treadsleep);

            values[19] = '-';

            var strKey = new string(values);

            // The checksum covers all 20 prefix characters, including the final dash. An empty
            // pincode gives 0, producing a key ending in "-0".
            var intChk = GenerateChecksum(strKey, ref pincode);

            strKey = strKey +  intChk.ToString();

            return strKey;
        }

        /// <summary>
        /// Rejection sampling over 32-bit cryptographic random values. For 27 entries,
        /// uint.MaxValue % 27 is 21, so limit is 4294967274 and larger draws are repeated before
        /// taking value % 27.
        /// </summary>
        private static int NextRandom(int minValue, int maxValue)
        {
            uint range = (uint)(maxValue - minValue);
            // The range computed above wraps when maxValue is below minValue, but this return
            // comes first, so the wrapped value is never used.
            if (maxValue <= minValue) return minValue;
            var buffer = new byte[4];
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
        #endregion
        public bool VerifyKey(string key, string pincode)
        {
            // Every character except '-' must be one of the single-character strings in
            // _listWords. Lowercase letters and any other symbols therefore fail here.
            foreach (var c in key.ToCharArray())
            {
                if (c != '-')
                {
                    bool bt = false;

                    foreach (var s in _listWords)
                    {
                        if ((c.ToString() == s))
                        {
                            bt = true;
                            break;
                        }
                    }

                    if (!bt)
                        return false;
                }
            }

            // Indexing keyPart[4] throws IndexOutOfRangeException when the key has fewer than four
            // dashes.
            var keyPart = key.Split(new char[] { '-' });

            //    ' validate id part of the key
            if (!keyPart[0].Contains(arr0))
                return false;

            if(!keyPart[0].Contains(arr1))
                return false;

            if (!keyPart[1].Contains(arr2))
                return false;

            if (!keyPart[2].Contains(arr3))
                return false;

            if(!keyPart[3].Contains(arr4))
                return false;

            var intChecksum = GenerateChecksum(key.Substring(0, 20), ref pincode);

            //' validate  checksum
            if (Conversions.ToDouble(keyPart[4]) != intChecksum)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Sums Strings.Asc of every prefix character and every pincode character. The combined
        /// total is then adjusted upward by 17 or downward by 97 until it lies between 1000 and
        /// 10000.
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

            // The prefix sum is computed before this check, but an empty pincode discards it and
            // returns 0.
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

            // For example, a total of 980 becomes 997, then 1014. A total of 10100 drops by 97 to
            // 10003, then 9906.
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
    }
}
