/*
 * Maps dbo.est_orte: an entry with bezeichnung, bemerkung, barcode, an image string and sort,
 * which belongs to one est_Orte_Art and holds a collection of est_lernmittel.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("est_orte", Schema = "dbo")]
    public partial class est_Ort {
        public est_Ort() {
            // Initialized empty, so a new instance can take est_lernmittel items without a null
            // check.
            lernmittel = new HashSet<est_lernmittel>();
        }

        public virtual est_Orte_Art ortart { get; set; }
        
        public virtual ICollection<est_lernmittel> lernmittel { get; set; }

        [Key]
        [Column("id")]
        public int id { get; set; }

        public string bezeichnung { get; set; }

        public string bemerkung { get; set; }

        public string barcode { get; set; }

        public string image { get; set; }

        public int sort { get; set; }
    }
}
