// Stands in for the vendor's WCF service IService1 (SOAP, basicHttpBinding, actions
// http://tempuri.org/IService1/*) that InvClient's ServiceReference2.Service1Client calls.
// Usage: mono InvServiceServer.exe [baseAddress] [dataFolder]
//   baseAddress default http://127.0.0.1:18733/InvService ; dataFolder default ./data beside the exe
//   (covers/, uploads/, reports/, versions/).
// Book data comes from books.json beside the exe. Licence activation is always refused (null answer).
// The wrong-cover report (InfoSRVUni) is kept as it comes, not decoded.
// Update check: a file placed in versions/ whose name is a number above the version the client sends
// (e.g. versions/4085.exe) is answered as a newer version; request and answer are protected as the
// client's helpers.encryptArray/decryptArray do it.
// Stops on Ctrl+C / kill.
using ServerEntities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.ServiceModel;

namespace InvServiceServer
{
    [ServiceContract(Namespace = "http://tempuri.org/")]
    public interface IService1
    {
        [OperationContract] LicenseContainer DoLicensing(ClientIdentification ident);
        [OperationContract] BookContainer GetBookWithISBN(ClientIdentification ident, string isbn);
        [OperationContract] BookContainer GetBookWithISBNTi(ClientIdentification ident, string isbn, string Title1);
        [OperationContract] byte[] InfoSRVUni(byte[] ba);
        [OperationContract] bool SetUploadFile(ClientIdentification ident, FileContainer fc);
        [OperationContract] byte[] NewVersionInventoryExistsMSGb(byte[] ba);
    }

    public class Service1 : IService1
    {
        internal static string Covers, Uploads, Reports, Versions;
        internal static List<BookContainer> Books;
        static readonly object _lock = new object();

        static void Log(string s) => Console.WriteLine(DateTime.Now.ToString("HH:mm:ss ") + s);

        public LicenseContainer DoLicensing(ClientIdentification ident)
        {
            Log("DoLicensing refused: " + ident?.SchulName + " pin " + ident?.pincodeeingabe);
            return null;
        }

        public BookContainer GetBookWithISBN(ClientIdentification ident, string isbn)
        {
            string key = new string((isbn ?? "").Where(char.IsLetterOrDigit).ToArray());
            var b = Books.FirstOrDefault(x => x.ISBN == key);
            Log("GetBookWithISBN " + key + (b == null ? " unknown" : " found"));
            if (b == null) return null;
            string cover = CoverFiles(key).FirstOrDefault();
            return new BookContainer { ISBN = b.ISBN, Titel = b.Titel, Titel2 = b.Titel2, Autor = b.Autor, Verlag = b.Verlag, Preis = b.Preis,
                Image = cover == null ? null : File.ReadAllBytes(cover) };
        }

        public BookContainer GetBookWithISBNTi(ClientIdentification ident, string isbn, string Title1) => GetBookWithISBN(ident, isbn);

        // The report of a wrong cover (the title's ISBN and cover) comes encrypted: it is recorded as
        // received in reports/, under its SHA-1, without an answer; the covers stay as they are.
        public byte[] InfoSRVUni(byte[] ba)
        {
            string name = Path.Combine(Reports, "wrong-cover-" + Hex(ba) + ".bin");
            File.WriteAllBytes(name, ba ?? new byte[0]);
            Log("InfoSRVUni wrong-cover report " + name);
            return null;
        }

        // Fragments come in order (PaketCounter 0..PaketCounterMax-1); the last one checks the SHA-1
        // of the whole file against the hash sent with every fragment.
        public bool SetUploadFile(ClientIdentification ident, FileContainer fc)
        {
            string name = Path.Combine(Uploads, Path.GetFileName(fc.Filename ?? "upload.bin"));
            lock (_lock)
            {
                using (var fs = new FileStream(name, fc.PaketCounter == 0 ? FileMode.Create : FileMode.Append))
                    fs.Write(fc.DataContainer ?? new byte[0], 0, fc.DataContainer?.Length ?? 0);
                bool ok = true;
                if (fc.PaketCounter == fc.PaketCounterMax - 1)
                    using (var sha1 = SHA1.Create())
                        ok = Convert.ToBase64String(sha1.ComputeHash(File.ReadAllBytes(name))) == fc.Hash;
                Log("SetUploadFile " + name + " " + fc.PaketCounter + "/" + fc.PaketCounterMax + (ok ? " ok" : " hash mismatch"));
                return ok;
            }
        }

        // The request names the client's version (cic.CPUIdent): the answer names the newest version
        // held in versions/ when it is above the client's, else null (no update).
        public byte[] NewVersionInventoryExistsMSGb(byte[] ba)
        {
            var request = (InfoContainer)new System.Runtime.Serialization.DataContractSerializer(typeof(InfoContainer))
                .ReadObject(new MemoryStream(ProtectedData.Unprotect(ba, null, DataProtectionScope.LocalMachine)));
            int version = int.Parse(request.cic.CPUIdent);
            int newest = Directory.GetFiles(Versions).Select(f => int.TryParse(Path.GetFileNameWithoutExtension(f), out int v) ? v : 0)
                .DefaultIfEmpty(0).Max();
            Log("NewVersionInventoryExistsMSGb " + (ba?.Length ?? 0) + " bytes, newest held " + newest + " (client " + version + ")");
            if (newest <= version) return null;
            var ic = new InfoContainer { msg = new List<string> { "Version " + newest + " ist verfügbar (bisher " + version + ")." } };
            using (var ms = new MemoryStream())
            {
                new System.Runtime.Serialization.DataContractSerializer(typeof(InfoContainer)).WriteObject(ms, ic);
                return ProtectedData.Protect(ms.ToArray(), null, DataProtectionScope.LocalMachine);
            }
        }

        static IEnumerable<string> CoverFiles(string isbn) =>
            isbn.Length == 0 ? Enumerable.Empty<string>() : Directory.GetFiles(Covers, Path.GetFileName(isbn) + ".*");

        static string Hex(byte[] b)
        {
            using (var sha1 = SHA1.Create())
                return BitConverter.ToString(sha1.ComputeHash(b ?? new byte[0])).Replace("-", "");
        }
    }

    [System.Runtime.Serialization.DataContract]
    class BookFile
    {
        [System.Runtime.Serialization.DataMember] public string about;
        [System.Runtime.Serialization.DataMember] public List<BookContainer> books;
    }

    static class Program
    {
        static void Main(string[] args)
        {
            string address = args.Length > 0 ? args[0] : "http://127.0.0.1:18733/InvService";
            string exeDir = AppDomain.CurrentDomain.BaseDirectory;
            string data = args.Length > 1 ? args[1] : Path.Combine(exeDir, "data");
            Service1.Covers = Directory.CreateDirectory(Path.Combine(data, "covers")).FullName;
            Service1.Uploads = Directory.CreateDirectory(Path.Combine(data, "uploads")).FullName;
            Service1.Reports = Directory.CreateDirectory(Path.Combine(data, "reports")).FullName;
            Service1.Versions = Directory.CreateDirectory(Path.Combine(data, "versions")).FullName;
            using (var fs = File.OpenRead(Path.Combine(exeDir, "books.json")))
                Service1.Books = ((BookFile)new DataContractJsonSerializer(typeof(BookFile)).ReadObject(fs)).books;

            var binding = new BasicHttpBinding { MaxReceivedMessageSize = 16 * 1024 * 1024, HostNameComparisonMode = HostNameComparisonMode.Exact };
            binding.ReaderQuotas.MaxArrayLength = 16 * 1024 * 1024;
            using (var host = new ServiceHost(typeof(Service1), new Uri(address)))
            {
                host.AddServiceEndpoint(typeof(IService1), binding, "");
                host.Open();
                Console.WriteLine("InvServiceServer listening on " + address + " (" + Service1.Books.Count + " books)");
                System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
        }
    }
}
