/*
 * Maps public.schueler_in_klassen, which places a student in a class. The row has its own id key,
 * so one student can appear in several classes.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("schueler_in_klassen", Schema = "public")]
    public class SVPschueler_in_klassen
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        /// <summary>
        /// schueler_id and klasse_id are non-nullable, so every row must reference both.
        /// </summary>
        public int schueler_id {  get; set; }
        public int klasse_id { get; set; }
        /// <summary>
        /// The four language slots are optional.
        /// </summary>
        public int? fremdsprache1_id { get; set; }
        public int? fremdsprache2_id { get; set; }
        public int? fremdsprache3_id { get; set; }
        public int? fremdsprache4_id { get; set; }
        public int? teilnahme_ru_hj_1 { get; set; }
        public int? teilnahme_ru_hj_2 { get; set; }
    }
}
