/*
 * Models people with address and contact data, split into pupils (Schueler) and teachers (Lehrer),
 * on top of InvBase. Each subtype reports its kind through the personArt override. Setting Name or
 * Vorname rewrites the inherited Bezeichnung, so the display text depends on which of the two was
 * set last. ListeMapKeyValue holds an Id/Bezeichnung pair used for KonfessKnz.
 */
using System;

namespace ASVApiClient
{
    public class Schueler : Person
    {
        private string _ReliHJ1;
        private string _ReliHJ2;
        private string _Sprache1;
        private string _Sprache2;
        private string _Sprache3;
        private string _ErzVornamen;
        private string _ErzNachnamen;
        /// <summary>
        /// Only the religion and language fields get empty defaults here. ErzVornamen,
        /// ErzNachnamen, Bibliotheksnummer, ASVSchuelernummer and KlassenKZ stay null until they
        /// are assigned.
        /// </summary>
        public Schueler()
        {
            this.ReliHJ2 = string.Empty;
            this.ReliHJ1 = string.Empty;
            this.Sprache1 = string.Empty;
            this.Sprache2 = string.Empty;
            this.Sprache3 = string.Empty;
        }
        public string Bibliotheksnummer { get; set; }
        public string ASVSchuelernummer { get; set; }
        public string ReliHJ1
        {
            get { return _ReliHJ1; }
            set { _ReliHJ1 = value; }
        }
        public string ReliHJ2
        {
            get { return _ReliHJ2; }
            set { _ReliHJ2 = value; }
        }
        public string Sprache1
        {
            get { return _Sprache1; }
            set { _Sprache1 = value; }
        }
        public string Sprache2
        {
            get { return _Sprache2; }
            set { _Sprache2 = value; }
        }
        public string Sprache3
        {
            get { return _Sprache3; }
            set { _Sprache3 = value; }
        }
        public string KlassenKZ { get; set; }
        public string ErzVornamen
        {
            get { return _ErzVornamen; }
            set { _ErzVornamen = value; }
        }
        public string ErzNachnamen
        {
            get { return _ErzNachnamen; }
            set { _ErzNachnamen = value; }
        }
        public DateTime Datum_Anlage { get; set; }
        /// <summary>
        /// Returns Schueler whatever isPraktikant holds. No shown code ever returns
        /// PersonArt.Praktikant.
        /// </summary>
        public override PersonArt personArt
        {
            get
            {
                return PersonArt.Schueler;
            }
        }

        public bool isPraktikant { get; set; }

    }

    /// <summary>
    /// All string properties start as null, since this constructor sets nothing.
    /// </summary>
    public class Lehrer : Person
    {
        public Lehrer()
        {
        }
        public string Kuerzel { get; set; }
        public string Personalnummer { get; set; }
        public string LehrerKZ { get; set; }
        public override PersonArt personArt
        {
            get
            {
                return PersonArt.Lehrer;
            }
        }
    }

    public class Person : InvBase
    {
        private string _Name;
        private string _Vorname;
        private string _Strasse;
        private string _HausNr;
        private string _PLZ;
        private string _Ort;
        private string _Ortsteil;
        private DateTime _GebDat;
        private string _eMail;
        private string _Telefon;
        private string _Geschlecht;
        private ListeMapKeyValue _KonfessKnz;

        /// <summary>
        /// Name is set before Vorname, so Bezeichnung first becomes ", " (Vorname is still null)
        /// and then " " once Vorname is set. A new Person therefore has a Bezeichnung of one space.
        /// Ortsteil is not set here, but its getter still returns an empty string.
        /// </summary>
        public Person()
        {
            KonfessKnz = new ListeMapKeyValue();
            this.Name = string.Empty;
            this.Vorname = string.Empty;
            this.Strasse = string.Empty;
            this.HausNr = string.Empty;
            this.PLZ = string.Empty;
            this.Ort = string.Empty;
            this.eMail = string.Empty;
            this.Telefon = string.Empty;
            this.Geschlecht = string.Empty;

        }

        public string Name
        {
            get { return _Name; }
            // The display text format depends on which setter ran last. Setting Vorname "Max" and
            // then Name "Muster" gives "Muster, Max". Setting Name "Muster" and then Vorname "Max"
            // gives "Muster Max".
            set
            {
                _Name= value ;
                Bezeichnung = _Name + ", "+ _Vorname;
            }

        }
        public string Vorname
        {
            get { return _Vorname; }
            set
            {
                _Vorname = value;
                // Uses a space, not the comma form the Name setter uses.
                Bezeichnung = _Name + " " + _Vorname;
            }
        }
        public string Strasse
        {
            // Strasse, HausNr, PLZ, Ort and Ortsteil all turn a stored null into an empty string
            // on read. eMail and Geschlecht do not, and return null if null was assigned.
            get
            {
                if (_Strasse != null)
                {
                    return _Strasse;
                }
                return "";
            }
            set { _Strasse = value; }
        }
        public string HausNr
        {
            get
            {
                if (_HausNr != null)
                {
                    return _HausNr;
                }
                return "";
            }
            set { _HausNr = value; }
        }
        public string PLZ
        {
            get
            {
                if (_PLZ != null)
                {
                    return _PLZ;
                }
                return "";
            }
            set { _PLZ = value; }
        }
        public string Ort
        {
            get
            {
                if (_Ort != null)
                {
                    return _Ort;
                }
                return "";
            }
            set { _Ort = value; }
        }
        public string Ortsteil
        {
            get
            {
                if (_Ortsteil != null)
                {
                    return _Ortsteil;
                }
                return "";
            }
            set { _Ortsteil = value; }
        }
        /// <summary>
        /// If never assigned, this holds the default DateTime value.
        /// </summary>
        public DateTime GebDat
        {
            get { return _GebDat; }
            set { _GebDat = value; }
        }
        public string eMail
        {
            get { return _eMail; }
            set { _eMail = value; }
        }

        public string Telefon
        {
            get
            {
                // Treats null and empty the same way and returns string.Empty for both.
                if (string.IsNullOrEmpty(_Telefon))
                {
                    return string.Empty;
                }
                return _Telefon;
            }
            set { _Telefon = value; }
        }
        public string Geschlecht
        {
            get { return _Geschlecht; }
            set { _Geschlecht = value; }
        }
        public bool isMahnwesen { get; set; }
        /// <summary>
        /// The constructor fills this with an empty pair, but the setter accepts null.
        /// </summary>
        public ListeMapKeyValue KonfessKnz
        {
            get { return _KonfessKnz; }
            set { _KonfessKnz = value; }
        }
        /// <summary>
        /// The base class reports unbekannt. Schueler and Lehrer override it with their own kind.
        /// </summary>
        public virtual PersonArt personArt
        {
            get
            {
                return PersonArt.unbekannt;
            }
        }
        public int Status { get; set; }
    }





    /// <summary>
    /// Key/display pair whose two strings both start empty rather than null.
    /// </summary>
    public class ListeMapKeyValue
    {
        public ListeMapKeyValue()
        {
            this.Id = string.Empty;
            this.Bezeichnung = string.Empty;
        }
        public string Id { get; set; }
        public string Bezeichnung { get; set; }
    }

    /// <summary>
    /// The values are distinct powers of two, but the enum carries no Flags attribute.
    /// </summary>
    public enum PersonArt
    {
        Lehrer = 2,
        Schueler = 4,
        Praktikant = 8,
        unbekannt = 16
    }
}
