/*
 * Defines plain data objects for people and related lookup values. Person holds address and
 * identity data. Most of its setters store the value and set hasChanges, and Name and Vorname also
 * rebuild Bezeichnung. Schueler extends Person with student data, and Praktikant extends Schueler;
 * each overrides personArt so a caller can tell the kind from the object. Constructors fill fields
 * through these setters and then clear hasChanges, so a new object starts unflagged. Schulart,
 * Profil and the two Lernmittel classes only hold values, and the Lernmittel classes mark every
 * property with DataMemberAttribute.
 */
using EFEntities;
using System;
using InventoryBibliothek;

namespace Entities
{
    #region Person
    /// <summary>
    /// Base person record. personArt reports EXTERN here, and only Schueler and Praktikant report
    /// another kind.
    /// </summary>
    public class Person : InvBase
    {

        public Person()
        {
            // Most assignments below go through setters that set hasChanges, which is why the flag
            // is cleared again at the end.
            this.KonfessKnz = new ListeMapKeyValue();
            // Name is set while _Vorname is still null, so Bezeichnung becomes "" + " " + null, a
            // single space. Setting Vorname to "" next keeps it at one space.
            this.Name = String.Empty;
            this.Vorname = String.Empty;
            this.Strasse = String.Empty;
            this.HausNr = String.Empty;
            this.PLZ = String.Empty;
            this.Ort = String.Empty;
            this.eMail = String.Empty;
            this.Telefon = String.Empty;
            this.Geschlecht = String.Empty;
            this.AusweisNr = String.Empty;
            // Picture is an auto-property and does not touch hasChanges.
            this.Picture = null;
            // Must stay last: the setter calls above turned hasChanges on, and only this reset
            // leaves the new object unflagged.
            this.hasChanges = false;
        }

        //Scaffold column: 0
        public System.Windows.Media.Imaging.BitmapImage Picture { get; set; }

        #region Personendaten gemeinsam für Schüler + Lehrer + Externe
        private string _Name;
        //Scaffold column: 1
        public string Name
        {
            get
            { 
                return this._Name; 
            }
            set 
            { 
                _Name = value;
                // Bezeichnung is rebuilt with the surname first. Name "X" with Vorname "Y" gives
                // "X Y", and an empty Vorname leaves a trailing space.
                Bezeichnung = this._Name + " " + this._Vorname;
                hasChanges = true;
            }
        }

        private string _Vorname;
        //Scaffold column: 2
        public string Vorname
        {
            get
            { 
                return this._Vorname; 
            }
            set 
            { 
                _Vorname = value;
                // Same composition as in the Name setter, so Bezeichnung stays current whichever
                // part is set last.
                Bezeichnung = this._Name + " " + this._Vorname;
                hasChanges = true;
            }
        }


        private string _Strasse;
        //Scaffold column: 3
        public string Strasse
        {
            get
            { 
                // A null field reads as an empty string. HausNr, PLZ, Ort, Ortsteil and AusweisNr
                // follow the same rule, so callers can join address parts without null checks.
                if (this._Strasse == null)
                    return "";
                else
                    return this._Strasse; 
            }
            set { _Strasse = value; hasChanges = true; }
        }

        private string _HausNr;
        //Scaffold column: 4
        public string HausNr
        {
            get
            { 
                if(this._HausNr == null)
                    return "";
                else
                    return this._HausNr; 
            }
            set { _HausNr = value; hasChanges = true; }
        }

        private string _PLZ;
        //Scaffold column: 5
        public string PLZ
        {
            get
            { 
                if(this._PLZ == null)
                    return "";
                else
                    return this._PLZ; 
            }
            set { _PLZ = value; hasChanges = true; }
        }

        private string _Ort;
        //Scaffold column: 6
        public string Ort
        {
            get
            { 
                if(this._Ort == null)
                    return "";
                else
                    return this._Ort; 
            }
            set { _Ort = value; hasChanges = true; }
        }

        private string _Ortsteil;
        //Scaffold column: 6 b
        public string Ortsteil
        {
            get
            {
                if (this._Ortsteil == null)
                    return "";
                else
                    return this._Ortsteil;
            }
            set { _Ortsteil = value; hasChanges = true; }
        }

        private DateTime _GebDat;
        //Scaffold column: 7
        public DateTime GebDat
        {
            get
            {
                return this._GebDat;
            }
            set
            {
                _GebDat = value;
                hasChanges = true;
            }
        }

        private string _eMail;
        //Scaffold column: 8
        public string eMail
        {
            get
            {
                // Unlike the address fields, this returns the raw field, so it yields null if null
                // was assigned.
                return this._eMail;
            }
            set
            {
                _eMail = value;
                hasChanges = true;
            }
        }

        private string _Telefon;
        //Scaffold column: 9
        public string Telefon
        {
            get
            {
                // Null and empty both come back as string.Empty, which matches the address
                // getters.
                if (String.IsNullOrEmpty(this._Telefon))
                    return string.Empty;
                else
                    return this._Telefon; 
            }
            set { _Telefon = value; hasChanges = true; }
        }

        private string _Geschlecht;
        //Scaffold column: 10
        public string Geschlecht
        {
            get
            {
                // Returns the raw field, so it is null only if null was assigned after
                // construction.
                return this._Geschlecht;
            }
            set
            {
                _Geschlecht = value;
                hasChanges = true;
            }
        }

        /// <summary>
        /// Auto-property: changing it does not set hasChanges.
        /// </summary>
        public Boolean isMahnwesen { get; set; }

        private ListeMapKeyValue _KonfessKnz;

        //Scaffold column: Konfession z.B. e = Evangelisch 
        public ListeMapKeyValue KonfessKnz
        {
            get
            {
                // Returns the stored list itself, so changes made inside it do not set hasChanges;
                // only replacing the whole list does.
                return this._KonfessKnz;
            }
            set
            {
                _KonfessKnz = value;
                hasChanges = true;
            }
        }

        private string ausweisnummer;
        public string AusweisNr
        {
            get
            {
                if (this.ausweisnummer == null)
                    return "";
                else
                    return this.ausweisnummer;
            }
            set
            {
                ausweisnummer = value;

                hasChanges = true;
            }
        }


        //Scaffold column: 11
        virtual public PersonArt personArt
        {
            get
            {
                // Default kind for a plain Person; the Schueler and Praktikant overrides replace
                // it.
                return PersonArt.EXTERN;
            }
        }

        /// <summary>
        /// Auto-property outside the change tracking, like isMahnwesen.
        /// </summary>
        public int Status { get; set; }
        #endregion
    }
    #endregion

    #region Profil
    public class Profil : InventoryBibliothek.InvBase
    {
        /// <summary>
        /// Profil holds three string values and has no change tracking of its own.
        /// </summary>
        public string wl_werteliste_id { get; set; }
        public string wl_schluessel { get; set; }
        public string wl_kuerzel { get; set; }
    }

    #endregion
    #region Praktikant
    /// <summary>
    /// Inherits all student data and only changes the reported kind to PRAKTIKANT.
    /// </summary>
    public class Praktikant : Schueler
    {
 
        public override PersonArt personArt 
        { get { return PersonArt.PRAKTIKANT; } }
       
    }
    #endregion

    #region Schueler

    public class Schueler : Person
    {

        /// <summary>
        /// The Person constructor runs first and clears hasChanges. The student fields set here
        /// flag it again, so it is cleared once more at the end.
        /// </summary>
        public Schueler()
        {
            ReliHJ2 = String.Empty;
            ReliHJ1 = String.Empty;
            Sprache1 = String.Empty;
            Sprache2 = String.Empty;
            Sprache3 = String.Empty;
            eMail = "";
            this.hasChanges = false;
        }


        //Scaffold column: 12 (nur bei Schüler)
        public string Bibliotheksnummer { get; set; }


        //Scaffold column: 13 (nur bei Schüler)
        public string ASVSchuelernummer { get; set; }

        private string _ReliHJ1;

        //Scaffold column: 14 (nur bei Schüler)
        public string ReliHJ1
        {
            get
            {
                return this._ReliHJ1;
            }
            set
            {
                _ReliHJ1 = value;
                hasChanges = true;
            }
        }
   
        private string _ReliHJ2;

        //Scaffold column: 15 (nur bei Schüler)
        public string ReliHJ2{get
        {
            return this._ReliHJ2;
        }
        set {
                _ReliHJ2 = value;
                hasChanges = true; } }

        private string _Sprache1;

        //Scaffold columnSprache
        public string Sprache1
        {
            get
            {
                return this._Sprache1;
            }
            set
            {
                _Sprache1 = value;
                hasChanges = true;
            }
        }

        private string _Sprache2;

        //Scaffold columnSprache
        public string Sprache2
        {
            get
            {
                return this._Sprache2;
            }
            set
            {
                _Sprache2 = value;
                hasChanges = true;
            }
        }

        private string _Sprache3;

        //Scaffold columnSprache
        public string Sprache3
        {
            get
            {
                return this._Sprache3;
            }
            set
            {
                _Sprache3 = value;
                hasChanges = true;
            }
        }

        //Klassenkürzel @ bestimmte Klasse vorerst nur Abgänger
        public string KlassenKZ { get; set; }

        //Scaffold column: 19 (nur bei Schüler)
        private string _ErzVornamen;

        //Scaffold column: 19 (nur bei Schüler)
        public string ErzVornamen
        {
            get { return _ErzVornamen; }
            set { _ErzVornamen = value; hasChanges = true; }
        }

        //Scaffold column: 20 (nur bei Schüler)
        private string _ErzNachnamen;

        //Scaffold column: 20 (nur bei Schüler)
        public string ErzNachnamen
        {
            get { return _ErzNachnamen; }
            set { _ErzNachnamen = value; hasChanges = true; }
        }

        //Scaffold column: 21 (nur bei Schüler)
        public DateTime Datum_Anlage { get; set; }


        //Scaffold column: 22
        public override PersonArt personArt
        { get { return PersonArt.SCHÜLER; } }
  
        /// <summary>
        /// These flags and dates are auto-properties, so changing them does not set hasChanges.
        /// </summary>
        public Boolean isPraktikant { get; set; }
        public Boolean isAbgaenger { get; set; }
        public DateTime austrittsdatum { get; set; }
        public string eintrittsbemerkung { get; set; }
        public DateTime eintrittsdatum { get; set; }
        public string wl_austritt_grund_id { get; set; }
        public string austrittsbemerkung { get; set; }
    }
    #endregion

    #region Schulart
    /// <summary>
    /// Lookup entry for a school type. It does not derive from InvBase and has no change flag.
    /// </summary>
    public class Schulart
    {
        private String _bezeichnung;
        public Schulart()
        {
            this._bezeichnung = string.Empty;
        }
        public String Id { get; set; }

        public string Bezeichnung
        {
            get
            {
                // A null field stays null here, unlike the Person getters that turn null into an
                // empty string.
                if (this._bezeichnung == null)
                    return null;
                else
                    return this._bezeichnung.Trim();
            }
            set
            {
                // Non-null input is trimmed before it is stored, so " Gymnasium " becomes
                // "Gymnasium". The getter trims again on read.
                if (value != null)
                    this._bezeichnung = value.Trim();
                else
                    value = null;
            }
        }

        public Int32 sort { get; set; }
    }
    #endregion

    #region LernmittelProvider-Service-Klassen
    // from online provide
    
    public class LernmittelProviderDTO
    {
        [System.Runtime.Serialization.DataMemberAttribute()]
        public long id { get; set; }

        /// <summary>
        /// The image is carried as raw bytes, unlike Person.Picture, which holds a BitmapImage.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte[] picture { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string herausgeber { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string verlag { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string titel1 { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string titel2 { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string auflage { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ISBN { get; set; }
    }

    // To OnlinePRovider
    public class LernmittelQueryObject
    {
        /// <summary>
        /// Carries the ISBN to look up together with the Kennung, Identification and Hash values;
        /// this class only holds them and computes none.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ISBN { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Kennung { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Identification { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Hash { get; set; }
    }

    #endregion


}
