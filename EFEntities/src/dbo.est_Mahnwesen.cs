/*
 * Maps dbo.est_mahnwesen: each row, keyed by an int index, ties one est_exemplar to a person by
 * personid and PersonArt, with bemerkung, StatusMW, creation and last-edit dates, and a sort
 * value.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    using InventoryBibliothek;
    
    [Table("est_mahnwesen", Schema = "dbo")]
    public partial class est_Mahnwesen
    {
        [Key]
        [Column("index")]
        public int index { get; set; }

        public string id { get; set; }
        
        public virtual est_exemplar exemplar { get; set; }

        public string personid { get; set; }

        public PersonArt personart { get; set; }

        public string bemerkung { get; set; }

        /// <summary>
        /// Stored as the enum's integer value.
        /// </summary>
        public StatusMW status { get; set; }

        public DateTime datumAnlage { get; set; }

        public DateTime datumLetzteBearbeitung { get; set; }

        public int sort { get; set; }
    }
}
