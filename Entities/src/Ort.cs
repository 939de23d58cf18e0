/*
 * A location with a remark, an optional picture and an Ort_Art. The constructor sets remark and
 * name to empty strings and creates a new Ort_Art, so LagerArt starts non-null.
 */
using InventoryBibliothek;
using System.Windows.Media.Imaging;

namespace Entities
{
    public class Ort : InvBase
    {
        string _bemerkung;
        public Ort()
        {
            Bemerkung = string.Empty;
            Picture = null;
            // Bezeichnung is inherited from InvBase; it starts as empty here, so Lernmittel.aktOrt
            // copies "" rather than null for a new Ort.
            Bezeichnung = string.Empty;
            LagerArt = new Ort_Art();
        }

        public string Bemerkung { get => _bemerkung; set => _bemerkung = value; }

        public Ort_Art LagerArt { get => _LagerArt; set => _LagerArt = value; }
        Ort_Art _LagerArt;
        BitmapImage _Picture;

        public BitmapImage Picture { get => _Picture; set => _Picture = value; }

    }
}
