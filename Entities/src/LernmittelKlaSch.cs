/*
 * A Lernmittel with extra fields for one person and class, such as price, payment state and dates,
 * which raise their own PropertyChanged event. The copy constructor takes only Id, Titel1, ISBN,
 * Bemerkung and PreisSchueler from the source item; all other fields keep their InitLM defaults.
 */
using System;
using System.ComponentModel;

namespace Entities
{
    public class LernmittelKlaSch : Lernmittel, INotifyPropertyChanged
    {
        public LernmittelKlaSch()
        {

        }

        /// <summary>
        /// The base constructor runs InitLM first, so the copies made here go through setters that
        /// set hasChanges again, and the new object counts as changed.
        /// </summary>
        public LernmittelKlaSch(Lernmittel lm) 
        {
            Id = lm.Id;
            Titel1= lm.Titel1;
            ISBN = lm.ISBN;
            Bemerkung= lm.Bemerkung;
            PreisSchueler= lm.PreisSchueler;
        }

        /// <summary>
        /// Hides the base event; because the class lists INotifyPropertyChanged again, the
        /// interface maps to this event. Notifications raised by base setters such as
        /// PreisSchueler, sort or isSelected go to the base event, not to subscribers of this one.
        /// </summary>
        public new event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            // Copies the delegate into a local before the null check, so the call uses the same
            // delegate that was checked.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, e);
            }
        }
        protected void OnPropertyChanged(string propertyName)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        string preis;
        public string Preis { get { return preis; } set { preis = value; OnPropertyChanged("Preis"); } }

        string personName;
        public string PersonName { get { return personName; } set { personName = value; } }

        string personVorname;
        public string PersonVorname { get { return personVorname; } set { personVorname = value; } }

        string personId;
        public string PersonId { get { return personId; } set { personId = value; } }

        EFEntities.PersonArt _personArt;
        public EFEntities.PersonArt personArt { get { return _personArt; } set { _personArt = value; } }

        string klassenBezeichnung;
        public string Klassenbezeichnung { get { return klassenBezeichnung; } set { klassenBezeichnung = value; } }

        bool bezahlt;

        /// <summary>
        /// Every assignment, true or false, sets BezahltDatum to today's short date string, which
        /// raises its own notification before the one for Bezahlt.
        /// </summary>
        public bool Bezahlt { get { return bezahlt; } set { bezahlt = value; BezahltDatum = DateTime.Now.ToShortDateString(); OnPropertyChanged("Bezahlt"); } }

        string _PreisAbschreibung;
        public string PreisAbschreibung { get { return _PreisAbschreibung; } set { _PreisAbschreibung = value; OnPropertyChanged("PreisAbschreibung"); } }

        string bezahltDatum;
        public string BezahltDatum { get { return bezahltDatum; } set { bezahltDatum = value; OnPropertyChanged("BezahltDatum"); } }

        string _KaufDatum;
        public string KaufDatum { get { return _KaufDatum; } set { _KaufDatum = value; OnPropertyChanged("KaufDatum"); } }
    }
}
