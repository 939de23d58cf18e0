/*
 * Maps dbo.est_gruppe: a group with bezeichnung, schulart and sort that references one est_Fach
 * and one est_Jahrgang and owns its est_Gruppe_Personen rows.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("est_gruppe", Schema = "dbo")]
    public partial class est_Gruppe {
        public est_Gruppe() {
            // Starts empty, so members can be added to a new group without a null check.
            personen = new HashSet<est_Gruppe_Personen>();
        }
        
        public virtual ICollection<est_Gruppe_Personen> personen { get; set; }
        
        public virtual est_Fach fach { get; set; }
        [Key]
        [Column("id")]
        public int id { get; set; }

        public string bezeichnung { get; set; }

        public string schulart { get; set; }

        public virtual est_Jahrgang jahrgang { get; set; }
        public int sort { get; set; }
    }
}
