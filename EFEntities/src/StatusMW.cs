/*
 * States of the reminder process, mostly single bits so that several can be OR-combined into one
 * value. The enum has no Flags attribute. Bits 8 and 16 have no name of their own.
 */
namespace EFEntities
{
    public enum StatusMW // MahnungsWesen
    {

        /// <summary>
        /// Evaluates to 31: 25|4 gives 29, |1 leaves 29, |2 gives 31, |0 changes nothing. It
        /// therefore holds EmailInfo, Mahnstufe1, Mahnstufe2 and the unnamed bits 8 and 16.
        /// </summary>
        Gestartet = 25 | 4 | 1 | 2 | 0        
        ,
        /// <summary>
        /// Being 0, this state sets no bit, so HasFlag(EMailFehler) is true for every value.
        /// </summary>
        EMailFehler = 0,
        EmailInfo = 1,
        Mahnstufe1 = 2,
        Mahnstufe2 = 4,
        unbekannt = 32,
        AdresseFehler= 64,
        sending=128,
        Abgeschlossen=256,

        /// <summary>
        /// From here each state takes the next bit, from 512 up to 1 &lt;&lt; 28.
        /// </summary>
        nix = 1 << 9,
        AutoVORG = 1 << 10,
        MahnungNot = 1 << 11,
        VerlustAnzeige = 1 << 12,
        ClosedAndInvStatusNotify = 1 << 13,
        Closed_RueckgabeMW = 1 << 14,
        AutomatMahnungCreated = 1 << 15,
        ohneBemerkungVorbereitet = 1 << 16,
        NullMW = 1 << 17,
        OpenVorgang = 1 << 18,
        Meldung = 1 << 19,
        KeineMahnung = 1 << 20,
        Neu = 1 << 21,
        Offen = 1 << 22,
        Erinnerung = 1 << 23,
        Verlängert = 1 << 24,
        Mahnung = 1 << 25,
        Mahnbescheid = 1 << 26,
        MahnbescheidVersendet = 1 << 27,
        Vollstreckung = 1 << 28,

        // the same states in the spellings of other code parts
        Mahnung1 = Mahnstufe1, MahnungErsteStufe = Mahnstufe1,
        Mahnung2 = Mahnstufe2, MahnungZweiteStufe = Mahnstufe2,
        closed = Abgeschlossen, VorgangAbgeschlossen = Abgeschlossen,


    }


}
