/*
 * Tests whether the API answers by requesting an image resource with a freshly generated token.
 * The constructor stores the base address and ident token in static fields.
 * ASVApiRequestConnectioAlive runs GetTheStuff on a task and blocks, polling every 250 ms, until
 * _Requestfinalized is set. It returns true exactly when no error text was recorded. GetTheStuff
 * builds its own HttpClient with a 20-second timeout on every call, and hands the ident to
 * HashCreatorC before building the token.
 */
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ASVApiClient
{
    public class CheckApiAlive
    {
        /// <summary>
        /// Handed to HashCreatorC.myIdent, which the generated token ends with.
        /// </summary>
        private static string _tokenIdent;
        // KEEP FOLLOW SLASH
        private static string _connectionString = "https://localhost:7178/api/";

        private static string _ErrorMessage = "";


        private static bool _Requestfinalized = false;

        private static string _MasterKeyConnection = "";

        private static CancellationToken myCancelationToken;

        public static int RequestTimeCounter = 0;
        public CheckApiAlive(string APIURI, string identtoken)
        {
            // Static, so a new instance changes the address for all instances.
            _connectionString = APIURI;
            _tokenIdent = identtoken; 
        }

        public bool RequestFinished
        {
            get { return _Requestfinalized; }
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

        public string MasterKeyConnection
        {
            get { return _MasterKeyConnection; }
            set { _MasterKeyConnection = value; }
        }

        public bool ASVApiRequestConnectioAlive()
        {
            try
            {
                _ErrorMessage = "";
                _Requestfinalized = false;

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

            // True when no error text was recorded, whatever string GetTheStuff returned.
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

        public static async Task<string> GetTheStuff()
        {
            _Requestfinalized = false;

            // Must come before PreStartGenerateDivisor, which appends myIdent to the token.
            HashCreatorC.myIdent = _tokenIdent;

            HttpClientHandler handler = new HttpClientHandler();
            HttpClient client = new HttpClient(handler)
            {
                Timeout = TimeSpan.FromSeconds(20),
            };
            handler.ServerCertificateCustomValidationCallback = (
                (HttpRequestMessage message, System.Security.Cryptography.X509Certificates.X509Certificate2 cert, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors errors) =>
                {
                    return errors == System.Net.Security.SslPolicyErrors.None;
                }
            );
            try
            {
                string divStep1 = HashCreatorC.PreStartGenerateDivisor();
                // The stored base gets "/api/InvImage/" and the token appended.
                Uri myUri = new Uri(_connectionString + "/api/InvImage/" + divStep1);
                var strContainer = await client.GetStringAsync(myUri);
                lmPicture myPicture = (lmPicture)JsonConvert.DeserializeObject(strContainer, typeof(lmPicture));

                // Any non-null deserialized picture counts as a reply; its content is not
                // inspected.
                if(myPicture != null)
                {
                    _Requestfinalized = true;
                    return "";
                }
                
            }catch (Exception ex)
            {
                SetError(ex);
            }
            // Reached after an exception or a null picture, and in both cases it ends the caller's
            // wait.
            _Requestfinalized = true;
            return "Fehler-Verbindungsgesuch ASV-Api";
        }
    }
}
