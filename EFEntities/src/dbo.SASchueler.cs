/*
 * Maps dbo.sa_schueler: one row per person with a string key, address and contact columns, a
 * religion_id, name and Anrede columns for Erz1 and Erz2, and a mail column for Erz1 only.
 */
namespace EFEntities {
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("sa_schueler", Schema = "dbo")]
    public partial class SASchueler {
        /// <summary>
        /// Not generated by the database; callers assign the id.
        /// </summary>
        [Key]
        [Column("id")]
        public string id { get; set; }

        public string name { get; set; }

        public string vorname { get; set; }

        public string geschlecht { get; set; }

        /// <summary>
        /// Required, unlike anlage below, which may be NULL.
        /// </summary>
        public DateTime geburtstag { get; set; }

        public Nullable<DateTime> anlage { get; set; }

        public string strasse { get; set; }

        public string hausnr { get; set; }

        public string plz { get; set; }

        public string ort { get; set; }

        public string ortsteil { get; set; }

        public string telefon1 { get; set; }

        public string email1 { get; set; }

        public string bibliotheksnummer { get; set; }

        /// <summary>
        /// A plain int with no navigation property, so it defaults to 0 and nothing here ties it to
        /// a religion table.
        /// </summary>
        public int religion_id { get; set; }

        public string ausweisnr { get; set; }

        public string Erz1Vorname { get; set; }

        public string Erz1Nachname { get; set; }

        public string Erz1Anrede { get; set; }

        public string Erz2Vorname { get; set; }

        public string Erz2Nachname { get; set; }

        public string Erz2Anrede { get; set; }

        public string Erz1Mail { get; set; }
    }
}
