/*
 * Maps dbo.est_fach, a lookup of bezeichnung values keyed by int id that est_Gruppe and est_Paket
 * reference.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_fach", Schema = "dbo")]
    public partial class est_Fach {
        [Key]
        [Column("id")]
        public int id { get; set; }
        
        public string bezeichnung { get; set; }
    }
}
