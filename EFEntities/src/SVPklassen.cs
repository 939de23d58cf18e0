/*
 * Maps public.klassen rows. Each class must name a school year through schuljahr_id, while
 * klassenart_id may be null.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("klassen", Schema = "public")]
    public class SVPklassen
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        public int? klassenart_id { get; set; }
        public int schuljahr_id { get; set; }
        public string kurz_bezeichnung { get; set; }
        public string bezeichnung { get; set; }
    }
}
