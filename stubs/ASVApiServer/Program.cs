// Stands in for the HTTP API in front of an ASV school administration host, as called by
// ASVApiClient (CheckApiAlive, GetApiSchulen, GetApiSchuljahre, GetApiKlassen, GetApiSchueler).
// Answers from an ASV-like PostgreSQL database (schema asv, made by asv.sql beside this file).
// Usage: mono ASVApiServer.exe [prefix] [connection string] [token]
//   prefix default http://127.0.0.1:17178/ ; connection default Database=asv on 127.0.0.1:5432 ;
//   token: when given, a masked path segment must end with it (the client's APIToken).
// Plain http: the client's certificate check only applies to https addresses, so APIURI is set to
// the http prefix (without trailing slash). Stops on Ctrl+C / kill.
using Newtonsoft.Json;
using Npgsql;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;

namespace ASVApiServer
{
    static class Program
    {
        static string _conn;
        static string _token;

        static void Main(string[] args)
        {
            string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:17178/";
            _conn = args.Length > 1 ? args[1] : "Server=127.0.0.1;Port=5432;Database=asv;User Id=inventory;Password=inventory";
            _token = args.Length > 2 ? args[2] : null;
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix.EndsWith("/") ? prefix : prefix + "/");
            listener.Start();
            Console.WriteLine("ASVApiServer listening on " + prefix);
            while (true)
            {
                var ctx = listener.GetContext();
                System.Threading.ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
        }

        static void Handle(HttpListenerContext ctx)
        {
            int status = 200;
            object body;
            try
            {
                // "{APIURI}/api/..." may carry a double slash, so empty segments are dropped
                var seg = ctx.Request.Url.AbsolutePath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(Uri.UnescapeDataString).ToArray();
                if (seg.Length < 2 || !seg[0].Equals("api", StringComparison.OrdinalIgnoreCase))
                    throw new KeyNotFoundException();
                string arg = seg.Length > 2 ? seg[2] : "";
                int colon = arg.IndexOf(':');
                string id = colon < 0 ? arg : arg.Substring(0, colon);
                string mask = colon < 0 ? arg : arg.Substring(colon + 1);
                switch (seg[1].ToLowerInvariant())
                {
                    case "asvschulen": body = Schulen(); break;
                    case "invimage": CheckMask(mask); body = Alive(mask); break;
                    case "asvschuljahr": CheckMask(mask); body = Schuljahre(id); break;
                    case "asvklassen": CheckMask(mask); body = Klassen(id); break;
                    case "asvschueler": CheckMask(mask); body = Schueler(id); break;
                    default: throw new KeyNotFoundException();
                }
            }
            catch (KeyNotFoundException) { status = 404; body = new { error = "not found" }; }
            catch (UnauthorizedAccessException) { status = 403; body = new { error = "token refused" }; }
            catch (Exception ex) { status = 500; body = new { error = ex.Message }; }
            Console.WriteLine(status + " " + ctx.Request.Url.AbsolutePath);
            byte[] data = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(body));
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.ContentLength64 = data.Length;
            ctx.Response.OutputStream.Write(data, 0, data.Length);
            ctx.Response.Close();
        }

        // The mask is 30 hex characters followed by the client's ident (HashCreatorC).
        static void CheckMask(string mask)
        {
            if (_token != null && (mask.Length < 30 || mask.Substring(30) != _token))
                throw new UnauthorizedAccessException();
        }

        // Alive check: the divisor sits at positions 12, 15, 16 and 18 of the mask (HashCreatorC.GetDivisor).
        static object Alive(string mask)
        {
            int.TryParse(mask.Length > 18 ? new string(new[] { mask[12], mask[15], mask[16], mask[18] }) : "", out int divisor);
            return new { id = divisor, picture = (byte[])null, isbn = "" };
        }

        static List<Dictionary<string, object>> Query(string sql, string id = null)
        {
            var res = new List<Dictionary<string, object>>();
            using (var con = new NpgsqlConnection(_conn))
            using (var cmd = new NpgsqlCommand(sql, con))
            {
                if (id != null) cmd.Parameters.AddWithValue("id", id);
                con.Open();
                using (var rd = cmd.ExecuteReader())
                    while (rd.Read())
                    {
                        var row = new Dictionary<string, object>();
                        for (int i = 0; i < rd.FieldCount; i++)
                            row[rd.GetName(i)] = rd.IsDBNull(i) ? null : rd.GetValue(i);
                        row["Index"] = res.Count + 1;
                        res.Add(row);
                    }
            }
            return res;
        }

        // Schools as the program's own ASV database path reads them: without the "sys" row and
        // without schools that have no school year; SchuljahrID is the first linked year.
        static object Schulen() => Query(@"SELECT s.id AS ""Id"", s.schulart_kurzform AS ""Bezeichnung"", s.wl_schulart_asv_id,
              (SELECT ss.schuljahr_id FROM asv.svp_schule_schuljahr ss WHERE ss.schule_stamm_id = s.id ORDER BY ss.id LIMIT 1) AS ""SchuljahrID""
            FROM asv.svp_schule_stamm s
            WHERE s.id <> 'sys' AND EXISTS (SELECT 1 FROM asv.svp_schule_schuljahr ss WHERE ss.schule_stamm_id = s.id)
            ORDER BY s.id");

        // Years of one school: Id is the year, SchuljahrId the school-year link row that classes point to.
        static object Schuljahre(string schuleId) => Query(@"SELECT j.id AS ""Id"", j.kurzform AS ""Bezeichnung"", ss.id AS ""SchuljahrId""
            FROM asv.svp_schule_schuljahr ss JOIN asv.svp_wl_schuljahr j ON j.id = ss.schuljahr_id
            WHERE ss.schule_stamm_id = @id ORDER BY j.sortierung_asd, j.id", schuleId);

        // Classes of one school-year link row; Jahrgang is the leading number of the class name.
        static object Klassen(string schuleSchuljahrId) => Query(@"SELECT k.id AS ""Id"", k.klassenname AS ""Bezeichnung"",
              s.schulart_kurzform AS ""Schulart"", '' AS ""Fach"", substring(k.klassenname from '^[0-9]+') AS ""Jahrgang""
            FROM asv.svp_klasse k
            JOIN asv.svp_schule_schuljahr ss ON ss.id = k.schule_schuljahr_id
            JOIN asv.svp_schule_stamm s ON s.id = ss.schule_stamm_id
            WHERE k.schule_schuljahr_id = @id ORDER BY k.sortierung, k.klassenname", schuleSchuljahrId);

        // Pupils of one class (class -> groups -> pupil-year rows -> pupil), with the pupil's own
        // address (type 1016_03 preferred) and phone/mail from the communication rows.
        static object Schueler(string klasseId) => Query(@"SELECT p.id AS ""Id"", p.familienname AS ""Name"", p.rufname AS ""Vorname"",
              p.geburtsdatum AS ""GebDat"", g.anzeigeform AS ""Geschlecht"",
              a.strasse AS ""Strasse"", a.nummer AS ""HausNr"", a.postleitzahl AS ""PLZ"", a.ortsbezeichnung AS ""Ort"", a.ortsteil AS ""Ortsteil"",
              (SELECT ko.kommunikationsadresse FROM asv.svp_schueler_kommunikation sk JOIN asv.svp_kommunikation ko ON ko.id = sk.kommunikation_id
                WHERE sk.schueler_stamm_id = p.id AND ko.wl_kommunikationstyp_id = '2087_7' ORDER BY ko.sortierung LIMIT 1) AS ""eMail"",
              (SELECT ko.kommunikationsadresse FROM asv.svp_schueler_kommunikation sk JOIN asv.svp_kommunikation ko ON ko.id = sk.kommunikation_id
                WHERE sk.schueler_stamm_id = p.id AND ko.wl_kommunikationstyp_id IN ('2087_1', '2087_2') ORDER BY ko.sortierung LIMIT 1) AS ""Telefon""
            FROM asv.svp_klassengruppe kg
            JOIN asv.svp_schueler_schuljahr sj ON sj.klassengruppe_id = kg.id
            JOIN asv.svp_schueler_stamm p ON p.id = sj.schueler_stamm_id
            LEFT JOIN asv.svp_wl_wert g ON g.id = p.wl_geschlecht_id
            LEFT JOIN LATERAL (SELECT an.* FROM asv.svp_schueler_anschrift sa JOIN asv.svp_anschrift an ON an.id = sa.anschrift_id
                WHERE sa.schueler_stamm_id = p.id ORDER BY (sa.person_id IS NULL) DESC, (an.wl_anschriftstyp_id = '1016_03') DESC LIMIT 1) a ON true
            WHERE kg.klasse_id = @id ORDER BY p.familienname, p.rufname", klasseId);
    }
}
