using System;
using Entities;

namespace Business
{
    /// <summary>
    /// Status messages of the program: services post them, the message panel shows them.
    /// (Kept beside InfoMsg: the library that names it is below this project.)
    /// </summary>
    public interface IInfoMsgRepository
    {
        event EventHandler<InfoMsg> newMessageReceived;
        void SetInfoMessage(InfoMsg msg);
        void SetInfoMessage(InfoMsg msg, Exception ex);
        void ClearInfoList();
        void OpenBrowserDefaultWithUrl(string url);
    }
}
