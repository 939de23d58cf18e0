/*
 * Maps dbo.K_Ort, a lookup of PLZ and Bezeichnung pairs keyed by an int ID.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("K_Ort", Schema = "dbo")]
    public partial class SIOrt {
        [Key]
        [Column("ID")]
        public int id { get; set; }

        public string PLZ { get; set; }

        public string Bezeichnung { get; set; }
    }
}
