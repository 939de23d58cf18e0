/*
 * Maps dbo.sa_lehrer: one row per person, keyed by a string id, with name, address and contact
 * columns.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("sa_lehrer", Schema = "dbo")]
    public partial class SALehrer
    {
        /// <summary>
        /// The string key is not generated by the database, so every new row needs its id set
        /// before saving.
        /// </summary>
        [Key]
        [Column("id")]
        public string id { get; set; }

        public string name { get; set; }

        public string vorname { get; set; }

        public string geschlecht { get; set; }

        /// <summary>
        /// Non-nullable; an unset value is DateTime.MinValue.
        /// </summary>
        public DateTime gebdat { get; set; }

        public string strasse { get; set; }

        public string hausnr { get; set; }

        public string plz { get; set; }

        public string ort { get; set; }

        public string ortsteil { get; set; }

        public string kuerzel { get; set; }

        public string telefon1 { get; set; }

        public string email1 { get; set; }
    }
}
