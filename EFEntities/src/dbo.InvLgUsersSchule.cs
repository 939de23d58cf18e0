/*
 * Join entity for dbo.login_users_schule that links one InvLgUsers row to one
 * InvLgDestinationsSchule row, giving a many-to-many relation between the two through its two
 * references.
 */
namespace EFEntities {
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("login_users_schule", Schema = "dbo")]
    public partial class InvLgUsersSchule {
        [Key]
        [Column("lgusersdestinations_id")]
        public int lgusersdestinations_id { get; set; }
        
        public virtual InvLgDestinationsSchule destinations_schulen { get; set; }
        
        public virtual InvLgUsers users { get; set; }
    }
}
