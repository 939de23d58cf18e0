/*
 * Maps dbo.login_users; each user reaches its InvLgDestinationsSchule entries through the
 * InvLgUsersSchule join rows in userschule.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("login_users", Schema = "dbo")]
    public partial class InvLgUsers {
        [Key]
        [Column("lgusers_id")]
        public int lgusers_id { get; set; }
        
        public virtual ICollection<InvLgUsersSchule> userschule { get; set; }

        public string user_name { get; set; }

        public string user_pw { get; set; }

        public string userberechtigung { get; set; }

        public string gruppe { get; set; }

        /// <summary>
        /// Defaults to false, so a user created with new stays inactive until this is set.
        /// </summary>
        public bool aktiv { get; set; }
        public string bemerkung { get; set; }
    }
}
