namespace EFEntities
{
    /// <summary>
    /// Values are single bits, so statuses can be combined with |.
    /// </summary>
    public enum StatusMW // MahnungsWesen
    {

        /// <summary>
        /// 25|4|1|2|0 is 31, so Gestartet has every bit from 1 to 16 set.
        /// </summary>
        Gestartet = 25 | 4 | 1 | 2 | 0        
        ,
        /// <summary>
        /// EMailFehler is 0, the default value, so a flag test against it is true for every status.
        /// </summary>
        EMailFehler = 0,
        EmailInfo = 1,
        Mahnstufe1 = 2,
        Mahnstufe2 = 4,
        unbekannt = 32,
        AdresseFehler= 64,
        sending=128,
        Abgeschlossen=256


    }


}
