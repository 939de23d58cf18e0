using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ILogOnService
    {
        List<InventoryBibliothek.UsersMandanten> GetAktivUsers();
    }
}
