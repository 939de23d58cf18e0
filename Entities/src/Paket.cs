/*
 * A package with school type, subject and year strings and a sort number; the constructor starts
 * the strings as "" and the sort order at 0.
 */
using InventoryBibliothek;

namespace Entities
{   
    public class Paket : InvBase
    {
        public Paket()
        {
            Schulart = "";
            Fach = "";
            Jahrgang = "";
            SortOrder = 0;
        }

        public string Schulart { get; set; }
        public string Fach { get; set; }
        public string Jahrgang { get; set; }
        public int SortOrder { get; set; }

        
    }
}
