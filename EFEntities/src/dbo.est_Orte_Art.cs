namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("est_orte_art", Schema = "dbo")]
    public partial class est_Orte_Art {
        /// <summary>
        /// The set is created up front so orte is never null on a new object.
        /// </summary>
        public est_Orte_Art() {
            orte = new HashSet<est_Ort>();
        }

        /// <summary>
        /// Key and Column stand above the collection, yet the column name "id" must stay on the int
        /// key; keep the two attributes on id if they are moved.
        /// </summary>
        [Key]
        [Column("id")]
        public virtual ICollection<est_Ort> orte { get; set; }
        public int id { get; set; }

        public string bezeichnung { get; set; }

        public int sort { get; set; }
    }
}
