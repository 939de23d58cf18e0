/*
 * Maps public.svn_sd_werteliste, a list of coded values grouped by wl_wt_werte_typ_id.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("svn_sd_werteliste", Schema = "public")]
    public class SVPsvnsdwerteliste
    {
        /// <summary>
        /// The key is mapped by property name, since no Column attribute is given.
        /// </summary>
        [Key]
        public int wl_werteliste_id { get; set; }
        public string wl_kurz_bezeichnung { get; set; }
        public string wl_lang_bezeichnung { get; set; }
        public string wl_kuerzel { get; set; }
        public string wl_schluessel { get; set; }
        public int wl_wt_werte_typ_id { get; set; }
    }
}
