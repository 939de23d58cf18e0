/*
 * Maps dbo.est_schulart: lookup rows with bezeichnung and an int sort; est_Gruppe and est_Paket
 * store schulart as text, not as a reference to this table.
 */
namespace EFEntities
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_schulart", Schema = "dbo")]
    public partial class est_Schulart
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        public string bezeichnung { get; set; }

        public int sort { get; set; }
    }
}
