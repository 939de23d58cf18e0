using Newtonsoft.Json;
using System;
using System.Linq;
using System.Security.Cryptography;

namespace ASVApiClient
{
    public class HashCreatorC
    {
        public static string myIdent;

        public HashCreatorC(string myident, double starter = 2827) 
        {
            myDivisor = starter;
            myIdent = myident;
        }

        /// <summary>
        /// Holt aus einer MaskenID die wahre ID einer Maske
        /// </summary>
        /// <param name="maske"></param>
        /// <returns></returns>
        public static double GetDivisor(string maske)
        {
            var a = maske.ElementAt(12);
            var b = maske.ElementAt(15);
            var c = maske.ElementAt(16);
            var d = maske.ElementAt(18);

            double.TryParse(a.ToString() + b.ToString() + c.ToString() + d.ToString(), out double result);
            return result;
        }
        /// <summary>
        /// Kreiert eine MaskenID aus einem Zufallsgenerierter Divisor
        /// </summary>
        /// <param name="divisor"></param>
        public static string PreStartGenerateDivisor()
        {
            // Baut den Divisor und das Zwischenspeichern
            // gleichzeitig zusammen wie Base64 da nur auf Decimal Base gerechnet wird.
            // Wird die ID mit Divisor nicht dividiert dann ist sie ein Fake.
            double newDivisor = NextRandom(1000, 3000);
            char[] divchars = newDivisor.ToString().ToCharArray();

            myDivisor = newDivisor;

            string myHashMaske = GenerateRndHash().
                Insert(2, divchars[0].ToString()).
                Insert(5, divchars[1].ToString()).
                Insert(6, divchars[2].ToString()).
                Insert(8, divchars[3].ToString()).
                Substring(0, 10);
            string resultStep1 = MaskNewHashohneDivisor(myHashMaske);

            return resultStep1 + myIdent;
        }
        /// <summary>
        /// Requirements: Im Hashtable wird der Divisor gepflegt, bzw der frst momentan nutzbare
        /// gibs eine struktur die den mappt. Und einem den divisor beim anfragen liefert.
        /// </summary>
        /// <param name="hashnumber"></param>
        public static string GetHashStart()
        {
           string resultStep1 = MaskNewHashohneDivisor(CreateTrueHash());
           return resultStep1 + myIdent;
        }

        private static string MaskNewHashohneDivisor(string trueHash)
        {
            try
            {

                // hashes are hex! vorlauf
                string vorlaufhash = GenerateRndHash();
                // eigene jetzt
                string myvalue = vorlaufhash + trueHash;
                // nachlauf randomOhneDivisor
                string nachlaufhash = GenerateRndHash();

                string result = myvalue + nachlaufhash;
                return result;
            }
            catch (Exception ex)
            {
                return "invalid";
            }
        }
        /// <summary>
        /// Requirements: TrueHash muss 10 Zeichen sein.
        /// </summary>
        /// <param name="trueHash"></param>
        public static string CreateTrueHash()
        {
            try
            {
                double divToIteration = myDivisor;

                string startStep = GenerateRndHash();
                long longValue = long.Parse(startStep, System.Globalization.NumberStyles.HexNumber);
                double testdiv = longValue / divToIteration;
                int i = 0;

                while (testdiv % 1 != 0.0)
                {
                    i++;
                    longValue--;
                    testdiv = longValue / divToIteration;

                    if(i > divToIteration)
                    {
                        return "invalid";
                    }
                }

                //This sets that the string value is uppercase.
                return longValue.ToString("X10");
            }
            catch (Exception ex)
            {
                return "invalid";
            }
        }
        /// <summary>
        /// Requirements: Hash must be 10 zeichen. Base 16
        /// </summary>
        public static string GenerateRndHash()
        {
            //Zufallshash mit 10 Stellen
            return new string(Enumerable.Repeat("0123456789ABCDEF", 10)
                .Select(s => s[NextRandom(0, s.Length)]).ToArray());
        }
        public static double myDivisor = 2827;
        //Random Hexstring must be 10 places!
        private static readonly RandomNumberGenerator random = RandomNumberGenerator.Create();

        private static int NextRandom(int minValue, int maxValue)
        {
            uint range = (uint)(maxValue - minValue);
            uint limit = uint.MaxValue - (uint.MaxValue % range);
            byte[] buffer = new byte[4];
            uint value;
            do
            {
                random.GetBytes(buffer);
                value = BitConverter.ToUInt32(buffer, 0);
            } while (value >= limit);
            return (int)(minValue + (value % range));
        }
    }

}
