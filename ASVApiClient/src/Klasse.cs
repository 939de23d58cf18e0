/*
 * Class records: MetaKlasse carries Schulart, Fach, Jahrgang and a pupil list, and Klasse is the
 * type the API readers deserialize into.
 */
using System.Collections.Generic;

namespace ASVApiClient
{
    public class MetaKlasse : InvBase
    {
        public MetaKlasse()
        {
            // Starts empty, so Personen is non-null until a reader replaces it.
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
    public class Klasse : MetaKlasse
    {

        public Klasse() { }
    }
}
