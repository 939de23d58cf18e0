/*
 * Declares the operations on textbook titles (Lernmittel) and their copies (Exemplar): lookups by
 * id, ISBN, person, class, year, place or package, creating and deleting copies, inventory marks,
 * lending state, giving copies away and internet lookup of a title. Settings come in through
 * SetOptionen, and progress is reported through the PushStatusBar callback.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ILernmittelService
    {
        Entities.Lernmittel GetLernmittelById(string Id);
        Entities.Exemplar GetExemplarById(string Id);
        List<Entities.Exemplar> GetExemplarePerson(string personId, EFEntities.PersonArt personArt);
        void UpdateExemplar(Entities.Exemplar ex);
        void SetExemplarInventurStatus(string ExemplarId, bool InventurJN);
        List<Entities.Exemplar> GetExemplareInventur(bool markiertJN);
        /// <summary>
        /// CreateNewExemplar has three overloads: a count of new copies with a flag for
        /// alphanumeric ids, or one copy with a wished id, optionally with edition and remark.
        /// </summary>
        bool CreateNewExemplar(string LernmittelId, int anzahlExemplare, bool isAlphanumeric);
        /// <summary>
        /// The Verbleib queries filter by where copies are, a date range and whether paid ones are
        /// loaded; the Distinct variant takes the same parameters.
        /// </summary>
        List<Entities.LernmittelKlaSch> GetLernmittelVerbleibInclKlassenSchueler(EFEntities.Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden);
        string SaveUpdateLernmittel(Entities.Lernmittel lm);
        bool CheckLMexistsISBN(string isbn);
        /// <summary>
        /// Soft deletion has an undo, DeleteUndoExemplarSoft, which takes only the copy id; this
        /// query takes an int count.
        /// </summary>
        List<Entities.ExemplarDeleted> GetExemplareSoftDelete(int anzahl);
        List<Entities.LernmittelKlaSch> GetLernmittelVerbleibInclKlassenSchuelerDistinct(EFEntities.Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden);
        /// <summary>
        /// Giving away works per class and title or per person and copy and returns an int, as does
        /// LernmittelLostPersonAusbuchen.
        /// </summary>
        int LernmittelderKlasseVerschenken(Entities.MetaKlasse mk, string LMId);
        int LernmittelderPersonVerschenken(Entities.Person mk, string exemplId);
        void SetOptionen(InventoryBibliothek.OptionenObj opt);
        bool DeleteExemplar(Entities.Exemplar ex);
        bool DeleteExemplarSoft(Entities.Exemplar ex);
        bool DeleteUndoExemplarSoft(string IdExemplar);
        bool ExecuteSQLSkripts();
        List<Entities.Lernmittel> GetDemodata();
        string GetExemplarMaxId();
        List<Entities.Exemplar> GetExemplareDesLernmittels(string LernmittelId);
        List<Entities.Exemplar> GetExemplareLeihname(bool verliehenJN);
        List<Entities.Lernmittel> GetInitBestandLernmittel();
        List<int> GetLernmittelAlleJahrgaengeBeschaffung();
        Entities.Lernmittel GetLernmittelByISBN(string ISBN);
        List<Entities.Exemplar> GetLernmittelDesJahrgangs(int Jahrgang);
        List<Entities.Lernmittel> GetLernmittelForOrt(string OrtId);
        List<Entities.Lernmittel> GetLernmittelForPaket(string PaketId);
        List<Entities.Exemplar> GetLernmittelLostPerson();
        List<Entities.Exemplar> GetLernmittelLostPersonNurImSchuljahr();
        List<Entities.Lernmittel> GetLernmittelVerbleib(EFEntities.Verbleib verbleib);
        List<Entities.LernmittelKlaSch> GetLernmittelVerbleibNurSchueler(EFEntities.Verbleib verbleib, DateTime datumvon, DateTime datumbis, bool bezahlteLaden, string schuelerid, EFEntities.PersonArt pa);
        List<Entities.Lernmittel> GetLernmittelVerbleibausgemustert();
        List<Entities.Lernmittel> GetLernmittelderKlasse(Entities.MetaKlasse mk);
        int LernmittelLostPersonAusbuchen(string Bemerkung, string exemplId);
        /// <summary>
        /// Progress callback with two int arguments, assigned by the caller as a property.
        /// </summary>
        Action<int, int> PushStatusBar { get; set; }
        void SetAllExemplarsInventurStatus(bool InventurJN);
        void SetExemplarInventurSaveItem(Entities.Exemplar exemplar);
        void SetExemplarRueckDatToNow(string id, EFEntities.PersonArt personArt);
        bool UpdateLernmittelPreiseViaISBN(Entities.Lernmittel lm, bool neueAnlegen);
        bool CreateNewExemplar(string LernmittelId, string WunschExemplarID);
        bool CreateNewExemplar(string LernmittelId, string WunschExemplarID, string auflage, string bemerkung);
        bool DeleteExemplar(string IdExemplar);
        /// <summary>
        /// Both lookups take the title by ref, so they can replace the caller's Lernmittel; one
        /// returns a string, the other a BookContainer.
        /// </summary>
        string InetLookup(ref Entities.Lernmittel tmpLernmittel);
        ServerEntities.BookContainer InetLookupBC(ref Entities.Lernmittel tmpLernmittel);
        void SetExemplarBemerkung(string ExemplarId, string Bemerkung);
        bool DeleteLernmittel(Entities.Lernmittel lm, bool delAlways);
        void LookupDeleteIcon(Entities.Lernmittel tmpLernmittel);
    }
}
