/*
 * Sends a plain text email over SMTP with STARTTLS using the server, port, address and password
 * from an OptionenObj, and returns a status text instead of throwing. Incomplete settings fall
 * back to built-in defaults, the sender can be copied in, and any send error is logged and
 * returned as the text.
 */
using log4net;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;
using System;
using System.Reflection;
using InventoryBibliothek;

namespace EFDBConnection.Import
{
    class myMailClient
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        readonly OptionenObj _optionen;
        public myMailClient(OptionenObj Optionen)
        {
            _optionen = Optionen;
        }


        /// <summary>
        /// Returns an empty string when the settings are complete and sending succeeds, the
        /// fallback notice when the defaults were used, and the exception message when sending
        /// fails, which overrides any earlier text.
        /// </summary>
        public string GetOrCreateEmailClient(string mailMessage, string mailTitle, string mailTo)
        {
            string responseStr = string.Empty;

            if (_optionen == null) { responseStr = "Unexpected Error in Configuration!"; }

            // A null options object or a non-numeric port leaves port at 0, which triggers the
            // fallback below, so the configuration error text set above is replaced by the
            // fallback notice.
            int.TryParse(_optionen?.mwPort, out int port);
            string postausgangServer = _optionen?.mwadPostausgangsserver;
            string userEmail = _optionen?.mwMailadresse;
            string password = _optionen?.mwPasswort;
            string returnServer = _optionen?.mwMailadresse;


            if (port == 0 || string.IsNullOrEmpty(postausgangServer) || string.IsNullOrEmpty(userEmail) || string.IsNullOrEmpty(password))
            {
                port = 587;
                postausgangServer = "smtp.strato.de";
                userEmail = "reminder@mailer.example";
                password = "<SMTP_PASSWORD>";
                returnServer = "reminder@mailer.example";
                responseStr = "Fehler: Der Postausgangsserver ist nicht konfiguriert! (siehe Optionen)\n Standardeinstellungen werden verwendet";
            }


            MimeMessage message = new MimeMessage();
            message.From.Add(new MailboxAddress(returnServer, returnServer));
            message.To.Add(new MailboxAddress(mailTo, mailTo));


            // Only an explicit true adds the sender as Cc; null options or false skip it.
            if (_optionen?.mwSendEMailBack == true)
            {
                message.Cc.Add(new MailboxAddress(returnServer, returnServer));
            }

            try
            {

                message.Subject = mailTitle;
                message.Body = new TextPart("plain") { Text = mailMessage };

                using (var client = new SmtpClient())
                {
                    client.Connect(postausgangServer, port, SecureSocketOptions.StartTls);
                    client.Authenticate(userEmail, password);
                    client.Send(message);

                    // Disconnect(true) ends the session cleanly before closing; the using block
                    // disposes the client even when Send throws.
                    client.Disconnect(true);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);

                responseStr = ex.Message;

            }

            return responseStr;

        }
    }
}
