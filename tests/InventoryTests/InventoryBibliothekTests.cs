/*
 * Checks the write-off value of a copy, computed from its purchase date and price. Also checks
 * that the Schulkartei sheet reads alike from .xls and .xlsx, before and after its first row
 * becomes column names.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using InventoryBibliothek;
using Xunit;

namespace InventoryTests
{
    public class ExemplarAbschreibungTests
    {
        [Fact]
        public void PriceIsWrittenOffInEqualPartsOverTheTerm()
        {
            // Initialize sets static state that every later GetAbschreibewertStr call uses; here
            // it sets a six-year term.
            ExemplarAbschreibung.Initialize(6, true, true);

            Assert.Equal("24,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, "24,00 €"));
            // Three of six years gone leave half: 24,00 × 3/6 = 12,00. The extra day puts the date
            // past the third year.
            Assert.Equal("12,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now.AddYears(-3).AddDays(-1), "24,00"));
            Assert.Equal("0,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now.AddYears(-7), "24,00"));
            // A price with no number in it yields "0", with no decimals.
            Assert.Equal("0", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now, "kostenlos"));

            // With the third flag false, a copy three years old keeps its full price.
            ExemplarAbschreibung.Initialize(6, true, false);
            Assert.Equal("24,00", ExemplarAbschreibung.GetAbschreibewertStr(DateTime.Now.AddYears(-3), "24,00"));
        }
    }

    public class ConvertExcelToDatasetTests
    {
        // The Schulkartei import (InventoryMenuVM.SKBasis) asks for SKBuch.xls, reads it through
        // ConvertExcelFileToDataset and takes its first line as the column names it checks.
        [Fact]
        public void SchulkarteiXlsIsReadAsTheSameSheetAsXlsx()
        {
            DataSet xls = ConvertExcelToDataset.ConvertExcelFileToDataset(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SKBuch.xls"));
            DataSet xlsx = ConvertExcelToDataset.ConvertExcelFileToDataset(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SKBuch.xlsx"));
            // The .xls header row arrives as data, so the columns carry the generic names F1 to
            // F4.
            Assert.Equal(new[] { "F1", "F2", "F3", "F4" }, xls.Tables[0].Columns.Cast<DataColumn>().Select(c => c.ColumnName));
            Assert.Equal(xlsx.Tables[0].Rows.Cast<DataRow>().Select(r => r.ItemArray), xls.Tables[0].Rows.Cast<DataRow>().Select(r => r.ItemArray));

            // Afterwards the two data rows remain, addressable by the names from the header row.
            helpers.ReplaceColumnFirstRowProblem(ref xls);

            Assert.Equal(2, xls.Tables[0].Rows.Count);
            Assert.Equal("Müller", xls.Tables[0].Rows[0]["ZUNAME_S"]);
            Assert.Equal("Jürgen", xls.Tables[0].Rows[0]["VORNAME_S"]);
            Assert.Equal("100235", xls.Tables[0].Rows[1]["Barcode"]);
            Assert.Equal("6b", xls.Tables[0].Rows[1]["Klasse"]);
        }
    }
}
