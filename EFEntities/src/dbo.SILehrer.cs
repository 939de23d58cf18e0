/*
 * Maps dbo.K_Lehrer: person rows keyed by an int ID, with name, Anrede, address and contact
 * columns and a Sichtbar value stored as a string.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("K_Lehrer", Schema = "dbo")]
    public partial class SILehrer
    {
        /// <summary>
        /// An int key, which EF6 treats by convention as a database-generated identity.
        /// </summary>
        [Key]
        [Column("ID")]
        public int id { get; set; }

        public string Nachname { get; set; }

        public string Vorname { get; set; }

        public string Kuerzel { get; set; }

        public string Anrede { get; set; }

        public string LIDKrz { get; set; }

        public string Geschlecht { get; set; }

        /// <summary>
        /// Nullable, unlike SALehrer.gebdat.
        /// </summary>
        public Nullable<System.DateTime> Geburtsdatum { get; set; }

        public string Strasse { get; set; }

        public string PLZ { get; set; }

        public string EMail { get; set; }

        public string Handy { get; set; }

        public string Tel { get; set; }

        public string Sichtbar { get; set; }

        public string EMailDienstlich { get; set; }
    }
}
