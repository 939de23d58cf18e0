/*
 * Maps dbo.est_users: each row holds a username and passwort, with rollen holding the
 * est_User_Role rows that point back to it.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("est_users", Schema = "dbo")]
    public partial class est_Users {
        public est_Users() {
            // Empty at construction, so roles can be added to a new user directly.
            rollen = new HashSet<est_User_Role>();
        }

        [Key]
        [Column("id")]
        public int id { get; set; }

        public string username { get; set; }

        public string passwort { get; set; }
        public virtual ICollection<est_User_Role> rollen { get; set; }
    }
}
