/*
 * Whereabouts of an item as plain sequential codes 0 to 6, not bits. The second block gives
 * alternative names for the same codes.
 */
namespace EFEntities
{
    public enum Verbleib
    {
        /// <summary>
        /// Because verkauft is 0, an unset Verbleib field reads as sold.
        /// </summary>
        verkauft=0,
        verschwunden=1,
        ausgeliehen=2,
        imLager=3,
        nichtDefiniert=4,
        Ausgemustert = 5,
        CONTAINER = 6,

        // the same whereabouts in the spellings of other code parts
        Verkauft = verkauft, sold = verkauft,
        Verschwunden = verschwunden, Lost = verschwunden, VERSCHOLLEN = verschwunden,
        Ausgeliehen = ausgeliehen, lent = ausgeliehen, Verliehen = ausgeliehen, Leihname = ausgeliehen, VonSchuelerEntliehen = ausgeliehen,
        /// <summary>
        /// All six names equal 3, so ToString of imLager may print any of them.
        /// </summary>
        imBestand = imLager, inStock = imLager, AmLager = imLager, Verfuegbar = imLager, Eingang = imLager, AUF_SCHULE = imLager,
        KeinScanMhr = nichtDefiniert,
    }
}
