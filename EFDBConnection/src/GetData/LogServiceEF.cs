/*
 * Writes application messages through one shared log4net logger and manages the Inventory.log file
 * it fills: checking its size, deleting it, and uploading its bytes through a service client.
 * LogToDelete is the shared state. It is set to true when the size limit is passed, after an
 * upload, or on a failure. It is set to false after a successful delete or when the file is
 * missing. The upload runs on a background task, so LogToDelete can still change after the sending
 * method has returned.
 */
using InterfacesService;
using log4net;
using System;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using InventoryBibliothek;
using InvClient;
using log4net.Appender;



using ServerEntities;


namespace EFDBConnection.GetData
{
    public class LogServiceEF : ILogService
    {
        /// <summary>
        /// Static, so every instance writes through the same logger and the same appenders.
        /// </summary>
        public static ILog log = LogManager
            .GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public LogServiceEF()
        {
        }

        public bool LogToDelete { get; set; }

        /// <summary>
        /// Returns true only when every appender closed and the file was deleted; any exception
        /// leaves LogToDelete true so the delete can be retried.
        /// </summary>
        public bool DeleteLogFile()
        {
            try
            {
                // Closing the appenders releases their handle on the log file; without this the
                // delete can fail while the file is held open.
                foreach (var item in log.Logger.Repository.GetAppenders())
                {
                    item.Close();
                }
                File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Inventory.log"));
            }
            catch (Exception)
            {
                LogToDelete = true;
                return false;
            }
            LogToDelete = false;
            return true;
        }


        /// <summary>
        /// Returns true only when the file exceeds 5000000 bytes. If the file cannot be read, for
        /// example because it does not exist, LogToDelete is set but the method returns false.
        /// </summary>
        public bool CheckLogFileSize()
        {
            try
            {
                var fi = new FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Inventory.log"));

                if (fi.Length > 5000000)
                {
                    LogToDelete = true;
                    return true;
                }
             }
            catch (Exception)
            {
                LogToDelete = true;
            }
            return false;   
        }

        public void SendFileToElnonix(OptionenObj optionen, IConfigurationService ics)
        {
            try
            {
                // Exceptions thrown inside the task are caught by ExecSendFiles itself; this catch
                // only sees failures while starting the task.
                Task.Run(() => ExecSendFiles(optionen, ics));
            }
            catch (Exception ex)
            {
                LogToDelete = true;
                log.Error(ex);
            }
        }

        void ExecSendFiles(OptionenObj optionen, IConfigurationService ics)
        {
            try
            {
                var path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\Inventory.log";
                try
                {
                    if (File.Exists(path))
                    {
                        // These header lines are logged before the file is read, so they are
                        // included in the uploaded content.
                        log.Info("***********************************************************************");
                        log.Info("Schulname:" + optionen.Schulname);
                        log.Info("Schulort:" + optionen.Ort);
                        log.Info("Schulemail:" + optionen.Email);
                        log.Info("***********************************************************************");
                        // FileShare.ReadWrite lets the file be opened while the log appenders
                        // still have it open for writing.
                        using (var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        {
                            var content = new byte[fs.Length];
                            int remainingBytes = (int)fs.Length;
                            int data = 0;
                            // Read may return fewer bytes than asked, so the loop continues from
                            // offset data. For a 10-byte file, a read of 6 is followed by a read
                            // of 4; a 0 return ends the loop early.
                            while (remainingBytes > 0)
                            {
                                int bytesRead = fs.Read(content, data, remainingBytes);
                                if (bytesRead == 0) break;
                                data += bytesRead;
                                remainingBytes -= bytesRead;
                            }
                            remainingBytes = content.Length;
                            var client = new ClientIdentification();
                            client.SchulName = optionen.Schulname;
                            client.pincodeeingabe = ics.GetPinCode();
                            client.TransferIdent = "FehlerProtokoll";
                            var service = new InvWCFSrvCommunication(client);
                            // The file name joins the cleaned school name, date and time, then
                            // "Fehlerprot.txt".
                            service.SendFehlerprotokollToElnonix(content, optionen, removeSonder(client.SchulName) + removeSonder(DateTime.Now.ToShortDateString()) + " " + removeSonder(DateTime.Now.ToLongTimeString()) + "Fehlerprot.txt");
                            LogToDelete = true;
                        }
                    }
                    else
                    {
                        log.Info("Log File not found...");
                        LogToDelete = false;
                    }
                }
                catch (FileNotFoundException ex)
                {
                    LogToDelete = true;
                    log.Error(ex.Message);
                }
            }
            catch (Exception ex)
            {
                LogToDelete = true;
                log.Error(ex);
            }
        }

        /// <summary>
        /// For example, "12:30:05" becomes "12-30-05" and "a.b/c" becomes "a-bc", so the text can
        /// be used in a file name.
        /// </summary>
        string removeSonder(string schulName)
        {
            return schulName.Replace(":","-").Replace(".", "-").Replace("/", "").Replace("\\", "").Replace("%", "");
        }

        public void WriteDebugLogContent(string msg)
        {
            log.Debug(msg);
        }

        public void WriteErrorLogContent(string msg)
        {
            log.Error(msg);
        }

        public void WriteErrorLogContent(Exception msg)
        {
            log.Error(msg);
        }

        public void WriteInfoLogContent(string msg)
        {
            log.Info(msg);
        }
    }
}
