/*
 * Maps rows of table svs_schueler, keyed by column ID, that carry a status text.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFDBConnection
{
    [Table("svs_schueler")]
    public class SaxSchueler
    {
        [Key]
        [Column("ID")]
        public long id { get; set; }
        public string status { get; set; }
    }
}
