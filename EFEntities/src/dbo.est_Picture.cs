/*
 * Maps dbo.est_pictures: images stored as byte arrays with beschreibung, filename and fileending,
 * keyed by an int id.
 */
namespace EFEntities
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_pictures", Schema = "dbo")]
    public partial class est_Picture
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        /// <summary>
        /// Loaded with every query for this entity.
        /// </summary>
        public byte[] picture { get; set; }

        public string beschreibung { get; set; }

        public string filename { get; set; }

        public string fileending { get; set; }
    }
}
