/*
 * Models a learning item with change tracking and WPF notifications. Most setters raise the
 * inherited hasChanges flag, and a few (sort, longLast, the three prices, isSelected) also raise
 * PropertyChanged. Text getters return trimmed values or "" instead of null. The related Fach,
 * Schulart, Ort and Profil objects are mirrored into string properties (strFach, strSchulart,
 * strOrte, strProfil) when assigned; strFach and strSchulart also write back into the referenced
 * object. InitLM fills every field through these setters and then clears hasChanges, so a freshly
 * built item counts as unchanged.
 */
using InventoryBibliothek;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Imaging;

namespace Entities
{
    public class Lernmittel : InvBase, INotifyPropertyChanged
    {

        public Lernmittel()
        {
            InitLM();
        }

        /// <summary>
        /// Id is set before InitLM runs, and InitLM does not reset it.
        /// </summary>
        public Lernmittel(string id)
        {
            Id = id;
            InitLM();
        }

        /// <summary>
        /// Goes through the property setters, so each assignment sets hasChanges; that is why the
        /// reset to false is the last step, and moving it earlier would leave new items marked as
        /// changed.
        /// </summary>
        private void InitLM()
        {
            // A new item starts with the prompt text as its title, not an empty string.
            Titel1 = standartitel;
            Titel2 = string.Empty;
            ISBN = string.Empty;
            Autor = string.Empty;
            Bezeichnung = string.Empty;
            Exemplare = new List<Exemplar>();
            Herausgeber = string.Empty;
            Bemerkung = string.Empty;
            Auflage = string.Empty;
            Jahrgang = string.Empty;
            // Assigning these also fills strFach, strSchulart and strOrte from the new objects'
            // names.
            aktFach = new Fach();
            aktSchulart = new Schulart();
            aktOrt = new Ort();
            PreisSchueler = string.Empty;
            PreisSchule = string.Empty;
            PreisListe = string.Empty;
            // Sets strProfil from the new Profil's Bezeichnung.
            ProfilLM = new Profil();
            BestellNr = string.Empty;
            Verlag = string.Empty;
            Lieferant = string.Empty;
            JahrgangAb = string.Empty;
            JahrgangBis = string.Empty;
            MindestbestellMenge = string.Empty;
            VerlagBestNr = "";
            sort = 0;
            longLast = 0;
            hasChanges = false;
        }

        public string InventurJN;

        public string standartitel = "Bitte Titel eingeben";

        public List<Exemplar> Exemplare { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        string _bezeichnung;

        /// <summary>
        /// The getter returns the raw, untrimmed _Titel1, so Bezeichnung follows Titel1; the value
        /// given to the setter goes to _bezeichnung, which this getter does not read.
        /// </summary>
        public override string Bezeichnung
        {
            get
            {
                return _Titel1;
            }
            set
            {
                _bezeichnung = value;
            }
        }
        int _longLast;

        /// <summary>
        /// Raises PropertyChanged only when something is subscribed; during construction there is
        /// usually no subscriber.
        /// </summary>
        public int longLast { get => _longLast; set { _longLast = value; hasChanges = true; if (PropertyChanged != null) { this.PropertyChanged(this, new PropertyChangedEventArgs("longLast")); } } }
        int _sort;
        public int sort { get => _sort; set { _sort = value; hasChanges = true; if (PropertyChanged != null) { this.PropertyChanged(this, new PropertyChangedEventArgs("sort")); } } }

        private string _Titel1;

        [DisplayName("Name")]
        public string Titel1
        {
            // Returns "" for null and trims on every read, while the stored value keeps its
            // spaces.
            get
            {
                if (_Titel1 == null) { return string.Empty; }
                return _Titel1?.Trim();
            }
            set
            {
                _Titel1 = value;
                // Writes the same value through Bezeichnung, which ends up in _bezeichnung.
                Bezeichnung = _Titel1;
                hasChanges = true;
            }
        }

        string _titel2;

        public string Titel2
        {
            get
            {
                if (_titel2 == null) { return string.Empty; }
                return _titel2?.Trim();
            }
            set
            {
                _titel2 = value;
                hasChanges = true;
            }
        }

        string _isbn;

        public string ISBN
        {
            get
            {
                if (_isbn == null) { return string.Empty; }
                return _isbn?.Trim();
            }
            set
            {
                // A null assignment is ignored: the old ISBN stays and hasChanges is not set.
                // LmArt below follows the same rule.
                if (value != null)
                {
                    _isbn = value.Trim();
                    hasChanges = true;
                }
            }
        }

        string _lmart;

        public string LmArt
        {
            get
            {
                if (_lmart == null) { return string.Empty; }
                return _lmart?.Trim();
            }
            set
            {
                if (value != null)
                {
                    _lmart = value.Trim();
                    hasChanges = true;
                }
            }
        }




        string _author = string.Empty;

        public string Autor
        {
            get
            {
                // Stores the value as given and trims on read, so null is allowed and reads as "".
                // Herausgeber, Bemerkung, Auflage and Jahrgang work the same way.
                if (_author != null)
                    return _author.Trim();
                return "";
            }
            set
            {
                _author = value;
                hasChanges = true;
            }
        }



        string herausgeber = string.Empty;

        public string Herausgeber
        {
            get
            {
                if (herausgeber != null)
                    return herausgeber.Trim();
                return "";
            }
            set
            {
                herausgeber = value;
                hasChanges = true;
            }
        }



        string bemerkung = string.Empty;

        public string Bemerkung
        {
            get
            {
                if (bemerkung != null)
                    return bemerkung.Trim();
                return "";
            }
            set
            {
                bemerkung = value;
                hasChanges = true;
            }
        }



        string auflage = string.Empty;

        public string Auflage
        {
            get
            {
                if (auflage != null)
                    return auflage.Trim();
                return "";
            }
            set
            {
                auflage = value;
                hasChanges = true;
            }
        }



        string jahrgang = string.Empty;

        public string Jahrgang
        {
            get
            {
                if (jahrgang != null)
                    return jahrgang.Trim();
                return "";
            }
            set
            {
                jahrgang = value;
                hasChanges = true;
            }
        }



        string lieferant = string.Empty;

        public string Lieferant
        {
            get
            {
                // Unlike the other text properties, this getter does not trim.
                if (lieferant != null)
                    return lieferant;
                return "";
            }
            set
            {
                lieferant = value;
                hasChanges = true;
            }
        }



        Profil _profil;

        public Profil ProfilLM
        {
            get { return _profil; }
            set
            {
                _profil = value;
                hasChanges = true;
                // A null Profil clears strProfil to "" instead of failing.
                if (_profil != null)
                {
                    strProfil = _profil.Bezeichnung;
                }
                else
                    strProfil = "";
            }
        }
        public string strProfil { get; set; }


        /// <summary>
        /// das zuständige Fach
        /// </summary>
        Fach _aktFach;
        /// <summary>
        /// The field is assigned before strFach, so strFach's setter writes back into the new Fach
        /// object. Example: assigning a Fach named " Mathe " sets strFach to "Mathe" (Fach trims)
        /// and writes "Mathe" back into that object.
        /// </summary>
        public Fach aktFach { get { return _aktFach; } set { _aktFach = value; if (_aktFach != null) strFach = _aktFach.Bezeichnung; else strFach = ""; hasChanges = true; } }
        string _strFach;
        /// <summary>
        /// Writes the name into the referenced Fach object, so every holder of that same object
        /// sees the new name.
        /// </summary>
        public string strFach { get { return _strFach; } set { hasChanges = true; _strFach = value; if (_aktFach != null) _aktFach.Bezeichnung = value; } }


        /// <summary>
        /// die zugehörige Schulart
        /// </summary>
        Schulart _aktSchulart;
        /// <summary>
        /// Same mirroring as aktFach: the new object is stored first, then strSchulart is filled
        /// and written back into it.
        /// </summary>
        public Schulart aktSchulart { get { return _aktSchulart; } set { _aktSchulart = value; hasChanges = true; if (_aktSchulart != null) strSchulart = _aktSchulart.Bezeichnung; else strSchulart = ""; } }
        string _strSchulart;
        public string strSchulart { get { return _strSchulart; } set { hasChanges = true; _strSchulart = value; if (_aktSchulart != null) _aktSchulart.Bezeichnung = value; } }



        public Ort aktOrt
        {
            get { return _aktOrt; }
            set
            {
                _aktOrt = value;
                if (_aktOrt != null)
                {
                    // The copied name is trimmed; a null Bezeichnung gives a null strOrte. strOrte
                    // is a plain auto-property, so it does not write back into the Ort.
                    strOrte = _aktOrt.Bezeichnung?.Trim();
                }
                else
                {

                    strOrte = string.Empty;
                }
                hasChanges = true;
            }
        }




        Ort _aktOrt;

        public string strOrte { get; set; }

        string _PreisSchueler;

        public string PreisSchueler
        {
            get { return _PreisSchueler; }
            set
            {
                _PreisSchueler = value; hasChanges = true; if (PropertyChanged != null) { this.PropertyChanged(this, new PropertyChangedEventArgs("PreisSchueler")); }
            }
        }

        string _PreisSchule;

        public string PreisSchule
        {
            get { return _PreisSchule; }
            set
            {
                _PreisSchule = value; hasChanges = true; if (PropertyChanged != null) { this.PropertyChanged(this, new PropertyChangedEventArgs("PreisSchule")); }
            }
        }

        string _PreisListe;

        public string PreisListe
        {
            get { return _PreisListe; }
            set
            {
                _PreisListe = value; hasChanges = true; if (PropertyChanged != null) { this.PropertyChanged(this, new PropertyChangedEventArgs("PreisListe")); }
            }
        }


        string _BestellNr = string.Empty;


        /// <summary>
        /// Trims on read but does not replace null with "".
        /// </summary>
        public string BestellNr { get { return _BestellNr?.Trim(); } set { _BestellNr = value; hasChanges = true; } }

        string _Verlag;

        public string Verlag { get { return _Verlag; } set { _Verlag = value; hasChanges = true; } }

        string _VerlagBestNr;
        public string VerlagBestNr { get { return _VerlagBestNr; } set { _VerlagBestNr = value; hasChanges = true; } }

        string _JahrgangAb;
        public string JahrgangAb { get { return _JahrgangAb; } set { _JahrgangAb = value; hasChanges = true; } }

        private string _JahrgangBis { get; set; }
        public string JahrgangBis { get { return _JahrgangBis; } set { _JahrgangBis = value; hasChanges = true; } }

        string _MindestbestellMenge;
        public string MindestbestellMenge { get { return _MindestbestellMenge; } set { _MindestbestellMenge = value; hasChanges = true; } }

        public BitmapImage CoverLernmittel { get; set; }

        DateTime? datumEingang;
        public DateTime? DatumEingang { get => datumEingang; set => datumEingang = value; }

        bool _isSelected;
        /// <summary>
        /// Raises PropertyChanged but, unlike the other setters, does not set hasChanges, so
        /// selecting an item does not mark it as edited.
        /// </summary>
        public override bool isSelected { get => _isSelected; set
            {
                _isSelected = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("isSelected"));
            }
        }
    }
}
