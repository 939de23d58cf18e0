/*
 * Maps dbo.sa_klassen, keyed by a string id that callers assign, with bezeichnung, the strings
 * klehrid1 and klehrid2, and a bemerkung; it declares no navigation properties.
 */
namespace EFEntities
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("sa_klassen", Schema = "dbo")]
    public partial class SAklassen
    {
        [Key]
        [Column("id")]
        public string id { get; set; }

        public string bezeichnung { get; set; }

        public string klehrid1 { get; set; }

        public string klehrid2 { get; set; }

        public string bemerkung { get; set; }
    }
}
