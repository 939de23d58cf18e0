using System;
using InventoryBibliothek;
using Xunit;

namespace InventoryTests
{
    public class ExemplarAbschreibungTests
    {
        [Fact]
        public void PriceIsWrittenOffInEqualPartsOverTheTerm()
        {
            ExemplarAbschreibung.Initialize(6, true, true);

            Assert.Equal("24,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, "24,00 €"));
            Assert.Equal("12,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now.AddYears(-3).AddDays(-1), "24,00"));
            Assert.Equal("0,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now.AddYears(-7), "24,00"));
            Assert.Equal("0", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, "kostenlos"));

            ExemplarAbschreibung.Initialize(6, true, false);
            Assert.Equal("24,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now.AddYears(-3), "24,00"));
        }
    }
}
