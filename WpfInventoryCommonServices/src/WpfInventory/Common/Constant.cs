using InventoryBibliothek;

namespace WpfInventory.Common
{
    /// <summary>
    /// Fixed values shared by the views.
    /// </summary>
    public static class Constant
    {
        /// <summary>
        /// Role idents as stored in est_User_Role.roleident.
        /// </summary>
        public enum Rollen
        {
            Administrator = enuRoles.allowAdministration
        }
    }
}
