/*
 * Gender codes stored as fixed integers, with X sharing unbekannt's value 3.
 */
namespace EFEntities
{
    public enum Geschlecht
    {
    männlich = 0,
    weiblich = 1,
    divers = 2,
    unbekannt = 3,
    X = unbekannt,
    }
}
