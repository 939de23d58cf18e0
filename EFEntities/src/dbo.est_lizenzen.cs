/*
 * Maps dbo.est_lizenzen: rows with bezeichnung, bemerkung, programm, email, a lizenz string and a
 * required datum.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_lizenzen", Schema = "dbo")]
    public partial class est_lizenzen
    {
        public est_lizenzen()
        {
        }

        [Key]
        [Column("id")]
        public int id { get; set; }
        
        public string bezeichnung { get; set; }
        
        public string bemerkung { get; set; }
        
        public string programm { get; set; }
        
        public string email { get; set; }
        
        public string lizenz { get; set; }
        
        /// <summary>
        /// Non-nullable, so a row built with new carries DateTime.MinValue here unless assigned.
        /// </summary>
        public System.DateTime datum { get; set; }
    }
}
