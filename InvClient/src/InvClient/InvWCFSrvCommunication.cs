/*
 * Client side of the calls to the WCF service: version query, chunked upload of an error log,
 * licensing with a processor ID, book lookup by ISBN, and sending a book's cover. Every call opens
 * its own Service1Client in a using block. The version query and the cover call wrap an
 * InfoContainer that helpers serializes and encrypts, and they decrypt the reply the same way. The
 * ClientIdentification given to the constructor is reused by most calls and altered by
 * GetNewVersionInventory. Failures are logged and mostly turned into null, false or an error
 * container.
 */
using InvClient.ServiceReference2;
using InventoryBibliothek;

using log4net;

using ServerEntities;

using System;
using System.Collections.Generic;

using System.Data;
using System.Linq;
using System.Management;

using System.Media;
using System.Reflection;
using System.ServiceModel;
using System.Threading;
using System.Windows;

namespace InvClient
{
    /// <summary>
    /// eher ein statisches Klasse, da fast immer nur eine Fnktion ausgeführt wird
    /// </summary>
    public class InvWCFSrvCommunication
    {
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        ClientIdentification _cli;

        public InvWCFSrvCommunication(ClientIdentification cic)
        {
            _cli = cic;
        }

        /// <summary>
        /// Sends the version number to the service and returns the messages of its reply. The
        /// number is written into _cli.CPUIdent, and that change stays on the shared identification
        /// used by later calls. Null comes back when the service replies null or any step throws; a
        /// reply whose msg list is null also ends in null, since the List constructor throws on it.
        /// </summary>
        public List<string> GetNewVersionInventory(string speicherpfad, int version)
        {
            try
            {
                using (Service1Client c = new Service1Client())
                {
                    InfoContainer ic = new InfoContainer() { bc = null };
                    _cli.CPUIdent = version.ToString();
                    ic.cic = _cli;

                    byte[] encrypedArray = helpers.encryptArray(helpers.GetByteStreamIC2(ic));
                    byte[] b = c.NewVersionInventoryExistsMSGb(encrypedArray);
                    if (b != null)
                    {
                        InfoContainer ico = helpers.GetICFromByteStream2(helpers.decryptArray(b));
                        return new List<string>(ico.msg);
                    }
                }
            }
            catch (Exception x)
            {
                log.Error(x);
            }
            return null;
        }

        /// <summary>
        /// Uploads the given bytes as a file in 30000-byte fragments, opening a fresh client per
        /// fragment. The first fragment the service rejects shows a message box and ends the upload
        /// with false. Any exception is logged, shown and also gives false.
        /// </summary>
        public bool SendFehlerprotokollToElnonix(byte[] fileFehlerlog, OptionenObj optionen, string filename)
        {
            try
            {
                GetFileContainer gf = new GetFileContainer(filename, fileFehlerlog);
                gf.MessageUsage += new EventHandler<GFCEventArgs>(senderMessage);

                for (int d = 0; d < gf.blocksInt; d++)
                {
                    using (Service1Client srv = new Service1Client())
                    {
                        FileContainer fce = gf.GetFileContainerFragment(d);
                        if (!srv.SetUploadFile(_cli, fce))
                        {
                            System.Windows.MessageBox.Show("Fehler beim senden der Protokolldatei!");
                            return false;
                        }

                    }
                }
                return true;
            }
            catch (Exception x)
            {
                log.Error(x);
                System.Windows.MessageBox.Show("Fehler beim versenden der Datei!");
            }
            return false;
        }

        private void senderMessage(object sender, GFCEventArgs e)
        {
        }


        #region Anmeldung, Lizenzverwaltung

        /// <summary>
        /// Die Funktion fragt nach, ob die App registriert ist oder eine Anmeldung erfolgen muss.
        /// Wenn die Funktion null liefert, konnte die Lizenzierung nicht ausgeführt werden, z.B. weil der Server nicht erreichbar ist.
        /// </summary>
        /// <returns>Lizenzdaten oder null</returns>
        public LicenseContainer DoLicensing(ClientIdentification cic)
        {
            // Writes the processor ID into cic before asking the service, so the request carries
            // whatever cpuID returned. The inner catches cover the service call itself, with a
            // separate caption when the endpoint can't be reached; the outer one covers reading
            // the ID and creating or disposing the client. Every failure, and a null license, ends
            // in the final return null.
            try
            {
                getFurtherClientInformations(cic);

                using (Service1Client srv = new Service1Client())
                {
                    try
                    {
                        LicenseContainer lic = srv.DoLicensing(cic);
                        if (lic != null)
                        {
                            return lic;
                        }
                    }
                    catch (EndpointNotFoundException x)
                    {
                        log.Error(x);
                        System.Windows.MessageBox.Show(x.Message, "Kein Server gefunden!\n");
                    }
                    catch (Exception x)
                    {
                        log.Error(x);
                        System.Windows.MessageBox.Show(x.Message);
                    }
                }
            }
            catch (Exception x)
            {
                log.Error(x);
                System.Windows.MessageBox.Show(x.Message);
            }

            return null;
        }
        private void getFurtherClientInformations(ClientIdentification cic)
        {
            cic.CPUIdent = cpuID();
        }

        /// <summary>
        /// Return a hardware identifier
        /// </summary>
        /// <returns></returns>
        private String cpuID()
        {
            string cpuID = string.Empty;
            try
            {
                // Reads Win32_Processor through WMI and returns the ProcessorId of the first
                // instance only; break ends the loop after it. Any failure, including a null
                // property value, is logged and leaves the empty string.
                ManagementClass mc = new ManagementClass("win32_processor");
                ManagementObjectCollection moc = mc.GetInstances();
                foreach (ManagementObject mo in moc)
                {
                    if (cpuID == "")
                    {
                        //Get only the first CPU's ID
                        cpuID = mo.Properties["processorID"].Value.ToString();
                        break;
                    }
                }
            }
            catch (Exception x)
            {
                log.Error(x);
            }
            return cpuID;
        }


        #endregion

        #region ISBN Erfassung


        /// <summary>
        /// Looks a book up by cleaned ISBN, adding the title to the query when one is given. An
        /// empty ISBN returns an empty container without a call, and a null reply returns null. A
        /// CommunicationException returns a container with Titel "Fehler" and the message in
        /// Titel2; other exceptions reach the caller. Only the seven copied fields of the reply are
        /// kept.
        /// </summary>
        public BookContainer DoISBNgetBookTi(string isbn, string Title1)
        {
            try
            {
                if (string.IsNullOrEmpty(isbn))
                {
                    return new BookContainer();
                }
                string isbnCleared = ClearISBN(isbn);
                using (Service1Client srv = new Service1Client())
                {
                    BookContainer bc;

                    if (!string.IsNullOrEmpty(Title1))
                    {

                        bc = srv.GetBookWithISBNTi(_cli, isbnCleared, Title1);
                    }
                    else
                    {
                        bc = srv.GetBookWithISBN(_cli, isbnCleared);
                    }
                    if (bc != null)
                    {
                        return new BookContainer()
                        {
                            Image = bc.Image,
                            Preis = bc.Preis,
                            Verlag = bc.Verlag,
                            Autor = bc.Autor,
                            ISBN = bc.ISBN,
                            Titel = bc.Titel,
                            Titel2 = bc.Titel2
                        };
                    }
                    else
                    {
                        return null;
                    }
                }
            }
            catch (CommunicationException x)
            {
                log.Error(x);
                return new BookContainer() { Titel = "Fehler", Titel2 = x.Message };
            }
        }

        public void DoISBNIconDelete(Entities.Lernmittel lm)
        {
            try
            {
                // The send runs on a new thread so the caller returns at once. This catch covers
                // only starting the thread; errors inside it are logged by DoISBNIconDeleteExec.
                // The thread is not a background thread, so it keeps the process alive until it
                // ends.
                Thread t = new Thread(DoISBNIconDeleteExec);
                t.Start(lm);
            }            
            catch (Exception x)
            {
                log.Error(x);
            }
        }

        private void DoISBNIconDeleteExec(object lmo)
        {
            try
            {
                Entities.Lernmittel lm = (Entities.Lernmittel)lmo;
                using (Service1Client srv = new Service1Client())
                {
                    BookContainer bc = new BookContainer();
                    bc.ISBN = lm.ISBN;
                    bc.Titel = lm.Titel1;
                    // The cover bitmap goes as bytes together with ISBN and title, wrapped with
                    // _cli, then serialized and encrypted like the version query.
                    byte[] b = helpers.BitmapImage2Array(lm.CoverLernmittel);
                    bc.Image = b;
                    byte[] infoContainerArray = helpers.encryptArray(helpers.GetByteStreamIC2(new InfoContainer() { bc = bc, cic = _cli }));
                    byte[] val = srv.InfoSRVUni(infoContainerArray);
                    if (val != null)
                    {
                        InfoContainer ic = helpers.GetICFromByteStream2(helpers.decryptArray(val));
                    }
                }
            }
            catch (Exception x)
            {
                log.Error(x);
            }
        }

        #endregion

        #region Zufallszahl  RndStringID    

        static Random random = new Random();
        /// <summary>
        /// Builds a string of length characters, each drawn from the 36 digits and upper-case
        /// letters with the shared Random. RndStringID(6) gives six such characters, 0 gives an
        /// empty string, and a negative length makes Enumerable.Repeat throw.
        /// </summary>
        public static string RndStringID(int length)
        {
            return new string(Enumerable.Repeat("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", length).Select(s => s[random.Next(s.Length)]).ToArray());
        }

        #endregion

        #region alle '-' löschen - ISBN ISSN DOI

        /// <summary>
        /// Trims, then strips '-', '.' and '/': " 978-3-16-148410-0 " becomes "9783161484100". A
        /// null argument throws, which DoISBNgetBookTi avoids by checking first.
        /// </summary>
        public string ClearISBN(string ISBN)
        {
            ISBN = ISBN.Trim();
            ISBN = ISBN.Replace("-", "");
            ISBN = ISBN.Replace(".", "");
            ISBN = ISBN.Replace("/", "");
            return ISBN;
        }

        #endregion

    }
}
