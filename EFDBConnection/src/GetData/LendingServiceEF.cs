/*
 * Books lending operations on exemplar records in the EF inventory database: lend, sale, return
 * and loss. AutoBuchenMultiplePerson walks the booking items, stamps each selected one with the
 * borrower and dispatches it by operation type to a private helper. Lend and sale first pass
 * CheckBuExemplarisReady, which picks a free exemplar when only a title id is known. Each helper
 * uses its own short-lived context, writes a log book entry, rewrites holder, dates, condition and
 * whereabouts, and saves, so items are committed one by one. SetOptionen and PushStatusBar must be
 * set before booking.
 */
using Business;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace EFDBConnection.GetData
{
    public class LendingServiceEF : ILendingService
    {
        readonly IInfoMsgRepository _imr;
        OptionenObj _Optionen;
        readonly ILogbuchService _logbuchService;
        readonly ILernmittelService _Lernmittelservice;
        private Action<int, int> pushStatusBar;
        readonly static log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// 1 January 1900 is written into a date column whenever a borrow, return or payment date
        /// is cleared.
        /// </summary>
        readonly DateTime localDBMinVal = new DateTime(1900, 1, 1);

        public LendingServiceEF(IInfoMsgRepository imr, ILernmittelService ls, ILogbuchService ils)
        {
            _logbuchService = ils;
            _imr = imr;
            _Lernmittelservice = ls;
        }

        /// <summary>
        /// AutoBuchenMultiplePerson calls this as (total, processed so far) for every item,
        /// selected or not. For example, a list of 4 gives (4,1) through (4,4). It must be assigned
        /// before booking, because any exception ends the run with false.
        /// </summary>
        public Action<int, int> PushStatusBar { get => pushStatusBar; set => pushStatusBar = value; }

        /// <summary>
        /// The booking helpers read these options (inventory marking, deleting sold exemplars), so
        /// this must be called before AutoBuchenMultiplePerson.
        /// </summary>
        public void SetOptionen(OptionenObj opt)
        {
            _Optionen = opt;
        }

        /// <summary>
        /// Aktuell geschlossen 
        /// </summary>
        /// <param name="lmList"></param>
        /// <param name="Person"></param>
        /// <returns></returns>
        public bool RemoveLernmittelFromPerson(List<VorgangBuchenObj> lmList, InvBase Person)
        {
            return false;
        }


        /// <summary>
        /// Picks the first exemplar of the title that has no holder (null or empty person id) and
        /// is not flagged deleted (false or null). The filter runs inside the database query. On
        /// false, ExemplarId keeps the caller's value.
        /// </summary>
        public bool GetFreeExemplarViaLernmittelID(string bestaId, ref string ExemplarId)
        {
            using (ModelDBInventory dbEntity = new ModelDBInventory())
            {
                est_exemplar exi = dbEntity.BU_Indi.FirstOrDefault(s => s.buchid == bestaId && (string.IsNullOrEmpty(s.personid) && (s.geloeschtjn == false || s.geloeschtjn == null)));
                if(exi != null)
                {
                    ExemplarId = exi.id;
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Uses the same selection as the ref overload, but loads all non-deleted exemplars of the
        /// title and tests the holder in memory. Returns the first free one mapped to an Exemplar,
        /// or null when all are lent or none exist.
        /// </summary>
        public Exemplar GetFreeExemplarViaLernmittelID(string bestaId)
        {
            using (ModelDBInventory dbEntity = new ModelDBInventory())
            {
                foreach (est_exemplar exi in dbEntity.BU_Indi.Where(i => i.buchid == bestaId && (i.geloeschtjn == false || i.geloeschtjn == null)).ToList())
                {
                    if (string.IsNullOrEmpty(exi.personid))
                        return Mapping.MapExemplar(exi);
                }
                return null;
            }
        }

        public bool AutoBuchenMultiplePerson(List<VorgangBuchenObj> lmList, Person person)
        {
            try
            {
                int count = 0;
                foreach (VorgangBuchenObj item in lmList)
                {
                    count++;
                    PushStatusBar(lmList.Count, count);

                    // Only selected items are booked. Holder id and kind are set before dispatch,
                    // so that return, loss and sale can find the exemplar this person holds.
                    if (item.Auswahl)
                    {
                        item.personArt = person.personArt;
                        item.IdLeihnehmer = person.Id;

                        // Lend and sale need a concrete free exemplar, so they go through
                        // CheckBuExemplarisReady first; a failed check skips only that item.
                        switch (item.Vorgang)
                        {
                            case VorgangAusgabeScanner.Verleih:
                                if (!CheckBuExemplarisReady(item)) continue;
                                VorgAusgabeVerleih(person, item);
                                break;
                            case VorgangAusgabeScanner.Verkauf:
                                if (!CheckBuExemplarisReady(item)) continue;
                                VorgAusgabeVerkauf(person, item);
                                break;
                            case VorgangAusgabeScanner.Retoure:
                                if (!item.Auswahl) continue;
                                VorgAusgabeRetoure(person, item);
                                break;
                            case VorgangAusgabeScanner.Verschwunden:
                                if (!item.Auswahl) continue;
                                VorgAusgabeVerschwunden(person, item);
                                break;
                            default:
                                // An unknown operation only raises a warning, and the loop
                                // continues with the next item.
                                _imr.SetInfoMessage(new InfoMsg("Vorgangart unbekannt Fehler 18267326", enumErrorIcons.Warning));
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception stops the loop with false. Items booked before it stay saved,
                // because each helper commits its own context.
                _imr.SetInfoMessage(new InfoMsg($"Fehler bei Vorgang Buchen 1 {ex.Message}", DateTime.Now, enumErrorIcons.Warning));
                log.Error(ex);
                return false;
            }
            return true;
        }

        #region Helfer

        void doSwitchAktiv(List<VorgangBuchenObj> lmList, Person person)
        {
        }

        /// <summary>
        /// Without an exemplar id, the title is found by IdLernmittel and the exemplar of that
        /// title held by this borrower is taken. Otherwise the exemplar is loaded by its id.
        /// </summary>
        private void VorgAusgabeVerschwunden(Person Person, VorgangBuchenObj item)
        {
            est_exemplar exi;
            using (ModelDBInventory dbEntity = new ModelDBInventory())
            {
                if (string.IsNullOrEmpty(item.IdExemplar))
                {
                    est_lernmittel Lernmittel = dbEntity.BU_Besta.Where(i => i.buchid == item.IdLernmittel).FirstOrDefault();
                    string lmEFID = Lernmittel.buchid;
                    exi = Lernmittel.exemplare.Where(i => i.personid == item.IdLeihnehmer && i.personart == item.personArt && i.buchid == lmEFID).FirstOrDefault();
                }
                else
                {
                    exi = dbEntity.BU_Indi.Where(i => i.id == item.IdExemplar).FirstOrDefault();
                }
                if (exi != null)
                {
                    // The entry is logged before the fields are cleared, so it still carries the
                    // former holder.
                    _logbuchService.WriteLogMessage(exi, VorgangVergabe.Verschwunden, item.Zustand);

                    exi.personart = PersonArt.Undefiniert;
                    // An empty person id counts as free in both free-exemplar queries, just like
                    // the null written on return.
                    exi.personid = string.Empty;
                    exi.personname = null;
                    exi.personnamev = null;
                    exi.ausleihdatum = localDBMinVal;
                    exi.rueckdatum = localDBMinVal;
                    exi.zustand = item.Zustand;
                    exi.verbleib = Mapping.MapVerbleib(item.Vorgang);

                    if (_Optionen.optARSetMarkierungInventur)
                    {
                        exi.inventurjn = true; //eine kleine Doppelung davon ist normal
                    }

                    dbEntity.SaveChanges();
                }

                // This runs after the save and uses item.IdExemplar as given, whether or not an
                // exemplar was found above.
                if (_Optionen.optARSetMarkierungInventur)
                {
                    _Lernmittelservice.SetExemplarInventurStatus(item.IdExemplar, false);
                }
            }
        }

        /// <summary>
        /// The borrower's names are copied onto the item so the log entry and the success list show
        /// who returned it. The inventory status is set to true only after the return is saved.
        /// </summary>
        private void VorgAusgabeRetoure(Person person, VorgangBuchenObj item)
        {
            item.personname = person.Name;
            item.personnamev = person.Vorname;
            VARetoure(item);
            if (_Optionen.optARSetMarkierungInventur)
            {
                _Lernmittelservice.SetExemplarInventurStatus(item.IdExemplar, true);
            }
        }

        /// <summary>
        /// Uses two contexts. The first only locates the exemplar (by id, or by holder, holder kind
        /// and title) and is then disposed. The second reloads it by id and writes the changes, so
        /// buindiDB stays a detached copy.
        /// </summary>
        private void VARetoure(VorgangBuchenObj item)
        {
            est_exemplar buindiDB;
            using (ModelDBInventory dbEntity = new ModelDBInventory())
            {
                if (string.IsNullOrEmpty(item.IdExemplar))
                {
                    var exi = dbEntity.BU_Indi.Where(i => i.personid == item.IdLeihnehmer && (int)i.personart == ((int)(item.personArt)) && i.buchid == item.IdLernmittel).FirstOrDefault();
                    buindiDB = exi;
                }
                else
                {
                    var exi = dbEntity.BU_Indi.Where(i => i.id == item.IdExemplar).FirstOrDefault();
                    buindiDB = exi;
                }
            }
            if (buindiDB != null)
            {
                // For collective bookings, "Unveraendert" keeps the stored condition and any other
                // default is converted against it. For single bookings this stays Nicht_bekannt,
                // and item.Zustand is written below.
                enumLernmittelZustand zustand = enumLernmittelZustand.Nicht_bekannt;

                if (item.isSammelbuchung && item.ZustandDefault == enumLernmittelZustandScan.Unveraendert)
                {
                    //bei Sammelbuchung und unveraendert, muss der bestehende Zustand verwendet werden.
                    zustand = buindiDB.zustand;
                }
                else if (item.isSammelbuchung && item.ZustandDefault != enumLernmittelZustandScan.Unveraendert)
                {
                    //Bei einzelbuchung zwingend, da schon geprüft wird
                    zustand = helpers.ConvertZustandDefaultzustand(item.ZustandDefault, buindiDB.zustand);
                }

                using (ModelDBInventory db = new ModelDBInventory())
                {
                    var exi = db.BU_Indi.Where(i => i.id == buindiDB.id).FirstOrDefault();
                    exi.ausleihdatum = localDBMinVal;
                    exi.rueckdatum = localDBMinVal;
                    exi.bezahltdatum = localDBMinVal;
                    //Listview Darstellung für das Erfolgsfenster
                    buindiDB.personname = item.personname;
                    // The names go only onto the detached copy, which is passed to the log; the
                    // stored record's names are cleared below.
                    buindiDB.personnamev = item.personnamev;
                    if (item.isSammelbuchung)
                    {
                        exi.zustand = zustand;
                        _logbuchService.WriteLogMessage(buindiDB, VorgangVergabe.Retoure, zustand);
                    }
                    else
                    {
                        exi.zustand = item.Zustand;
                        _logbuchService.WriteLogMessage(buindiDB, VorgangVergabe.Retoure, item.Zustand);
                    }


                    exi.personart = PersonArt.Undefiniert;
                    // A null holder marks the exemplar as free again for the free-exemplar
                    // queries.
                    exi.personid = null;
                    exi.personname = null;
                    exi.personnamev = null;

                    exi.verbleib = Mapping.MapVerbleib(item.Vorgang);

                    if (_Optionen.optARSetMarkierungInventur)
                    {
                        exi.inventurjn = true;
                    }
                    db.SaveChanges();
                }
                
            }
            else
            {
                // When no matching exemplar is found, only an info message is shown and nothing is
                // saved.
                _imr.SetInfoMessage(new InfoMsg("Die Person hat das Lernmittel nicht ausgeliehen", enumErrorIcons.Info));
            }
        }

        /// <summary>
        /// The item is logged before the exemplar is resolved. Without an id, the exemplar of the
        /// title held by this person is used; otherwise a stub carrying only the given id stands in
        /// for it.
        /// </summary>
        private void VorgAusgabeVerkauf(Person person, VorgangBuchenObj item)
        {
            item.IdLeihnehmer = person.Id;
            item.personArt = person.personArt;
            item.personnamev = person.Vorname;
            item.personname = person.Name;
            _logbuchService.WriteLogMessage(item);

            est_exemplar buindi;
            string lmEFID = string.Empty;
            if (string.IsNullOrEmpty(item.IdExemplar))
            {
                using (ModelDBInventory dbEntity = new ModelDBInventory())
                {
                    est_lernmittel Lernmittel = dbEntity.BU_Besta.Where(i => i.buchid == item.IdLernmittel).FirstOrDefault();
                    lmEFID = Lernmittel.buchid;
                    est_exemplar exi = Lernmittel.exemplare.Where(i => i.personid == item.IdLeihnehmer && i.personart == item.personArt && i.buchid == lmEFID).FirstOrDefault();
                    buindi = exi;
                }
            }
            else
                buindi = new est_exemplar() { id = item.IdExemplar};
            //in diesem Fall wurde auf ein lm gebucht, bzw es wurde kein ExemplarID mitgegeben. Loader sucht dann den ersten Treffer über Personenzuweisung
            using (ModelDBInventory db = new ModelDBInventory())
            {
                // Only the id of the located exemplar or stub is used; the record is reloaded here
                // so that this context tracks and saves the changes.
                var exi = db.BU_Indi.Where(i => i.id == buindi.id).FirstOrDefault();
                exi.personart = person.personArt;
                exi.personid = person.Id;
                exi.personname = person.Name;
                exi.personnamev = person.Vorname;
                exi.ausleihdatum = DateTime.Now;
                exi.bezahltdatum = localDBMinVal;
                exi.rueckdatum = localDBMinVal;
                exi.zustand = item.Zustand;
                exi.verbleib = Mapping.MapVerbleib(item.Vorgang);

                //entferne verkaufte Exemplare
                if (_Optionen.optARDeleteSoldExemplar)
                {
                    // This soft delete keeps the exemplar out of both free-exemplar queries, since
                    // they require geloeschtjn to be false or null.
                    exi.geloeschtjn = true;
                    exi.deldatum = DateTime.Now;
                    exi.bemerkungen = "Exemplar wurde verkauft. ";
                }

                if (_Optionen.optARSetMarkierungInventur)
                {
                    exi.inventurjn = true;
                }

                db.SaveChanges();
            }
        }

        /// <summary>
        /// Lends the exemplar with the given id or, without one, the first exemplar of the title
        /// with no holder. The record is changed and saved in the same context that read it.
        /// </summary>
        private void VorgAusgabeVerleih(Person person, VorgangBuchenObj item)
        {
            est_exemplar exidb = null;
            using (ModelDBInventory dbEntity = new ModelDBInventory())
            {
                if (string.IsNullOrEmpty(item.IdExemplar))
                {
                    exidb = dbEntity.BU_Indi.Where(i => string.IsNullOrEmpty(i.personid) && i.buchid == item.IdLernmittel).FirstOrDefault();
                }
                else
                {
                    exidb = dbEntity.BU_Indi.Where(i => i.id == item.IdExemplar).FirstOrDefault();
                }


                if (exidb != null)
                {
                    // Collective bookings use this value: the stored condition for Unveraendert,
                    // otherwise a converted one. A single booking with default Reserviert is
                    // converted from the stored condition. Any other single booking takes
                    // item.Zustand.
                    enumLernmittelZustand zustand = enumLernmittelZustand.Nicht_bekannt;
                    if (item.isSammelbuchung && item.ZustandDefault == enumLernmittelZustandScan.Unveraendert)
                    {
                        //bei Sammelbuchung und unveraendert, muss der bestehende Zustand verwendet werden.
                        zustand = exidb.zustand;
                    }
                    else if (item.isSammelbuchung && item.ZustandDefault != enumLernmittelZustandScan.Unveraendert)
                    {
                        //Bei einzelbuchung zwingend, da schon geprüft wird
                        zustand = helpers.ConvertZustandDefaultzustand(item.ZustandDefault, exidb.zustand);
                    }

                    exidb.personart = person.personArt;
                    exidb.personid = person.Id;
                    exidb.personname = person.Name;
                    exidb.personnamev = person.Vorname;
                    exidb.ausleihdatum = DateTime.Now;
                    exidb.bezahltdatum = localDBMinVal;
                    // The planned return date comes from the item, while the payment date is reset
                    // to the "no date" value.
                    exidb.rueckdatum = item.RueckgabeAm;
                    exidb.verbleib = Mapping.MapVerbleib(item.Vorgang);

                    #region Logdatei und Zustand
                    //reduziert sich die Obd LMRES
                    if (item.isSammelbuchung)
                    {
                        _logbuchService.WriteLogMessage(exidb, VorgangVergabe.Ausleihe, zustand);
                        exidb.zustand = zustand;
                    }
                    else if (item.ZustandDefault == enumLernmittelZustandScan.Reserviert)
                    {
                        _logbuchService.WriteLogMessage(exidb, VorgangVergabe.Ausleihe, helpers.ConvertZustandDefaultzustand(item.ZustandDefault, exidb.zustand));
                        exidb.zustand = helpers.ConvertZustandDefaultzustand(item.ZustandDefault, exidb.zustand);
                    }
                    else
                    {
                        _logbuchService.WriteLogMessage(exidb, VorgangVergabe.Ausleihe, item.Zustand);
                        exidb.zustand = item.Zustand;
                    }
                    #endregion   

                    dbEntity.SaveChanges();
                }
                else
                {
                    _imr.SetInfoMessage(new InfoMsg("Kein Exemplar verfügbar!\n Titel:" + item.Titel, DateTime.Now, enumErrorIcons.Info));
                }
            }
            // This runs after the context is disposed, and only when an exemplar was found. It
            // clears the inventory flag for the given id.
            if (exidb is not null && _Optionen.optARSetMarkierungInventur)
            {
                _Lernmittelservice.SetExemplarInventurStatus(item.IdExemplar, false);
            }
        }

        /// <summary>
        /// Returns true at once when an exemplar id is already set, without checking it. Otherwise
        /// it needs a title id, picks a free exemplar and writes its id into the item, so the later
        /// lend or sale hits exactly that record. For example, with IdExemplar empty, IdLernmittel
        /// "X1" and one free exemplar, the item gets that exemplar's id and true is returned.
        /// </summary>
        private bool CheckBuExemplarisReady(VorgangBuchenObj item)
        {
            if (string.IsNullOrEmpty(item.IdExemplar))
            {
                if (string.IsNullOrEmpty(item.IdLernmittel))
                {
                    _imr.SetInfoMessage(new InfoMsg("Keine gültigen Informationen verfügbar!", DateTime.Now, enumErrorIcons.Warning));
                    return false;
                }
                //Freies Exemplar ermitteln. 
                var freeExemplar = GetFreeExemplarViaLernmittelID(item.IdLernmittel);
                if (freeExemplar != null)
                {
                    item.IdExemplar = freeExemplar.IdExemplar;
                    // For collective bookings the item's condition is preset the same way the
                    // helpers choose it: kept for Unveraendert, converted otherwise.
                    if (item.isSammelbuchung && item.ZustandDefault == enumLernmittelZustandScan.Unveraendert)
                    {
                        //bei Sammelbuchung und unveraendert, muss der bestehende Zustand verwendet werden.
                        item.Zustand = freeExemplar.Zustand;
                    }
                    else if (item.isSammelbuchung && item.ZustandDefault != enumLernmittelZustandScan.Unveraendert)
                    {
                        //Bei einzelbuchung zwingend, da schon geprüft wird
                        item.Zustand = helpers.ConvertZustandDefaultzustand(item.ZustandDefault, freeExemplar.Zustand);
                    }
                }
                else
                {
                    // With no free exemplar, the item is skipped with a warning and the rest of
                    // the list continues.
                    _imr.SetInfoMessage(new InfoMsg($"Kein freies Exemplar verfügbar! {item.Titel}", DateTime.Now, enumErrorIcons.Warning));
                    return false;
                }
            }

            return true;
        }

        #endregion

    }
}
