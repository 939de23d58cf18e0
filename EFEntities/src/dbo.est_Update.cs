/*
 * Maps dbo.est_Update: numbered entries with bezeichnung, beschreibung, an ausgeführt flag and an
 * ausgefuehrtam timestamp.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_Update", Schema = "dbo")]
    public partial class est_Update
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        /// <summary>
        /// By convention this maps to a column with the same non-ASCII name.
        /// </summary>
        public bool ausgeführt { get; set; }

        public int nummer { get; set; }

        public string bezeichnung { get; set; }

        public string beschreibung { get; set; }

        /// <summary>
        /// Non-nullable, so it holds DateTime.MinValue until assigned.
        /// </summary>
        public DateTime ausgefuehrtam { get; set; }
    }
}
