/*
 * Handles the dunning process for lent copies: lists a student's or teacher's loans from a query
 * given the current time, opens, updates, extends and closes dunning records, and sends reminder
 * mails. All database work goes through the shared BaseDBData, and mail settings come from the
 * OptionenObj, which SetOptionen can replace for later calls. GetMahnVorgangAlle combines the loan
 * query with GetMahnVorgangAktiv so callers get not-yet-opened candidates and open records
 * separately, and CloseVorgang then finishes chosen records inside one transaction. Teacher versus
 * student is decided by comparing against the exact runtime type Lehrer.
 */
using System;
using System.Collections.Generic;
using Business;
using InventoryBibliothek;
using EFEntities;
using InventoryDBLib;
using Entities;
using static InventoryDBLib.helper;
using ServerEntities;
using System.Data;
using InterfacesService;

namespace WpfInventory.Common.Services
{
    public class MahnService : IMahnService
    {
        BaseDBData b;
        IInfoMsgRepository _imr;
        /// <summary>
        /// Read at call time by both SendMail paths and the text helpers, so a SetOptionen call
        /// changes every mail built afterwards.
        /// </summary>
        OptionenObj _optionen;
        public MahnService(BaseDBData u_base, IInfoMsgRepository imr, OptionenObj OO)
        {
            b = u_base;
            _imr = imr;
            _optionen = OO;
        }
        /// <summary>
        /// Writes each item separately with no transaction and returns true once the loop ends; an
        /// exception from the database layer propagates and leaves the earlier items already
        /// updated. An empty list writes nothing.
        /// </summary>
        public bool UpdateStatusMahnVorgang(List<MahnwesenObj> listMahnwesenObjs)
        {
            foreach (var mahnwesenItem in listMahnwesenObjs)
            {
                b.db.updateDB_bu_Mahnwesen(mahnwesenItem);
            }
            return true;
        }

        /// <summary>
        /// Closes all given records in one transaction: any exception rolls back every item's
        /// writes, is passed to EM.ErrorHandling and makes the result false. The Status set on the
        /// passed objects is not reset after a rollback, so callers should reload rather than trust
        /// it when false comes back.
        /// </summary>
        public bool CloseVorgang(List<MahnwesenObj> listMahnwesenObjs, enumMahnwesenStatusFinishVorgang Vorgangart)
        {
            try
            {
                b.db._ExecQuery.TransactionBegin();
                foreach (var mahnwesenItem in listMahnwesenObjs)
                {
                    // Items with a null or empty Id are skipped entirely: no status change, no log
                    // entry, no copy update.
                    if (!string.IsNullOrEmpty(mahnwesenItem.Id))
                    {
                        // Set for every finish kind, including NurVorgangLMDeleteAktiv, whose row
                        // is deleted afterwards.
                        mahnwesenItem.Status = StatusMW.Closed_RueckgabeMW;
                        //MAhn-Vorgang ist in diesem Module nicht mehr möglich daher kann dieser abgeschlossen werden
                        b.db.updateDB_bu_Mahnwesen(mahnwesenItem);
                        // Finish kinds without a case here leave only the status update.
                        switch (Vorgangart)
                        {
                            case enumMahnwesenStatusFinishVorgang.WennNichtZurueckggegeben_CloseVorgang:
                                // The log entry comes first, then the copy row is updated with
                                // both dates set to now; all three closing cases keep this order
                                // and the 'U' code.
                                b.db.insertDB_BU_LOG_BU_INDI(mahnwesenItem.ExemplarId, 'U', mahnwesenItem.PersonID, VorgangLMVergabe.Ruckgabe_Vorgang_wg_MW_Abgeschlossen, true);
                                b.db.updateDB_BU_INDIAusgabe(mahnwesenItem.ExemplarId, "", 'N', 'N', 'U', 'N', DateTime.Now, DateTime.Now, 'N');
                                break;
                            case enumMahnwesenStatusFinishVorgang.BuchVerkauft_CloseVorgangDelete:
                                b.db.insertDB_BU_LOG_BU_INDI(mahnwesenItem.ExemplarId, 'U', mahnwesenItem.PersonID, VorgangLMVergabe.Ruckgabe_Vorgang_wg_Verkauf_Abgeschlossen, true);
                                // Differs from the not-returned case only in the log code and in
                                // passing 'J' instead of 'N' as the fourth character argument.
                                b.db.updateDB_BU_INDIAusgabe(mahnwesenItem.ExemplarId, "", 'N', 'J', 'U', 'N', DateTime.Now, DateTime.Now, 'N');
                                break;
                            case enumMahnwesenStatusFinishVorgang.BuchVerloren_CloseVorgangLostBook:
                                b.db.insertDB_BU_LOG_BU_INDI(mahnwesenItem.ExemplarId, 'U', mahnwesenItem.PersonID, VorgangLMVergabe.Ruckgabe_Vorgang_wg_Verloren, true);
                                // Here 'J' moves to the last argument while the fourth stays 'N'.
                                b.db.updateDB_BU_INDIAusgabe(mahnwesenItem.ExemplarId, "", 'N', 'N', 'U', 'N', DateTime.Now, DateTime.Now, 'J');
                                break;
                            case enumMahnwesenStatusFinishVorgang.NurVorgangLMDeleteAktiv:
                                // An Id that is not an integer, say "abc", leaves Idx at 0, so
                                // deleteDB_bu_Mahnwesen(0) is called; this case writes no log
                                // entry and no copy update.
                                int Idx = 0;
                                int.TryParse(mahnwesenItem.Id, out Idx);
                                b.db.deleteDB_bu_Mahnwesen(Idx);
                                break;
                        }
                    }

                }
                // Reached only after every item succeeded; the catch returns early, so true comes
                // only through this path.
                b.db._ExecQuery.TransactionCommit();

            }
            catch (Exception ex)
            {
                b.db._ExecQuery.TransactionRollBack();
                b.db.EM.ErrorHandling(ex, "ButtonEndVORGMW_Click CloseVorgang");
                return false;
            }
            return true;
        }

        public bool SendMail(List<Entities.MahnwesenObj> listMahnwesenObjs, Person pers)
        {
            // Builds a fresh logicMahnwesen from the current options on each call and forwards the
            // person's gender, mail address and names; status texts go to the console and the
            // boolean comes from sendMail.
            logicMahnwesen solmw = new logicMahnwesen(b.db, _optionen.mwMailadresse, _optionen.Schulname, _optionen.mwEMailtext1, _optionen.mwEMailtext2, _optionen.mwPreisLManzeigen, _optionen.mwadPostausgangsserver, _optionen.mwPort, _optionen.mwISBNanzeigen);
            solmw.EVESetStatusText += (s) =>
            {
                Console.WriteLine(s);
            };
            return solmw.sendMail(listMahnwesenObjs, pers.Geschlecht, pers.eMail, pers.Vorname, pers.Name);
        }

        public bool SendMail(List<Entities.Exemplar> listExemplare, Person pers)
        {
            // Hands this service and the current options to EMailSender; true is returned as soon
            // as ExecEmailQueueSend returns, and exceptions from it propagate.
            EMailSender EMSEnder = new EMailSender(this, _optionen);
            EMSEnder.ExecEmailQueueSend(listExemplare, pers);
            return true;
        }
        /// <summary>
        /// Salutation: a Geschlecht of "w" or "weiblich" in any case, e.g. "W", picks mwEMailtext3;
        /// anything else, an empty string included, picks mwEMailtext4. Then comes "Vorname Name,"
        /// with a newline, then mwEMailtext1. A null Geschlecht throws NullReferenceException.
        /// </summary>
        private string GetPersonenAnredeData(string emailBody, Person _pers)
        {
            if (_pers.Geschlecht.ToLower() == "w" || _pers.Geschlecht.ToLower() == "weiblich")
            {
                emailBody += _optionen.mwEMailtext3;
            }
            else
            {
                emailBody += _optionen.mwEMailtext4;
            }
            emailBody += _pers.Vorname + " ";
            emailBody += _pers.Name + ",\n";
            emailBody += _optionen.mwEMailtext1;
            return emailBody;
        }
        /// <summary>
        /// Appends a newline, then one line per item whose optional parts follow the Id, ISBN and
        /// price options; with only ISBN enabled, title "Mathe 5" and ISBN "123" give "- Mathe 5,
        /// ISBN:123" plus a newline.
        /// </summary>
        private string GetBodyData(List<MahnwesenObj> JobList, string emailBody)
        {
            emailBody += "\n";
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
                    emailBody = emailBody + ", Preis:" + item.Preis;
                }
                emailBody = emailBody + "\n";

            }

            return emailBody;
        }

        /// <summary>
        /// Returns the string produced by the database insert unchanged.
        /// </summary>
        public string OpenVorgangMahnwesen(MahnwesenObj mwo)
        {
            return b.db.insertDB_bu_Mahnwesen(mwo);
        }

        /// <summary>
        /// Moves the return date of every listed copy to the same DatumFrist, one update per copy
        /// without a transaction; true is returned once the loop ends.
        /// </summary>
        public bool FristVerlaengern(List<MahnwesenObj> listMahnwesenObjs, DateTime DatumFrist)
        {

            foreach (var mahnwesenItem in listMahnwesenObjs)
            {
                b.db.updateDB_BU_INDIRueckgabeDatumChange(mahnwesenItem.ExemplarId, DatumFrist);
            }
            return true;
        }

        public List<List<MahnwesenObj>> GetMahnVorgangAlle(Person AktuellePerson)
        {

            List<MahnwesenObj> list = new List<MahnwesenObj>();
            DataTable dt = null;
            // Exact type comparison: an instance of a subclass of Lehrer takes the student branch.
            bool isLehrer = AktuellePerson.GetType() == typeof(Lehrer);

            if (isLehrer)
            {
                // The person id goes into the third argument for teachers and the second for
                // students, the other slot being empty.
                dt = b.db.getDB_BU_INDIBooksGeliehenMitBestaMahn(DateTime.Now, string.Empty, AktuellePerson.Id);
            }
            else
            {
                dt = b.db.getDB_BU_INDIBooksGeliehenMitBestaMahn(DateTime.Now, AktuellePerson.Id, string.Empty);
            }
            foreach (DataRow item in dt.Rows)
            {
                MahnwesenObj newItem = MapMahnwesenObjDatarow(isLehrer, item);

                list.Add(newItem);
            }
            //Einträge, die bereits als aktive Vorgänge vorhanden sind, werden aus der Liste entfernt
            var existlist = GetMahnVorgangAktiv(AktuellePerson);

            // Each open record removes at most the first candidate with the same ExemplarId. The
            // break is required because removing from list while enumerating it would make the
            // next step throw InvalidOperationException. Example: candidates A, B, C and open
            // record B leave A, C.
            foreach (var item in existlist)
            {
                foreach (var item1 in list)
                {
                    if (item.ExemplarId == item1.ExemplarId)
                    {
                        list.Remove(item1);
                        break;
                    }
                }
            }
            // Index 0 holds candidates without an open record, index 1 the open records from
            // GetMahnVorgangAktiv.
            return new List<List<MahnwesenObj>>() { list, existlist };

        }

        /// <summary>
        /// Only the copy id, book id and person id are trimmed; the return date and price stay as
        /// text in the database's string form. The borrower column and isSchueler follow isLehrer.
        /// </summary>
        private MahnwesenObj MapMahnwesenObjDatarow(bool isLehrer, DataRow item)
        {
            MahnwesenObj newItem = new MahnwesenObj();
            newItem.ExemplarId = item["id"].ToString().Trim();
            newItem.RueckgabeAm = item["rueckdatum"].ToString();
            newItem.LernmittelID = item["buchid"].ToString().Trim();
            newItem.ISBN = item["isbnnr"].ToString();
            newItem.Titel1 = item["buchtitel1"].ToString();
            newItem.Titel2 = item["buchtitel2"].ToString();
            newItem.Preis = item["schuelerekpreis"].ToString();
            if (isLehrer)
            {
                newItem.PersonID = item["leihlehrerid"].ToString().Trim();
                newItem.isSchueler = false;
            }
            else
            {
                newItem.PersonID = item["leihschuelerid"].ToString().Trim();
                newItem.isSchueler = true;
            }

            return newItem;
        }

        /// <summary>
        /// Maps each open record of the person to a MahnwesenObj; PersonID is filled from MW_SCH_ID
        /// in both branches, and Id holds MW_ID as text, which CloseVorgang later parses for
        /// deletion.
        /// </summary>
        public List<MahnwesenObj> GetMahnVorgangAktiv(Person AktuellePerson)
        {
            bool isLehrer = AktuellePerson.GetType() == typeof(Lehrer);
            List<objMahnwesen> listOM = null;
            if (isLehrer)
            {
                listOM = b.db.getDB_VorgLehrerMahnwesenOBJnurAktive(AktuellePerson.Id);
            }
            else
            {
                listOM = b.db.getDB_VorgSchuelerMahnwesenOBJnurAktive(AktuellePerson.Id);
            }

            List<MahnwesenObj> List = new List<MahnwesenObj>();
            foreach (var item in listOM)
            {
                MahnwesenObj newItem = new MahnwesenObj();
                newItem.ExemplarId = item.MW_BU_INDI_ID;
                newItem.DatumAnlage = item.MW_DAT_ANLAGE;
                newItem.DatumBearbeitet = item.MW_DAT_BEARBEITET;
                newItem.Id = item.MW_ID.ToString();
                newItem.PersonID = item.MW_SCH_ID;
                newItem.Titel1 = item.Buchtitel1;
                newItem.Titel2 = item.Buchtitel2;
                newItem.Preis = item.Preis;
                newItem.Bemerkung = item.MW_BEMERKUNG;
                MapStatusMahnwesen(item, newItem);
                List.Add(newItem);
            }
            return List;
        }

        /// <summary>
        /// Translates member by member; any other value falls back to Mahnung1.
        /// </summary>
        private void MapStatusMahnwesen(objMahnwesen item, MahnwesenObj obj)
        {
            switch (item.MW_STATUS)
            {
                case enuStatusMahnwesen.nix:
                    obj.Status = StatusMW.nix;
                    break;
                case enuStatusMahnwesen.AutoVORG:
                    obj.Status = StatusMW.AutoVORG;
                    break;
                case enuStatusMahnwesen.Mahnung1:
                    obj.Status = StatusMW.Mahnung1;
                    break;
                case enuStatusMahnwesen.MahnungNot:
                    obj.Status = StatusMW.MahnungNot;
                    break;
                case enuStatusMahnwesen.ClosedAndInvStatusNotify:
                    obj.Status = StatusMW.ClosedAndInvStatusNotify;
                    break;
                case enuStatusMahnwesen.VerlustAnzeige:
                    obj.Status = StatusMW.VerlustAnzeige;
                    break;
                case enuStatusMahnwesen.Mahnung2:
                    obj.Status = StatusMW.Mahnung2;
                    break;
                case enuStatusMahnwesen.Closed_RueckgabeMW:
                    obj.Status = StatusMW.Closed_RueckgabeMW;
                    break;
                default:
                    obj.Status = StatusMW.Mahnung1;
                    break;
            }
        }

        /// <summary>
        /// The interface version returns void, so callers going through IMahnService cannot see
        /// whether the transaction failed; failures surface only through ErrorHandling.
        /// </summary>
        void IMahnService.CloseVorgang(List<MahnwesenObj> listMahnObjs, enumMahnwesenStatusFinishVorgang cbx)
        {
            this.CloseVorgang(listMahnObjs, cbx);
        }

        /// <summary>
        /// Replaces the options for later calls; a logicMahnwesen or EMailSender already built
        /// keeps the object it was given.
        /// </summary>
        public void SetOptionen(OptionenObj opt)
        {
            _optionen = opt;
        }

        public bool UpdatePersonStatus(string PersonId, InventoryBibliothek.helpers.enuStatusMahnwesen enuStatus)
        {
            return false;
        }

        /// <summary>
        /// Closes the record for a single copy id directly, outside any transaction and without a
        /// log entry.
        /// </summary>
        public void CloseVorgangSimple(string exemplarid)
        {
            b.db.updateDB_bu_MahnwesenCVsimple(exemplarid);
        }

        /// <summary>
        /// Same mapping as GetMahnVorgangAktiv, but reading the person's inactive records.
        /// </summary>
        public List<MahnwesenObj> GetMahnVorgangInAktiv(Person AktuellePerson)
        {
            bool isLehrer = AktuellePerson.GetType() == typeof(Lehrer);
            List<objMahnwesen> listOM = null;
            if (isLehrer)
            {
                listOM = b.db.getDB_VorgLehrerMahnwesenOBJnurInAktive(AktuellePerson.Id);
            }
            else
            {
                listOM = b.db.getDB_VorgSchuelerMahnwesenOBJnurInAktive(AktuellePerson.Id);
            }

            List<MahnwesenObj> List = new List<MahnwesenObj>();
            foreach (var item in listOM)
            {
                MahnwesenObj newItem = new MahnwesenObj();
                newItem.ExemplarId = item.MW_BU_INDI_ID;
                newItem.DatumAnlage = item.MW_DAT_ANLAGE;
                newItem.DatumBearbeitet = item.MW_DAT_BEARBEITET;
                newItem.Id = item.MW_ID.ToString();
                newItem.PersonID = item.MW_SCH_ID;
                newItem.Titel1 = item.Buchtitel1;
                newItem.Titel2 = item.Buchtitel2;
                newItem.Preis = item.Preis;
                newItem.Bemerkung = item.MW_BEMERKUNG;
                MapStatusMahnwesen(item, newItem);
                List.Add(newItem);
            }
            return List;
        }
    }
}
