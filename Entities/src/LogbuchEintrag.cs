/*
 * Holds one log entry for a booking on a learning item: the action, booking date, title, ISBN,
 * authors, the condition before and after, the item, copy and borrower ids, the PersonArt and the
 * person's names. Every property is a plain getter and setter with no checks, so string values
 * stay null until set.
 */
using EFEntities;
using InventoryBibliothek;
using Microsoft.Win32;
using System;
using System.Windows.Controls;

namespace Entities
{
    public class LogbuchEintrag
    {
        String _Vorgang;

        DateTime _DatumBuchung;

        string _Titel;

        string _ISBN;

        string _Autoren;

        enumLernmittelZustand _Zustandvorher;

        enumLernmittelZustand _Zustandnachher;

        string _LernmittelId;
        /// <summary>
        /// Auto-property with no separate backing field, unlike the members around it.
        /// </summary>
        public string ExemplarID { get; set; }

        string _LeihnehmerId;

        PersonArt _personArt;

        public LogbuchEintrag()
        {

        }
        public string Vorgang { get => _Vorgang; set => _Vorgang = value; }
        public DateTime DatumBuchung { get => _DatumBuchung; set => _DatumBuchung = value; }
        public string Titel { get => _Titel; set => _Titel = value; }
        public string ISBN { get => _ISBN; set => _ISBN = value; }
        public string Autoren { get => _Autoren; set => _Autoren = value; }
        /// <summary>
        /// Zustandvorher and Zustandnachher are independent values; nothing here compares or links
        /// them.
        /// </summary>
        public enumLernmittelZustand Zustandvorher { get => _Zustandvorher; set => _Zustandvorher = value; }
        public enumLernmittelZustand Zustandnachher { get => _Zustandnachher; set => _Zustandnachher = value; }
        public string LernmittelId { get => _LernmittelId; set => _LernmittelId = value; }
        public string LeihnehmerId { get => _LeihnehmerId; set => _LeihnehmerId = value; }
        public PersonArt personArt { get => _personArt; set => _personArt = value; }

        public bool isSchueler { get; set; }
        public string vorname { get; set; }
        public string nachname { get; set; }

    }
}
