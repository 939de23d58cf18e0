/*
 * Holds the data of a deleted copy for display: its ids, condition, title, ISBN, remark, status
 * and the deletion and purchase dates as strings. Unlike Exemplar it has plain setters with no
 * change tracking and no base class, and the empty constructor leaves every string null.
 */
using InventoryBibliothek;
using Microsoft.Win32;
using System.Runtime.CompilerServices;
using System.Windows.Controls;

namespace Entities
{
    public class ExemplarDeleted
    {
        public ExemplarDeleted()
        {
            
        }

        public string IdExemplar { get; set; }
        private string _idLernmittel;
        public string IdLernmittel { get => _idLernmittel; set => _idLernmittel = value; }
        private enumLernmittelZustand _Zustand;
        public enumLernmittelZustand Zustand { get => _Zustand; set => _Zustand = value; }

        /// <summary>
        /// Kept as a string, so no date parsing or validation happens here.
        /// </summary>
        public string DeleteDatum { get; set; }

        public string BeschaffungsDatum { get; set; }

        private string _Titel;
        public string Titel { get => _Titel; set => _Titel = value; }
        private string _ISBN;
        public string ISBN { get => _ISBN; set => _ISBN = value; }
        private string _Bemerkung;
        public string Bemerkung { get => _Bemerkung; set => _Bemerkung = value; }
        private enumStatusZustand statusZustand;
        public enumStatusZustand StatusZustand { get => statusZustand; set => statusZustand = value; }
        
    }
}
