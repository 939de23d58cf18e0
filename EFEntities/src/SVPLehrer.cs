/*
 * Maps rows of the public.lehrer table for Entity Framework. Only id carries an explicit column
 * and key attribute; every other property binds to the column of the same name.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("lehrer", Schema = "public")]
    public class SVPLehrer
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        public string name { get; set; }
        public string vorname { get; set; }
        /// <summary>
        /// Gender is kept as text here, not as the Geschlecht enum.
        /// </summary>
        public string geschlecht { get; set; }
        public string strasse { get; set; }
        public string plz { get; set; }
        public string ort { get; set; }
        public string telefon1 { get; set; }
        public string email1 { get; set; }
    }
}
