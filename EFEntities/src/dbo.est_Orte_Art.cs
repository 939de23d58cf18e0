/*
 * Maps dbo.est_orte_art: rows with bezeichnung and sort, whose orte collection is the inverse of
 * est_Ort.ortart.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("est_orte_art", Schema = "dbo")]
    public partial class est_Orte_Art {
        public est_Orte_Art() {
            // Starts empty, so est_Ort entries can be added before saving.
            orte = new HashSet<est_Ort>();
        }

        public virtual ICollection<est_Ort> orte { get; set; }
        [Key]
        [Column("id")]
        public int id { get; set; }

        public string bezeichnung { get; set; }

        public int sort { get; set; }
    }
}
