/*
 * Loads a web page in a WinForms WebBrowser, reads a '~'-separated text record from it into the
 * title, author, publisher and price properties, and downloads a cover image named after the
 * cleaned ISBN into the save folder. GetWebPage blocks until the page is loaded, and
 * GetDocumentInfos then reads that same browser instance. GetDocumentInfos returns true only when
 * the image download succeeds. Errors are logged and turned into false rather than thrown.
 */
using InterfacesService;
using System;
using System.Net;
using System.Reflection;
using System.Windows.Forms;

namespace EFDBConnection.GetData
{
    public class InventoryServerLookup : IInventoryServerLookup
    {
        //Datapath
        string DataSavePath;
        string _Preis;
        string _Titel1;
        string _Titel2;
        string _Autor;
        string _Herausgeber;
        static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        string ISBN;//für das Speichern des Bildes.

        /// <summary>
        /// The browser is created on first use and kept for later page loads.
        /// </summary>
        WebBrowser WB1 = null;

        public InventoryServerLookup()
        {

        }

        public InventoryServerLookup(string u_mySchoolname, string u_DataSavePath)
        {
            mySchoolname = u_mySchoolname;
            DataSavePath = u_DataSavePath;
        }

        public string mySchoolname { get; set; }

        public string Preis { get => _Preis; set => _Preis = value; }
        public string Titel1 { get => _Titel1; set => _Titel1 = value; }
        public string Titel2 { get => _Titel2; set => _Titel2 = value; }
        public string Autor { get => _Autor; set => _Autor = value; }
        public string Herausgeber { get => _Herausgeber; set => _Herausgeber = value; }

        void GetWebPage(string tmpUrl)
        {
            try
            {
                if (WB1 == null)
                {
                    WB1 = new WebBrowser();
                }
                else
                {
                    Console.WriteLine("Webbrowser is not null!");
                }
                Application.DoEvents();
                WB1.Url = new Uri(tmpUrl);

                // This busy-waits while pumping the message queue, because WebBrowser only
                // advances through Windows messages. The call blocks until the page reports
                // Complete.
                while (WB1.ReadyState != WebBrowserReadyState.Complete)
                {
                    Application.DoEvents();
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        bool GetDocumentInfos()
        {
            try
            {
                foreach (HtmlElement Hfind in WB1.Document.All)
                {
                    try
                    {
                        //neue Version von ASV
                        string innertext = Hfind.InnerText;
                        if (innertext != null)
                        {
                            // The text is split on '~', fields 1 to 5 are read, and each field
                            // loses a fixed-length prefix. Too few parts or too short a field
                            // throws, which the inner catch turns into false. The loop therefore
                            // ends at the first element that has text.
                            string[] InArray = innertext.Split(new char[] { '~' });

                            Titel1 = InArray[1].Remove(0, 6);
                            Herausgeber = InArray[3].Remove(0, 7);
                            Autor = InArray[2].Remove(0, 6);
                            Preis = InArray[5].Remove(0, 6);

                            string ImageAdresse = InArray[4].Remove(0, 10);

                            // The result is false without a download attempt only when both the
                            // title and the image address come out empty.
                            if (Titel1 == string.Empty && ImageAdresse == string.Empty)
                                return false;

                            return DownloadImageFromUrl(ImageAdresse);
                        }
                    }
                    catch (Exception)
                    {
                        return false;
                    }
                }
                return false;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return false;
        }

        protected bool DownloadImageFromUrl(string webAddress)
        {
            try
            {
                WebClient webClient = new WebClient();
                // DataSavePath is joined to the file name by plain concatenation, so it has to end
                // in a separator.
                string filename = ClearISBN(ISBN) + ".jpg";

                webClient.DownloadFile(webAddress, this.DataSavePath + filename);

                Console.WriteLine("DownloadImageFromUrl erfolgreich!");
                return true;
            }
            catch (Exception ex)
            {
                log.Error(ex);

                Console.WriteLine("DownloadImageFromUrl." + ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Trims the value and removes '-', '.' and '/'. For example, " 978-3-12.345/6 " becomes
        /// "9783123456".
        /// </summary>
        public string ClearISBN(string ISBN)
        {
            ISBN = ISBN.Trim();
            ISBN = ISBN.Replace("-", "");
            ISBN = ISBN.Replace(".", "");
            ISBN = ISBN.Replace("/", "");
            return ISBN;
        }

    }
}
