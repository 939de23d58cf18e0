/*
 * Runs backup and restore through ImportServiceMapping and ImportServiceEF on a fresh inventory
 * database and temporary folders. One test backs up stored rows, moves the files to where the
 * restore reads them and checks schulart afterwards. Another shows a restore without stock
 * returning false, and a third feeds an older-format title table into ImportInsertToBu_Besta.
 * Private members are reached by reflection.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using EFDBConnection;
using EFDBConnection.GetData;
using EFEntities;
using InventoryBibliothek;
using Xunit;

namespace InventoryTests
{
    /// <summary>
    /// Backup into BU_Datensicherung and the restore from there (the "Datensicherung" menu of the
    /// ASV and SaxSVS hosts), on a fresh inventory database per test.
    /// </summary>
    [Collection("EF")]
    public class RestoreTests : IDisposable
    {
        private sealed class Db : EFInventoryDb { public Db() : base("inv_t_restore") { } }
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own database, which
        /// Dispose releases.
        /// </summary>
        private readonly Db _db = new Db();
        // The code joins folder and file name with '\': here the backup writes Root/"b\x.xml",
        // while the restore reads _dir/x.xml (ReadXml takes the name as a URI).
        private static readonly string Root = Path.Combine(Path.GetTempPath(), "inv_t_restore_" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Root is static, so all tests of this class share it. The constructor recreates _dir
        /// after an earlier Dispose deleted Root.
        /// </summary>
        private readonly string _dir = Path.Combine(Root, "b");

        public RestoreTests()
        {
            ConfigurationDatabase.Schulverwaltung = "ASV";
            Directory.CreateDirectory(_dir);
        }

        public void Dispose()
        {
            _db.Dispose();
            Directory.Delete(Root, true);
        }

        /// <summary>The shared folder the restore writes the stored files to, here the test's own.</summary>
        private ImportServiceEF Import()
        {
            var import = new ImportServiceEF(null, null, null, null, null, null);
            // The private field is found by its name as a string. If it is renamed, GetField
            // returns null and SetValue throws.
            typeof(ImportServiceEF).GetField("_allUserPath", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(import, _dir);
            return import;
        }

        [Fact]
        public void GroupsAndPackagesComeBackWithTheSchulartTheyHad()
        {
            using (var ctx = new ModelDBInventory())
            {
                var lm = new est_lernmittel { buchid = "LM1", buchtitel1 = "Mathematik 5" };
                ctx.BU_Besta.Add(lm);
                ctx.BU_Indi.Add(new est_exemplar { id = "E1", buchid = "LM1", lernmittel = lm, beschdat = new DateTime(2024, 8, 1) });
                ctx.BU_Gruppe.Add(new est_Gruppe { bezeichnung = "Chor", sort = 1 });
                ctx.BU_Paket.Add(new est_Paket { id = "P1", bezeichnung = "Klasse 5", schulart = "GY", sort = 1 });
                ctx.BU_Paket.Add(new est_Paket { id = "P2", bezeichnung = "Klasse 6", sort = 2 });
                ctx.SaveChanges();
            }
            var backup = new ImportServiceMapping(_dir, () => { }, _ => { });
            // The backup step is private, so it is invoked by reflection, and it must return true.
            Assert.True((bool)typeof(ImportServiceMapping).GetMethod("StartImportSicherung", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(backup, null));
            // A file named "b\x.xml" in Root is moved to _dir as "x.xml": Substring(2) drops the
            // two characters "b\".
            foreach (var f in Directory.GetFiles(Root, "b\\*"))
                File.Move(f, Path.Combine(_dir, Path.GetFileName(f).Substring(2)));

            // Its result is false here: the log step after groups and packages names WPF's
            // MessageBox, which Mono cannot load.
            Import().BestandsdatenRuecksicherungFromDB(1, () => { }, _ => { });

            using (var ctx = new ModelDBInventory())
            {
                // The group was stored without a schulart and must come back without one.
                Assert.Null(ctx.BU_Gruppe.Single(g => g.bezeichnung == "Chor").schulart);
                // Ordered by id, P1 keeps "GY" and P2 stays null.
                Assert.Equal(new[] { "GY", null }, ctx.BU_Paket.OrderBy(p => p.id).Select(p => p.schulart).ToArray());
            }
        }

        [Fact]
        public void ARestoreThatFindsNoStockIsReportedAsFailed()
        {
            using (var ctx = new ModelDBInventory())
            {
                // Version 1 matches the version passed to the restore below. The only stored file
                // is an empty est_fach.xml, so no stock is found.
                ctx.BU_Datensicherung.Add(new est_Datensicherung { version = 1, filename = "est_fach.xml", savedfile = new byte[0], savetime = DateTime.Now });
                ctx.SaveChanges();
            }
            Assert.False(Import().BestandsdatenRuecksicherungFromDB(1, () => { }, _ => { }));
        }

        [Fact]
        public void ATitleOfTheOlderFormatKeepsItsPrices()
        {
            var besta = new DataSet();
            DataTable titles = besta.Tables.Add();
            // Columns added by name alone hold strings, so prices stay as typed text such as
            // "5,00".
            foreach (var column in ("buchid isbnnr buchtitel1 buchtitel2 autoren verlagsbestnr herausgeber auflage anzahl mindestbestand bestellbestand fuer_lehrer " +
                                    "fuer_schueler buchjn keinepaurueck bemerkungen fach jahrgang jahrgang_ab jahrgang_bis listenpreis schuelerekpreis schulekpreis preis_ms schulartkz").Split(' '))
                titles.Columns.Add(column);
            // Rows.Add() with no values leaves every other column DBNull.
            DataRow title = titles.Rows.Add();
            title["buchid"] = "LM1";
            title["jahrgang_bis"] = "7";
            title["schuelerekpreis"] = "5,00";
            title["schulekpreis"] = "20,00";
            title["preis_ms"] = "12,50";
            var mapping = new ImportServiceMapping(_dir, () => { }, _ => { });
            typeof(ImportServiceMapping).GetField("m_dsBU_BESTA", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(mapping, besta);
            // Both private data sets are filled in, and the copies set is empty, so only the title
            // is imported.
            typeof(ImportServiceMapping).GetField("m_dsBU_INDI", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(mapping, new DataSet());

            mapping.ImportInsertToBu_Besta();

            using (var ctx = new ModelDBInventory())
            {
                est_lernmittel lm = ctx.BU_Besta.Single();
                // The older column names map across: schuelerekpreis to preis_leiher, schulekpreis
                // to preis_schule, and preis_ms to preis_ms.
                Assert.Equal(new[] { "5,00", "20,00", "12,50" }, new[] { lm.preis_leiher, lm.preis_schule, lm.preis_ms });
            }
        }
    }
}
