/*
 * A MetaKlasse that also names one leading Person; the leader is null until assigned.
 */
namespace Entities
{
    public class Gruppe : MetaKlasse
    {
        public Gruppe()
        {
            
        }

        public Person Gruppenleiter { get; set; }
    }
}
