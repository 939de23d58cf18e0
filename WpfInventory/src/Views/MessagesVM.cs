/*
 * Collects info messages pushed by a message repository into a list for display, newest first. The
 * constructor subscribes to the repository event. Each event first raises WantToShowMessages. A
 * null message then clears the list; any other message gets an error icon from the picture
 * provider and is inserted at the top. A command bound to an image click empties the list and is
 * enabled only while the list holds entries.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;

using Business;
using WpfInventory.Common.Infrastructure;
using Entities;
using InterfacesService;
using System.Windows;

namespace WpfInventory.Views
{
    public class MessagesVM : ObservableObject
    {
        public event EventHandler WantToShowMessages;
        
        public MessagesVM(IInfoMsgRepository u_msgRepo, IPictureProvider ipp)
        {
            pictureProvider = ipp;
            msgRepo = u_msgRepo;
            msgRepo.newMessageReceived += NewMessageReceived;

            ListInfoMsg = new ObservableCollection<InfoMsg>();
        }

        private IInfoMsgRepository msgRepo;

        private IPictureProvider pictureProvider;

        public override void AnmeldenAnCommands()
        {
            
        }

        private void NewMessageReceived(object sender, InfoMsg e)
        {
            // Raised for every event, including the null one that clears the list.
            if (WantToShowMessages != null) { WantToShowMessages(this, new EventArgs());}
            // A null message is the signal to empty the list rather than add to it.
            if (e == null)
            { ListInfoMsg.Clear(); }
            else
            {
                e.ErrorIcon = pictureProvider.GetErrorIcons(e.FehlerArt);
                // Inserting at index 0 keeps the newest message first.
                ListInfoMsg.Insert(0, e);
            }
            RaisePropertyChanged(nameof(ListInfoMsg));
        }

        public ICommand ImageMouseUpCommand
        {
            // A new RelayCommand is built on each read; its CanExecute keeps the clear action
            // disabled while the list is empty.
            get { return new RelayCommand(ExecImageClick, canExecImageClick); }
        }

        #region Infrastructure


        private void ExecImageClick(object obj)
        {
            ListInfoMsg.Clear();
        }

        private bool canExecImageClick(object obj) { return ListInfoMsg.Count > 0; }

        int _MessageGridSelectedIndex;
        public int MessageGridSelectedIndex
        {
            get { return _MessageGridSelectedIndex; }
            set { _MessageGridSelectedIndex = value; }
        }

        InfoMsg _aktuelleMessage;
        public InfoMsg aktuelleMessage
        {
            get { return _aktuelleMessage; }
            set { _aktuelleMessage = value; }
        }


        ObservableCollection<InfoMsg> _listInfoMsg;
        public ObservableCollection<InfoMsg> ListInfoMsg
        {
            get { return _listInfoMsg;}
            set { _listInfoMsg = value;
            RaisePropertyChanged(nameof(ListInfoMsg));}
        }

        #endregion
    }
}
