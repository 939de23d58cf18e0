/*
 * Gives the first user named Administrator the roles allowOptionen, allowDatenbank and allowLogIn
 * (idents 5, 6 and 7) when no role with that ident exists yet. Users are scanned in id order, and
 * the method returns after handling the first match. If no user matches, it returns false and
 * leaves _beschreibung untouched.
 */
using log4net;
using System;
using System.Data.Entity;
using System.Linq;

namespace EFDBConnection.UpdateDB
{
    class _220514UpdateUserRights
    {
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType);
        public string _beschreibung;
        public bool ExecUpdates()
        {
            try
            {
                using (var dbInv = new ModelDBInventory())
                {
                    var usr = dbInv.BU_Users.OrderBy(o => o.id).ToList();

                    foreach (var row in usr)
                    {
                        if (row.username == "Administrator")
                        {
                            // The existence check covers the whole role table, not just this
                            // user's roles, so an ident already held by any user means no role is
                            // created for the administrator.
                            var ent = dbInv.BU_User_Role.Where(o => o.roleident == 5).FirstOrDefault();
                            if (ent == null)
                            {
                                var estRole = new EFEntities.est_User_Role();
                                estRole.bemerkung = "Erlaubnis die Optionen zu benutzen.";
                                estRole.bezeichnung = "allowOptionen";
                                estRole.roleident = 5;

                                // The new role is only attached to the user's collection; the
                                // SaveChanges below inserts it together with the link, so all
                                // added roles are written in one save.
                                row.rollen.Add(estRole);
                            }

                            var ent2 = dbInv.BU_User_Role.Where(o => o.roleident == 6).FirstOrDefault();
                            if (ent2 == null)
                            {
                                var estRole = new EFEntities.est_User_Role();
                                estRole.bemerkung = "Erlaubnis die Datenbank zu konfigurieren.";
                                estRole.bezeichnung = "allowDatenbank";
                                estRole.roleident = 6;

                                row.rollen.Add(estRole);
                            }


                            var ent3 = dbInv.BU_User_Role.Where(o => o.roleident == 7).FirstOrDefault();
                            if (ent3 == null)
                            {
                                var estRole = new EFEntities.est_User_Role();
                                estRole.bemerkung = "Erlaubnis den LogIn zu konfigurieren.";
                                estRole.bezeichnung = "allowLogIn";
                                estRole.roleident = 7;

                                row.rollen.Add(estRole);
                            }
                            dbInv.SaveChanges();
                            // True is returned even when all three roles already existed and
                            // nothing was added.
                            _beschreibung = "Admin Rechte erweitert.";
                            return true;
                        }

                    }

                }

                
                                
            }
            catch (Exception ex)
            {
                // Errors are logged and reported through _beschreibung, and false is returned.
                log.Error(ex);
                _beschreibung = ex.Message;
            }
            return false;
        }
    }
}
