/*
 * Maps dbo.est_paket: rows keyed by an int index, with a separate string id, sort, schulart and
 * bezeichnung, each referencing one est_Fach and one est_Jahrgang and holding a collection of
 * est_lernmittel.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("est_paket", Schema = "dbo")]
    public partial class est_Paket {
        public est_Paket() {
            lernmittel = new HashSet<est_lernmittel>();
        }
        
        public virtual ICollection<est_lernmittel> lernmittel { get; set; }
        
        public virtual est_Fach fach { get; set; }
        
        public virtual est_Jahrgang jahrgang { get; set; }
        /// <summary>
        /// The key is index, not id; id is an ordinary string column that nothing here keeps
        /// unique.
        /// </summary>
        [Key]
        [Column("index")]
        public int index { get; set; }

        public string id { get; set; }

        public int sort { get; set; }

        public string schulart { get; set; }

        public string bezeichnung { get; set; }
    }
}
