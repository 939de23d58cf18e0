/*
 * Describes a stored print-list file: a fixed internal string id, an unsigned oid, a category, a
 * file name and owner path, the creator, and a version number with its date.
 */
using System;

namespace Entities
{
    public class DrucklistenBlob
    {
        string _id;
        /// <summary>
        /// ist die interne ID = fix!
        /// </summary>
        public string id { get => _id; set => _id = value; }

        uint _oid;
        /// <summary>
        /// Unsigned, so it cannot hold negative values.
        /// </summary>
        public uint oid { get => _oid; set => _oid = value; }

        string _cat;
        public string Category { get => _cat; set => _cat = value; }
        public string Filename { get; set; }
        public string FilePathOwner { get; set; }

        public string Ersteller { get; set; }

        public int Version { get; set; }

        public DateTime DatumVersion { get; set; }
    }
}
