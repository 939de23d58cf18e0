namespace Entities
{
    /// <summary>
    /// Named by an alias in the EF print service; it carries no members.
    /// </summary>
    public class Exportklasse
    {
    }
}
