/*
 * Maps dbo.est_gruppe_personen, linking one est_Gruppe to a person given only by a personid string
 * and a PersonArt.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_gruppe_personen", Schema = "dbo")]
    public partial class est_Gruppe_Personen {
        [Key]
        [Column("id")]
        public int id { get; set; }
        
        public virtual est_Gruppe gruppe { get; set; }
        
        public string personid { get; set; }

        /// <summary>
        /// Stored as its integer value, so reordering PersonArt members changes what existing rows
        /// mean.
        /// </summary>
        public PersonArt personArt { get; set; }
    }
}
