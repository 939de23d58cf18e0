/*
 * Maps dbo.est_profil, a lookup of bezeichnung values keyed by an int id that EF6 treats as an
 * identity.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_profil", Schema = "dbo")]
    public partial class est_Profil {
        [Key]
        [Column("id")]
        public int id { get; set; }

        public string bezeichnung { get; set; }
    }
}
