/*
 * Maps dbo.K_Religion, a lookup keyed by an int ID with a Bezeichnung and a StatistikKrz.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("K_Religion", Schema = "dbo")]
    public partial class SIReligion {
        [Key]
        [Column("ID")]
        public int id { get; set; }

        public string Bezeichnung { get; set; }

        public string StatistikKrz { get; set; }
    }
}
