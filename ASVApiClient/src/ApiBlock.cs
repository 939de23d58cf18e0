/*
 * Hides the current day, hour, minute and second as eight digit characters inside a 40-character
 * string of random digits, and reads them back out. Zeiger names the eight positions used. It
 * starts with distinct values in 0..39, and the shift methods keep it in that range by wrapping
 * around _ZeigerMaxVal (8 × 5 = 40). Encoder and decoder must hold the same Zeiger, so a shift on
 * one side needs the same value on the other. The random filler comes from a cryptographic
 * generator, and the decoded date takes its year and month from the local clock.
 */
using System;
using System.Linq;
using System.Security.Cryptography;

namespace ASVApiClient
{
    public class ApiBlock
    {
        /// <summary>
        /// Diese klasse blockt den Zugriff auf die Api. Nur wenn der Token relativ richtig gesetzt ist
        /// wird die Api es zulassen ansonsten wird sie einen Fehler werfen.
        /// </summary>
        public const int _lengthMultiplier = 5; // dieWerte dürfen nicht gleich seihe
        /// <summary>
        /// The loops also index the eight-character date array with this count, so it has to equal
        /// the number of date digits.
        /// </summary>
        public const int _ZeigerAnzahl = 8; // dieWerte dürfen nicht gleich seihe
        /// <summary>
        /// Positions must be distinct, otherwise a later date digit overwrites an earlier one
        /// during encoding.
        /// </summary>
        public int[] Zeiger;
        public int _ZeigerMaxVal;

        public ApiBlock()
        {
            this.Zeiger = new int[_ZeigerAnzahl];
            // Also the length of the encoded string and the modulus for the shifts.
            this._ZeigerMaxVal = this.Zeiger.Length * _lengthMultiplier; // dieWerte dürfen nicht gleich seihe

            Zeiger[0] = 7;
            Zeiger[1] = 18;
            Zeiger[2] = 2;
            Zeiger[3] = 24;
            Zeiger[4] = 11;
            Zeiger[5] = 33;
            Zeiger[6] = 39;
            Zeiger[7] = 12;
        }
        /// <summary>
        /// 1 : 1 Compare mit Hashcreator
        /// 
        /// </summary>
        /// <param name="shiftval"></param>
        public void ZeigershiftUpAuto(int shiftval)
        {
            // Replaces Zeiger with the shifted result; ZeigershiftUp and ZeigershiftDown alone
            // leave it unchanged.
            Zeiger = ZeigershiftUp(shiftval);
        }

        public void ZeigershiftDownAuto(int shiftval)
        {
            Zeiger = ZeigershiftDown(shiftval);
        }


        /// <summary>
        /// Returns a shifted copy that wraps past 39 back to 0. With shift 3, 7 becomes 10 and 39
        /// becomes 42 - 40 = 2; a shift of 83 reduces to 3 and gives the same result.
        /// </summary>
        public int[] ZeigershiftUp(int shiftval)
        {
            //Säubere den Shiftval!
            int myShiftVal = shiftval;
            // One modulo already brings the value below 40, so this loop runs at most once.
            while(myShiftVal >= _ZeigerMaxVal)
            {
                myShiftVal = myShiftVal % _ZeigerMaxVal;
            }

            // Zero and negative shifts, including multiples of 40 such as 80, return the current
            // Zeiger array itself rather than a copy.
            if (myShiftVal <= 0 || myShiftVal >= _ZeigerMaxVal)
            {
                return Zeiger;
            }

            int[] newShiftZeiger = new int[_ZeigerAnzahl];

            for (int i = 0; i < _ZeigerAnzahl; i++)
            {
                int newValue = Zeiger[i] + myShiftVal;
                // One subtraction is enough, since both addends are at most 39 and their sum is at
                // most 78.
                if (newValue >= _ZeigerMaxVal)
                {
                    newValue -= _ZeigerMaxVal;
                }
                newShiftZeiger[i] = newValue;
            }

            return newShiftZeiger;
        }

        /// <summary>
        /// Inverse of ZeigershiftUp for the same shift: with shift 3, 7 becomes 4, and 2 becomes
        /// -1, which wraps to 40 - 1 = 39.
        /// </summary>
        public int[] ZeigershiftDown(int shiftval)
        {
            //Säubere den Shiftval!
            int myShiftVal = shiftval;
            while (myShiftVal >= _ZeigerMaxVal)
            {
                myShiftVal = myShiftVal % _ZeigerMaxVal;
            }

            if (myShiftVal <= 0 || myShiftVal >= _ZeigerMaxVal)
            {
                return Zeiger;
            }

            int[] newShiftZeiger = new int[_ZeigerAnzahl];

            for (int i = 0; i < _ZeigerAnzahl; i++)
            {
                int newValue = Zeiger[i] - myShiftVal;

                if (newValue < 0)
                {
                    int toZero = newValue * -1;
                    newValue = _ZeigerMaxVal - toZero;
                }
                newShiftZeiger[i] = newValue;
            }

            return newShiftZeiger;
        }

        /// <summary>
        /// Example with the starting Zeiger: on day 5 at 09:03:07 the digits are 05090307, so index
        /// 7 gets '0', index 18 gets '5', index 2 gets '0' and so on, while the other 32 positions
        /// keep random digits.
        /// </summary>
        public string EncryptDatetimeRandomWithValues()
        {
            char[] datearray = GetDateAsArray();
            char[] outputarray = RndIntID(_ZeigerMaxVal);

            for (int i = 0; i < _ZeigerAnzahl; i++)
            {
                outputarray[Zeiger[i]] = datearray[i];
            }

            return new string(outputarray);
        }

        /// <summary>
        /// The input must reach the highest Zeiger position, otherwise indexing throws; year and
        /// month come from the clock, not from the input.
        /// </summary>
        public DateTime DecryptDatetimeRandomWithValues(string input)
        {
            char[] decryptHelper = input.ToCharArray();
            char[] outputarray = new char[8];

            for (int i = 0; i < _ZeigerAnzahl; i++)
            {
                outputarray[i] = decryptHelper[Zeiger[i]];
            }
            var day = outputarray[0].ToString() + outputarray[1].ToString();
            var hour = outputarray[2].ToString() + outputarray[3].ToString();
            var min = outputarray[4].ToString() + outputarray[5].ToString();
            var sec = outputarray[6].ToString() + outputarray[7].ToString();

            // A pair that fails to parse becomes 0. The DateTime constructor throws for day 0 or
            // for a day the current month lacks, such as 31 in a 30-day month.
            return new DateTime(DateTime.Now.Year, DateTime.Now.Month, ConvertCharValToInt(day), ConvertCharValToInt(hour), ConvertCharValToInt(min), ConvertCharValToInt(sec));
        }

        /// <summary>
        /// Orders the digits as day, hour, minute and second, two each, with each value read from
        /// its own DateTime.Now call.
        /// </summary>
        private char[] GetDateAsArray()
        {

            char[] returnFinishedDate = new char[8];

            int day = DateTime.Now.Day;
            int hour = DateTime.Now.Hour;
            int minute = DateTime.Now.Minute;
            int second = DateTime.Now.Second;

            returnFinishedDate[0] = ConvertIntValToChar(day)[0];
            returnFinishedDate[1] = ConvertIntValToChar(day)[1];
            returnFinishedDate[2] = ConvertIntValToChar(hour)[0];
            returnFinishedDate[3] = ConvertIntValToChar(hour)[1];
            returnFinishedDate[4] = ConvertIntValToChar(minute)[0];
            returnFinishedDate[5] = ConvertIntValToChar(minute)[1];
            returnFinishedDate[6] = ConvertIntValToChar(second)[0];
            returnFinishedDate[7] = ConvertIntValToChar(second)[1];

            return returnFinishedDate;
        }
        /// <summary>
        /// Pads one-digit values, so 7 becomes "07"; two-digit values such as 23 come back
        /// unchanged, which covers every value used here (at most 59).
        /// </summary>
        private char[] ConvertIntValToChar(int value)
        {

            char[] strippedArray = new char[2];
            char[] valStr = value.ToString().ToCharArray();

            if (valStr.Length == 1)
            {
                strippedArray[1] = valStr[0];
                strippedArray[0] = '0';
                return strippedArray;
            }
            return valStr;
        }
        /// <summary>
        /// Yields 0 when the text is not a number.
        /// </summary>
        private int ConvertCharValToInt(string value)
        {
            int.TryParse(value.ToString(), out int result);

            return result;
        }

        private static readonly RandomNumberGenerator random = RandomNumberGenerator.Create();
         
        /// <summary>
        /// Each of the length digits is picked by NextRandom(10).
        /// </summary>
        public static char[] RndIntID(int length)
        {
            string myhelp = new string(Enumerable.Repeat("0123456789", length).Select(s => s[NextRandom(s.Length)]).ToArray());
            return myhelp.ToCharArray();
        }

        private static int NextRandom(int maxValue)
        {
            uint range = (uint)maxValue;
            // Rejection sampling: for range 10, uint.MaxValue % 10 is 5, so limit is 4294967290.
            // Draws at or above it are repeated, which leaves each digit equally likely; range
            // must be positive.
            uint limit = uint.MaxValue - (uint.MaxValue % range);
            byte[] buffer = new byte[4];
            uint value;
            do
            {
                random.GetBytes(buffer);
                value = BitConverter.ToUInt32(buffer, 0);
            } while (value >= limit);
            return (int)(value % range);
        }
    }
}
