/*
 * Maps dbo.est_log: each row, keyed by an int index, records string ids, the person's names, the
 * PersonArt, the VorgangVergabe, the zustand before and after, and a datum.
 */
namespace EFEntities {
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    using InventoryBibliothek;
    
    [Table("est_log", Schema = "dbo")]
    public partial class est_Log {
        [Key]
        [Column("index")]
        public int index { get; set; }

        public string id { get; set; }

        public string exemplarid { get; set; }

        public string lernmittelid { get; set; }

        public string personid { get; set; }

        /// <summary>
        /// The names are copied onto the row, so later edits to a person leave logged rows
        /// unchanged.
        /// </summary>
        public string vorname { get; set; }

        public string nachname { get; set; }

        public PersonArt personart { get; set; }

        public VorgangVergabe vorgang { get; set; }

        public enumLernmittelZustand zustandalt { get; set; }

        public enumLernmittelZustand zustandjetzt { get; set; }

        public DateTime datum { get; set; }
    }
}
