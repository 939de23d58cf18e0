/*
 * Maps public.svn_sd_unterrichtsfach, school subjects keyed by uf_unterrichtsfach_id with
 * abbreviation and short and long names.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace EFEntities
{
    [Table("svn_sd_unterrichtsfach", Schema = "public")]
    public class SVPunterrichtsfach
    {
        [Key]
        public int uf_unterrichtsfach_id { get; set; }
        public string uf_kuerzel { get; set; }
        public string uf_kurz_bezeichnung { get; set; }
        public string uf_lang_bezeichnung { get; set; }
    }
}
