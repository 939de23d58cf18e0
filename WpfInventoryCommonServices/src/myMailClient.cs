/*
 * Sends one plain-text message over SMTP with MailKit, using STARTTLS and taking the server, port,
 * account and password from OptionenObj.
 */
using System;
using Entities;
using InventoryBibliothek;
using InterfacesService;
using static InventoryBibliothek.helpers;
using MimeKit;
using MailKit.Net.Smtp;

namespace WpfInventory.Common.Services
{
    internal class myMailClient
    {
        private SmtpClient _smtpclnt;
        private readonly OptionenObj _optionen;

        public myMailClient(OptionenObj Optionen)
        {
            _optionen = Optionen;
        }

        public SmtpClient GetOrCreateEmailClient(string mailMessage, string mailTitle, string mailTo)
        {
            if (_smtpclnt == null)
            {
                // If mwPort does not parse, parsedPort stays 0.
                Int32.TryParse(_optionen.mwPort, out int parsedPort);
                var serverAddress = _optionen.mwadPostausgangsserver;
                var TheUserEmail = _optionen.mwMailadresse;
                var password = _optionen.mwPasswort;
                var fromMailAddress = _optionen.mwMailadresse;

                var message = new MimeMessage();
                // Sender and recipient both use their address as the display name. EMailSender
                // passes Schulname as mailTitle, so the subject reads "Schulname: Lernmittel
                // Information".
                message.From.Add(new MailboxAddress(fromMailAddress, fromMailAddress));
                message.To.Add(new MailboxAddress(mailTo, mailTo));
                message.Subject = mailTitle + ": Lernmittel Information";
                message.Body = new TextPart("plain")
                {
                    Text = mailMessage
                };

                // The client is disposed after sending. Failures to connect, authenticate or send
                // throw out of this method to the caller.
                using (var client = new SmtpClient())
                {
                    client.Connect(serverAddress, parsedPort, MailKit.Security.SecureSocketOptions.StartTls);
                    client.Authenticate(TheUserEmail, password);

                    client.Send(message);
                    client.Disconnect(true);
                }

            }
            return _smtpclnt;
        }
    }
}
