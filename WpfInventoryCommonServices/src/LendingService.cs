/*
 * Books lending operations for one person against the copy (Exemplar) table: issuing, selling,
 * taking back and marking copies of a Lernmittel as lost. AutoBuchenMultiplePerson walks the
 * selected entries of a list. For each entry it first writes a log row with
 * insertDB_BU_LOG_BU_INDI, then updates or deletes the copy row, using the student variant for
 * Schueler or Praktikant and the teacher variant otherwise. Issue and sale first call
 * CheckBuExemplarisReady, which fills a missing copy id with the first free copy from
 * getDB_BU_INDIfreeBook. The options object decides whether sold copies are deleted and whether
 * returns and losses change the inventory mark.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Entities;
using InventoryBibliothek;
using Business;
using InterfacesService;

namespace WpfInventory.Common.Services
{
    public class LendingService : ILendingService
    {
        /// <summary>
        /// Database access; every query and write in this class goes through b.db.
        /// </summary>
        BaseDBData b;
        /// <summary>
        /// Receives the user-visible messages for failures, including those from
        /// CheckBuExemplarisReady and the catch in AutoBuchenMultiplePerson.
        /// </summary>
        IInfoMsgRepository _imr;
        /// <summary>
        /// Options read again for each booked item, so a replacement through SetOptionen applies to
        /// the next booking.
        /// </summary>
        OptionenObj _Optionen;
        /// <summary>
        /// Used after returns and losses to set the copy's inventory mark, and only when
        /// optARSetMarkierungInventur is on.
        /// </summary>
        ILernmittelService _Lernmittelservice;
        private Action<int, int> pushStatusBar;

        public LendingService(BaseDBData u_base, IInfoMsgRepository imr, OptionenObj u_optionen, ILernmittelService ls)
        {
            b = u_base;
            _imr = imr;
            _Optionen = u_optionen;
            _Lernmittelservice = ls;
        }

        public System.Action<int, int> PushStatusBar
        {
            get
            {
                return pushStatusBar;
            }

            set
            {
                pushStatusBar = value;
            }
        }

        /// <summary>
        /// Replaces the options instance that the delete-on-sale and inventory-mark checks read.
        /// </summary>
        public void SetOptionen(OptionenObj opt)
        {
            _Optionen = opt;
        }

        public bool RemoveLernmittelFromPerson(List<VorgangBuchenObj> lmList, InvBase Person)
        {
            return false;
        }

        /// <summary>
        /// Reads the id column of the first free copy into ExemplarId and returns true; with no
        /// free copy it returns false and leaves ExemplarId unchanged.
        /// </summary>
        public bool GetFreeExemplarViaLernmittelID(string bestaId, ref string ExemplarId)
        {
            DataTable dt = b.db.getDB_BU_INDIfreeBook(bestaId);
            if (dt.Rows.Count > 0)
            {
                ExemplarId = dt.Rows[0]["id"].ToString();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Runs the same free-copy query but maps the whole first row into a new Exemplar; returns
        /// null when there is no free copy, and CheckBuExemplarisReady relies on that null.
        /// </summary>
        public Exemplar GetFreeExemplarViaLernmittelID(string bestaId)
        {
            DataTable dt = b.db.getDB_BU_INDIfreeBook(bestaId);
            if (dt.Rows.Count > 0)
            {
                Exemplar ret = new Exemplar();
                mapInventoryObj.MapExemplar(dt.Rows[0], ref ret);
                return ret;
            }
            return null;
        }

        /// <summary>
        /// buchen lernmittel zu person
        /// </summary>
        /// <param name="lmList">Liste mit lernmittel</param>
        /// <param name="Person">Person, zu der man die Lernmittel buchen will</param>
        public bool AutoBuchenMultiplePerson(List<VorgangBuchenObj> lmList, Person Person)
        {
            try
            {
                // The maximum is the full list length, not just the selected entries. The step
                // below runs before the Auswahl check, so with 5 entries and 2 selected the bar
                // still advances 5 times.
                b.db.m_SetProgressBarMaxValue(lmList.Count);
                foreach (VorgangBuchenObj item in lmList)
                {
                    b.db.m_SetProgressBarValue();
                    // Unselected entries only advance the progress bar and are otherwise ignored.
                    if (item.Auswahl)
                    {
                        switch (item.Vorgang)
                        {
                            case VorgangAusgabeScanner.Ausgabe:
                                // If no copy can be found, this entry is skipped after the
                                // helper's message, and the loop goes on with the next entry.
                                if (CheckBuExemplarisReady(item))
                                {
                                    // The comparison is by exact runtime type, so a subclass of
                                    // Schueler or Praktikant takes the teacher branch. A null
                                    // Person throws here, and the catch turns that into a false
                                    // result.
                                    if ((Person.GetType()) == typeof(Schueler) || (Person.GetType()) == typeof(Praktikant))
                                    {
                                        // The log row is written before the copy row is changed;
                                        // the last argument is true for the student log and false
                                        // for the teacher log.
                                        b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Ausgeben, true);
                                        // Issue passes 'J' then 'N' as the two flags after the
                                        // person id, while sale below passes them swapped as 'N'
                                        // then 'J'.
                                        b.db.updateDB_BU_INDIAusgabe(item.IdExemplar, Person.Id, 'J', 'N', helpers.ConvertZustandZuChar(item.Zustand), 'N', item.RueckgabeAm, DateTime.Now, 'N');
                                    }
                                    else
                                    {
                                        b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Ausgeben, false);
                                        b.db.updateDB_BU_INDIAusgabeLehrer(item.IdExemplar, Person.Id, 'J', 'N', helpers.ConvertZustandZuChar(item.Zustand), 'N', item.RueckgabeAm, DateTime.Now, 'N');
                                    }
                                }
                                break;

                            case VorgangAusgabeScanner.Verkauf:
                                if (CheckBuExemplarisReady(item))
                                {
                                    if ((Person.GetType()) == typeof(Schueler) || (Person.GetType()) == typeof(Praktikant))
                                    {
                                        b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Verkauft, true);
                                        // When optARDeleteSoldExemplar is on, the sold copy row is
                                        // deleted instead of being updated; the log row above is
                                        // written in either case.
                                        if (_Optionen.optARDeleteSoldExemplar)
                                            b.db.deleteDB_BU_INDI_Dummy(item.IdExemplar);
                                        else
                                            b.db.updateDB_BU_INDIAusgabe(item.IdExemplar, Person.Id, 'N', 'J', helpers.ConvertZustandZuChar(item.Zustand), 'N', item.RueckgabeAm, DateTime.Now, 'N');
                                    }
                                    else
                                    {
                                        b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Verkauft, false);
                                        if (_Optionen.optARDeleteSoldExemplar)
                                            b.db.deleteDB_BU_INDI_Dummy(item.IdExemplar);
                                        else
                                            b.db.updateDB_BU_INDIAusgabeLehrer(item.IdExemplar, Person.Id, 'N', 'J', helpers.ConvertZustandZuChar(item.Zustand), 'N', item.RueckgabeAm, DateTime.Now, 'N');
                                    }
                                }
                                break;

                            case VorgangAusgabeScanner.Rücknahme:
                                // Without a scanned copy id, the copy is found among those lent to
                                // this person for item.IdLernmittel, and the first row's ID is
                                // taken.
                                if (string.IsNullOrEmpty(item.IdExemplar))
                                {
                                    if ((Person.GetType()) == typeof(Schueler) || (Person.GetType()) == typeof(Praktikant))
                                    {
                                        DataTable dt = b.db.GetDB_BU_INDI_viaSCHIDBuchid(Person.Id, item.IdLernmittel);
                                        if (dt.Rows.Count > 0)
                                        {
                                            item.IdExemplar = dt.Rows[0]["ID"].ToString();
                                            b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Zurücknehmen, true);
                                        }
                                        else
                                            Console.WriteLine("Rückgabe Lernmittel Schüler:Keine Leihmittel vorhanden!");
                                    }
                                    else
                                    {
                                        DataTable dt = b.db.GetDB_BU_INDI_viaLEHIDBuchid(Person.Id, item.IdLernmittel);
                                        if (dt.Rows.Count > 0)
                                        {
                                            item.IdExemplar = dt.Rows[0]["ID"].ToString();
                                            b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Zurücknehmen, false);
                                        }
                                        else
                                            Console.WriteLine("Rückgabe Lernmittel Lehrer:Keine Leihmittel vorhanden!");
                                    }
                                    // The condition is passed here as the first character of its
                                    // string form. The final "N" differs from the "J" passed for a
                                    // loss.
                                    b.db.updateDB_BU_INDIRueckgabe(item.IdExemplar, 'N', 'N', helpers.ConvertZustandZuString(item.Zustand)[0], "N");
                                    // A returned copy gets its inventory mark set to true, while a
                                    // loss sets it to false.
                                    if (_Optionen.optARSetMarkierungInventur)
                                        _Lernmittelservice.SetExemplarInventurStatus(item.IdExemplar, true);
                                }
                                else
                                {
                                    // With a known copy id there is no lookup; the id is logged
                                    // and updated as given.
                                    if ((Person.GetType()) == typeof(Schueler) || (Person.GetType()) == typeof(Praktikant))
                                        b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Zurücknehmen, true);
                                    else
                                        b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Zurücknehmen, false);
                                    b.db.updateDB_BU_INDIRueckgabe(item.IdExemplar, 'N', 'N', helpers.ConvertZustandZuString(item.Zustand)[0], "N");
                                    if (_Optionen.optARSetMarkierungInventur)
                                        _Lernmittelservice.SetExemplarInventurStatus(item.IdExemplar, true);
                                }
                                break;


                            // Loss does not call CheckBuExemplarisReady, so item.IdExemplar is
                            // used exactly as supplied.
                            case VorgangAusgabeScanner.Verlust:
                                if ((Person.GetType()) == typeof(Schueler) || (Person.GetType()) == typeof(Praktikant))
                                    b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Verloren, true);
                                else
                                    b.db.insertDB_BU_LOG_BU_INDI(item.IdExemplar, helpers.ConvertZustandZuChar(item.Zustand), Person.Id, VorgangLMVergabe.Verloren, false);
                                b.db.updateDB_BU_INDIRueckgabe(item.IdExemplar, 'N', 'N', helpers.ConvertZustandZuChar(item.Zustand), "J");
                                if (_Optionen.optARSetMarkierungInventur)
                                    _Lernmittelservice.SetExemplarInventurStatus(item.IdExemplar, false);
                                break;

                            default:
                                // An unknown Vorgang throws into the catch below, which ends the
                                // whole run. Entries already booked earlier in the loop are not
                                // undone by this method.
                                throw new ArgumentOutOfRangeException(nameof(item.Vorgang));
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from the loop ends here: its message goes to the info repository
                // and the method returns false instead of rethrowing.
                _imr.SetInfoMessage(new InfoMsg(string.Format("Fehler bei Vorgang Buchen 1 {0}", ex.Message), DateTime.Now, enumErrorIcons.Error));
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns whether the entry has a copy id. It writes a found free copy id into
        /// item.IdExemplar, which is how the caller's later log and update calls receive it.
        /// </summary>
        private bool CheckBuExemplarisReady(VorgangBuchenObj item)
        {
            if (string.IsNullOrEmpty(item.IdExemplar))
            {
                // An entry with neither copy id nor Lernmittel id cannot be resolved; the message
                // uses the Refresh icon rather than Error.
                if (string.IsNullOrEmpty(item.IdLernmittel))
                {
                    _imr.SetInfoMessage(new InfoMsg("Keine gültigen Informationen verfügbar!", DateTime.Now, enumErrorIcons.Refresh));
                    return false;
                }

                // Picks the first free copy the query returns, so two entries for the same
                // Lernmittel in one run can both be given the first copy the query returns at that
                // moment.
                Exemplar result = GetFreeExemplarViaLernmittelID(item.IdLernmittel);
                if (result != null)
                {
                    item.IdExemplar = result.IdExemplar;
                }
                else
                {
                    // The message names the entry's Titel so the user can see which item had no
                    // free copy.
                    _imr.SetInfoMessage(new InfoMsg(string.Format("Kein freies Exemplar verfügbar! {0}", item.Titel), DateTime.Now, enumErrorIcons.Error));
                    return false;

                }

            }
            // Reached when the entry already had a copy id or one was just filled in.
            return true;

        }

    }
}
