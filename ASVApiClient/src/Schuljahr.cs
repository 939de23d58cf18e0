/*
 * School-year record; its SchuljahrId goes into the class-list address in
 * ASVApiExecKlasseSchuelerCall.
 */
namespace ASVApiClient
{
    public class Schuljahr : InvBase
    {
        private string _SchuljahrId;
        public Schuljahr()
        {
            
        }

        public string SchuljahrId
        {
            get { return _SchuljahrId; }
            set { _SchuljahrId = value; }
        }
    }
}
