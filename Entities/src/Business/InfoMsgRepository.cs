using System;
using System.Diagnostics;
using Business;
using Entities;

namespace InventoryBibliothek
{
    /// <summary>
    /// Passes each message to the subscribers (the message panel); a null message asks them to
    /// clear their list.
    /// </summary>
    public class InfoMsgRepository : IInfoMsgRepository
    {
        public event EventHandler<InfoMsg> newMessageReceived;

        public void SetInfoMessage(InfoMsg msg)
        {
            newMessageReceived?.Invoke(this, msg);
        }

        /// <summary>
        /// Without a message of its own the exception's text is posted as an error.
        /// </summary>
        public void SetInfoMessage(InfoMsg msg, Exception ex)
        {
            SetInfoMessage(msg ?? new InfoMsg(ex.Message, enumErrorIcons.Error));
        }

        public void ClearInfoList()
        {
            newMessageReceived?.Invoke(this, null);
        }

        public void OpenBrowserDefaultWithUrl(string url)
        {
            Process.Start(url);
        }
    }
}
