/*
 * Maps public.svp_werteliste, which has the same value-list fields as SVPsvnsdwerteliste plus its
 * own id key.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("svp_werteliste", Schema = "public")]
    public class SVPwerteliste
    {
        [Key]
        public int id { get; set; }
        /// <summary>
        /// Not a key here, so the mapping does not force it to be unique.
        /// </summary>
        public int wl_werteliste_id { get; set; }
        public string wl_kurz_bezeichnung { get; set; }
        public string wl_lang_bezeichnung { get; set; }
        public string wl_kuerzel { get; set; }
        public string wl_schluessel { get; set; }
        public int wl_wt_werte_typ_id { get; set; }

    }
}
