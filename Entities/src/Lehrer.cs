/*
 * A Person with short code, staff number and teacher code strings.
 */
using EFEntities;

namespace Entities
{
    public class Lehrer : Person
    {
        public Lehrer()
        {
            
        }

        public string Kuerzel { get; set; }
        public string Personalnummer { get; set; }
        public string LehrerKZ { get; set; }

        /// <summary>
        /// Always returns PersonArt.lehrer, whatever the base class may store.
        /// </summary>
        public override PersonArt personArt { get { return PersonArt.lehrer; } }
    }
}
