/*
 * Maps dbo.sa_schueler_klassen: each row pairs a schueler_id with a klasse_id, plus four
 * fremdsprache ids and two teilnahme values, all held as strings.
 */
namespace EFEntities
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("sa_schueler_klassen", Schema = "dbo")]
    public partial class SAschueler_klassen
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        /// <summary>
        /// These ids are plain strings without navigation properties, so EF neither loads nor
        /// checks the related rows, and any join has to be written in the query.
        /// </summary>
        public string schueler_id { get; set; }

        public string klasse_id { get; set; }

        public string fremdsprache1_id { get; set; }

        public string fremdsprache2_id { get; set; }

        public string fremdsprache3_id { get; set; }

        public string fremdsprache4_id { get; set; }

        public string teilnahme_ru_hj_1 { get; set; }

        public string teilnahme_ru_hj_2 { get; set; }
    }
}
