using InterfacesService;
using System;
using System.Windows;
using System.Reflection;

namespace EFDBConnection.GetData
{
	/// <summary>
	///  Verläuft die Kommunikation mit dem Anwender zwingend über ein Userinterface, so bezeichnet man diese als modal. 
	///  Das bedeutet, der Anwender ist gezwungen, zunächst eine Aktion in diesem UI abzuschließen, 
	///  bevor er fortfahren kann. Dies kann in einer anderen Anwendung, einem anderen angezeigten Fenster und einem Dialog sein.
	///  Die Realisierung eines modalen Dialogs innerhalb einer Anwendung geschieht in der Regel über Fenster
	///  </summary>
	public class ModalDialogServiceEF : IDialogService
	{
		private static log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		/// <summary>
		/// Maps the interface button choice to the WPF button set. Any value not listed here falls
		/// back to a single OK button.
		/// </summary>
		static MessageBoxButton GetButton(DialogButton button)
		{
			switch (button)
			{
				case DialogButton.OK:
					return MessageBoxButton.OK;
				case DialogButton.OKCancel:
					return MessageBoxButton.OKCancel;
				case DialogButton.YesNo:
					return MessageBoxButton.YesNo;
				case DialogButton.YesNoCancel:
					return MessageBoxButton.YesNoCancel;
			}

			return MessageBoxButton.OK;
		}

		/// <summary>
		/// Values not listed fall back to the error icon. In WPF, Error, Hand and Stop are the same
		/// value, as are Asterisk and Information, and Exclamation and Warning, so each group shows
		/// the same icon.
		/// </summary>
		static MessageBoxImage GetImage(DialogImage image)
		{
			switch (image)
			{
				case DialogImage.Asterisk:
					return MessageBoxImage.Asterisk;
				case DialogImage.Error:
					return MessageBoxImage.Error;
				case DialogImage.Exclamation:
					return MessageBoxImage.Exclamation;
				case DialogImage.Hand:
					return MessageBoxImage.Hand;
				case DialogImage.Information:
					return MessageBoxImage.Information;
				case DialogImage.None:
					return MessageBoxImage.None;
				case DialogImage.Question:
					return MessageBoxImage.Question;
				case DialogImage.Stop:
					return MessageBoxImage.Stop;
				case DialogImage.Warning:
					return MessageBoxImage.Warning;
			}

			return MessageBoxImage.Error;
		}

		/// <summary>
		/// Any result not listed is reported as No, so callers testing for Yes or OK treat it as a
		/// refusal.
		/// </summary>
		static DialogResponse GetResponse(MessageBoxResult result)
		{
			switch (result)
			{
				case MessageBoxResult.Cancel:
					return DialogResponse.Cancel;
				case MessageBoxResult.No:
					return DialogResponse.No;
				case MessageBoxResult.None:
					return DialogResponse.None;
				case MessageBoxResult.OK:
					return DialogResponse.OK;
				case MessageBoxResult.Yes:
					return DialogResponse.Yes;
			}

			return DialogResponse.No;
		}

		#region IDialogService Members

		/// <summary>
		/// Logs before the blocking call, so the entry is written even while the box stays open.
		/// Always returns OK, since only an OK button is offered.
		/// </summary>
		public DialogResponse ShowException(string message, DialogImage image = DialogImage.Error)
		{
			log.Error(message);

			MessageBox.Show(message, Resource1.Error, MessageBoxButton.OK, GetImage(image));

			return DialogResponse.OK;
		}

		/// <summary>
		/// The log gets the whole exception object, but the box shows only its Message.
		/// </summary>
		public DialogResponse ShowException(Exception ex, DialogImage image = DialogImage.Error)
		{
			log.Error(ex);

			MessageBox.Show(ex.Message, Resource1.Error, MessageBoxButton.OK, GetImage(image));

			return DialogResponse.OK;
		}
		/// <summary>
		/// Logged only at Debug level. The user's answer is translated back into a DialogResponse.
		/// </summary>
		public DialogResponse ShowMessage(string message, string caption, DialogButton button, DialogImage image)
		{
			log.Debug(message);

			return GetResponse(MessageBox.Show(message, caption, GetButton(button), GetImage(image)));
		}

		#endregion
	}
}
