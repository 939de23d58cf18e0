/*
 * Maps dbo.Schueler: one row per person, with Ausweisnummer, GU_ID and SrcID identifiers, Klasse
 * and Lehrer as text, personal, address and contact columns, and religion given both as
 * ReligionAbk and as Religion_Id.
 */
namespace EFEntities {
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("Schueler", Schema = "dbo")]
    public partial class SISchueler {
        [Key]
        [Column("ID")]
        public Nullable<int> id { get; set; }

        /// <summary>
        /// Apart from the key, every property is a string or a Nullable, so NULL columns load as
        /// null instead of failing.
        /// </summary>
        public string Ausweisnummer { get; set; }

        public string GU_ID { get; set; }

        public string SrcID { get; set; }

        public string Klasse { get; set; }

        public string Lehrer { get; set; }

        public Nullable<int> Status { get; set; }

        public string Name { get; set; }

        public string Vorname { get; set; }

        /// <summary>
        /// A short code here, whereas SALehrer, SASchueler and SILehrer store Geschlecht as a
        /// string.
        /// </summary>
        public Nullable<short> Geschlecht { get; set; }

        public Nullable<System.DateTime> Geburtsdatum { get; set; }

        public string Strasse { get; set; }

        public string Hausnr { get; set; }

        public string PLZ { get; set; }

        public string OrtAbk { get; set; }

        public string Telefon { get; set; }

        public string EMail { get; set; }

        public string SchulEmail { get; set; }

        public string Fax { get; set; }

        public Nullable<short> AktSchuljahr { get; set; }

        public string ReligionAbk { get; set; }

        public Nullable<int> Religion_Id { get; set; }
    }
}
