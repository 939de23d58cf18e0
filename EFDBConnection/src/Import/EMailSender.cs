using System.Collections.Generic;

using EFEntities;

using Entities;
using InventoryBibliothek;
using InterfacesService;

namespace EFDBConnection.Import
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
		/// With an invalid address, only the person's status is set to UngueltigeMailAdresse and
		/// nothing is sent. Otherwise the body is the salutation, then the item list, then
		/// mwEMailtext2. The person is held in a field, so one instance serves one call at a time.
		/// True when the mail went out (the mail client answered with no message).
		/// </summary>
		public bool ExecEmailQueueSend(List<Exemplar> u_JobList, Person person)
		{
			_pers = person;

			if (!helpers.isEMailValid(_pers.eMail))
			{
				mahnService.UpdatePersonStatus(_pers.Id, helpers.enuStatusMahnwesen.UngueltigeMailAdresse);
				return false;
			}
			else
			{
				string emailBody = "";
				emailBody = GetPersonenAnredeData(emailBody);
				emailBody = GetBodyData(u_JobList, emailBody);
				emailBody = emailBody + "\r\n\r\n" + _optionen.mwEMailtext2;

				myMailClient myMC = new myMailClient(_optionen);
				return string.IsNullOrEmpty(myMC.GetOrCreateEmailClient(emailBody, _optionen.Schulname, _pers.eMail));
			}
		}

		/// <summary>
		/// Geschlecht must not be null. "w" or "weiblich" in any case selects mwEMailtext3; every
		/// other value selects mwEMailtext4. Example: "&lt;text3&gt; Anna
		/// Muster,\r\n\r\n&lt;text1&gt;".
		/// </summary>
		private string GetPersonenAnredeData(string emailBody)
		{
			//---------------------------------------------------------------
			// Schülerdaten einfügen
			if (_pers.Geschlecht.ToLower() == "w" || _pers.Geschlecht.ToLower() == "weiblich")
				emailBody = emailBody + _optionen.mwEMailtext3 + " ";
			else
				emailBody = emailBody + _optionen.mwEMailtext4 + " ";

			emailBody = emailBody + _pers.Vorname + " ";
			emailBody = emailBody + _pers.Name + ",";
			emailBody += "\r\n\r\n";

			emailBody += _optionen.mwEMailtext1;
			return emailBody;
		}

		/// <summary>
		/// Writes one line per item: "- Titel", followed by the enabled fields in the fixed order
		/// Id, ISBN, Zustand, Preis. An empty list adds only the leading line break.
		/// </summary>
		private string GetBodyData(List<Exemplar> JobList, string emailBody)
		{
			emailBody += "\n";

			foreach (Exemplar ex in JobList)
			{
				emailBody = emailBody + "- " + ex.Titel;

				if (_optionen.mwIdLManzeigen)
				{
					emailBody = emailBody + ", Id:" + ex.IdExemplar;
				}

				if (_optionen.mwISBNanzeigen)
				{
					emailBody = emailBody + ", ISBN:" + ex.ISBN;
				}

				if (_optionen.mwZustandLManzeigen)
				{
					emailBody = emailBody + ", Zustand:" + ex.Zustand;
				}

				if (_optionen.mwPreisLManzeigen)
				{
					emailBody = emailBody + ", Preis:" + ex.AktuellerPreis;
				}

				emailBody += "\n";
			}

			return emailBody;
		}

		private void GetStatusSendingMail(helpers.enuStatusMahnwesen status)
		{
			mahnService.UpdatePersonStatus(_pers.Id, status);
		}
	}
}
