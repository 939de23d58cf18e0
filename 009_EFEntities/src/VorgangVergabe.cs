namespace EFEntities
{
    /// <summary>
    /// Values run 0 to 15 with no gaps; new kinds belong at the end to keep existing numbers.
    /// </summary>
    public enum VorgangVergabe

    {
        Ausgabe=0, 
        Ruecknahme=1,
        PaketAusgabe=2,
        PaketRuecknahme=3,
        verkauft=4, 
        verschwunden=5,
        RuecknahmeTausch=6,
        Statusupdate=7,
        PauschaleRueckgabe=8,
        geloescht=9,
        unbekannt=10,
        geloeschtundo=11,
        bezahlt=12,
        nichtbezahlt=13,
        Mahnung=14,

        Storno =15
    }
}
