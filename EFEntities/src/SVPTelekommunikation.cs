/*
 * Maps public.telekommunikation rows. Each row holds one contact entry (tk_anschluss, tk_name) for
 * a person named by the pair person_art and person_id, numbered by tk_lfdnr.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using static System.Collections.Specialized.BitVector32;
using static InventoryBibliothek.clsAusleiher;
using static InventoryBibliothek.clsDevice;


namespace EFEntities
{
    [Table("telekommunikation", Schema = "public")]
    public class SVPTelekommunikation
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        public string person_art { get; set; }
        /// <summary>
        /// Stored as text, whereas the SVPLehrer and SVPSchueler keys are int, so matching them
        /// needs a conversion.
        /// </summary>
        public string person_id { get; set; }
        public int tk_lfdnr { get; set; }
        public string tk_anschluss { get; set; }
        public string tk_name { get; set; }
        public int? wl_anschlusstyp_id { get; set; }
    }
}
