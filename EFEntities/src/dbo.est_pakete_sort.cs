/*
 * Maps dbo.est_pakete_sort: each row pairs a lernmittel_id with a paket_id as plain strings and
 * gives that pairing a paket_sort position; EF enforces no link between them.
 */
namespace EFEntities
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_pakete_sort", Schema = "dbo")]
    public partial class est_pakete_sort
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        public string lernmittel_id { get; set; }

        public string paket_id { get; set; }

        public int paket_sort { get; set; }
    }
}
