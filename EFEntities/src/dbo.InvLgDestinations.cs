/*
 * Maps the dbo.login_destinations table. Each row holds two sets of database connection details,
 * one with the suffix asv and one with the suffix inv, plus a bemerkung, and owns a collection of
 * InvLgDestinationsSchule rows.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Collections.Generic;
    using System.Data.Entity.Spatial;
    
    [Table("login_destinations", Schema = "dbo")]
    public partial class InvLgDestinations
    {
        [Key]
        [Column("destinations_id")]
        public int destinations_id { get; set; }
        
        /// <summary>
        /// Inverse of InvLgDestinationsSchule.destination_id; it is null on an instance made with
        /// new, since nothing here initializes it.
        /// </summary>
        public virtual ICollection<InvLgDestinationsSchule> destinations_schulen { get; set; }

        public string database_name_asv { get; set; }

        public string database_server_asv { get; set; }

        /// <summary>
        /// This port is non-nullable, so every row has an asv port, while the inv port below may be
        /// NULL.
        /// </summary>
        public int database_server_port_asv { get; set; }

        public string database_schema_asv { get; set; }

        public string database_user_asv { get; set; }

        public string database_user_pw_asv { get; set; }

        public string database_name_inv { get; set; }

        public string database_server_inv { get; set; }

        public Nullable<int> database_server_port_inv { get; set; }

        public string database_schema_inv { get; set; }

        public string database_user_inv { get; set; }

        public string database_user_pw_inv { get; set; }

        public string bemerkung { get; set; }
    }
}
