/*
 * Carries a stored document as raw bytes, together with the owning person's id and PersonArt, a
 * description, a kind, the file name and ending, a hash string and the creation date.
 */
using System;
using InventoryBibliothek;
using System.Windows;
using System.Windows.Controls;

namespace Entities
{
    public class Dokument
    {


        public int id { get; set; }

        public byte[] dokument { get; set; }

        public string personid { get; set; }

        public EFEntities.PersonArt personart { get; set; }

        public string beschreibung { get; set; }

        public string dokart { get; set; }

        public string filename { get; set; }

        public string fileending { get; set; }
        public string hashfile { get; set; }

        public DateTime datumanlage { get; set; }

    }
}
