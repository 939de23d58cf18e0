/*
 * Event data that carries one text message, the only payload GetFileContainer passes to its
 * MessageUsage subscribers while it cuts fragments.
 */
using System;

namespace InvClient
{
    public class GFCEventArgs : EventArgs
    {
        private string _nachricht;


        public GFCEventArgs(string u_nachricht)
        {
            this.Nachricht = u_nachricht;
        }
        public string Nachricht
        {
            get
            {
                return _nachricht;
            }
            set
            {
                _nachricht = value;
            }
        }
    }
}
