/*
 * Manages overdue-loan cases (Mahnwesen rows) for a person's lent copies: it opens one case per
 * copy, lists open and closed cases, changes their status, closes them together with the copy's
 * own state, extends return dates and mails a reminder. Case rows are read and written directly
 * through short-lived ModelDBInventory contexts. Copies are loaded and saved through the injected
 * ILernmittelService, and history entries go to ILogbuchService. The reminder text and layout come
 * from the OptionenObj given to SetOptionen, which has to run before either SendMail overload.
 * Most methods catch and log exceptions; OpenVorgangMahnwesen and UpdateStatusMahnVorgang let them
 * propagate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EFDBConnection.Import;
using EFEntities;
using Entities;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using InterfacesService;
using log4net;
using System.Data.Entity;
using System.Reflection;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Several members are explicit IMahnService implementations, so they can only be reached
    /// through an IMahnService reference, as GetMahnVorgangAlle does by casting itself.
    /// </summary>
    public class MahnServiceEF : IMahnService
    {
        /// <summary>
        /// Null until SetOptionen is called; both SendMail overloads and the body builders read it.
        /// </summary>
        private OptionenObj _optionen;
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Shared by all instances and used only by RndStringID to build case ids.
        /// </summary>
        private static Random random = new Random();
        /// <summary>
        /// Date written for an unset loan, return or paid date; GetMahnVorgangAlle checks paid
        /// dates for its year 1900.
        /// </summary>
        private DateTime localDBMinVal = new DateTime(1900, 1, 1);
        /// <summary>
        /// Date CloseVorgang writes as return and paid date of a sold copy; GetMahnVorgangAlle
        /// leaves out rows whose paid date has the year 2222.
        /// </summary>
        private DateTime localDBMaxVal = new DateTime(2222, 1, 1);
        private readonly ILernmittelService _serviceLernmittel;
        private readonly ILogbuchService _serviceLogging;
        private readonly Business.IInfoMsgRepository _serviceInfoMsgRepo;

        /// <summary>
        /// Keeps the three services; the options arrive separately through SetOptionen.
        /// </summary>
        public MahnServiceEF(ILernmittelService ls, ILogbuchService los, Business.IInfoMsgRepository imr)
        {
            _serviceLernmittel = ls;
            _serviceLogging = los;
            _serviceInfoMsgRepo = imr;
        }

        /// <summary>
        /// Closes each given case, then changes its copy according to the chosen reason and saves
        /// the copy through ILernmittelService. For Ausmustern and vernichtet, the case row that
        /// was just set to closed is deleted afterwards, so no closed record remains for that copy.
        /// </summary>
        public void CloseVorgang(List<MahnwesenObj> listMahnObjs, enumMahnwesenStatusFinishVorgang Vorgangart)
        {
            try
            {
                foreach (var item in listMahnObjs)
                {
                    // Each case gets its own short context, so a failed save for one item only
                    // affects the items not yet processed. The loop stops at the first exception,
                    // which the catch below logs and shows.
                    using (var context = new ModelDBInventory())
                    {
                        // Without an Id only the close step is skipped; the copy below is still
                        // looked up and changed.
                        if (!string.IsNullOrEmpty(item.Id))
                        {
                            var teilMW = context.BU_Mahnwesen.FirstOrDefault(s => s.id == item.Id);
                            if (teilMW != null)
                            {
                                teilMW.status = StatusMW.closed;
                                teilMW.datumLetzteBearbeitung = DateTime.Now;
                                context.SaveChanges();
                            }
                        }
                    }

                    // A copy the lernmittel service does not find is skipped, while its case stays
                    // closed.
                    var exemplarObj = _serviceLernmittel.GetExemplarById(item.ExemplarId);
                    if (exemplarObj != null)
                    {
                        switch (Vorgangart)
                        {
                            // The return is logged before the fields are reset, so the entry is
                            // built from the copy before its borrower and dates are cleared.
                            case enumMahnwesenStatusFinishVorgang.Rueckgabe:
                            case enumMahnwesenStatusFinishVorgang.ZurückInsLager: // the close dialog's reason for this change
                                {
                                    // logging 
                                    _serviceLogging.WriteLogMessage(Mapping.MapExemplar(exemplarObj), VorgangVergabe.Rueckgabe, exemplarObj.Zustand);

                                    // behebung des Exemplars
                                    exemplarObj.ausgeliehen = false;
                                    exemplarObj.verkauft = false;
                                    exemplarObj.verschwunden = false;
                                    exemplarObj.AusleihDatum = localDBMinVal;
                                    exemplarObj.RueckgabeDatum = DateTime.Now;
                                    exemplarObj.BezahltDatum = localDBMinVal;
                                    // Clearing borrower and person kind, together with status
                                    // inBesta, frees the copy to be lent again.
                                    exemplarObj.IdLeihnehmer = null;
                                    exemplarObj.personArt = PersonArt.Undefiniert;
                                    exemplarObj.Status = enumLernmittelStatus.inBesta;
                                    break;
                                }
                            case enumMahnwesenStatusFinishVorgang.Verkauf:
                            case enumMahnwesenStatusFinishVorgang.Umgebucht: // the close dialog's reason for this change
                                {
                                    // behebung des Exemplars
                                    exemplarObj.ausgeliehen = false;
                                    // Unlike the other reasons, a sold copy keeps its borrower and
                                    // person kind, because IdLeihnehmer and personArt are not
                                    // cleared here.
                                    exemplarObj.verkauft = true;
                                    exemplarObj.verschwunden = false;
                                    // Both dates become localDBMaxVal, which is what
                                    // GetMahnVorgangAlle uses to keep this copy out of the overdue
                                    // list.
                                    exemplarObj.RueckgabeDatum = localDBMaxVal;
                                    exemplarObj.BezahltDatum = localDBMaxVal;
                                    exemplarObj.Status = enumLernmittelStatus.verkauft;
                                    // Unlike the return case, the entry is logged after the
                                    // changes, so it shows the sold state.
                                    _serviceLogging.WriteLogMessage(Mapping.MapExemplar(exemplarObj), VorgangVergabe.Verkauf, exemplarObj.Zustand);
                                    break;
                                }
                            // Logged with the fixed state bt_1_verschwunden rather than the copy's
                            // own Zustand, and before the fields are reset.
                            case enumMahnwesenStatusFinishVorgang.Verschwunden:
                            case enumMahnwesenStatusFinishVorgang.SonstigenGrund: // the close dialog's reason for this change
                                {
                                    // logging 
                                    _serviceLogging.WriteLogMessage(Mapping.MapExemplar(exemplarObj), VorgangVergabe.Verschwendet, enumLernmittelZustand.bt_1_verschwunden);

                                    // behebung des Exemplars
                                    exemplarObj.ausgeliehen = false;
                                    exemplarObj.verkauft = false;
                                    exemplarObj.verschwunden = true;
                                    exemplarObj.AusleihDatum = localDBMinVal;
                                    exemplarObj.RueckgabeDatum = localDBMinVal;
                                    exemplarObj.BezahltDatum = localDBMinVal;
                                    exemplarObj.IdLeihnehmer = null;
                                    exemplarObj.personArt = PersonArt.Undefiniert;
                                    exemplarObj.Status = enumLernmittelStatus.verschwunden;
                                    break;
                                }
                            case enumMahnwesenStatusFinishVorgang.Ausmustern:
                            case enumMahnwesenStatusFinishVorgang.vernichtet: // the close dialog's reason for this change
                                {
                                    // A new context is needed because the one used to close the
                                    // case was disposed at the end of its using block.
                                    using (var context = new ModelDBInventory())
                                    {
                                        var teilMW = context.BU_Mahnwesen.FirstOrDefault(s => s.id == item.Id);

                                        if (teilMW != null)
                                        {
                                            context.BU_Mahnwesen.Remove(teilMW);
                                            context.SaveChanges();
                                        }
                                    }

                                    // The copy is only flagged as deleted and dated; its other
                                    // fields keep their values.
                                    exemplarObj.geloeschtjn = true;
                                    exemplarObj.AusmusterungDatum = DateTime.Now;
                                    break;
                                }
                            // Any other reason leaves the copy unchanged, but UpdateExemplar below
                            // still saves it.
                            default:
                                break;
                        }
                        // update
                        _serviceLernmittel.UpdateExemplar(exemplarObj);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors go to the log and, through ShowError, to the user's message list.
                log.Error(ex);
                ShowError(ex);
            }
        }

        /// <summary>Shows a failure in the message list, as SendMail shows a failed mail.</summary>
        private void ShowError(Exception ex) => _serviceInfoMsgRepo.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Error));

        /// <summary>
        /// Closes the first case found for the given copy id. The exemplar navigation is included
        /// so the filter can compare its id. Nothing happens for an empty id or when no case
        /// exists, and errors are only logged, not shown.
        /// </summary>
        public void CloseVorgangSimple(string exemplarid)
        {
            try
            {
                if (!string.IsNullOrEmpty(exemplarid))
                {
                    using (var context = new ModelDBInventory())
                    {
                        var teilMW = context.BU_Mahnwesen.Include(nameof(est_Mahnwesen.exemplar)).FirstOrDefault(s => s.exemplar.id == exemplarid);

                        if (teilMW != null)
                        {
                            teilMW.status = StatusMW.closed;
                            teilMW.datumLetzteBearbeitung = DateTime.Now;
                            context.SaveChanges();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Moves the return date of each case's copy to DatumFrist and leaves the case rows
        /// untouched. An exception stops the loop, so copies before it keep the new date and later
        /// ones do not. The result is true in every case.
        /// </summary>
        bool IMahnService.FristVerlaengern(List<MahnwesenObj> listMahnwesenObjs, DateTime DatumFrist)
        {
            try
            {
                foreach (MahnwesenObj Item in listMahnwesenObjs)
                {
                    var exemplar = _serviceLernmittel.GetExemplarById(Item.ExemplarId);
                    if (exemplar != null)
                    {
                        exemplar.RueckgabeDatum = DatumFrist;
                        _serviceLernmittel.UpdateExemplar(exemplar);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return true;
        }

        /// <summary>
        /// Open cases, meaning every status except closed, because GetMahnVorgangAktiv turns its
        /// default status into a "not closed" filter.
        /// </summary>
        List<MahnwesenObj> IMahnService.GetMahnVorgangAktiv(Person AktuellePerson)
        {
            return GetMahnVorgangAktiv(AktuellePerson, StatusMW.AutomatMahnungCreated);
        }

        /// <summary>
        /// Only cases whose status is closed.
        /// </summary>
        List<MahnwesenObj> IMahnService.GetMahnVorgangInAktiv(Person AktuellePerson)
        {
            return GetMahnVorgangAktiv(AktuellePerson, StatusMW.closed);
        }

        /// <summary>
        /// aktive und nicht-aktive Mahnvorgänge
        /// </summary>
        /// <param name="AktuellePerson"></param>
        /// <returns></returns>
        List<List<MahnwesenObj>> IMahnService.GetMahnVorgangAlle(Person AktuellePerson)
        {
            // Result layout: index 0 holds overdue copies without an open case, and index 1 holds
            // the open cases. If an exception occurs before both are added, the list comes back
            // empty.
            var ret = new List<List<MahnwesenObj>>();
            try
            {
                List<MahnwesenObj> outMW = new List<MahnwesenObj>();

                using (var context = new ModelDBInventory())
                {
                    // Reads the person's copies that are due on or before now and whose paid date
                    // is not in the year 2222, such as those CloseVorgang marks as sold.
                    foreach (var item in context.BU_Indi
                        .Include(nameof(est_exemplar.lernmittel))
                        .Where(i => i.personid == AktuellePerson.Id && i.personart == AktuellePerson.personArt && i.bezahltdatum.Value.Year != 2222
                        && (i.rueckdatum <= DateTime.Now)).ToList())
                    {
                        // A sold copy with a real paid date is settled and left out; a sold copy
                        // whose paid date is empty or still the 1900 value stays in the list.
                        if (item.verbleib == Verbleib.verkauft && item.bezahltdatum.HasValue && item.bezahltdatum.Value.Year != 1900)
                        {
                            continue;
                        }

                        // When the include did not fill lernmittel, it is looked up by buchid;
                        // copies with no matching row are dropped.
                        if (item.lernmittel == null)
                        {
                            item.lernmittel = context.BU_Besta.FirstOrDefault(l => l.buchid == item.buchid);
                        }
                        if (item.lernmittel != null)
                        {
                            var temp = Mapping.MapMahnwesen(item);
                            if (item.verbleib == Verbleib.verkauft)
                            {
                                // Sold copies show the marker "verk." instead of a date.
                                temp.RueckgabeAm = "verk.";
                            }
                            else
                            {
                                // Strips a midnight time from the mapped text, so such a date
                                // shows only its date part followed by a space.
                                temp.RueckgabeAm = temp.RueckgabeAm.Replace("00:00:00", "");
                            }
                            outMW.Add(temp);
                        }
                    }
                }

                // The cast is needed because the one-argument GetMahnVorgangAktiv exists only as
                // an explicit interface member; it returns all non-closed cases.
                var aktiveMW = ((IMahnService)this).GetMahnVorgangAktiv(AktuellePerson);

                // Drops from the overdue list each copy that already has an open case, so no copy
                // appears in both lists. Only the first match per case is removed, and the break
                // also stops the inner foreach from continuing over the list it just changed.
                foreach (var item in aktiveMW)
                {
                    foreach (var remove in outMW)
                    {
                        if (item.ExemplarId == remove.ExemplarId)
                        {
                            outMW.Remove(remove);
                            break;
                        }
                    }
                }

                ret.Add(outMW);
                ret.Add(aktiveMW);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return ret;
        }

        /// <summary>
        /// Mahnvorgänge einer Person, gefiltert nach Status
        /// </summary>
        /// <param name="AktuellePerson"></param>
        /// <param name="ps"></param>
        /// <returns></returns>
        public List<MahnwesenObj> GetMahnVorgangAktiv(Person AktuellePerson, StatusMW ps = StatusMW.AutomatMahnungCreated)
        {
            // Maps the person's cases to view objects ordered by descending status value, filling
            // titles and price from the copy's lernmittel. With the default status the filter is
            // status != closed; with any other value it is status == that value. On error, the
            // cases mapped so far are returned.
            List<MahnwesenObj> outMW = new List<MahnwesenObj>();

            try
            {
                PersonArt pa = AktuellePerson.personArt;
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    List<est_Mahnwesen> DTMW = context.BU_Mahnwesen.Where(s => s.personid == AktuellePerson.Id && s.personart == pa && s.status != ps).OrderByDescending(p => p.status).ToList();

                    if (ps == StatusMW.AutomatMahnungCreated)
                    {
                        // Example: a call with AutomatMahnungCreated ends up returning every case
                        // whose status is not closed, whatever its other status.
                        ps = StatusMW.closed;
                        DTMW = context.BU_Mahnwesen.Where(s => s.personid == AktuellePerson.Id && s.personart == pa && s.status != ps).OrderByDescending(p => p.status).ToList();
                    }
                    else
                    {
                        DTMW = context.BU_Mahnwesen.Where(s => s.personid == AktuellePerson.Id && s.personart == pa && s.status == ps).OrderByDescending(p => p.status).ToList();
                    }

                    foreach (var O in DTMW)
                    {
                        MahnwesenObj temp = new MahnwesenObj();
                        temp.ExemplarId = O.exemplar?.id;
                        temp.DatumAnlage = O.datumAnlage;
                        temp.DatumBearbeitet = O.datumLetzteBearbeitung;
                        temp.Id = O.id?.ToString();
                        temp.PersonID = O.personid;
                        temp.PersonArt = O.personart;
                        // If the copy or its lernmittel is not loaded, titles, student price and
                        // lernmittel id come from ILernmittelService by buchid; when that finds
                        // nothing, these fields stay unset.
                        if (O.exemplar?.lernmittel == null)
                        {
                            Lernmittel LO = _serviceLernmittel.GetLernmittelById(O.exemplar?.buchid);
                            if (LO != null)
                            {
                                temp.Titel1 = LO.Titel1;
                                temp.Titel2 = LO.Titel2;
                                temp.Preis = LO.PreisSchueler;
                                temp.LernmittelID = LO.Id;
                            }
                        }
                        else
                        {
                            // Here the values come straight from the loaded lernmittel entity,
                            // with schuelerekpreis used as Preis.
                            temp.Titel1 = O.exemplar?.lernmittel?.buchtitel1;
                            temp.Titel2 = O.exemplar?.lernmittel?.buchtitel2;
                            temp.Preis = O.exemplar?.lernmittel?.schuelerekpreis;
                            temp.LernmittelID = O.exemplar?.lernmittel?.buchid;
                        }
                        temp.Bemerkung = O.bemerkung;
                        temp.Status = O.status;
                        outMW.Add(temp);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return outMW;
        }

        /// <summary>
        /// Fills a new case from mwo's person, person kind and status. The return value is the
        /// empty string in every outcome, and exceptions are not caught here.
        /// </summary>
        string IMahnService.OpenVorgangMahnwesen(MahnwesenObj mwo)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                var exem = context.BU_Indi.Where(i => i.id == mwo.ExemplarId).FirstOrDefault();
                // The case is looked up by the requested exemplar id, so an unknown exemplar id
                // is skipped by the check below. At most one case is opened per
                // exemplar.
                var exist = context.BU_Mahnwesen.Where(x => x.exemplar.id == mwo.ExemplarId).FirstOrDefault();
                if (exem != null & exist == null)
                {
                    est_Mahnwesen mh = new est_Mahnwesen();
                    mh.exemplar = exem;
                    mh.datumAnlage = DateTime.Now;
                    mh.datumLetzteBearbeitung = DateTime.Now;
                    // Ids are "Mah" plus seven random hex digits, for example "Mah0A3F91C".
                    mh.id = "Mah" + RndStringID(7);
                    mh.personid = mwo.PersonID;
                    mh.personart = mwo.PersonArt;
                    mh.status = mwo.Status;

                    context.BU_Mahnwesen.Add(mh);
                    context.SaveChanges();
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Hands the copies and the person to EMailSender along with this service and the current
        /// options; any exception is logged and reported as false.
        /// </summary>
        public bool SendMail(List<Exemplar> listExemplare, Person pers)
        {
            try
            {
                EMailSender emailsender = new EMailSender(this, _optionen);
                return emailsender.ExecEmailQueueSend(listExemplare, pers);
            }
            catch (Exception e)
            {
                log.Error(e);
                return false;
            }
        }

        /// <summary>
        /// Builds the reminder in three parts: the salutation with name and mwEMailtext1, one line
        /// per case, and mwEMailtext2 after a newline. It is then sent to pers.eMail, with
        /// _optionen.Schulname also passed to the mail client.
        /// </summary>
        bool IMahnService.SendMail(List<MahnwesenObj> JobList, Person pers)
        {
            try
            {
                var emailBody = "";

                emailBody = GetPersonenAnredeData(emailBody, pers);
                emailBody = GetBodyData(JobList, emailBody);
                emailBody = emailBody + "\n" + _optionen.mwEMailtext2;

                var myClient = new myMailClient(_optionen);

                var retmsg = myClient.GetOrCreateEmailClient(emailBody, _optionen.Schulname, pers.eMail);

                // A non-empty message from the mail client means sending failed. It is shown to
                // the user and false is returned. An exception is logged and also returns
                // false.
                if (!string.IsNullOrEmpty(retmsg))
                {
                    _serviceInfoMsgRepo.SetInfoMessage(new InfoMsg(retmsg));
                    return false;
                }
            }
            catch (Exception ex)
            {
                log.Error("IMahnService.SendMail#rt", ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Picks mwEMailtext3 when Geschlecht is w or weiblich in any letter case, otherwise
        /// mwEMailtext4, then appends first name, last name and mwEMailtext1. Example: Geschlecht
        /// "W" gives text3 + Vorname + " " + Name + ",\n" + text1.
        /// </summary>
        private string GetPersonenAnredeData(string emailBody, Person pers)
        {
            if (pers.Geschlecht.ToLower() == "w" || pers.Geschlecht.ToLower() == "weiblich")
            {
                emailBody = emailBody + _optionen.mwEMailtext3;
            }
            else
            {
                emailBody = emailBody + _optionen.mwEMailtext4;
            }
            emailBody = emailBody + pers.Vorname + " ";
            emailBody = emailBody + pers.Name + ",\n";
            emailBody = emailBody + _optionen.mwEMailtext1;

            return emailBody;
        }

        /// <summary>
        /// Adds one line per case, starting with "- " and the first title, followed by optional
        /// parts switched on by the options. With all three switched on, a line reads like "-
        /// Titel, Id:E1, ISBN:978..., Preis:12,50 €".
        /// </summary>
        private string GetBodyData(List<MahnwesenObj> JobList, string emailBody)
        {
            emailBody = emailBody + "\n";
            foreach (var item in JobList)
            {
                emailBody = emailBody + "- " + item.Titel1;
                if (_optionen.mwIdLManzeigen)
                {
                    emailBody = emailBody + ", Id:" + item.ExemplarId;
                }
                if (_optionen.mwISBNanzeigen)
                {
                    emailBody = emailBody + ", ISBN:" + item.ISBN;
                }
                if (_optionen.mwPreisLManzeigen)
                {
                    emailBody = emailBody + ", Preis:" + AddEuroZeichen(item.Preis);
                }
                emailBody = emailBody + "\n";
            }

            return emailBody;
        }

        /// <summary>
        /// Appends " €" unless the text is empty or already contains the sign: "12,50" becomes
        /// "12,50 €", "12,50 €" stays unchanged, and null or "" gives "".
        /// </summary>
        private string AddEuroZeichen(string v)
        {
            if (string.IsNullOrEmpty(v))
            {
                return string.Empty;
            }

            if (v.Contains("€"))
            {
                return v;
            }
            return v + " €";
        }

        /// <summary>
        /// Writes each item's Status onto the case row with the same Id, stamps the edit time and
        /// saves after every row. Ids without a row are skipped. It returns true whenever it
        /// finishes, and exceptions propagate.
        /// </summary>
        bool IMahnService.UpdateStatusMahnVorgang(List<MahnwesenObj> listMahnwesenObjs)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                foreach (var item in listMahnwesenObjs)
                {
                    var tmp = context.BU_Mahnwesen.FirstOrDefault(i => i.id == item.Id);

                    if (tmp != null)
                    {
                        tmp.datumLetzteBearbeitung = DateTime.Now;
                        tmp.status = item.Status;

                        context.SaveChanges();
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Keeps the options for the mail methods and passes them on to the lernmittel service.
        /// </summary>
        public void SetOptionen(OptionenObj opt)
        {
            _optionen = opt;
            _serviceLernmittel.SetOptionen(opt);
        }

        /// <summary>
        /// updates der Mahnwesenobjekte wenn ein Schüler sein Exemplar bezahlt hat
        /// </summary>
        /// <param name="PersonId"></param>
        /// <param name="enuStatus"></param>
        /// <returns></returns>
        public bool UpdatePersonStatus(string PersonId, enuStatusMahnwesen enuStatus)
        {
            // für evtl zukünftige Sachen

            return false;
        }

        /// <summary>
        /// Draws each of the length characters independently from the 16 hex digits using the
        /// shared Random; seven characters give 16^7 = 268,435,456 possible values.
        /// </summary>
        private string RndStringID(int length)
        {
            const string chars = "0123456789ABCDEF";
            return new string(Enumerable.Repeat(chars, length)
              .Select(s => s[random.Next(s.Length)]).ToArray());
        }
    }
}
