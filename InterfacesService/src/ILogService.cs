/*
 * Declares deleting and size checks of the log file, sending it with the options and configuration
 * service, and a LogToDelete flag.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ILogService
    {
        bool DeleteLogFile();
        void SendFileToElnonix(InventoryBibliothek.OptionenObj optionen, IConfigurationService ics);
        bool CheckLogFileSize();
        bool LogToDelete { get; set; }
    }
}
