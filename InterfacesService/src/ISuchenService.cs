using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ISuchenService
    {
        List<InventoryBibliothek.InvBase> GetSearchResultsExemplare(string suchstring);
    }
}
