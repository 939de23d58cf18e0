/*
 * Maps dbo.login_destinations_schule: each row belongs to one InvLgDestinations entry and is
 * linked to users through InvLgUsersSchule rows.
 */
namespace EFEntities
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("login_destinations_schule", Schema = "dbo")]
    public partial class InvLgDestinationsSchule
    {
        [Key]
        [Column("destinations_schule_id")]
        public int destinations_schule_id { get; set; }
        
        public virtual ICollection<InvLgUsersSchule> userdestinations { get; set; }
        
        /// <summary>
        /// Despite its name, this is a navigation reference to the parent entity, not a key value.
        /// </summary>
        public virtual InvLgDestinations destination_id { get; set; }

        public string schulestamm_schulart_kurzform { get; set; }

        public string schulestamm_id { get; set; }
    }
}
