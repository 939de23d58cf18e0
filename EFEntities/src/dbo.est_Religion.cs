/*
 * Maps dbo.est_religion, a lookup keyed by an int id with bezeichnung and kuerzel, separate from
 * the K_Religion table mapped by SIReligion.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_religion", Schema = "dbo")]
    public partial class est_Religion {
        [Key]
        [Column("id")]
        public int id { get; set; }

        public string bezeichnung { get; set; }

        public string kuerzel { get; set; }
    }
}
