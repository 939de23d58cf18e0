/*
 * Looks up book data for an ISBN by reading text from a page that a hosted WinForms WebBrowser has
 * loaded, and copies the parsed values into a Lernmittel. GetWebPage loads a URL into WB1 and
 * pumps messages until loading completes. StartISBNLookup then calls AskHerbert, which parses the
 * page already in WB1 through GetDocumentInfos. A successful parse fills the Titel1, Herausgeber,
 * Autor and Preis properties and downloads the cover image into DataSavePath under the cleaned
 * ISBN. Dispose releases WB1.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Reflection;
using System.Net;
using Entities;


namespace WpfInventory.Common.Services
{
    public class InventoryServerLookup : IDisposable
    {
        /// <summary>
        /// Used by plain string concatenation with the file name, so it has to end with a directory
        /// separator to name a file inside that folder.
        /// </summary>
        private string DataSavePath;
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        public InventoryServerLookup(string u_mySchoolname, string u_DataSavePath)
        {
            mySchoolname = u_mySchoolname;
            DataSavePath = u_DataSavePath;
        }
        
        public string mySchoolname { get; set; }

        private string _Preis;
        public string Preis
        {
            get { return _Preis; }
            set { _Preis = value; }
        }

        private string _Titel1;
        public string Titel1
        {
            get { return _Titel1; }
            set { _Titel1 = value; }
        }

        private string _Titel2;
        public string Titel2
        {
            get { return _Titel2; }
            set { _Titel2 = value; }
        }

        private string _Autor;
        public string Autor
        {
            get { return _Autor; }
            set { _Autor = value; }
        }

        private string _Herausgeber;
        public string Herausgeber
        {
            get { return _Herausgeber; }
            set { _Herausgeber = value; }
        }

        /// <summary>
        /// Set by AskHerbert before parsing and read later by DownloadImageFromUrl to build the
        /// image file name, so a lookup must pass through AskHerbert first.
        /// </summary>
        private string ISBN;
        /// <summary>
        /// Created lazily by GetWebPage and kept for later calls, so several loads reuse one
        /// browser until Dispose.
        /// </summary>
        private WebBrowser WB1;

        /// <summary>
        /// Parses only the page already loaded in WB1 and fetches nothing itself. It returns false
        /// without parsing while no DOM document is present.
        /// </summary>
        private bool AskHerbert(string u_isbn)
        {
            bool Infos = false;
            ISBN = u_isbn;
            if (WB1.Document != null && WB1.Document.DomDocument != null)
            {
                Infos = GetDocumentInfos();
            }

            return Infos;
        }

        /// <summary>
        /// Runs synchronously on the calling UI thread. It sets Url and then spins
        /// Application.DoEvents until ReadyState reaches Complete. There is no timeout, so a page
        /// that never completes keeps the loop running. Exceptions are logged and otherwise
        /// swallowed.
        /// </summary>
        private void GetWebPage(string tmpUrl)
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
                // Pumps pending messages before navigation starts.
                Application.DoEvents();
                WB1.Url = new Uri(tmpUrl);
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

        /// <summary>
        /// Walks every element of the DOM. The first element whose text splits on '~' into enough
        /// long-enough parts decides the result: false when both title and cover URL are empty,
        /// otherwise the outcome of the image download.
        /// </summary>
        private bool GetDocumentInfos()
        {
            try
            {
                foreach (HtmlElement HEurl in WB1.Document.All)
                {
                    string Herb = HEurl.InnerText;
                    if (Herb != null)
                    {
                        // Fields come by position after the split. Index 0 is ignored, and indexes
                        // 1 to 5 each lose a fixed-length prefix of 6, 7, 6, 10 or 6 characters.
                        // For example, a part "abcdefTitle" at index 1 gives Titel1 "Title".
                        string[] erg = Herb.Split('~');
                        try
                        {
                            // Too few parts or a part shorter than its prefix throws here. The
                            // exception is logged and the loop moves on to the next element, and
                            // values assigned before the throw stay in the properties.
                            Titel1 = erg[1].Remove(0, 6);
                            Herausgeber = erg[3].Remove(0, 7);
                            Autor = erg[2].Remove(0, 6);
                            Preis = erg[5].Remove(0, 6);
                            string coverUrl = erg[4].Remove(0, 10);

                            if (string.IsNullOrEmpty(Titel1) && string.IsNullOrEmpty(coverUrl))
                            {
                                return false;
                            }
                            else
                            {
                                return DownloadImageFromUrl(coverUrl);
                            }
                        }
                        catch (Exception ex)
                        {
                            log.Error(ex);
                        }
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

        /// <summary>
        /// Appends ClearISBN(ISBN) plus ".jpg" to DataSavePath and overwrites any file of that
        /// name. Returns true only when the download finishes. Failures print the message to the
        /// console and return false.
        /// </summary>
        protected bool DownloadImageFromUrl(string webAddress)
        {
            try
            {
                WebClient wc = new WebClient();
                string name = ClearISBN(ISBN) + ".jpg";
                wc.DownloadFile(webAddress, DataSavePath + name);
                Console.WriteLine("DownloadImageFromUrl erfolgreich!");
                return true;
            }
            catch (System.Exception e)
            {
                Console.WriteLine("DownloadImageFromUrl." + e.Message);
            }
            return false;
        }

        /// <summary>
        /// Trims the ISBN and removes every '-', '.' and '/'. For example, " 978-3.12/34 " becomes
        /// "978312 34" with the inner space kept, because only the ends are trimmed. A null
        /// argument throws.
        /// </summary>
        public string ClearISBN(string ISBN)
        {
            ISBN = ISBN.Trim();
            ISBN = ISBN.Replace("-", "");
            ISBN = ISBN.Replace(".", "");
            ISBN = ISBN.Replace("/", "");

            return ISBN;
        }

        /// <summary>
        /// Copies the looked-up values into the given object and returns that same instance. Titel2
        /// is never set by the parser, so it carries whatever the property held before. When the
        /// lookup fails, the object comes back unchanged. Any exception escaping the lookup yields
        /// null instead.
        /// </summary>
        public Lernmittel StartISBNLookup(Lernmittel u_LM)
        {
            try
            {
                if (AskHerbert(u_LM.ISBN))
                {
                    u_LM.Titel1 = Titel1;
                    u_LM.Titel2 = Titel2;
                    u_LM.Verlag = Herausgeber;
                    u_LM.PreisListe = Preis;
                    u_LM.Autor = Autor;
                    return u_LM;
                }
                else
                {
                    return u_LM;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the managed WebBrowser is released, and only when called from Dispose().
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                WB1?.Dispose();
            }
        }
    }
}
