/*
 * Fetches the list of schools without a token. The constructor stores the base address unchanged
 * and builds a static HttpClient with a 60-second timeout. ASVApiRequestGetSchulen runs
 * ReadApiSchulen on a task and blocks, polling every 250 ms, until _Requestfinalized is set. It
 * returns true when no error text was recorded. The schools end up in the static _mySchulen, which
 * MySchulen reads.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ASVApiClient
{
    public class GetApiSchulen
    {
        private static string _ErrorMessage = "";
        HttpClientHandler handler;
        private static HttpClient client;

        /// <summary>
        /// Has no default value, so it stays null until the constructor assigns it.
        /// </summary>
        private static string _connectionString { get; set; } 
        private static bool _Requestfinalized = false;

        private static List<Schule> _mySchulen;

        private static CancellationToken myCancelationToken;

        public static int RequestTimeCounter = 0;

        public GetApiSchulen(string onnectionString)
        {

            // Stored as given; ReadApiSchulen adds "/api/ASVSchulen" itself.
            ConnectionString = onnectionString;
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
            }catch(Exception ex)
            {

            }
         }

        public bool RequestFinished
        {
            get { return _Requestfinalized; }
        }

        public List<Schule> MySchulen
        {
            get { return _mySchulen; }
            // Setting it replaces the list shared by all instances.
            set { _mySchulen = value; }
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
        public bool ASVApiRequestGetSchulen()
        {
            _Requestfinalized = false;
            _ErrorMessage = "";
            try
            {
                Task t = new Task(async () => {
                    await ReadApiSchulen();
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

        public static async Task<List<Schule>> ReadApiSchulen()
        {

            try
            {
                // This address carries no token segment, unlike the other readers.
                Uri myUri = new Uri(_connectionString + "/api/ASVSchulen");
                var schuleContainer = await client.GetStringAsync(myUri);
                // Assigned directly, so a null deserialization replaces any earlier list with
                // null.
                _mySchulen = (List<Schule>)JsonConvert.DeserializeObject(schuleContainer, typeof(List<Schule>));

             }
            catch (Exception ex) { SetError(ex); }

            _Requestfinalized = true;
            // The returned list is always empty; results come through MySchulen.
            return new List<Schule>();
        }

    }
}
