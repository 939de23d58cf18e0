/*
 * Saves and deletes intern records by passing entity fields to the database object held by the
 * shared BaseDBData. An Id of "-1" marks a record that is not stored yet, so it is inserted; any
 * other Id updates the existing row. Deletes pass only the Id.
 */
using Entities;
using InterfacesService;
using System;

namespace WpfInventory.Common.Services
{
    public class PraktikantenService: IPraktikantenService
    {
        private BaseDBData _base;
        public PraktikantenService(BaseDBData Base)
        {
            this._base = Base;
        }


        public string SavePraktikant(Schueler s)
        {
            string konf;
            // A missing confession key is stored as an empty string rather than dereferenced, so a
            // Schueler with no KonfessKnz can still be saved.
            if (s.KonfessKnz == null)
                konf = string.Empty;
            else
                konf = s.KonfessKnz.Id;

            if (s.Id == "-1")
            {
                // Whatever the insert call returns is handed back as the record's id. The creation
                // date is today's date as a short date string.
                return _base.db.insert_DB_PRAKTIKANTEN(s.GebDat, konf,  s.Name, s.Ort, s.Sprache1, s.Sprache2, s.Sprache3, s.Strasse, s.Vorname,
                                               s.Geschlecht, s.HausNr, s.PLZ, s.eMail, s.Telefon, s.Telefon, s.ReliHJ1, s.ReliHJ2, DateTime.Now.ToShortDateString());
            }
            else
            {
                // The update passes empty strings as its final two arguments, while
                // SaveUpdatePraktikant passes ReliHJ1 and ReliHJ2 there.
                _base.db.update_DB_PRAKTIKANTEN(s.Id.ToString(), s.GebDat, konf, s.Name, s.Ort, s.ReliHJ1, s.ReliHJ2, s.Sprache1, s.Sprache2, s.Sprache3, s.Strasse, s.Vorname,
                                                      s.Geschlecht, s.HausNr, s.PLZ, s.eMail, s.Telefon, s.Telefon, "", "");
                return s.Id;
            }
        }

        public bool DeletePraktikant(Schueler schueler)
        {
            _base.db.deleteDB_PRAKTIKANTEN(schueler.Id);
            
            return true;
        }


        /// <summary>
        /// Same insert-or-update rule as SavePraktikant, but the creation date comes from the
        /// Praktikant's own Datum_Anlage.
        /// </summary>
        public string SaveUpdatePraktikant(Praktikant p)
        {
            string sid = p.Id;
            string konffkz = (p.KonfessKnz == null) ? "" : p.KonfessKnz.Id;
            if (p.Id == "-1")
            {
                sid = _base.db.insert_DB_PRAKTIKANTEN(p.GebDat, konffkz, p.Name, p.Ort, p.Sprache1, p.Sprache2, p.Sprache3,
                                                      p.Strasse, p.Vorname, p.Geschlecht, p.HausNr, p.PLZ, p.eMail, p.Telefon,
                                                      p.Telefon, p.ReliHJ1, p.ReliHJ2, p.Datum_Anlage.ToString());
            }
            else
            {
                _base.db.update_DB_PRAKTIKANTEN(p.Id, p.GebDat, konffkz, p.Name, p.Ort, p.ReliHJ1, p.ReliHJ2, p.Sprache1,
                                                p.Sprache2, p.Sprache3, p.Strasse, p.Vorname,
                                                  p.Geschlecht, p.HausNr, p.PLZ, p.eMail, p.Telefon, p.Telefon, p.ReliHJ1, p.ReliHJ2);
            }
            // sid is the insert result for a new record, otherwise the unchanged incoming Id.
            return sid;
        }

        /// <summary>
        /// Overload chosen by argument type; both overloads return true once the delete call comes
        /// back.
        /// </summary>
        public bool DeletePraktikant(Praktikant schueler)
        {
            _base.db.deleteDB_PRAKTIKANTEN(schueler.Id);
            return true;
        }

    }
}
