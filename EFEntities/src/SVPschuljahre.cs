/*
 * Maps public.schuljahre, a lookup of school years by id with the year name stored as text.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("schuljahre", Schema = "public")]
    public class SVPschuljahre
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        public string schuljahr { get; set; }
    }
}
