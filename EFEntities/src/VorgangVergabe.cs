/*
 * Defines numbered kinds of a Vorgang, each with an explicit integer value, plus alias names that
 * reuse those values so differently spelled names compare equal.
 */
namespace EFEntities
{
    /// <summary>
    /// Values run 0 to 15 with no gaps; new kinds belong at the end to keep existing numbers.
    /// </summary>
    public enum VorgangVergabe

    {
        /// <summary>
        /// Explicit numbers keep each member's integer fixed even if lines are reordered; Ausgabe
        /// is 0, so an unset VorgangVergabe reads as Ausgabe.
        /// </summary>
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

        /// <summary>
        /// Numbering continues one by one from Mahnung at 14, reaching WiederAmEinsatz at 40.
        /// </summary>
        Storno =15,
        Anlage = 16,
        Bestandimport = 17,
        ImportAtlantis = 18,
        BezahltBestandseintrag = 19,
        ColClass = 20,
        CommentVorgang = 21,
        Gesamtbestand_geaendert = 22,
        LernmittelGeaendert = 23,
        LoeschenExemplNehmer = 24,
        ZurueckGeholtExemplNehmer = 25,
        Neuvergabebearbeitung = 26,
        OhneVorgang = 27,
        Outsourcing = 28,
        Prolongation = 29,
        ReaktivierungBeschaedigung = 30,
        ReaktivierungRueckgabe = 31,
        Schadbestandteilung = 32,
        TransferIntern = 33,
        UmsortiertInRegal = 34,
        VERKAUF_BEZAHLT = 35,
        VERKAUF_ERLEDIGT = 36,
        VERKAUF_STORNIERT = 37,
        Verlustanzeige = 38,
        Verschwendet = 39,
        WiederAmEinsatz = 40,

        // the same kinds in the spellings of other code parts
        Ausleihe = Ausgabe,
        /// <summary>
        /// An alias is the same value, not a new one: Enum.Parse of "Retoure" gives 1, equal to
        /// Ruecknahme, and ToString on a shared value may return any of its names.
        /// </summary>
        Rueckgabe = Ruecknahme, Retoure = Ruecknahme,
        Verkauf = verkauft,
        Verschwunden = verschwunden, Verlust = verschwunden,
        Bezahlung = bezahlt,
        Unknown = unbekannt,
    }
}
