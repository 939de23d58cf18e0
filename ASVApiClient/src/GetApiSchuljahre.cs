/*
 * Fetches the school years for the id set through SchulestammId. The constructor appends "/api/"
 * to the base and writes the ident into the static HashCreatorC.myIdent used by every token. It
 * also builds a static HttpClient with a 60-second timeout. ASVApiRequestGetSchuljahre runs
 * GetTheStuff on a task and blocks, polling every 250 ms, until _Requestfinalized is set, then
 * returns true when no error was recorded. A non-null result is kept in the static _mySchuljahr
 * for MySchuljahre.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ASVApiClient
{
    public class GetApiSchuljahre
    {
        private static string _ErrorMessage = "";
        HttpClientHandler handler;
        /// <summary>
        /// Replaced by each constructor call; GetTheStuff uses whichever client was built last.
        /// </summary>
        private static HttpClient client;
        private static string _connectionString = "https://localhost:7178/api/"; //KEEP FOLLOW SLASH

        private static bool _Requestfinalized = false;

        private static List<Schuljahr> _mySchuljahr;

        private static CancellationToken myCancelationToken;

        public static int RequestTimeCounter = 0;

        private static string _SchuljahrId;

        /// <summary>
        /// Überschreibt die ConnectionString
        /// </summary>
        /// <param name="strconnection"></param>
        public GetApiSchuljahre(string strconnection, string ident)
        {
            ConnectionString = strconnection + "/api/";
            // Static, so this ident also ends the tokens that every other reader builds
            // afterwards.
            HashCreatorC.myIdent = ident;
            try
            {
                
                handler = new HttpClientHandler();
                handler.ServerCertificateCustomValidationCallback = (
                    (HttpRequestMessage message, System.Security.Cryptography.X509Certificates.X509Certificate2 cert, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors) =>
                    {
                        return errors == System.Net.Security.SslPolicyErrors.None;
                    }
                );
                client = new HttpClient(handler)
                {
                    Timeout = TimeSpan.FromSeconds(60),
                };
            }
            catch (Exception ex)
            {

            }
        }

        public bool RequestFinished
        {
            get { return _Requestfinalized; }
        }

        public List<Schuljahr> MySchuljahre
        {
            get { return _mySchuljahr; }
            set { _mySchuljahr = value; }
        }

        /// <summary>
        /// The public name SchulestammId reads and writes _SchuljahrId, which GetTheStuff puts into
        /// the path.
        /// </summary>
        public string SchulestammId
        {
            get { return _SchuljahrId; }
            set { _SchuljahrId = value; }
        }

        public string ErrorMessage
        {
            get
            {
                return _ErrorMessage;
            }
        }

        public string ConnectionString
        {
            get { return _connectionString; }
            set { _connectionString = value; }
        }

        public bool ASVApiRequestGetSchuljahre()
        {
            _Requestfinalized = false;
            _ErrorMessage = "";
            try
            {

                Task t = new Task(async () => {
                    await GetTheStuff();
                });
                t.Start();
            }
            catch (Exception ex)
            {
                SetError(ex);
                return false;
            }

            while (_Requestfinalized == false)
            {
                RequestTimeCounter++;
                Thread.Sleep(250);
            }
            // True when no error text was recorded, including runs where no request was sent.
            return (string.IsNullOrEmpty(_ErrorMessage)) ? true : false;
        }

        private static void SetError(Exception ex)
        {
            _ErrorMessage = ex.Message;
            if (ex.InnerException != null)
            {
                _ErrorMessage += "\n" + ex.InnerException.ToString();
            }
            _Requestfinalized = true;
        }

        public static async Task<List<Schuljahr>> GetTheStuff()
        {
            // With no id set, no request is sent and the run ends without error, so the request
            // method returns true and MySchuljahre keeps its previous value.
            if (!string.IsNullOrEmpty(_SchuljahrId))
            {
                try
                {
                    string divStep1 = HashCreatorC.GetHashStart();
                    // For id "3" and token T the path ends in "ASVSchuljahr/3:T".
                    Uri myUri = new Uri(_connectionString + "ASVSchuljahr/" + _SchuljahrId + ":" + divStep1);
                    var strContainer = await client.GetStringAsync(myUri);
                    List<Schuljahr> mySchulJahre = (List<Schuljahr>)JsonConvert.DeserializeObject(strContainer, typeof(List<Schuljahr>));

                    // A null result keeps the previous list, since nothing resets it.
                    if (mySchulJahre != null)
                    {
                        _mySchuljahr = mySchulJahre;
                    }

                }
                catch (Exception ex)
                {
                    SetError(ex);
                }
            }

            _Requestfinalized = true;
            // The returned list is empty; results come through MySchuljahre.
            return new List<Schuljahr>();
        }
    }
}
