/*
 * School record read from the API, adding SchuljahrID and wl_schulart_asv_id to InvBase.
 */
namespace ASVApiClient
{
    public class Schule : InvBase
    {
        public Schule()
        {

        }
        public string SchuljahrID { get; set; }
        /// <summary>
        /// StammdatenschulartId;
        /// </summary>
        public string wl_schulart_asv_id { get; set; }
    }
}
