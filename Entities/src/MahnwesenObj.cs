/*
 * Describes one reminder case for a copy: copy and item ids, ISBN, titles, price, a StatusMW
 * status, a remark, the creation and edit dates, a return date as text and the person it concerns.
 * Only Bemerkung is set by the constructor; every other string starts as null.
 */
using EFEntities;
using InventoryBibliothek;
using System;

namespace Entities
{
    public class MahnwesenObj : InvBase
    {

        public MahnwesenObj()
        {
            // Only the remark starts as empty; all other strings begin as null.
            Bemerkung = string.Empty;

        }
        public string ExemplarId { get; set; }
        public string LernmittelID { get; set; }
        public string ISBN { get; set; }
        public StatusMW Status { get; set; }
        public string Bemerkung { get; set; }
        public DateTime DatumAnlage { get; set; }
        public DateTime DatumBearbeitet             { get; set; }

        public string Titel1 { get; set; }

        public string Titel2 { get; set; }

        public string Preis { get; set; }

        public bool Bearbeiten { get; set; }

        public string zuletztBearbeitet { get; set; }
        public string RueckgabeAm { get; set; }

        // Person muss von VM gesetzt werden:
        public string PersonID { get; set; }

        public PersonArt PersonArt { get; set; }

        public bool isSchueler { get; set; }
    }
}
