/*
 * Maps dbo.sa_werteliste: each row has a wl_werteliste_id, short and long labels, a kuerzel, a
 * schluessel and a wl_wt_werte_typ_id.
 */
namespace EFEntities
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("sa_werteliste", Schema = "dbo")]
    public partial class SAwerteliste
    {
        /// <summary>
        /// There is no Column attribute here, so by convention the key maps to a column named id.
        /// </summary>
        [Key]
        public int id { get; set; }

        public int wl_werteliste_id { get; set; }

        public string wl_kurz_bezeichnung { get; set; }

        public string wl_lang_bezeichnung { get; set; }

        public string wl_kuerzel { get; set; }

        public string wl_schluessel { get; set; }

        public int wl_wt_werte_typ_id { get; set; }
    }
}
