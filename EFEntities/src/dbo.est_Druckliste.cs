/*
 * Maps dbo.est_drucklisten: stored files with a thumbnail, beschreibung, filename, fileending,
 * hashFile, datumanlage, required version, an optional getdataid and an optional aktiv flag.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_drucklisten", Schema = "dbo")]
    public partial class est_Druckliste
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        /// <summary>
        /// Both byte arrays are read with every query for this entity, so projecting to other
        /// columns avoids loading them.
        /// </summary>
        public byte[] fileobj { get; set; }

        public string beschreibung { get; set; }

        public string filename { get; set; }

        public string fileending { get; set; }

        public string hashFile { get; set; }

        public DateTime datumanlage { get; set; }

        public int version { get; set; }

        public Nullable<int> getdataid { get; set; }

        public byte[] fileobjthumbnail { get; set; }

        public Nullable<bool> aktiv { get; set; }
    }
}
