/*
 * Tests the ASVApiClient hash helpers: the built path segment must end with the token, be 30
 * characters longer than it, and hold at offset 10 a ten-digit hex value divisible by the divisor;
 * GetDivisor reads a divisor back from a mask.
 */
using System;
using System.Globalization;
using ASVApiClient;
using Xunit;

namespace InventoryTests
{
    [Collection("ASV API")]
    public class ASVApiClientTests
    {
        [Fact]
        public void PathSegmentCarriesAHashDivisibleByTheDivisorAndEndsWithTheToken()
        {
            new HashCreatorC("TOKEN42", 2827);
            string segment = HashCreatorC.GetHashStart();

            Assert.EndsWith("TOKEN42", segment);
            // TOKEN42 has 7 characters, so the segment must be 37 long.
            Assert.Equal(30 + "TOKEN42".Length, segment.Length);
            long trueHash = long.Parse(segment.Substring(10, 10), NumberStyles.HexNumber);
            Assert.Equal(0, trueHash % 2827);
        }

        [Fact]
        public void DivisorIsReadBackFromTheMaskPositions()
        {
            // positions 12, 15, 16 and 18 hold the four digits of the divisor
            Assert.Equal(1234, HashCreatorC.GetDivisor("AAAAAAAAAAAA1AA23A4AAAAAAAAAAA"));
        }
    }
}
