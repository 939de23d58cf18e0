/*
 * Supplies the commands for the unlock dialog. Send checks that a PIN code was typed, records a
 * result code of 1 and closes the window held in MyWin. Look up opens the default browser through
 * the injected message service. Cancel records 0 and does not close anything. MyWin must be
 * assigned by the code that opens the window before Send can succeed with a PIN.
 */
using System.Windows;
using System.Windows.Input;
using Business;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views.Lizenz
{
    public class FreischaltenVM : ObservableObject
    {
        /// <summary>
        /// Injected message service; its only use here is opening the browser for the look-up
        /// command.
        /// </summary>
        private IInfoMsgRepository _serviceMsg;
        // Konstruktor
        public FreischaltenVM(IInfoMsgRepository imr)
        {
            _serviceMsg = imr;
        }
        public override void AnmeldenAnCommands()
        {

        }
        string _txtPinCode;
       public string txtPinCode
        {
            get { return _txtPinCode; }
           set { _txtPinCode = value;
                RaisePropertyChanged("txtPinCode");
            }
        }
		int _DialogResul;
		/// <summary>
		/// Result code: 1 after Send, 0 after Cancel, and 0 by default. Setting it raises no change
		/// notification.
		/// </summary>
		public int DialogResul
		{
			get { return _DialogResul; }
			set { _DialogResul = value;
                
			}
		}
		Window _myWin;
		/// <summary>
		/// Window that a successful Send closes; if it is still null when a PIN is present,
		/// ExecAbschicken throws.
		/// </summary>
		public Window MyWin
		{
            get { return _myWin; }
			set
			{
				_myWin = value;
				
			}
		}

		#region Abschicken /senden
		/// <summary>
		/// Each read builds a new RelayCommand; CanExecute is always true.
		/// </summary>
		public ICommand cmdabschicken
        {
            get { return new RelayCommand(ExecAbschicken, canExecAbschicken); }
        }

        private bool canExecAbschicken(object obj)
        {
            return true;
        }

        /// <summary>
        /// DialogResul becomes 1 even when the PIN is missing. A null or empty PIN shows a prompt
        /// and leaves the window open, so the user can enter one and try again.
        /// </summary>
        private void ExecAbschicken(object obj)
        {
            DialogResul = 1;
            if (!string.IsNullOrEmpty(_txtPinCode))
            {
                var InventoryServerLookup = new EFDBConnection.GetData.InventoryServerLookup("_optionen.Schulname", "_configurationDatabase.folderPicturesLM");
                MyWin.Close();
            }
            else
            {
                MessageBox.Show("Bitte Pin-Code eingeben!");
            }
        }
        #endregion
        #region Nachschlagen
        public ICommand cmdnachschlagen
        {
            get { return new RelayCommand(ExecNachschlagen, canExecNachschlagen); }
        }

        private bool canExecNachschlagen(object obj)
        {
            return true;
        }

        private void ExecNachschlagen(object obj)
        {
            _serviceMsg.OpenBrowserDefaultWithUrl("https://lernmittel-portal.example/");
        }
        #endregion
        #region Abbrechen
        public ICommand cmdabbrechen
        {
            get { return new RelayCommand(ExecAbbrechen, canExecAbbrechen); }
        }

        private bool canExecAbbrechen(object obj)
        {
            return true;
        }

        /// <summary>
        /// Only records 0; closing the window is left to the view.
        /// </summary>
        private void ExecAbbrechen(object obj)
        {
            DialogResul = 0;
        }
        #endregion
        #region Methoden
        #endregion
    }
}
