using System;
using System.Data;
using System.IO;
using InventoryBibliothek;
using OfficeOpenXml;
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

    public class HostProgrammTests
    {
        [Fact]
        public void SchulverwaltungNamesTheHostProgram()
        {
            ConfigurationDatabase.Schulverwaltung = "ASVDUAL";
            Assert.Equal(helpers.HostProgramm.ASV, ConfigurationDatabase.GetSVPrg());
            ConfigurationDatabase.Schulverwaltung = "SchildSQL";
            Assert.Equal(helpers.HostProgramm.Schild, ConfigurationDatabase.GetSVPrg());
            ConfigurationDatabase.Schulverwaltung = "STANDALONE";
            Assert.Equal(helpers.HostProgramm.Standalone, ConfigurationDatabase.GetSVPrg());

            ConfigurationDatabase.Schulverwaltung = "OTHER";
            Assert.Throws<NotSupportedException>(() => ConfigurationDatabase.GetSVPrg());
        }
    }

    public class InvEncryptionTests
    {
        [Fact]
        public void StoredPasswordDecryptsAndPlainTextGivesEmpty()
        {
            string stored = InvEncryption.secEncryptString("geheim");

            Assert.NotEqual("geheim", stored);
            Assert.Equal("geheim", InvEncryption.secDecryptString(stored));
            Assert.Equal("", InvEncryption.secDecryptString("geheim"));
        }
    }

    public class ConvertExcelToDatasetTests
    {
        [Fact]
        public void SheetIsReadWithItsHeaderLineAsColumnNames()
        {
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xlsx");
            using (var p = new ExcelPackage(new FileInfo(file)))
            {
                var ws = p.Workbook.Worksheets.Add("Schueler");
                ws.Cells[1, 1].Value = "Vorname"; ws.Cells[1, 2].Value = "Klasse";
                ws.Cells[2, 1].Value = "Anna"; ws.Cells[2, 2].Value = "5a";
                p.Save();
            }
            try
            {
                DataSet ds = ConvertExcelToDataset.ConvertExcelFileToDataset(file);
                Assert.Equal("Vorname", ds.Tables[0].Rows[0][0]);

                helpers.ReplaceColumnFirstRowProblem(ref ds);
                Assert.Single(ds.Tables[0].Rows);
                Assert.Equal("5a", ds.Tables[0].Rows[0]["Klasse"]);
            }
            finally { File.Delete(file); }
        }
    }
}
