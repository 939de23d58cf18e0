/*
 * Base class for grouping people, used by Gruppe and Klasse, holding school type, subject and year
 * strings and a list of Person objects.
 */
using System.Collections.Generic;

namespace Entities
{
    public class MetaKlasse : InventoryBibliothek.InvBase
    {
        public MetaKlasse()
        {
            // Starts every member non-null, so derived classes can add to Personen at once.
            Personen = new List<Person>();
            Schulart = string.Empty;
            Fach = string.Empty;
            Jahrgang = string.Empty;
        }
        public string Schulart { get; set; }
        public string Fach { get; set; }
        public string Jahrgang { get; set; }
        public List<Person> Personen { get; set; }
    }
}
