/*
 * Maps dbo.SchuelerFotos: one byte array per Schueler_ID, and because that id is the key, each id
 * has at most one row.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("SchuelerFotos", Schema = "dbo")]
    public partial class SISchuelerFotos {
        [Key]
        [Column("Schueler_ID")]
        public int Schueler_ID { get; set; }

        public byte[] Foto { get; set; }
    }
}
