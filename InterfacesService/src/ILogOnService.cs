/*
 * Declares reading the active user logins, the schools routed to a user, and saving or updating a
 * user's entry.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ILogOnService
    {
        List<InventoryBibliothek.UsersMandanten> GetAktivUsers();
        List<InventoryBibliothek.Schule> GetRoutedSchulen(InventoryBibliothek.UsersMandanten user);
        bool SaveUpdateUser(InventoryBibliothek.UsersMandanten um);
    }
}
