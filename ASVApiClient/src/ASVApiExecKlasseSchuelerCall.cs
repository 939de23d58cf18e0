/*
 * Loads classes together with their pupils by chaining four API reads: schools, then school years,
 * then classes, then the pupils of each class. The constructor builds one static HttpClient and
 * runs the whole chain at once. All four stages start together as tasks. Each later stage spins on
 * a static field until the stage before fills it: first _myUriStep2, then _myUriStep3, then
 * _myKlassen. The caller's thread blocks until _Requestfinalized is set, either by the last stage
 * or by SetError, and all results and error text live in static fields shared by every instance.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Runtime.Remoting.Contexts;
using System.Threading;
using System.Threading.Tasks;

namespace ASVApiClient
{
    public class ASVApiExecKlasseSchuelerCall
    {
        /// <summary>
        /// Empty while no error is recorded; otherwise it holds the exception message, with the
        /// inner exception's full text appended after a newline.
        /// </summary>
        private static string _ErrorMessage = "";
        HttpClientHandler handler;
        /// <summary>
        /// Static, so every stage method uses the client built by the most recent constructor call.
        /// </summary>
        private static HttpClient client;
        //KEEP FOLLOW SLASH
        private const string _connectionString = "https://localhost:7178/api/";

        /// <summary>
        /// A null address means the stage that produces it has not finished; the next stage polls
        /// until it turns non-null.
        /// </summary>
        private static Uri _myUriStep2 = null;
        private static Uri _myUriStep3 = null;
        private static Uri _myUriStep4 = null;

        /// <summary>
        /// Releases the polling loop in ASVApiRequestKlassenundSchueler; only GetTheStuff4 and
        /// SetError set it to true.
        /// </summary>
        private static bool _Requestfinalized = false;

        private static List<Klasse> _myKlassen = null;

        private static CancellationToken myCancelationToken;

        /// <summary>
        /// Counts 250 ms waits across all calls and is never reset here, so 8 counts stand for
        /// about two seconds of waiting in total.
        /// </summary>
        public static int RequestTimeCounter = 0;
        public ASVApiExecKlasseSchuelerCall()
        {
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

                // Blocks the constructor until the chain ends, because the request method waits
                // for _Requestfinalized.
                ASVApiRequestKlassenundSchueler();
            }
            catch (Exception ex)
            {

            }
        }

        public bool RequestFinished
        {
            get { return _Requestfinalized; }
        }

        public List<Klasse> MyKlassen
        {
            get { return _myKlassen; }
        }

        public string ErrorMessage
        {
            get
            {
                return _ErrorMessage;
            }
        }

        public void ASVApiRequestKlassenundSchueler()
        {
            // Clearing every stage field first makes the new stages wait for fresh values instead
            // of reading those left by an earlier run.
            _ErrorMessage = "";
            _myUriStep2 = null;
            _myUriStep3 = null;
            _myUriStep4 = null;
            _myKlassen = null;
            _Requestfinalized = false;
            try
            {
                 
                // An async lambda passed to new Task completes the task at its first await, so no
                // task here marks the end of its stage; the static fields do that instead.
                Task t = new Task(async () => {
                    await GetTheStuff();
                });
                t.Start();
            } catch (Exception ex)
            {
                SetError(ex);                
            }

            // The try sits inside the lambda so that exceptions thrown after the first await still
            // reach SetError.
            Task t2 = new Task(async () => {
                try { await GetTheStuff2(); } catch (Exception ex) { SetError(ex); }
            });
            t2.Start();

            Task t3 = new Task(async () => {
                try { await GetTheStuff3(); } catch (Exception ex) { SetError(ex); }
            });
            t3.Start();

            Task t4 = new Task(async () => {
                try { await GetTheStuff4(); } catch (Exception ex) { SetError(ex); }
            });
            t4.Start();

            // Returns only once a stage or SetError sets the flag; each pass sleeps 250 ms and
            // bumps RequestTimeCounter.
            while (_Requestfinalized == false)
            {
                RequestTimeCounter++;
                Thread.Sleep(250);
            }
        }

        /// <summary>
        /// Records the failure and also ends the caller's wait, so a failing stage releases the
        /// caller; a later error overwrites an earlier one.
        /// </summary>
        private static void SetError(Exception ex)
        {
            _ErrorMessage = ex.Message;
            if (ex.InnerException != null)
            {
                _ErrorMessage += "\n" + ex.InnerException.ToString();
            }
            _Requestfinalized = true;
        }

        /// <summary>
        /// Fetches the school list and passes on only a school-year address through _myUriStep2;
        /// the returned list is always empty. With an empty school list, _myUriStep2 stays null.
        /// </summary>
        public static async Task<List<Schule>> GetTheStuff()
        {
            
            Uri myUri = new Uri("https://localhost:7178/api/ASVSchulen");
            try
            {
                var schuleContainer = await client.GetStringAsync(myUri);
                List<Schule> myschulen = (List<Schule>)JsonConvert.DeserializeObject(schuleContainer, typeof(List<Schule>));

                // The address is handed on only when it is complete, so the waiting step reads
                // the last school's and no address in between.
                Uri step2 = null;
                foreach (var item in myschulen)
                {
                    step2 = new Uri($"https://localhost:7178/api/ASVSchuljahr/{item.Id}");
                }
                _myUriStep2 = step2;
                
            } catch (Exception ex) { SetError(ex); }

            return new List<Schule>();
        }

        /// <summary>
        /// Waits for the school-year address, fetches the years and hands on an address built from
        /// the last year's SchuljahrId; for example, years with ids 1 and 2 give a classes address
        /// ending in ASVKlassen/2.
        /// </summary>
        public static async Task<List<Schuljahr>> GetTheStuff2()
        {
            while (_myUriStep2 == null)
            {
                Thread.Sleep(100);
            }
            var schuljahre = await client.GetStringAsync(_myUriStep2);
            List<Schuljahr> schuljahreList = (List<Schuljahr>)JsonConvert.DeserializeObject(schuljahre, typeof(List<Schuljahr>));

            Uri step3 = null;
            foreach (var item in schuljahreList)
            {
                step3 = new Uri($"https://localhost:7178/api/ASVKlassen/{item.SchuljahrId}");
            }
            _myUriStep3 = step3;
            return schuljahreList;
        }

        /// <summary>
        /// Storing the list in _myKlassen is what releases stage four; a null deserialization
        /// leaves it null.
        /// </summary>
        public static async Task<List<Klasse>> GetTheStuff3()
        {
            while (_myUriStep3 == null)
            {
                Thread.Sleep(100);
            }
            var klassenList = await client.GetStringAsync(_myUriStep3);

            return _myKlassen = (List<Klasse>)JsonConvert.DeserializeObject(klassenList, typeof(List<Klasse>));
        }

        /// <summary>
        /// Requests pupils one class at a time, overwriting _myUriStep4 with each class's address,
        /// and sets _Requestfinalized after the last class; an empty class list skips the loop and
        /// finishes at once.
        /// </summary>
        public static async Task<List<Klasse>> GetTheStuff4()
        {

            while (_myKlassen == null)
            {
                Thread.Sleep(300);
            }

            foreach (var item in _myKlassen)
            {
                _myUriStep4 = new Uri($"https://localhost:7178/api/ASVSchueler/{item.Id}");

                var schueler = await client.GetStringAsync(_myUriStep4);
                var schuelerInContainer = (List<Person>)JsonConvert.DeserializeObject(schueler, typeof(List<Person>));

                // Writes the pupils into the same Klasse objects that MyKlassen returns, so
                // callers see them there.
                item.Personen = schuelerInContainer;
            }

            _Requestfinalized = true;
            return _myKlassen;
        }
    }
}
