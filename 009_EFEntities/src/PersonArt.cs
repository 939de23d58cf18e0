namespace EFEntities
{
    /// <summary>
    /// Values are powers of two and none is 0, so default(PersonArt) matches no named member.
    /// </summary>
    public enum PersonArt
    {
        Lehrer = 2,
        Schueler = 4,         
        Praktikant = 8,
        unbekannt=16,
    }
}
