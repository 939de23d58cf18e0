/*
 * Runs the EF services of EFDBConnection against real PostgreSQL databases and checks what they
 * write and return. EFInventoryDb and its nested Db subclasses give each test a freshly named
 * inventory database, which is dropped before and after the test. ProgramMigrations builds the
 * schemas through the program's own migration configurations. CallRecorder stands in for
 * interfaces the services depend on and records the method names called on them. Every test class
 * joins collection "EF", and parallelization is off, because the contexts' connection strings are
 * static fields that one test sets and the services then read.
 */
using System;
using System.Data.Entity;
using System.Data.Entity.Migrations;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using EFDBConnection;
using EFDBConnection.GetData;
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using Npgsql;
using Unity;
using Xunit;

// The program keeps its configuration in statics (ConfigurationDatabase.Schulverwaltung, the
// contexts' connections), which the tests set as the program does: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace InventoryTests
{
    /// <summary>
    /// A fresh inventory database per test for the EF services of EFDBConnection (ModelDBInventory holds its
    /// connection in a static, so all these classes share one collection and run in turn). EF
    /// migrates a database once per connection string, so each test gets a name of its own; the
    /// database is dropped through the provider before and after, and made by the migrations.
    /// </summary>
    public abstract class EFInventoryDb : IDisposable
    {
        /// <summary>
        /// Shared by every subclass because it sits on the non-generic base, so database names keep
        /// counting up across test classes, for example inv_t_start_1 and then inv_t_conn_2.
        /// </summary>
        private static int _count;

        /// <summary>
        /// The server comes from the INVENTORY_PG environment variable when it is set, otherwise
        /// from the built-in local string; only its Database part is replaced per test.
        /// </summary>
        public static readonly NpgsqlConnectionStringBuilder Pg = new NpgsqlConnectionStringBuilder(
            Environment.GetEnvironmentVariable("INVENTORY_PG")
            ?? "Server=127.0.0.1;Port=5432;Database=postgres;User Id=inventory;Password=inventory");

        /// <summary>
        /// Copies Pg's connection string and swaps only the database name, so server, port and
        /// credentials stay those of Pg.
        /// </summary>
        public static string ConnectionFor(string db)
            => new NpgsqlConnectionStringBuilder(Pg.ConnectionString) { Database = db }.ConnectionString;

        protected EFInventoryDb(string db)
        {
            // Assigned before any ModelDBInventory is created, because new contexts read this
            // static; the counter makes each name unique, so EF's once-per-connection-string
            // migration check runs again for every test.
            ModelDBInventory.myConnection = ConnectionFor(db + "_" + System.Threading.Interlocked.Increment(ref _count));
            // Drops whatever an earlier aborted run may have left under this name; the schema is
            // then created by the migrations the first time a test touches a context.
            using (var ctx = new ModelDBInventory())
                ctx.Database.Delete();
        }

        /// <summary>
        /// Called from each test class's Dispose, which xUnit runs after every test, so the
        /// per-test database does not outlive its test.
        /// </summary>
        public void Dispose()
        {
            using (var ctx = new ModelDBInventory())
                ctx.Database.Delete();
        }
    }

    /// <summary>
    /// Registered in App.config for ModelDBInventory, ModelDBInvLogIn and ModelDBStandalone: runs
    /// the program's own migrations configuration (automatic migrations, its context key), with
    /// only the look-up for explicit migrations pointed at EntityFramework itself, because Mono
    /// cannot list the types of EFDBConnection. The program has no explicit migrations EF would
    /// find there anyway.
    /// </summary>
    public sealed class ProgramMigrations : IDatabaseInitializer<ModelDBInventory>, IDatabaseInitializer<ModelDBInvLogIn>, IDatabaseInitializer<ModelDBStandalone>
    {
        /// <summary>
        /// Each context type is mapped to the name of its own configuration class in
        /// EFDBConnection.Migrations, so every database keeps its own migration history key.
        /// </summary>
        public void InitializeDatabase(ModelDBInventory context) => Migrate(context, "ConfigurationDbInventory");

        public void InitializeDatabase(ModelDBStandalone context) => Migrate(context, "Configuration");

        public void InitializeDatabase(ModelDBInvLogIn context) => Migrate(context, "ConfigurationDbInventoryStartUp");

        private static void Migrate(DbContext context, string configuration)
        {
            // The second argument allows a non-public constructor; if the configuration type is
            // absent, GetType yields null and the instance creation throws.
            var cfg = (DbMigrationsConfiguration)Activator.CreateInstance(
                typeof(ModelDBInventory).Assembly.GetType("EFDBConnection.Migrations." + configuration), true);
            // Points the explicit-migration look-up at the EntityFramework assembly, so no type
            // listing of EFDBConnection is attempted.
            cfg.MigrationsAssembly = typeof(DbContext).Assembly;
            // Applies all pending migrations to the context's database, creating the database
            // first when it does not exist.
            new DbMigrator(cfg, context).Update();
        }
    }

    /// <summary>Records the calls made on an interface the code under test is handed; each answers what answer gives, else true (nothing for a void method).</summary>
    public sealed class CallRecorder<T> : RealProxy
    {
        /// <summary>
        /// Method names in call order, void methods included, so a test can assert both which calls
        /// were made and their sequence.
        /// </summary>
        public readonly List<string> Calls = new List<string>();
        private readonly Func<IMethodCallMessage, object> _answer;
        public CallRecorder(Func<IMethodCallMessage, object> answer = null) : base(typeof(T)) { _answer = answer; }
        /// <summary>
        /// Each call on this transparent proxy is routed to Invoke below.
        /// </summary>
        public T Object => (T)GetTransparentProxy();

        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            Calls.Add(call.MethodName);
            // The conditional binds looser than ??, so void methods get null, and any other method
            // gets the answer's result, or true when there is no answer or it returned null.
            object result = ((System.Reflection.MethodInfo)call.MethodBase).ReturnType == typeof(void) ? null : _answer?.Invoke(call) ?? true;
            // No out or ref arguments are sent back, hence the null array and the zero count.
            return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
        }
    }

    /// <summary>
    /// The collection name that every test class in this file opts into with [Collection("EF")].
    /// </summary>
    [CollectionDefinition("EF")]
    public class EFCollection { }

    /// <summary>The teacher sync of the SAX host on a standalone database of its own.</summary>
    [Collection("EF")]
    public class EFStandaloneTests
    {
        [Fact]
        public void TeacherSyncWithoutAnIdColumnFindsTheTeacherByTheFirstColumn()
        {
            // A fixed database name with no counter; it is dropped at once and again in finally,
            // so a rerun starts empty.
            ModelDBStandalone.myConnection = EFInventoryDb.ConnectionFor("inv_t_sax");
            using (var ctx = new ModelDBStandalone())
            {
                ctx.Database.Delete();
                // The stored teacher L7 has the name Alt; the sync must overwrite it with Neu from
                // the table.
                ctx.DbLehrer.Add(new SALehrer { id = "L7", name = "Alt", vorname = "Lea", gebdat = new DateTime(1980, 1, 1) });
                ctx.SaveChanges();
            }
            try
            {
                var teachers = new System.Data.DataTable();
                // The table has no column named id, so the sync has to take the teacher id from
                // the first column, Lehrerid.
                foreach (var column in new[] { "Lehrerid", "Name", "Vorname", "Geschlecht" })
                    teachers.Columns.Add(column);
                teachers.Rows.Add("L7", "Neu", "Lea", "w");
                var container = new UnityContainer();
                // Every non-void call on the lending-material service answers with an empty copy
                // list, so the sync finds no copies to handle.
                container.RegisterInstance(new CallRecorder<ILernmittelService>(_ => new List<Entities.Exemplar>()).Object);
                var sax = new PersonServiceSax();
                sax.SetContainer(container);

                sax.LehrerImportToDBBasisSync(teachers);

                using (var ctx = new ModelDBStandalone())
                    Assert.Equal(new[] { "L7 Neu" }, ctx.DbLehrer.Select(l => l.id + " " + l.name).ToArray());
            }
            finally
            {
                using (var ctx = new ModelDBStandalone())
                    ctx.Database.Delete();
            }
        }
    }

    [Collection("EF")]
    public class EFStartTests : IDisposable
    {
        private sealed class Db : EFInventoryDb { public Db() : base("inv_t_start") { } }
        /// <summary>
        /// xUnit makes a new class instance for each test, so this initializer gives each test a
        /// new database.
        /// </summary>
        private readonly Db _db = new Db();

        public void Dispose() => _db.Dispose();

        [Fact]
        public void InventoryModelMakesItsSchemaOnFirstUse()
        {
            using (var ctx = new ModelDBInventory())
            {
                // The first query runs the database initializer, so the migrations create the
                // schema at this point.
                Assert.Empty(ctx.BU_Indi.ToList());
                Assert.True(ctx.Database.Exists());
            }
            using (var con = new NpgsqlConnection(ModelDBInventory.myConnection))
            {
                con.Open();
                // The names are compared case-sensitively in information_schema; all four tables,
                // including the migration history, must exist in schema dbo.
                var cmd = new NpgsqlCommand("SELECT count(*) FROM information_schema.tables WHERE table_schema = 'dbo' AND table_name IN ('est_exemplar', 'est_Update', 'est_Paketest_lernmittel', '__MigrationHistory')", con);
                // count(*) returns a PostgreSQL bigint, which Npgsql hands back as a long.
                Assert.Equal(4L, (long)cmd.ExecuteScalar());
            }
        }
    
        private static ConfigurationServiceEF StartServices(CallRecorder<IImportService> import)
        {
            var container = new UnityContainer();
            // The update service gets the recording import service, so every import call made
            // during the start-up updates is captured.
            container.RegisterInstance<IUpdateService>(new UpdateServiceEF(import.Object));
            var config = new ConfigurationServiceEF(null);
            // A default ConfigurationDatabase is used; the inventory connection is the static one
            // EFInventoryDb set for this test.
            config.SetConfigurationDatabase(new ConfigurationDatabase(), container);
            return config;
        }

        [Fact]
        public void FirstStartSeedsUsersRightsAndPrintListsAndRunsEveryUpdateOnce()
        {
            var import = new CallRecorder<IImportService>();
            StartServices(import).InsertDefaultDataToDB();

            using (var ctx = new ModelDBInventory())
            {
                var users = ctx.BU_Users.Include("rollen").ToList();
                // Exactly three seeded users are expected, compared in sorted order.
                Assert.Equal(new[] { "Administrator", "Superuser", "User" }, users.Select(u => u.username).OrderBy(n => n));
                var admin = users.Single(u => u.username == "Administrator");
                // The stored password is encrypted, so it is decrypted here before the comparison.
                Assert.Equal("admin", InvEncryption.secDecryptString(admin.passwort));
                Assert.Contains(admin.rollen, r => r.roleident == (int)enuRoles.allowDatenbank);
                Assert.DoesNotContain(users.Single(u => u.username == "User").rollen, r => r.roleident == (int)enuRoles.allowAdministration);

                var updates = ctx.BU_Update.ToList();
                // Six update records are expected, and each must be marked as run.
                Assert.Equal(6, updates.Count);
                Assert.All(updates, u => Assert.True(u.ausgeführt));

                // every shipped template of the Listen folder as its first version
                Assert.Equal(System.IO.Directory.GetFiles(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Listen")).Length,
                    ctx.BU_Druckliste.Count(d => d.beschreibung == "ListnLabel" && d.version == 1));
            }
            // the relation update saves the stock first
            Assert.Equal(new[] { "BestandsdatenSicherung" }, import.Calls);
        }

        [Fact]
        public void UpdatesAlreadyRecordedAreNotRunAgain()
        {
            var import = new CallRecorder<IImportService>();
            var config = StartServices(import);
            config.InsertDefaultDataToDB();
            // A second update check with the same recorder must find all six updates recorded and
            // skip them.
            new UpdateServiceEF(import.Object).CheckUpdates();

            using (var ctx = new ModelDBInventory())
                Assert.Equal(6, ctx.BU_Update.Count());
            // Only the first start's single BestandsdatenSicherung call exists, so no update ran
            // twice.
            Assert.Single(import.Calls);
        }
    }

    /// <summary>The start with the shipped settings of WpfInventory's App.config (ASV, one PostgreSQL server).</summary>
    [Collection("EF")]
    public class EFConnectionTests : IDisposable
    {
        private sealed class Db : EFInventoryDb { public Db() : base("inv_t_conn") { } }
        private readonly Db _db = new Db();

        public void Dispose() => _db.Dispose();

        [Fact]
        public void ShippedSettingsReachTheASVDatabaseTheInventoryDatabaseAndTheSchools()
        {
            // The discard only reads the member; its value is not used.
            _ = StandIns.Run; // database asv is made by the stand-ins' script
            var settings = StandIns.ShippedSettings();
            ConfigurationDatabase.Schulverwaltung = settings["conSchulverwaltung"];
            // the password is entered in the DB configuration; the strings as GetConfigurationFromStringsDual builds them
            var config = new ConfigurationDatabase { Server = settings["conHost"], Port = int.Parse(settings["conPort"]), Datenbank = settings["conDB"], Benutzer = settings["conUser"], Passwort = "inventory", isAPIASV = bool.Parse(settings["isAPIASV"]) };
            // Server, port and credentials are joined the same way for both databases; only the
            // Database part differs.
            string server = "Port=" + config.Port + ";Server=" + config.Server + ";User Id=" + config.Benutzer + ";Password=" + config.Passwort;
            config.ConnectionStrASV = server + ";Database=" + config.Datenbank;
            // The chained assignment keeps the per-test database name from EFInventoryDb but moves
            // it onto the shipped server and user, and hands the result to both the configuration
            // and the static context connection.
            ModelDBInventory.myConnection = config.ConnectionStrInventory = server + ";Database=" + new NpgsqlConnectionStringBuilder(ModelDBInventory.myConnection).Database;
            ModelDBASV.myConnection = config.ConnectionStrASV;
            var dialog = new CallRecorder<IDialogService>();
            var service = new ConfigurationServiceEF(dialog.Object);
            // The dialog recorder catches any message the checks would show; none is expected.
            service.SetConfigurationDatabase(config, new UnityContainer());

            // A new database is made by the migrations on first use (the check's own CreateIfNotExists
            // lists the types of EFDBConnection, which Mono cannot).
            using (var ctx = new ModelDBInventory())
                ctx.Database.Initialize(false);
            // An empty string is the expected result of a successful inventory check; the progress
            // callback does nothing.
            Assert.Equal("", service.CheckDBConnectionInventory((p, t) => { }, "inventory"));
            Assert.True(service.CheckDBConnectionFremdDB((p, t) => { }, "inventory"));
            // No dialog call at all means neither check reported a problem to the user.
            Assert.Empty(dialog.Calls);

            var schulen = new PersonServiceEF(config).InitSchulen();
            // The two schools and the one school year are read from database asv through
            // PersonServiceEF.
            Assert.Equal(new[] { "S1", "S2" }, schulen.Select(s => s.Id));
            Assert.Equal("2025/26", Assert.Single(new PersonServiceEF(config).InitSchuljahr(schulen[0])).Bezeichnung);

            // the ISBN run lists the cover folder of a new installation
            string roaming = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Inventory");
            // Removing the roaming Inventory folder puts the machine in the state of a new
            // installation before the cover folder is listed.
            if (Directory.Exists(roaming)) Directory.Delete(roaming, true);
            Assert.Empty(Directory.GetFiles(config.folderPicturesLM));
        }
    }

    [Collection("EF")]
    public class EFLogOnTests : IDisposable
    {
        /// <summary>
        /// A counter of this class's own, so every log-in test gets its own inventorystart_t
        /// database name.
        /// </summary>
        private static int _count;
        private readonly LogOnServiceEF _logOn;

        /// <summary>The tenant log-in database (inventorystart), fresh per test.</summary>
        public EFLogOnTests()
        {
            var cdb = new ConfigurationDatabase
            {
                ConnectionStrInventoryStartUpDBLogin = EFInventoryDb.ConnectionFor("inventorystart_t" + System.Threading.Interlocked.Increment(ref _count))
            };
            var config = new ConfigurationServiceEF(null);
            // The counted log-in string is handed over here, before the first ModelDBInvLogIn is
            // opened below.
            config.SetConfigurationDatabase(cdb, new UnityContainer());
            _logOn = new LogOnServiceEF(config, null);
            using (var ctx = new ModelDBInvLogIn())
            {
                ctx.Database.Delete();
                var dest = new InvLgDestinations
                {
                    database_server_inv = "dbhost", database_server_port_inv = 5433, database_name_inv = "inv_schule1",
                    database_user_inv = "u1", database_user_pw_inv = "p1",
                    database_server_asv = "asvhost", database_server_port_asv = 5434, database_name_asv = "asv1",
                    database_user_asv = "u2", database_user_pw_asv = "p2",
                };
                var schule = new InvLgDestinationsSchule { destination_id = dest, schulestamm_id = "S1", schulestamm_schulart_kurzform = "GY" };
                // The password is stored encrypted, in the same way the service is expected to
                // decrypt it when reading.
                var anna = new InvLgUsers { user_name = "anna", user_pw = InvEncryption.secEncryptString("geheim"), userberechtigung = "Administrator", gruppe = "A", aktiv = true };
                ctx.DbLgUsers.Add(anna);
                // Bernd is inactive, so only anna may be offered at log-on.
                ctx.DbLgUsers.Add(new InvLgUsers { user_name = "bernd", user_pw = InvEncryption.secEncryptString("x"), userberechtigung = "user", gruppe = "A", aktiv = false });
                // Linking anna to the school of S1 is what lets GetRoutedSchulen route her to its
                // destination.
                ctx.DbLgUsersDestinations.Add(new InvLgUsersSchule { users = anna, destinations_schulen = schule });
                ctx.SaveChanges();
            }
        }

        public void Dispose()
        {
            using (var ctx = new ModelDBInvLogIn())
                ctx.Database.Delete();
        }

        [Fact]
        public void OnlyActiveUsersAreOfferedWithTheirRights()
        {
            var user = Assert.Single(_logOn.GetAktivUsers());
            Assert.Equal("anna", user.username);
            // The service hands back the decrypted password, not the stored value.
            Assert.Equal("geheim", user.passwort);
            // The stored right Administrator maps to the admin right of UserMandantenRights.
            Assert.Equal(UserMandantenRights.admin, user.userMandantenRights);
        }

        [Fact]
        public void UserIsRoutedToTheDatabasesOfHisSchool()
        {
            var schule = Assert.Single(_logOn.GetRoutedSchulen(_logOn.GetAktivUsers()[0]));
            Assert.Equal("S1", schule.Id);
            // The expected strings are built from the destination's inventory and ASV fields, each
            // in the order Port, Database, Server, User Id, Password.
            Assert.Equal("Port=5433;Database=inv_schule1;Server=dbhost;User Id=u1;Password=p1", schule.ConnectionStrInventoryDBLogin);
            Assert.Equal("Port=5434;Database=asv1;Server=asvhost;User Id=u2;Password=p2", schule.ConnectionStrASVDBLogin);
        }

        [Fact]
        public void ANewUserIsStoredWithHisGroupRightsAndProtectedPassword()
        {
            _logOn.SaveUpdateUser(new UsersMandanten { username = "carla", passwort = "sommer", gruppe = "B", userMandantenRights = UserMandantenRights.user });

            var carla = Assert.Single(_logOn.GetAllUsers(), u => u.username == "carla");
            Assert.Equal("sommer", carla.passwort);
            Assert.Equal("B", carla.gruppe);
            Assert.Equal(UserMandantenRights.user, carla.userMandantenRights);
            // Read straight from the table: the stored password must differ from the plain text,
            // while GetAllUsers above returns it decrypted.
            using (var ctx = new ModelDBInvLogIn())
                Assert.NotEqual("sommer", ctx.DbLgUsers.Single(u => u.user_name == "carla").user_pw);
        }
    }

    [Collection("EF")]
    public class EFLicenceTests : IDisposable
    {
        private sealed class Db : EFInventoryDb { public Db() : base("inv_t_lic") { } }
        private readonly Db _db = new Db();

        public void Dispose() => _db.Dispose();

        [Fact]
        public void LicenceRowWithAKeyThatDoesNotFitItsPinIsRefused()
        {
            using (var ctx = new ModelDBInventory())
            {
                // A key and pin that do not fit each other; the check must refuse the row.
                ctx.BU_lizenzen.Add(new EFEntities.est_lizenzen { bezeichnung = "1700000000", lizenz = "AAAA-BBBB-CCCC-DDDD", datum = DateTime.Now, programm = "Inventory 2024" });
                ctx.SaveChanges();
            }
            Assert.False(new ConfigurationServiceEF(null).CheckLizenzVorhanden());
        }
    }

    /// <summary>One EF service job per test, each on a fresh inventory database.</summary>
    [Collection("EF")]
    public class EFServiceJobTests : IDisposable
    {
        private sealed class Db : EFInventoryDb { public Db() : base("inv_t_jobs") { } }
        private readonly Db _db = new Db();

        public void Dispose() => _db.Dispose();

        /// <summary>A textbook "LM1" with copies; each copy is (id, holder or null, deleted).</summary>
        private static void Seed(params (string id, string person, bool deleted)[] copies)
        {
            using (var ctx = new ModelDBInventory())
            {
                // One textbook, LM1, that every seeded copy points to.
                var lm = new est_lernmittel { buchid = "LM1", buchtitel1 = "Mathematik 5" };
                ctx.BU_Besta.Add(lm);
                foreach (var c in copies)
                    ctx.BU_Indi.Add(new est_exemplar
                    {
                        id = c.id, buchid = "LM1", lernmittel = lm, personid = c.person,
                        personart = c.person == null ? PersonArt.unbekannt : PersonArt.Schueler,
                        verbleib = c.person == null ? Verbleib.Verfuegbar : Verbleib.Ausgeliehen,
                        zustand = enumLernmittelZustand.neu, geloeschtjn = c.deleted,
                        beschdat = new DateTime(2024, 8, 1), bemerkungen = "Einband " + c.id,
                    });
                ctx.SaveChanges();
            }
        }

        [Fact]
        public void LendingPicksACopyThatNobodyHoldsAndIsNotDeleted()
        {
            // E1 is held by S1 and E2 is deleted, so E3 is the only copy both free and not
            // deleted.
            Seed(("E1", "S1", false), ("E2", null, true), ("E3", null, false));
            string id = null;
            Assert.True(new LendingServiceEF(null, null, null).GetFreeExemplarViaLernmittelID("LM1", ref id));
            Assert.Equal("E3", id);
        }

        [Fact]
        public void ReturnedCopyClosesOnlyItsOwnDunning()
        {
            Seed(("E1", "S1", false), ("E2", "S1", false));
            var old = new DateTime(2025, 1, 1);
            using (var ctx = new ModelDBInventory())
            {
                // One dunning case per copy, with ids MWE1 and MWE2, both at level 1 and last
                // edited on the old date.
                foreach (var copy in ctx.BU_Indi.ToList())
                    ctx.BU_Mahnwesen.Add(new est_Mahnwesen { id = "MW" + copy.id, exemplar = copy, personid = "S1", personart = PersonArt.Schueler, status = StatusMW.Mahnstufe1, datumAnlage = old, datumLetzteBearbeitung = old });
                ctx.SaveChanges();
            }

            new MahnServiceEF(null, null, null).CloseVorgangSimple("E2");

            using (var ctx = new ModelDBInventory())
            {
                // Sorted by id, index 0 is MWE1 and index 1 is MWE2.
                var mw = ctx.BU_Mahnwesen.OrderBy(m => m.id).ToList();
                Assert.Equal(StatusMW.Mahnstufe1, mw[0].status);
                Assert.Equal(StatusMW.closed, mw[1].status);
                // The closed case must also carry a last-edit date later than the old one.
                Assert.True(mw[1].datumLetzteBearbeitung > old);
            }
        }

        /// <summary>The lending desk's Leihnehmer column shows the names LendingServiceEF writes on the copy
        /// (the scan's GetExemplarById builds an InfoMsg, which Mono cannot load; the pupil's copies map alike).</summary>
        [Fact]
        public void ACopyLentToAPupilCarriesTheBorrowersNames()
        {
            Seed(("E1", "S1", false));
            using (var ctx = new ModelDBInventory())
            {
                // Writes the borrower's names onto the copy row itself, the fields the service is
                // expected to read back.
                var row = ctx.BU_Indi.Single();
                row.personname = "Berg";
                row.personnamev = "Anna";
                ctx.SaveChanges();
            }
            var copy = Assert.Single(new LernmittelServiceEF(new ConfigurationDatabase(), null, new InfoMsgRepository(), null, null).GetExemplareSchueler("S1"));
            Assert.Equal("Anna Berg", copy.personnamev + " " + copy.personname);
        }

        [Fact]
        public void OptionsAreSavedOnlyAfterTheyWereReadAndReplaceTheStoredOnes()
        {
            var service = new OptionenServiceEF();
            service.SaveOptionen(new OptionenObj { Schulname = "vorher" });
            // A save made before any read stores nothing, so the first read still finds no
            // options.
            Assert.Null(service.GetOptionen());

            service.SaveOptionen(new OptionenObj { Schulname = "Gymnasium Nord" });
            service.SaveOptionen(new OptionenObj { Schulname = "Gymnasium Süd" });

            // A new service instance reads from the database, and only the last saved name
            // remains.
            Assert.Equal("Gymnasium Süd", new OptionenServiceEF().GetOptionen().Schulname);
            using (var ctx = new ModelDBInventory())
                Assert.Equal(1, ctx.BU_Optionen.Count());
        }

        [Fact]
        public void LogBookRecordsAStockChangeWithTheStoredConditionAsOld()
        {
            Seed(("E1", null, false));
            // The copy is passed with condition gut, while the stored row still holds neu from
            // Seed.
            new LoggingServiceEF().WriteLogMessage(new Entities.Exemplar { IdExemplar = "E1", Zustand = enumLernmittelZustand.gut });

            using (var ctx = new ModelDBInventory())
            {
                var entry = ctx.BU_Log.Single();
                Assert.Equal(VorgangVergabe.Gesamtbestand_geaendert, entry.vorgang);
                Assert.Equal("LM1", entry.lernmittelid);
                // The old condition comes from the database row, not from the object that was
                // passed.
                Assert.Equal(enumLernmittelZustand.neu, entry.zustandalt);
                Assert.Equal(enumLernmittelZustand.gut, entry.zustandjetzt);
            }
        }

        [Fact]
        public void SearchFindsCopiesByRemarkWhateverTheCase()
        {
            Seed(("E1", null, false), ("E2", null, false));
            // Upper-case EINBAND and lower-case e2 must still match the remark Einband E2, and
            // only that copy.
            var hit = Assert.Single(new SuchenServiceEF().GetSearchResultsExemplare("EINBAND e2"));
            Assert.Equal("Mathematik 5", hit.Bezeichnung);
        }

        [Fact]
        public void StockTakingListsOnlyTheMarkedCopiesThatAreNotDeleted()
        {
            // E3 is deleted, so marking it for stock-taking must not get it into the list.
            Seed(("E1", null, false), ("E2", null, false), ("E3", null, true));
            var service = new LernmittelServiceEF(new ConfigurationDatabase(), null, new InfoMsgRepository(), null, null);
            service.SetExemplarInventurStatus("E2", true);
            service.SetExemplarInventurStatus("E3", true);

            Assert.Equal(new[] { "E2" }, service.GetExemplareInventur(true).Select(e => e.IdExemplar));
        }

        [Fact]
        public void TextbookIsPutIntoAPackageAndTakenOutAgain()
        {
            // Seeds only the textbook LM1, with no copies.
            Seed();
            var service = new PaketeServiceEF();
            service.SaveUpdatePaket(new Entities.Paket { Bezeichnung = "Klasse 5", Fach = "Mathematik" });
            string paketId;
            using (var ctx = new ModelDBInventory())
                paketId = ctx.BU_Paket.Single().id;

            service.addLMToPaket("LM1", paketId, 1);
            // Counted with plain SQL on the join table, so the check does not depend on the
            // service's own read paths.
            Assert.Equal(1L, CountPackageRows());
            service.RemoveLernmittelFromPaket("LM1", paketId);
            Assert.Equal(0L, CountPackageRows());
        }

        [Fact]
        public void DeletingAPersonsDocumentsOfOneKindKeepsTheOthers()
        {
            using (var ctx = new ModelDBInventory())
            {
                foreach (var (ending, person) in new[] { ("pdf", "S1"), ("pdf", "S2"), ("jpg", "S1") })
                    ctx.BU_Dokumente.Add(new est_dokumente { fileending = ending, personid = person, personart = PersonArt.Schueler, dokument = new byte[] { 1, 2, 3 }, datumanlage = DateTime.Now });
                ctx.SaveChanges();
            }

            // Only documents that match the ending, the person and the person type are deleted;
            // pdf of S2 and jpg of S1 remain.
            new DokumentenServiceEF().DeleteAllDokuments("pdf", "S1", PersonArt.Schueler);

            using (var ctx = new ModelDBInventory())
                Assert.Equal(new[] { "jpg S1", "pdf S2" }, ctx.BU_Dokumente.ToList().Select(d => d.fileending + " " + d.personid).OrderBy(x => x));
        }

        [Fact]
        public void ClosingACaseBecauseTheCopyIsBackInStockReturnsTheCopy()
        {
            var copy = new Entities.Exemplar { IdExemplar = "E1", IdLeihnehmer = "S1", ausgeliehen = true };
            // the EF copy service builds an InfoMsg, which Mono cannot load: its calls are recorded
            var lernmittel = new CallRecorder<ILernmittelService>(call => call.MethodName == "GetExemplarById" ? copy : null);

            new MahnServiceEF(lernmittel.Object, new CallRecorder<ILogbuchService>().Object, null).CloseVorgang(
                new List<Entities.MahnwesenObj> { new Entities.MahnwesenObj { ExemplarId = "E1" } }, enumMahnwesenStatusFinishVorgang.ZurückInsLager);

            // The copy has to be fetched and then written back, in that order.
            Assert.Equal(new[] { "GetExemplarById", "UpdateExemplar" }, lernmittel.Calls);
            Assert.Null(copy.IdLeihnehmer);
            // The service changes the copy object it was given: the borrower is cleared and the
            // status set to in stock.
            Assert.Equal(enumLernmittelStatus.inBesta, copy.Status);
        }

        [Fact]
        public void ExportKeepsTwoReceiptsOfTheSameDayAndDescription()
        {
            using (var ctx = new ModelDBInventory())
            {
                foreach (byte b in new byte[] { 1, 2 })
                    ctx.BU_Dokumente.Add(new est_dokumente { fileending = "pdf", beschreibung = "Beleg Berg", dokart = "", personid = "S1", personart = PersonArt.Schueler, dokument = new[] { b }, datumanlage = new DateTime(2025, 3, 14, 9, b, 0) });
                ctx.SaveChanges();
            }
            string dir = Path.Combine(Path.GetTempPath(), "inv_export_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            try
            {
                // German date formats are in force for the export; the previous culture is
                // restored in finally.
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
                Assert.True(new DokumentenServiceEF().ExportAllDokuments(dir, "pdf"));

                // Each exported file must hold one byte, and both bytes 1 and 2 must be present.
                Assert.Equal(new byte[] { 1, 2 }, Directory.GetFiles(dir).Select(f => File.ReadAllBytes(f).Single()).OrderBy(b => b));
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void ACaseForACopyThatNoLongerExistsIsNotOpened()
        {
            IMahnService mahn = new MahnServiceEF(null, null, null);
            // E9 does not exist, so an empty id is expected and no case may be stored.
            Assert.Equal("", mahn.OpenVorgangMahnwesen(new Entities.MahnwesenObj { ExemplarId = "E9", PersonID = "S1", PersonArt = PersonArt.Schueler }));
            using (var ctx = new ModelDBInventory())
                Assert.Empty(ctx.BU_Mahnwesen.ToList());
        }

        [Fact]
        public void SchulkarteiStockImportSetsTheDueDateFromTheIssueDate()
        {
            var table = new System.Data.DataTable();
            foreach (var column in new[] { "Id", "isbn", "exid", "datausg", "entliehen", "schid" })
                table.Columns.Add(column);
            // Issue date 2024-08-01, and the copy is marked as lent to pupil S1.
            table.Rows.Add("LM1", "978-3-12-000000-1", "E1", "2024-08-01", "True", "S1");
            var container = new UnityContainer();
            // The import reaches the lending-material service through the container, so a real EF
            // service is registered.
            container.RegisterInstance<ILernmittelService>(new LernmittelServiceEF(new ConfigurationDatabase(), null, new InfoMsgRepository(), null, null));

            new EFDBConnection.Import.ExcelImportSchulkartei(container, null).BestandImportToDBBasis(table);

            using (var ctx = new ModelDBInventory())
            {
                var copy = ctx.BU_Indi.Single();
                Assert.Equal("S1", copy.personid);
                Assert.Equal(new DateTime(2024, 8, 1), copy.ausleihdatum);
                // The due date is the issue date plus 730 days: 2024-08-01 plus 365 gives
                // 2025-08-01, and plus 365 again gives 2026-08-01.
                Assert.Equal(new DateTime(2024, 8, 1).AddDays(730), copy.rueckdatum);
            }
        }

        [Fact]
        public void ACopyRowWithAnIssueDateButNoReturnDateIsMapped()
        {
            var table = new System.Data.DataTable();
            foreach (var column in new[] { "exid", "lmid", "datausleih" })
                table.Columns.Add(column);
            // The row has no return-date column at all; the mapping must still read the id and the
            // issue date.
            table.Rows.Add("E1", "LM1", "2024-08-01");

            var copy = Mapping.MapExemplar(table.Rows[0]);

            Assert.Equal("E1", copy.id);
            Assert.Equal(new DateTime(2024, 8, 1), copy.ausleihdatum);
        }

        private static long CountPackageRows()
        {
            using (var con = new NpgsqlConnection(ModelDBInventory.myConnection))
            {
                con.Open();
                // The table name is quoted because it has upper-case letters, which PostgreSQL
                // would otherwise fold to lower case.
                return (long)new NpgsqlCommand("SELECT count(*) FROM dbo.\"est_Paketest_lernmittel\"", con).ExecuteScalar();
            }
        }
    }
}
