/*
 * Fetches the pupils of one class as Person records. The constructor appends "/api/" to the given
 * base and builds a static HttpClient with a 60-second timeout. The caller sets KlassenID and then
 * calls ASVApiRequestGetSchuelerDerKlasse, which runs GetTheStuff on a task and blocks, polling
 * every 250 ms, until _Requestfinalized is set. GetTheStuff sends the class id and a token from
 * HashCreatorC.GetHashStart in one path segment, and keeps a non-null result for MyPersonen. All
 * fields are static and shared between instances.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ASVApiClient
{
    public class GetApiSchueler
    {
        private static string _ErrorMessage = "";
        HttpClientHandler handler;
        /// <summary>
        /// Replaced by each constructor call; GetTheStuff uses whichever client was built last.
        /// </summary>
        private static HttpClient client;
        private static string _connectionString = "https://localhost:7178/api/"; //KEEP FOLLOW SLASH

        private static bool _Requestfinalized = false;

        private static CancellationToken myCancelationToken;

        public static int RequestTimeCounter = 0;

        private static List<Person> _myPersonen = null;

        /// <summary>
        /// Inserted verbatim before the colon; a null id becomes an empty segment.
        /// </summary>
        private static string _klassenID;
        /// <summary>
        /// Überschreibt die ConnectionString
        /// </summary>
        /// <param name="strconnection"></param>
        public GetApiSchueler(string strconnection)
        {
            // Lets GetTheStuff append "ASVSchueler/" directly, so the given base is expected to
            // lack a trailing "/api".
            ConnectionString = strconnection + "/api/";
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

        /// <summary>
        /// Setting it replaces the list shared by all instances.
        /// </summary>
        public List<Person> MyPersonen
        {
            get { return _myPersonen; }
            set { _myPersonen = value; }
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

        public string KlassenID
        {
            get { return _klassenID; }
            set { _klassenID = value; }
        }

        /// <summary>
        /// Returns true when no error text was recorded during the run.
        /// </summary>
        public bool ASVApiRequestGetSchuelerDerKlasse()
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

        public static async Task<List<Person>> GetTheStuff()
        {
            try
            {
                string divStep1 = HashCreatorC.GetHashStart();
                // For KlassenID "7" and token T the path ends in "ASVSchueler/7:T".
                Uri myUri = new Uri(_connectionString + "ASVSchueler/" + _klassenID + ":" + divStep1);

                var strContainer = await client.GetStringAsync(myUri);
                List<Person> myPersonen = (List<Person>)JsonConvert.DeserializeObject(strContainer, typeof(List<Person>));

                // A null result keeps whatever list was stored before, since nothing resets it.
                if (myPersonen != null)
                {
                    _myPersonen = myPersonen;
                }

            }
            catch (Exception ex)
            {
                SetError(ex);
            }
            // Ends the caller's wait on both paths; after a failure SetError has already set it.
            _Requestfinalized = true;
            // The returned list is empty; results come only through MyPersonen.
            return new List<Person>();
        }
    }
}
