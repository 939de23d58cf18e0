namespace EFEntities
{
    /// <summary>
    /// Values run 0 to 4. verkauft is 0 and therefore the default.
    /// </summary>
    public enum Verbleib
    {
        verkauft=0,
        verschwunden=1,
        ausgeliehen=2,
        imLager=3,
        nichtDefiniert=4,
    }
}
