/*
 * Maps dbo.est_user_role: each role row has an int roleident, bezeichnung and bemerkung, and
 * belongs to at most one est_Users through users, the inverse of est_Users.rollen.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_user_role", Schema = "dbo")]
    public partial class est_User_Role {
        public est_User_Role() {
        }

        [Key]
        [Column("id")]
        public int id { get; set; }
        
        public int roleident { get; set; }
        
        public string bezeichnung { get; set; }
        
        public string bemerkung { get; set; }
        
        public virtual est_Users users { get; set; }
    }
}
