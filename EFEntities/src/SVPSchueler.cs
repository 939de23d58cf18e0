/*
 * Maps rows of public.schueler. id is the key, and the remaining properties bind to columns by
 * their own names.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("schueler", Schema = "public")]
    public class SVPSchueler
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        public string name { get; set; }
        public string vorname { get; set; }
        public string geschlecht { get; set; }
        /// <summary>
        /// Nullable, so rows without a birth date load as null instead of DateTime.MinValue.
        /// </summary>
        public DateTime? geburtstag { get; set; }
        public string strasse { get; set; }
        public string hausnr { get; set; }
        public string plz { get; set; }
        public string ort { get; set; }
        public string telefon1 { get; set; }
        public string email1 { get; set; }
        public string email2 { get; set; }
        /// <summary>
        /// Nullable reference to a religion entry; null means no value is set.
        /// </summary>
        public int? religion_id { get; set; }
    }
}
