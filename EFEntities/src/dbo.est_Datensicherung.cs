/*
 * Maps dbo.est_Datensicherung: each row stores a file's bytes with its filename, an optional
 * version and a required savetime.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_Datensicherung", Schema = "dbo")]
    public partial class est_Datensicherung
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        /// <summary>
        /// Loaded in full whenever the entity is queried.
        /// </summary>
        public byte[] savedfile { get; set; }

        public string filename { get; set; }

        public Nullable<int> version { get; set; }

        public DateTime savetime { get; set; }
    }
}
