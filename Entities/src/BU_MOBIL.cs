/*
 * Holds one record with an id, user, date, version number, an integer Eingecheckt value, a
 * description, a BitmapImage and a list of strings. The constructor creates the Lernmittel list,
 * so a new instance starts with an empty list rather than null.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media.Imaging;

namespace Entities
{
    public class BU_MOBIL
    {
        List<string> _Lernmittel;
        public List<string> Lernmittel
        {
            get => _Lernmittel;
            set => _Lernmittel = value;
        }
        public int Id { get; set; }
        public string Benutzer { get; set; }
        public DateTime Datum { get; set; }
        public int Version { get; set; }
        public int Eingecheckt { get; set; }
        public string Beschreibung { get; set; }


        BitmapImage _imgVorgangArt;

        public BitmapImage imgVorgangArt
        {
            get => _imgVorgangArt;
            set => _imgVorgangArt = value;
        }

        public BU_MOBIL()
        {
            // Runs through the property setter; assigning null to Lernmittel later is not blocked.
            Lernmittel = new List<string>();
        }
    }
}
