/*
 * Defines Entity Framework table entities, data-contract containers exchanged with clients, and a
 * FileHandling class that serves one file in fixed-size blocks. GetFileContainer reads a file
 * under a base folder once and caches its bytes in an instance field. Each call returns one block,
 * the SHA1 hash of the whole file and the block count, so a caller requests counters 0 through
 * PaketCounterMax-1 for one handle in turn. Serving the final block clears the cache, and asking
 * for a different handle rereads from disk.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.IO;

namespace ServiceDBServer
{
    /// <summary>
    /// Maps to dbo.inv_identity with index as the key column "index"; the other properties map to
    /// columns by Entity Framework naming convention.
    /// </summary>
    [Table("inv_identity", Schema = "dbo")]
    public class EFIdentity
    {
        public EFIdentity() { }
        [Key]
        [Column("index")]
        public int index { get; set; }
        public String ident { get; set; }
        public String nummerproz { get; set; }
        public String nummer { get; set; }
        public String referenz { get; set; }
        public String schulname { get; set; }
        public String strasse { get; set; }
        public String hausnr { get; set; }
        public String ort { get; set; }
        public String plz { get; set; }
        public String land { get; set; }
        public String bundesland { get; set; }
        public String email1 { get; set; }
        public String telefon { get; set; }
    }
}

namespace ServerEntities
{
    /// <summary>
    /// Bundles a book, a client identification and a message list into one serializable reply.
    /// </summary>
    [DataContract]
    public class InfoContainer
    {
        [DataMember]
        public BookContainer bc { get; set; }
        [DataMember]
        public ClientIdentification cic { get; set; }
        [DataMember]
        public List<string> msg { get; set; }
    }

    [DataContract]
    public class BookContainer
    {
        [DataMember]
        public String ISBN { get; set; }
        [DataMember]
        public String Titel { get; set; }
        [DataMember]
        public byte[] Image { get; set; }
        [DataMember]
        public String Autor { get; set; }
        [DataMember]
        public String Verlag { get; set; }
        [DataMember]
        public String Titel2 { get; set; }
        [DataMember]
        public String Preis { get; set; }
    }

    [DataContract]
    public class LicenseContainer
    {
        [DataMember]
        public String ident { get; set; }
        [DataMember]
        public String schulname { get; set; }
        [DataMember]
        public String strasse { get; set; }
        [DataMember]
        public String hausnr { get; set; }
        [DataMember]
        public String ort { get; set; }
        [DataMember]
        public String plz { get; set; }
        [DataMember]
        public String land { get; set; }
        [DataMember]
        public String bundesland { get; set; }
        [DataMember]
        public String email1 { get; set; }
        [DataMember]
        public String telefon { get; set; }
        [DataMember]
        public String transferProtokoll { get; set; }
    }

    [DataContract]
    public class ClientIdentification
    {
        [DataMember]
        public String SchulName { get; set; }
        [DataMember]
        public String CPUIdent { get; set; }
        [DataMember]
        public String TransferIdent { get; set; }
        [DataMember]
        public String pincodeeingabe { get; set; }

        private DateTime downloadDate;
        /// <summary>
        /// Sets TransferDate to the local current time; DataContractSerializer does not run
        /// constructors when deserializing, so a received instance keeps the sender's value
        /// instead.
        /// </summary>
        public ClientIdentification()
        {
            TransferDate = DateTime.Now;
        }

        [DataMember]
        public DateTime TransferDate
        {
            get { return downloadDate; }
            set { downloadDate = value; }
        }
    }

    /// <summary>
    /// Maps to dbo.inv_book; isrequest is nullable, so the column may hold no value.
    /// </summary>
    [Table("inv_book", Schema = "dbo")]
    public class EFBook
    {
        public EFBook() { }
        [Key]
        [Column("index")]
        public int index { get; set; }
        public String isbn { get; set; }
        public String titel1 { get; set; }
        public byte[] image { get; set; }
        public bool? isrequest { get; set; }
    }

    /// <summary>
    /// PaketCounter is the zero-based block index, PaketCounterMax the block count, LastBlockSize
    /// the remainder of the length divided by the block size, and Hash the Base64 SHA1 of the whole
    /// file.
    /// </summary>
    public class FileContainer
    {
        [DataMember]
        public byte[] DataContainer { get; set; }
        [DataMember]
        public int PaketCounter { get; set; }
        [DataMember]
        public string Identification { get; set; }
        [DataMember]
        public string Filename { get; set; }
        [DataMember]
        public string Hash { get; set; }
        [DataMember]
        public int PaketCounterMax { get; set; }
        [DataMember]
        public int LastBlockSize { get; set; }
    }

    public class AvailableFiles
    {
        [DataMember]
        public DateTime Datum { get; set; }
        [DataMember]
        public string Bezeichnung { get; set; }
        [DataMember]
        public string Bemerkung { get; set; }
        [DataMember]
        public string FileEnding { get; set; }
        [DataMember]
        public string Size { get; set; }
        [DataMember]
        public string Path { get; set; }
        [DataMember]
        public string Filename { get; set; }
        [DataMember]
        public int Voting { get; set; }
    }

    public class FileHandling
    {
        #region members

        /// <summary>
        /// Base directory for requested files; ResolveFilePath treats null or empty as the current
        /// directory.
        /// </summary>
        public String _folderPath { get; set; }

        /// <summary>
        /// Holds the bytes of the file being served, keyed by Filename; it is shared across calls
        /// on this instance.
        /// </summary>
        private FileContainer _merkerFileDL = null;
        /// <summary>
        /// Block size in bytes used to slice the file.
        /// </summary>
        private const Int32 _blocksize = 50000;

        #endregion
        #region event

        /// <summary>
        /// GetFileContainer invokes this directly with a string as sender, so a handler must be
        /// subscribed before any call.
        /// </summary>
        public event EventHandler eveSendMessageToHost;

        #endregion
        #region ctor

        public FileHandling(String folderpath)
        {
            _folderPath = folderpath;
        }
        #endregion
        #region methods

        /// <summary>
        /// The SHA1 hash is recomputed over the full cached bytes on every call. Example with
        /// 120000 bytes: Vals is 2, LastBlockSize is 20000 and PaketCounterMax is 3. Counters 0 and
        /// 1 return 50000 bytes each, and counter 2 returns the 20000 bytes from offset 100000.
        /// With exactly 100000 bytes, the third block is empty.
        /// </summary>
        public FileContainer GetFileContainer(String handle, Int32 counter)
        {
            FileContainer fcRueck = new FileContainer();
            // The file bytes are cached across calls, and the file is read again when nothing is
            // cached or the handle differs. The cache is cleared only when the final block is served.
            if (_merkerFileDL == null || _merkerFileDL.Filename != handle)
            {
                _merkerFileDL = new FileContainer();
                _merkerFileDL.Filename = handle;
                _merkerFileDL.DataContainer = File.ReadAllBytes(ResolveFilePath(handle));
            }

            String Hash;
            using (SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider())
            {
                Hash = System.Convert.ToBase64String(sha1.ComputeHash(_merkerFileDL.DataContainer));
            }

            Int32 Len = _merkerFileDL.DataContainer.Length;
            // Len / _blocksize is integer division, done before the conversion to Double, so Vals
            // is always a whole number.
            Double Vals = Len / _blocksize;
            var LastBlockSize = Len % _blocksize;
            var PaketCounterMax = (Int32)Vals + 1;

            // Only the final counter is cut to LastBlockSize and clears the cache. A counter past
            // the final one takes the other branch and gets an empty array, since Skip runs past
            // the end.
            if (counter == PaketCounterMax - 1)
            {
                byte[] TmpBlock = _merkerFileDL.DataContainer.Skip(counter * _blocksize).Take(LastBlockSize).ToArray();
                fcRueck.DataContainer = TmpBlock;
                _merkerFileDL = null;
                eveSendMessageToHost(String.Concat("Paket:", handle, " ", counter.ToString(), " finished..."), EventArgs.Empty);
            }
            else
            {
                byte[] TmpBlock = _merkerFileDL.DataContainer.Skip(counter * _blocksize).Take(_blocksize).ToArray();
                fcRueck.DataContainer = TmpBlock;
                eveSendMessageToHost(String.Concat("Paket:", handle, " ", counter.ToString(), " downloaded..."), EventArgs.Empty);
            }

            fcRueck.LastBlockSize = LastBlockSize;
            fcRueck.PaketCounter = counter;
            fcRueck.PaketCounterMax = PaketCounterMax;
            fcRueck.Hash = Hash;
            if (fcRueck.DataContainer == null) eveSendMessageToHost(String.Concat("Paket:", handle, " ", counter.ToString(), " handle failure..."), EventArgs.Empty);

            return (fcRueck);
        }

        /// <summary>
        /// Resolves handle against the full base path and requires the normalized result to lie
        /// under it, otherwise throwing UnauthorizedAccessException. With base C:\data, "..\x.txt"
        /// resolves to C:\x.txt and is rejected. A rooted handle replaces the base in Path.Combine
        /// and is checked the same way. Appending the separator keeps C:\data2 from matching the
        /// prefix C:\data. The comparison ignores case.
        /// </summary>
        private String ResolveFilePath(String handle)
        {
            String basePath = Path.GetFullPath(String.IsNullOrEmpty(_folderPath) ? "." : _folderPath);
            String fullPath = Path.GetFullPath(Path.Combine(basePath, handle));
            String prefix = basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) ? basePath : basePath + Path.DirectorySeparatorChar;
            if (!fullPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                throw new UnauthorizedAccessException();
            return fullPath;
        }
        #endregion
    }

    /// <summary>
    /// Maps to dbo.inv_reports; datum is nullable.
    /// </summary>
    [Table("inv_reports", Schema = "dbo")]
    public class EFReports
    {
        public EFReports() { }
        [Key]
        [Column("index")]
        public int index { get; set; }
        public String ident { get; set; }
        public String bemerkung { get; set; }
        public String aktion { get; set; }
        public DateTime? datum { get; set; }
    }
    /// <summary>
    /// Declares three operations built on the containers above; SetReport takes aktion as Int32
    /// while EFReports stores aktion as a string.
    /// </summary>
    public interface IServerCRUD
    {
        void SetReport(string report, string ident, Int32 aktion);
        BookContainer GetBookByISBN(string isbn);
        LicenseContainer DoClientIdent(ClientIdentification cic);
    }

}
