/*
 * Runs the ADO services of WpfInventory.Common.Services against a real PostgreSQL database through
 * one shared fixture. Every test class joins the CommonServices collection, so xUnit builds
 * CommonServicesDb once and hands the same instance to each constructor. The tables are therefore
 * made once per run and never reset between tests. Each test seeds rows with the fixture's Query
 * or Copies, calls a service over the shared Base, and reads the tables back with Query. Each test
 * uses its own title and copy ids, so the rows it checks are the ones it wrote.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using EFEntities;
using Entities;
using InventoryBibliothek;
using Npgsql;
using WpfInventory.Common.Services;
using Xunit;

namespace InventoryTests
{
    /// <summary>
    /// The ADO services of WpfInventoryCommonServices over the VB library, wired as RegisterServicesADO does: BaseDBData,
    /// its adapter and Plausibilitaet, whose own DDL makes the bu_* tables. The program runs them for
    /// STANDALONE, SPLAN and SCHILD on Access files (not to be had here); with Schulverwaltung "SVP"
    /// BaseDBData.GetAdapter gives them its PostgreSQL adapter, which is what runs here. The
    /// tables live in a database of their own (inventory_services, on the INVENTORY_PG server),
    /// because CreateDBTables drops and remakes them.
    /// </summary>
    public sealed class CommonServicesDb
    {
        /// <summary>
        /// Every service in the tests is built over this one instance, so state kept on it, such as
        /// m_USERAppPath, is shared by all tests.
        /// </summary>
        public BaseDBData Base { get; }
        /// <summary>
        /// Connection string for inventory_services; only Query uses it, beside the library's own
        /// adapter.
        /// </summary>
        readonly string _connection;

        public CommonServicesDb()
        {
            // The database named here only gives a way onto the server, because inventory_services
            // may not exist yet when the first connection is opened.
            var csb = new NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("INVENTORY_PG")
                ?? "Server=127.0.0.1;Port=5432;Database=postgres;User Id=inventory;Password=inventory");
            string db = "inventory_services";
            using (var con = new NpgsqlConnection(csb.ConnectionString))
            {
                con.Open();
                // ExecuteScalar returns null when pg_database has no row with that name, so the
                // database is created only on the first run against a server.
                var exists = new NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @n", con);
                exists.Parameters.AddWithValue("n", db);
                if (exists.ExecuteScalar() == null)
                    new NpgsqlCommand("CREATE DATABASE " + db, con).ExecuteNonQuery();
            }
            // From here on the builder points at the test database; its host, port, user and
            // password are reused for the library's configuration below.
            csb.Database = db;
            _connection = csb.ConnectionString;

            // Set through the type name, so it is static and holds for every ConfigurationDatabase
            // in the test process, not only for cdb.
            ConfigurationDatabase.Schulverwaltung = "SVP";
            var cdb = new ConfigurationDatabase
            {
                Server = csb.Host, Port = csb.Port, Datenbank = db,
                Benutzer = csb.Username, Passwort = csb.Password, Schema = "public"
            };
            var optionen = new OptionenObj();
            Base = new BaseDBData(cdb, optionen);
            // Both delegates passed here do nothing.
            Base.SetPlausi(optionen, cdb, Base.GetAdapter(), () => { }, max => { });
            Base.SetOptionenPlausi();
            // Runs once per test run, since the fixture is built once for the collection; rows
            // from earlier runs go with the remade tables.
            Base.db.CreateDBTables();
        }

        /// <summary>Reads and writes test rows on a connection of its own, beside the adapter's.</summary>
        public DataTable Query(string sql, params object[] values)
        {
            // A new connection for each call; NpgsqlDataAdapter.Fill opens a closed connection and
            // closes it again, so no Open is needed.
            using (var con = new NpgsqlConnection(_connection))
            {
                var cmd = new NpgsqlCommand(sql, con);
                // Values bind by position to @p0, @p1 and so on, e.g. Query("... WHERE id = @p0",
                // "F000000002"). INSERT, UPDATE and DELETE statements return no rows and leave the
                // table empty.
                for (int i = 0; i < values.Length; i++)
                    cmd.Parameters.AddWithValue("p" + i, values[i]);
                var table = new DataTable();
                new NpgsqlDataAdapter(cmd).Fill(table);
                return table;
            }
        }

        /// <summary>A title with one copy per id; a copy lent to someone gets the borrower id.</summary>
        public void Copies(string buchId, params (string id, string schueler)[] copies)
        {
            // The title goes into bu_besta first, then one bu_indi row per copy. Called with no
            // copies, as in Copies("W000000001"), only the title row is written.
            Query("INSERT INTO bu_besta (buchid, buchtitel1) VALUES (@p0, @p1)", buchId, "Titel " + buchId);
            // ausgeliehen is J when a borrower id is given and N for an empty one; leihlehrerid is
            // always empty. E.g. ("E000000002", "") gives a copy with no borrower.
            foreach (var c in copies)
                Query("INSERT INTO bu_indi (id, buchid, leihschuelerid, leihlehrerid, zustand, verkauft, verschwunden, ausgeliehen) " +
                      "VALUES (@p0, @p1, @p2, '', 'G', 'N', 'N', @p3)", c.id, buchId, c.schueler, c.schueler == "" ? "N" : "J");
        }
    }

    /// <summary>
    /// DisableParallelization keeps this collection from running alongside any other, as all its
    /// tests work on one database.
    /// </summary>
    [CollectionDefinition("CommonServices", DisableParallelization = true)]
    public class CommonServicesCollection : ICollectionFixture<CommonServicesDb> { }

    [Collection("CommonServices")]
    public class LendingServiceTests
    {
        readonly CommonServicesDb _db;
        public LendingServiceTests(CommonServicesDb db) { _db = db; }

        [Fact]
        public void FreeCopyIsOneNotLentOut()
        {
            _db.Copies("L000000001", ("E000000001", "S1"), ("E000000002", ""));
            // Only the unlent copy gets a beschdat, so the assert below shows that date is read
            // for a copy with no loan.
            _db.Query("UPDATE bu_indi SET beschdat = '2024-08-01' WHERE id = 'E000000002'");
            var lending = new LendingService(_db.Base, null, new OptionenObj(), null);

            Exemplar frei = lending.GetFreeExemplarViaLernmittelID("L000000001");

            Assert.Equal("E000000002", frei.IdExemplar.Trim());
            // A copy that is not lent has no loan date; its procurement date is still read.
            Assert.Equal(new DateTime(2024, 8, 1), frei.BeschaffungsDatum);
            // A title with no rows yields null rather than an exception.
            Assert.Null(lending.GetFreeExemplarViaLernmittelID("L999999999"));
        }
    }

    [Collection("CommonServices")]
    public class MahnServiceTests
    {
        readonly CommonServicesDb _db;
        public MahnServiceTests(CommonServicesDb db) { _db = db; }

        /// <summary>
        /// The cases are all for person 17, the same borrower that Copies gives the copies in these
        /// tests.
        /// </summary>
        MahnwesenObj Fall(string exemplar) =>
            new MahnwesenObj { ExemplarId = exemplar, PersonID = "17", Status = StatusMW.Mahnstufe1, Bemerkung = "offen" };

        [Fact]
        public void OpenedCaseIsStoredAndDeadlineMovesTheCopysReturnDate()
        {
            _db.Copies("M000000001", ("F000000001", "17"));
            var mahn = new MahnService(_db.Base, null, new OptionenObj());
            var fall = Fall("F000000001");

            // The returned id is also written into fall.Id, as the first assert checks. mw_id is
            // numeric, so the id string is parsed with long.Parse for the query.
            string id = mahn.OpenVorgangMahnwesen(fall);
            mahn.FristVerlaengern(new List<MahnwesenObj> { fall }, new DateTime(2031, 3, 14));

            Assert.Equal(id, fall.Id);
            DataRow row = _db.Query("SELECT * FROM bu_mahnwesen WHERE mw_id = @p0", long.Parse(id)).Rows[0];
            Assert.Equal("F000000001", row["mw_bu_indi_id"]);
            Assert.Equal((int)StatusMW.Mahnstufe1, row["mw_status"]);
            // The deadline is checked through the copy's rueckdatum in bu_indi, not through the
            // case row.
            Assert.Equal(new DateTime(2031, 3, 14), _db.Query("SELECT rueckdatum FROM bu_indi WHERE id = @p0", "F000000001").Rows[0][0]);
        }

        [Fact]
        public void ClosingOnlyTheCaseDeletesItsRow()
        {
            _db.Copies("M000000003", ("F000000003", "17"));
            var mahn = new MahnService(_db.Base, null, new OptionenObj());
            var fall = Fall("F000000003");
            mahn.OpenVorgangMahnwesen(fall);

            mahn.CloseVorgang(new List<MahnwesenObj> { fall }, enumMahnwesenStatusFinishVorgang.NurVorgangLMDeleteAktiv);

            Assert.Equal(0, _db.Query("SELECT * FROM bu_mahnwesen WHERE mw_id = @p0", long.Parse(fall.Id)).Rows.Count);
            // The loan itself stays: the copy is still lent to 17 after its case row is gone.
            Assert.Equal("17", _db.Query("SELECT leihschuelerid FROM bu_indi WHERE id = @p0", "F000000003").Rows[0][0].ToString().Trim());
        }

        [Fact]
        public void ClosingAsLostBookClosesTheCaseAndMarksTheCopyMissing()
        {
            _db.Copies("M000000002", ("F000000002", "17"));
            var mahn = new MahnService(_db.Base, null, new OptionenObj());
            var fall = Fall("F000000002");
            mahn.OpenVorgangMahnwesen(fall);

            // A case without an id is passed over.
            bool ok = mahn.CloseVorgang(new List<MahnwesenObj> { new MahnwesenObj(), fall },
                                        enumMahnwesenStatusFinishVorgang.BuchVerloren_CloseVorgangLostBook);

            // True although the first case in the list has no id.
            Assert.True(ok);
            // Unlike NurVorgangLMDeleteAktiv, which deletes the case row, this closing keeps the
            // row and changes its status.
            Assert.Equal((int)StatusMW.Closed_RueckgabeMW, _db.Query("SELECT mw_status FROM bu_mahnwesen WHERE mw_id = @p0", long.Parse(fall.Id)).Rows[0][0]);
            DataRow copy = _db.Query("SELECT * FROM bu_indi WHERE id = @p0", "F000000002").Rows[0];
            Assert.Equal("J", copy["verschwunden"].ToString().Trim());
            Assert.Equal("", copy["leihschuelerid"].ToString().Trim());
            // A log row is written for the copy. F000000002 is used by no other test, so exactly
            // one is found.
            Assert.Equal(1, _db.Query("SELECT * FROM bu_log WHERE blo_bu_indi_id = @p0", "F000000002").Rows.Count);
        }
    }

    [Collection("CommonServices")]
    public class PaketeServiceTests
    {
        readonly CommonServicesDb _db;
        public PaketeServiceTests(CommonServicesDb db) { _db = db; }

        [Fact]
        public void NewPackageGetsTheNextIdAndIsUpdatedInPlace()
        {
            var pakete = new PaketeService(_db.Base);
            // Counts are taken before and after because other tests add packages to the same
            // table.
            int vorher = pakete.GetPaketeAlle().Count;

            pakete.SaveUpdatePaket(new Paket { Bezeichnung = "Deutsch 5", Schulart = "GY", Fach = "D", Jahrgang = "5", SortOrder = 3 });
            // The test expects the new id to be the former count plus one in ten-digit form: with
            // 4 packages before, it looks up 0000000005.
            Paket neu = pakete.GetPaketByID((vorher + 1).ToString("0000000000"));
            neu.Bezeichnung = "Deutsch 5a";
            // Saving an object that has an Id updates that row instead of adding one, as the count
            // checked below shows.
            pakete.SaveUpdatePaket(neu);

            Paket gelesen = pakete.GetPaketByID(neu.Id);
            Assert.Equal("Deutsch 5a", gelesen.Bezeichnung);
            // SortOrder survives the update, although only Bezeichnung was changed.
            Assert.Equal(3, gelesen.SortOrder);
            Assert.Equal(vorher + 1, pakete.GetPaketeAlle().Count);
            Assert.Null(pakete.GetPaketByID("0000009999"));
        }

        [Fact]
        public void TitlesJoinAndLeaveAPackageAndGoWithIt()
        {
            InterfacesService.IPaketeService pakete = new PaketeService(_db.Base);
            var paket = new Paket { Bezeichnung = "Mathe 7" };
            // The id is looked up afterwards by Bezeichnung through a second service instance
            // instead of being read from paket.
            pakete.SaveUpdatePaket(paket);
            string id = new PaketeService(_db.Base).GetPaketeAlle().Find(p => p.Bezeichnung == "Mathe 7").Id;
            var service = (PaketeService)pakete;

            pakete.addLMToPaket("B000000001", id, 2);
            pakete.addLMToPaket("B000000002", id, 1);
            // Only B000000001 leaves, so B000000002 is the single element left.
            pakete.RemoveLernmittelFromPaket("B000000001", id);
            List<Paket_Besta> inhalt = service.GetElementsOfPaketById(id);

            Assert.Single(inhalt);
            Assert.Equal("B000000002", inhalt[0].BestaId.Trim());
            // DeletePaket is given only the Id; afterwards neither the package nor its elements
            // are found.
            Assert.True(pakete.DeletePaket(new Paket { Id = id }));
            Assert.Null(pakete.GetPaketByID(id));
            Assert.Empty(service.GetElementsOfPaketById(id));
        }
    }

    [Collection("CommonServices")]
    public class OrteServiceTests
    {
        readonly CommonServicesDb _db;
        public OrteServiceTests(CommonServicesDb db) { _db = db; }

        [Fact]
        public void NewLocationTypeIsListedAfterTheCachedOnes()
        {
            var orte = new OrteService(_db.Base);
            int vorher = orte.GetOrte_Art().Count;

            // The returned int shows up as the string Id of the listed type.
            int id = orte.SaveNewOrt_Art(new Ort_Art { Bezeichnung = "Garage" });

            // GetOrte_Art is read again after the save; the new type must appear in it, and the
            // list grows by exactly one.
            Assert.Contains(orte.GetOrte_Art(), a => a.Bezeichnung == "Garage" && a.Id == id.ToString());
            Assert.Equal(vorher + 1, orte.GetOrte_Art().Count);
        }
    }

    [Collection("CommonServices")]
    public class LernmittelServiceTests
    {
        readonly CommonServicesDb _db;
        public LernmittelServiceTests(CommonServicesDb db) { _db = db; }

        [Fact]
        public void ImportedCopyGetsTheWishedIdAndATakenIdIsRefused()
        {
            // A title with no copies yet, so the imported copy is the only row under it.
            _db.Copies("W000000001");
            var lernmittel = new LernmittelService(_db.Base, null, null, null);

            // The second call with the same id returns false and adds no row, as the single row
            // checked below shows.
            Assert.True(lernmittel.CreateNewExemplar("W000000001", "0000004711", "", ""));
            Assert.False(lernmittel.CreateNewExemplar("W000000001", "0000004711", "", ""));

            DataTable copies = _db.Query("SELECT id FROM bu_indi WHERE buchid = @p0", "W000000001");
            Assert.Equal("0000004711", Assert.Single(copies.Rows.Cast<DataRow>()).ItemArray[0].ToString().Trim());
        }

        [Fact]
        public void EditedTitleKeepsAnOrderNumberWithAnApostrophe()
        {
            _db.Copies("W000000002");

            // The call SaveUpdateLernmittel makes for a title it has (Lernmittel itself does not load here).
            _db.Base.db.updateDB_BU_BESTA("978-3-12-345678-9", "Titel W000000002", "", "Klett", "", "M", "1", "7", "25,00", "20,00", "5,00", "GY", "", "", "", "12'345", "", "", "", "7", "7", "", "", "", "", "", "", "", "Autor", "N", "01.08.2024", "W000000002", "", "", 0);

            Assert.Equal("12'345", _db.Query("SELECT verlagsbestnr FROM bu_besta WHERE buchid = @p0", "W000000002").Rows[0][0]);
        }
    }

    [Collection("CommonServices")]
    public class DokumentenServiceTests
    {
        readonly CommonServicesDb _db;
        public DokumentenServiceTests(CommonServicesDb db) { _db = db; }

        [Fact]
        public void DeletingTheDocumentsOfOnePersonKeepsTheOthers()
        {
            // A new folder per run, so Docs holds just the two files written here.
            string dir = Path.Combine(Path.GetTempPath(), "inv_t_docs_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "Docs"));
            File.WriteAllText(Path.Combine(dir, "Docs", "Muster-Eva-4711-638000000000000000.pdf"), "Eva");
            File.WriteAllText(Path.Combine(dir, "Docs", "Alt-Anna-4712-638000000000000000.pdf"), "Anna");
            string userAppPath = _db.Base.db.m_USERAppPath;
            // The path is swapped on the shared Base and put back in finally, so later tests get
            // the original path even when an assert fails.
            _db.Base.db.m_USERAppPath = dir;
            try
            {
                // Only the file whose name carries 4711 is removed; the one with 4712 stays.
                new DokumentenService(_db.Base, null).DeleteAllDokuments("pdf", "4711", PersonArt.Schueler);

                Assert.Equal(new[] { "Alt-Anna-4712-638000000000000000.pdf" }, Directory.GetFiles(Path.Combine(dir, "Docs")).Select(Path.GetFileName));
            }
            finally
            {
                _db.Base.db.m_USERAppPath = userAppPath;
                Directory.Delete(dir, true);
            }
        }
    }

    [Collection("CommonServices")]
    public class ConfigurationServiceTests
    {
        readonly CommonServicesDb _db;
        public ConfigurationServiceTests(CommonServicesDb db) { _db = db; }

        [Fact]
        public void SavingTheOptionsKeepsTheStoredDatabaseLock()
        {
            // bu_config is emptied first, so the single row read below is the one inserted here.
            _db.Query("DELETE FROM bu_config");
            _db.Query("INSERT INTO bu_config (config_id, msm3, msm4) VALUES ('1', @p0, @p1)", "sperre", "False");

            // Only Schulname is set in the options; msm3 and msm4 must still hold the values
            // stored before.
            new ConfigurationService(_db.Base).SetConfigurationOptionen(new OptionenObj { Schulname = "Gymnasium Nord" });

            DataRow row = _db.Query("SELECT * FROM bu_config").Rows[0];
            Assert.Equal("Gymnasium Nord", row["schulname"]);
            Assert.Equal("sperre", row["msm3"]);
            Assert.Equal("False", row["msm4"]);
        }
    }
}
