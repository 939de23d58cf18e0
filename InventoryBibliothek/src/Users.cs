using System.Collections.Generic;

namespace InventoryBibliothek
{
    /// <summary>
    /// Program user (est_Users) with the roles (est_User_Role) that gate the menus.
    /// </summary>
    public class Users
    {
        public int id { get; set; }
        public string username { get; set; }
        public string passwort { get; set; }
        public List<UserRole> rollen { get; set; } = new List<UserRole>();
    }

    public class UserRole
    {
        public const int ADMIN = (int)enuRoles.allowAdministration;

        public int id { get; set; }
        public int roleident { get; set; }
        public string bezeichnung { get; set; }
        public string bemerkung { get; set; }
    }

    /// <summary>
    /// A user as a login of a tenant (Mandant) in the start database.
    /// </summary>
    public class UsersMandanten : Users
    {
        public string gruppe { get; set; }
        public UserMandantenRights userMandantenRights { get; set; }
    }
}
