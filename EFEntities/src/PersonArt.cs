/*
 * Classifies kinds of persons and other entries with single-bit values from 2 up to 2^20. They
 * could be OR-combined, although the enum has no Flags attribute. The lower block adds alternative
 * names that reuse those values.
 */
namespace EFEntities
{
    public enum PersonArt
    {
        /// <summary>
        /// No member has value 0, so default(PersonArt) or an unset field matches no name.
        /// </summary>
        Lehrer = 2,
        Schueler = 4,         
        Praktikant = 8,
        unbekannt=16,
        EXTERN = 32,
        Sonstige = 64,
        Gast = 128,
        Exkursion = 256,
        Mitarbeiter = 512,
        Person = 1024,
        Container = 2048,
        Ort = 4096,
        Mobil = 8192,
        Inventur = 16384,
        Allgemein = 32768,
        abschluss = 65536,
        Pensionist = 131072,
        NochNichtausgetreteneSchueler = 262144,
        SchuelerSchuelvereinzelt = 524288,
        SchuelerVG = 1048576,

        // the same kinds in the spellings of other code parts
        lehrer = Lehrer, LEHRER = Lehrer, Lehrkraft = Lehrer, LehrBer = Lehrer,
        /// <summary>
        /// These names all equal 4, so parsing any of them yields Schueler, and ToString of 4 may
        /// print any one of them.
        /// </summary>
        schueler = Schueler, SCHUELER = Schueler, SCHÜLER = Schueler, Schuler = Schueler, Student = Schueler,
        PRAKTIKANT = Praktikant, Prakt = Praktikant,
        Unbekannt = unbekannt, UNBEKANNT = unbekannt, Undefiniert = unbekannt, Keine = unbekannt, none = unbekannt,
        Secretary = Mitarbeiter, Vollzeitpersonal = Mitarbeiter,
    }
}
