/*
 * Maps dbo.est_mobil: rows keyed by an int index, carrying a string id, benutzer, beschreibung,
 * version, an int eingecheckt, datum and sort.
 */
namespace EFEntities {
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_mobil", Schema = "dbo")]
    public partial class est_Mobil {
        [Key]
        [Column("index")]
        public int index { get; set; }

        public string id { get; set; }

        public string benutzer { get; set; }

        public string beschreibung { get; set; }

        public int version { get; set; }

        /// <summary>
        /// An int rather than a bool, so values other than 0 and 1 can be stored.
        /// </summary>
        public int eingecheckt { get; set; }

        public DateTime datum { get; set; }

        public int sort { get; set; }
    }
}
