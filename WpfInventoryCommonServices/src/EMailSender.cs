/*
 * Builds a plain-text mail for one person that lists their items, then hands it to myMailClient to
 * send. If the address fails the format check, the mail is not sent and ErrorInEMailAdresse is
 * recorded through IMahnService. The body is put together in this order: a salutation chosen by
 * Geschlecht, the names, mwEMailtext1, one line per item, then mwEMailtext2. ExecEmailQueueSend
 * stores the person in _pers, and the helper methods read it from there.
 */
using System;
using System.Net.Mail;
using System.Collections.Generic;
using Entities;
using InventoryBibliothek;
using InterfacesService;
using System.Text.RegularExpressions;
using static InventoryBibliothek.helpers;

namespace WpfInventory.Common.Services
{
    public class EMailSender
    {
        private readonly OptionenObj _optionen;
        private readonly IMahnService mahnService;
        private Person _pers;

        public EMailSender(IMahnService ims, OptionenObj Optionen)
        {
            mahnService = ims;
            _optionen = Optionen;
        }

        /// <summary>
        /// Sending happens synchronously inside GetOrCreateEmailClient; errors from connecting or
        /// sending are not caught here and reach the caller.
        /// </summary>
        public void ExecEmailQueueSend(List<Exemplar> u_JobList, Person person)
        {
            _pers = person;

            if (checkEmailIsValid(_pers.eMail))
            {
                string emailBody = "";
                emailBody = GetPersonenAnredeData(emailBody);
                emailBody = GetBodyData(u_JobList, emailBody);
                emailBody += "\n" + _optionen.mwEMailtext2;
                myMailClient client = new myMailClient(_optionen);
                client.GetOrCreateEmailClient(emailBody, _optionen.Schulname, _pers.eMail);
            }
            else
            {
                mahnService.UpdatePersonStatus(_pers.Id, enuStatusMahnwesen.ErrorInEMailAdresse);
                return;
            }
        }

        private string GetPersonenAnredeData(string emailBody)
        {
            // Only "w" or "weiblich", in any letter case, selects mwEMailtext3; every other value,
            // such as "m", selects mwEMailtext4. A null Geschlecht throws at ToLower.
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
        /// Each item becomes one line such as "- Titel, Id:42, ISBN:..." Optional fields always
        /// appear in the order Id, ISBN, Zustand, Preis, each controlled by its own options flag.
        /// An empty list adds only the leading newline.
        /// </summary>
        private string GetBodyData(List<Exemplar> JobList, string emailBody)
        {
            emailBody += "\n";

            foreach (Exemplar l in JobList)
            {

                emailBody += "- " + l.Titel;
                if (_optionen.mwIdLManzeigen)
                {
                    emailBody += ", Id:" + l.IdExemplar;
                }
                if (_optionen.mwISBNanzeigen)
                {
                    emailBody += ", ISBN:" + l.ISBN;
                }
                if (_optionen.mwZustandLManzeigen)
                {
                    emailBody += ", Zustand:" + l.Zustand.ToString();
                }
                if (_optionen.mwPreisLManzeigen)
                {
                    emailBody += ", Preis:" + l.AktuellerPreis;
                }
                emailBody += "\n";

            }
            return emailBody;
        }

        public bool checkEmailIsValid(string mail)
        {
            if (string.IsNullOrEmpty(mail))
            {
                return false;
            }
            return System.Text.RegularExpressions.Regex.IsMatch(mail,
                @"^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$");
        }

        private void GetStatusSendingMail(enuStatusMahnwesen status)
        {
            mahnService.UpdatePersonStatus(_pers.Id, status);
        }
    }
}
