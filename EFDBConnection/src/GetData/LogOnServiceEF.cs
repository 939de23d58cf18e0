/*
 * Reads and writes the login database through ModelDBInvLogIn: user accounts with their encrypted
 * passwords and rights, and per-school destination records. The constructor stores the login
 * connection string in the static ModelDBInvLogIn.myConnection. Every context created afterwards,
 * in any instance, uses that value, so a service must be constructed before any of its queries
 * run. GetRoutedSchulen turns a user's destination rows into Schule objects with ready-made
 * connection strings for the ASV and inventory databases. The user methods share MapUserMandant,
 * which maps rights text onto UserMandantenRights.
 */
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Text.RegularExpressions;


namespace EFDBConnection.GetData
{
    public class LogOnServiceEF : ILogOnService
    {
        #region Variablen
        private readonly IConfigurationService configurationService;
        private readonly IPersonenService personenService;

        /// <summary>
        /// A public static logger shared by all instances, named after this class.
        /// </summary>
        public static log4net.ILog log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        #endregion
        #region Constructors
        public LogOnServiceEF(IConfigurationService cs, IPersonenService ps)
        {
            configurationService = cs;
            personenService = ps;
            // Sets a static field, so the most recently constructed service decides the connection
            // used by every later ModelDBInvLogIn context.
            ModelDBInvLogIn.myConnection = cs._configurationDatabase.ConnectionStrInventoryStartUpDBLogin;
        }

        #endregion
        /// <summary>
        /// Liste mit Schulen wird erstellt
        /// </summary>
        public List<Schule> GetSchulen()
        {
            return personenService.InitSchulen();
        }

        public List<Schule> GetRoutedSchulen(UsersMandanten user)
        {
            // A user without rights is only logged; the routing query below still runs for that
            // user.
            if (user.userMandantenRights == UserMandantenRights.none)
                log.Error("+++++++In DB-InventoryStart kein User-Right spezifiziert...++++++++++++");

            var lstSchulen = new List<Schule>();
            using (var context = new ModelDBInvLogIn())
            {
                // Include loads each row's destinations_schulen navigation in the same query, so
                // the loop below reads destination fields without further lazy loads.
                var q = context.DbLgUsersDestinations.Include("destinations_schulen")
                    .Where(s => s.users.lgusers_id == user.id).ToList();

                foreach (var item in q)
                {
                    // Each Schule gets two connection strings assembled from the destination row's
                    // port, database name, server, user and password fields in "Key=Value;" form.
                    // The school's schulestamm_id serves as both its Id and its SchuleSchuljahrID.
                    lstSchulen.Add(new Schule()
                    {
                        SchuleSchuljahrID = item.destinations_schulen.schulestamm_id,
                        Id = item.destinations_schulen.schulestamm_id,
                        Bezeichnung = item.destinations_schulen.schulestamm_schulart_kurzform,
                        ConnectionStrASVDBLogin =
                                 "Port=" + item.destinations_schulen.destination_id.database_server_port_asv +
                                 ";Database=" + item.destinations_schulen.destination_id.database_name_asv +
                                 ";Server=" + item.destinations_schulen.destination_id.database_server_asv +
                                 ";User Id=" + item.destinations_schulen.destination_id.database_user_asv +
                                 ";Password=" + item.destinations_schulen.destination_id.database_user_pw_asv,
                        ConnectionStrInventoryDBLogin =
                                 "Port=" + item.destinations_schulen.destination_id.database_server_port_inv +
                                 ";Database=" + item.destinations_schulen.destination_id.database_name_inv +
                                 ";Server=" + item.destinations_schulen.destination_id.database_server_inv +
                                 ";User Id=" + item.destinations_schulen.destination_id.database_user_inv +
                                 ";Password=" + item.destinations_schulen.destination_id.database_user_pw_inv,
                    });
                }

            }

            return lstSchulen;
        }

        public ConfigurationDatabase GetRoutedConnection(ConfigurationDatabase cd, List<Schule> routedSchulen)
        {
            // Returns the passed configuration unchanged; routedSchulen is not read.
            return cd;
        }

        public List<UsersMandanten> GetAllUsers()
        {
            var lst = new List<UsersMandanten>();

            using (var context = new ModelDBInvLogIn())
            {
                foreach (var item in context.DbLgUsers.ToList())
                {
                    lst.Add(MapUserMandant(item));
                }
            }

            return lst;

        }

        /// <summary>
        /// Decrypts the stored password with InvEncryption.secDecryptString. It maps rights text
        /// case-insensitively: "admin" and "administrator" become admin, "su" and "superuser"
        /// become superuser, "user" becomes user, and anything else becomes none. A null
        /// userberechtigung throws at ToLower.
        /// </summary>
        private UsersMandanten MapUserMandant(InvLgUsers lgu)
        {
            var um = new UsersMandanten
            {
                id = lgu.lgusers_id,
                username = lgu.user_name,
                passwort = InvEncryption.secDecryptString(lgu.user_pw),
                gruppe = lgu.gruppe,
            };

            switch (lgu.userberechtigung.ToLower())
            {
                case "admin":
                case "administrator":
                    um.userMandantenRights = UserMandantenRights.admin;
                    break;
                case "su":
                case "superuser":
                    um.userMandantenRights = UserMandantenRights.superuser;
                    break;
                case "user":
                    um.userMandantenRights = UserMandantenRights.user;
                    break;
                default:
                    um.userMandantenRights = UserMandantenRights.none;
                    break;

            }

            return um;
        }

        public List<UsersMandanten> GetAktivUsers()
        {
            var lst = new List<UsersMandanten>();

            try
            {
                using (var context = new ModelDBInvLogIn())
                {
                    // Only active users, sorted by group and then by user name.
                    foreach (var item in context.DbLgUsers.Where(x => x.aktiv == true).OrderBy(x => x.gruppe).ThenBy(x => x.user_name).ToList())
                    {
                        lst.Add(MapUserMandant(item));
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Logs the connection string with any password= or pwd= value replaced by
                // asterisks, case-insensitively; for example, "Server=x;Password=abc" is logged as
                // "Server=x;Password=*****".
                log.Info(Regex.Replace(ModelDBInvLogIn.myConnection ?? "", @"(?i)(password|pwd)\s*=[^;]*", "$1=*****"));
                var store = "";
                var current = ex;
                // Concatenates the message of the exception and of every inner exception, one per
                // line. The result is shown in a message box and logged, and callers receive null
                // rather than an empty list.
                store += current.Message + "\n";
                while (current.InnerException != null)
                {
                    store += current.InnerException.Message + "\n";
                    current = current.InnerException;
                }

                System.Windows.Forms.MessageBox.Show(store);
                log.Error(store);
                return null;
            }

            return lst;
        }

        public bool SaveUpdateUser(UsersMandanten um)
        {
            using (var context = new ModelDBInvLogIn())
            {
                // A non-zero id means an existing user, and only the password is re-encrypted and
                // saved. If no row has that id, the method still returns true without writing
                // anything.
                if (um.id != 0)
                {
                    var user = context.DbLgUsers.FirstOrDefault(s => s.lgusers_id == um.id);
                    if (user == null) return true;
                    user.user_pw = InvEncryption.secEncryptString(um.passwort);
                    context.SaveChanges();
                }
                else
                {
                    // New users are always created active, and their rights are stored as the enum
                    // name, such as "admin" or "superuser". MapUserMandant reads those names back.
                    var user = new InvLgUsers();
                    user.aktiv = true;
                    user.user_name = um.username;
                    user.user_pw = InvEncryption.secEncryptString(um.passwort);
                    user.gruppe = um.gruppe;
                    user.userberechtigung = um.userMandantenRights.ToString();
                    context.DbLgUsers.Add(user);
                    context.SaveChanges();
                }

            }
            return true;
        }

        public bool SaveUpdateDestination(Schule um)
        {
            using (var context = new ModelDBInvLogIn())
            {
                // Inserts a destination row built only from the literals in this initializer; the
                // um parameter is not read.
                var dest = new InvLgDestinations
                {
                    database_server_port_asv = 54,
                    database_name_asv = "",
                    database_server_asv = @"Admin",
                    database_schema_asv = "",
                    database_user_pw_asv = "password",
                    database_user_asv = "user",
                };
                context.DbLgDestinations.Add(dest);
                context.SaveChanges();
            }

            return true;
        }

    }
}
