using System;
using System.IO;
using System.Linq;
using ASVApiClient;
using EFDBConnection.GetData;
using InvClient;
using InventoryBibliothek;
using MimeKit;
using ServerEntities;
using Xunit;

namespace InventoryTests
{
    /// <summary>
    /// The stand-ins for the outside servers, started by stubs/run-standins.sh (.ci/run sources it
    /// before the tests): WCF IService1 at the address in App.config, the ASV API and SMTP.
    /// </summary>
    internal static class StandIns
    {
        public const string AsvApi = "http://127.0.0.1:17178", AsvToken = "INVTOKEN";

        /// <summary>
        /// Mono's WCF finds the contract App.config names by scanning the types of the loaded
        /// assemblies; the first scan of one with WPF-typed fields throws (it is skipped after that),
        /// so a client is made here until one comes up, before the program's own calls.
        /// </summary>
        static StandIns()
        {
            for (int i = 0; i < 20; i++)
                try { new InvClient.ServiceReference2.Service1Client().Abort(); break; }
                catch (System.Reflection.ReflectionTypeLoadException) { }
        }

        /// <summary>The folder of the servers' logs and received mails.</summary>
        public static string Run
        {
            get
            {
                string run = Environment.GetEnvironmentVariable("INVENTORY_STUBRUN");
                Assert.False(string.IsNullOrEmpty(run), "INVENTORY_STUBRUN is not set: the stand-in servers are not running (source stubs/run-standins.sh first).");
                return run;
            }
        }

        /// <summary>The user settings the program ships (WpfInventory's App.config), by name.</summary>
        public static System.Collections.Generic.Dictionary<string, string> ShippedSettings()
        {
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "WpfInventory.sln"))) root = Path.GetDirectoryName(root.TrimEnd('/'));
            return System.Xml.Linq.XDocument.Load(Path.Combine(root, "WpfInventory", "src", "App.config")).Descendants("setting")
                .ToDictionary(s => (string)s.Attribute("name"), s => (string)s.Element("value"));
        }

        public static int LogLines(string log, string text)
            => File.ReadAllLines(Path.Combine(Run, "logs", log)).Count(l => l.Contains(text));
    }

    public class InvServiceIsbnTests
    {
        [Fact]
        public void IsbnLookupBringsTheBookDataOfTheClearedIsbn()
        {
            _ = StandIns.Run;
            var wcf = new InvWCFSrvCommunication(new ClientIdentification { SchulName = "Testschule" });

            BookContainer book = wcf.DoISBNgetBookTi(" 978-3-000-11100-6 ", "Rechnen mit Freude");

            Assert.Equal("9783000111006", book.ISBN);
            Assert.Equal("Rechnen mit Freude 5", book.Titel);
            Assert.Equal("Mathematik für die Klasse 5", book.Titel2);
            Assert.Equal("Erika Zahl", book.Autor);
            Assert.Equal("Beispielverlag Lernen", book.Verlag);
            Assert.Equal("24,50", book.Preis);
        }
    }

    [Collection("EF")]
    public class InvServiceUpdateTests : IDisposable
    {
        // the update check sends the pin code, which is read from the inventory database
        private sealed class Db : EFInventoryDb { public Db() : base("inv_t_wcf") { } }
        private readonly Db _db = new Db();

        public void Dispose() => _db.Dispose();

        [Fact]
        public void UpdateCheckOffersTheNewerVersionTheServerHolds()
        {
            string placed = Path.Combine(StandIns.Run, "invservice", "versions", "4085.exe");
            File.WriteAllBytes(placed, new byte[] { 1 });
            try
            {
                var config = new ConfigurationServiceEF(null);
                config.SetConfigurationDatabase(new ConfigurationDatabase(), null);

                var update = new WpfInventory.Common.Lizenzierung(config, null, new ConfigurationDatabase()).CheckDLLForUpdate();

                Assert.Contains("Version 4085", Assert.Single(update));
            }
            finally { File.Delete(placed); }
        }
    }

    /// <summary>The ASV API classes keep their state in statics: one run in the program's order.</summary>
    [Collection("ASV API")]
    public class ASVApiStandInTests
    {
        [Fact]
        public void SchoolsAndYearsAreReadThroughTheApi()
        {
            _ = StandIns.Run;
            ConfigurationDatabase.Schulverwaltung = "ASV";
            var service = new PersonServiceEF(new ConfigurationDatabase { isAPIASV = true, APIURI = StandIns.AsvApi, APIToken = StandIns.AsvToken });

            var schulen = service.InitSchulen();

            Assert.Equal(new[] { "S1", "S2" }, schulen.Select(s => s.Id));
            Assert.Equal("2025/26", Assert.Single(service.InitSchuljahr(null)).Bezeichnung);
        }

        [Fact]
        public void ASecondRequestWaitsForItsOwnClasses()
        {
            _ = StandIns.Run;
            new GetApiSchuljahre(StandIns.AsvApi, StandIns.AsvToken);
            var klassen = new GetApiKlassen(StandIns.AsvApi) { SchuljahrId = "SSJ1" };

            Assert.True(klassen.ASVApiRequestGetKlassen());
            Assert.Equal(new[] { "5a", "5b" }, klassen.MyKlassen.Select(k => k.Bezeichnung));
            klassen.SchuljahrId = "SSJ2";
            Assert.True(klassen.ASVApiRequestGetKlassen());
            Assert.Equal("7a", Assert.Single(klassen.MyKlassen).Bezeichnung);
        }

        [Fact]
        public void AFailedRequestDoesNotFailTheNextOne()
        {
            _ = StandIns.Run;
            new GetApiSchuljahre(StandIns.AsvApi, StandIns.AsvToken);
            Assert.False(new GetApiSchueler("http://127.0.0.1:1") { KlassenID = "K5A" }.ASVApiRequestGetSchuelerDerKlasse());

            var schueler = new GetApiSchueler(StandIns.AsvApi) { KlassenID = "K7A" };

            Assert.True(schueler.ASVApiRequestGetSchuelerDerKlasse());
            Assert.Equal("Test", Assert.Single(schueler.MyPersonen).Name);
        }
    }

    public class DunningMailTests
    {
        [Fact]
        public void DunningMailArrivesWithThePersonsAddressAndText()
        {
            string mailDir = Path.Combine(StandIns.Run, "mail");
            // the mail options as InitOptionen takes them from the shipped settings
            var settings = StandIns.ShippedSettings();
            var optionen = new OptionenObj { Schulname = "Testschule", mwadPostausgangsserver = settings["mwadPostausgangsserver"], mwPort = settings["mwPort"],
                mwMailadresse = settings["mwMailadresse"], mwPasswort = InvEncryption.secDecryptString(settings["mwPasswort"]) };
            string text = "Liebe Anna Beispiel,\nbitte gib zurück:\n- Rechnen mit Freude 5";
            int before = Directory.GetFiles(mailDir, "*.eml").Length;
            // The client MahnServiceEF.SendMail hands its text to (internal to EFDBConnection); SendMail
            // itself takes an Entities.Person, which Mono cannot load (a WPF-typed field).
            Type mailClient = typeof(ConfigurationServiceEF).Assembly.GetType("EFDBConnection.Import.myMailClient", true);
            object client = Activator.CreateInstance(mailClient, optionen);

            string answer = (string)mailClient.GetMethod("GetOrCreateEmailClient").Invoke(client, new object[] { text, optionen.Schulname, "anna.beispiel@mail.example" });

            Assert.Equal("", answer);
            string[] mails = Directory.GetFiles(mailDir, "*.eml");
            Assert.Equal(before + 1, mails.Length);
            MimeMessage mail = MimeMessage.Load(mails.OrderBy(File.GetLastWriteTimeUtc).Last());
            Assert.Equal("anna.beispiel@mail.example", mail.To.Mailboxes.Single().Address);
            Assert.Equal("bibliothek@schule.example", mail.From.Mailboxes.Single().Address);
            Assert.Equal("Testschule", mail.Subject);
            Assert.Equal(text, mail.TextBody.Replace("\r\n", "\n").TrimEnd());
        }
    }
}
