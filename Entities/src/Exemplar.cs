/*
 * Models one copy of a learning item with change tracking: most setters raise the inherited
 * hasChanges flag, so callers can tell whether a loaded copy was edited. The Status enum and the
 * three bool flags ausgeliehen, verkauft and verschwunden are kept in step from both sides;
 * setting Status rewrites all three flags, while setting a flag to true changes Status. Id and
 * IdLernmittel share one value, and ZustandAlt is compared with Zustand to reset StatusZustand.
 */
using EFEntities;
using InventoryBibliothek;
using Microsoft.Win32;
using System;
using System.Runtime.CompilerServices;
using System.Windows.Controls;

namespace Entities
{
    public class Exemplar : InvBase
    {
        public Exemplar()
        {
            // Writes the field directly, so a new copy starts as vorhanden without touching the
            // flags (all false already) and without setting hasChanges.
            _status = enumLernmittelStatus.vorhanden;
        }

        public string IdLeihnehmer { get; set; }
        public PersonArt personArt { get; set; }

        public string personname { get; set; }

        public string personnamev { get; set; }

        public string IdExemplar { get; set; }
        private string _idLernmittel;
        /// <summary>
        /// Setting either IdLernmittel or Id writes both backing fields, so the two properties
        /// always read the same value.
        /// </summary>
        public string IdLernmittel { get => _idLernmittel; set { _idLernmittel = value; _id = _idLernmittel; } }

        private string _id;
        /// <summary>
        /// Id ist die Lernmittel Id
        /// </summary>
        public override string Id { get => _id; set { _id = value; _idLernmittel = _id; } }

        private enumLernmittelZustand _Zustand;
        public enumLernmittelZustand Zustand
        {
            get => _Zustand;
            set
            {
                _Zustand = value;
                // Any assignment counts as a change, even when the new value equals the old one.
                hasChanges = true;
            }
        }

        private enumLernmittelZustand _ZustandAlt;
        public enumLernmittelZustand ZustandAlt
        {
            get => _ZustandAlt;
            // Set Zustand before ZustandAlt: the check compares with the Zustand current at this
            // moment. Example: Zustand = X, then ZustandAlt = X gives notChanged; ZustandAlt = Y
            // leaves StatusZustand as it was.
            set
            {
                _ZustandAlt = value;
                if (_ZustandAlt == Zustand)
                {
                    StatusZustand = enumStatusZustand.notChanged;
                }
            }

        }

        public bool? geloeschtjn { get; set; }

        private bool _ausgeliehen;
        public bool ausgeliehen
        {
            get => _ausgeliehen;
            set
            {
                _ausgeliehen = value;
                hasChanges = true;
                // Only true updates Status; setting false clears the flag but leaves Status at
                // ausgeliehen. The verkauft and verschwunden setters behave the same way, and none
                // of them clears the other two flags.
                if (value == true)
                {
                    _status = enumLernmittelStatus.ausgeliehen;
                }
            }
        }

        private bool _verkauft;
        public bool verkauft
        {
            get => _verkauft;
            set
            {
                _verkauft = value;
                hasChanges = true;

                if (value == true)
                {
                    _status = enumLernmittelStatus.verkauft;
                }
                    
            }
        }

        private bool _verschwunden;
        public bool verschwunden
        {
            get => _verschwunden;
            set
            {
                _verschwunden = value;
                hasChanges = true;
                if (value == true)
                {
                    _status = enumLernmittelStatus.verschwunden;
                }
            }
        }

       
        private bool _BCdruckJN;
        public bool BCdruckJN { get => _BCdruckJN; set { _BCdruckJN = value; hasChanges = true; } }



        private bool _InventurJN;
        public bool InventurJN { get => _InventurJN; set { _InventurJN = value; hasChanges = true; } }

        /// <summary>
        /// gleicht den verkauft/ausgeliehen/verschwunden Property an
        /// </summary>
        private enumLernmittelStatus _status;
        public enumLernmittelStatus Status
        {
            get => _status;
            set
            {
                _status = value;
                // Writes the backing fields, not the flag properties, so the flag setters do not
                // run again and cannot change _status back.
                switch (value)
                {
                    case enumLernmittelStatus.ausgeliehen:
                        {
                            _ausgeliehen = true;
                            _verkauft = false;
                            _verschwunden = false;
                            break;
                        }
                    case enumLernmittelStatus.verkauft:
                        {
                            _ausgeliehen = false;
                            _verkauft = true;
                            _verschwunden = false;
                            break;
                        }
                    case enumLernmittelStatus.vorhanden:
                        {
                            _ausgeliehen = false;
                            _verkauft = false;
                            _verschwunden = false;
                            break;
                        }
                    case enumLernmittelStatus.verschwunden:
                        {
                            _ausgeliehen = false;
                            _verkauft = false;
                            _verschwunden = true;
                            break;
                        }
                    // Any other status value clears all three flags, the same as vorhanden.
                    default:
                        {
                            _ausgeliehen = false;
                            _verkauft = false;
                            _verschwunden = false;
                            break;
                        }
                }
                hasChanges = true;

            }
        }

        public DateTime? AusleihDatum { get; set; }
        public DateTime? RueckgabeDatum { get; set; }
        public DateTime? BeschaffungsDatum { get; set; }

        public DateTime? AusmusterungDatum { get; set; }


        /// <summary>
        /// Datum der Bezahlung
        /// </summary>
        public DateTime? BezahltDatum { get; set; }

        private bool _bezahlt;
        public bool Bezahlt
        {
            // The result depends on BezahltDatum first: null gives false whatever was set; a date
            // in any year other than 1900 gives true; a date in 1900 falls back to the stored
            // flag. Example: BezahltDatum 1900-01-01 and Bezahlt = true reads true, with Bezahlt =
            // false reads false.
            get
            {
                if (BezahltDatum != null)
                {
                    if (BezahltDatum.Value.Year != 1900)
                    {
                        return true;
                    }
                    return _bezahlt;
                }
                return false;
            }

            // Only stores the flag; it has no effect while BezahltDatum is null or outside 1900.
            set => _bezahlt = value;
        }

        private string _Titel;
        public string Titel
        {
            get => _Titel;
            set
            {
                _Titel = value;
                hasChanges = true;
            }
        }

        private string _ISBN;
        public string ISBN
        {
            get => _ISBN;
            set
            {
                _ISBN = value;
                hasChanges = true;
            }
        }

        private string _AktuellerPreis;
        public string AktuellerPreis
        {
            get => _AktuellerPreis;
            set
            {
                _AktuellerPreis = value;
                hasChanges = true;
            }
        }

        private string _Bemerkung;
        public string Bemerkung
        {
            get => _Bemerkung;
            set
            {
                _Bemerkung = value;
                hasChanges = true;
            }
        }


        private string _Fach;
        /// <summary>
        /// Unlike the other text properties, Fach does not set hasChanges; neither do
        /// StatusZustand, the dates or the person fields.
        /// </summary>
        public string Fach { get => _Fach; set => _Fach = value; }
        private enumStatusZustand statusZustand;
        public enumStatusZustand StatusZustand { get => statusZustand; set => statusZustand = value; }
        public bool isLeiheSchueler { get; set; }
    }
}
