/*
 * Holds one configuration entry: a value string with a group name and two identifiers, one integer
 * and one double.
 */
namespace Entities
{
    public class InvConfigListe
    {
        public int id { get; set; }
        public string value { get; set; }
        public string identgruppe { get; set; }
        public int ident { get; set; }
        public double ident2 { get; set; }

        public InvConfigListe()
        {

        }
    }
}
