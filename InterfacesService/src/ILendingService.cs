/*
 * Declares booking a list of lines for one person, with a two-int progress callback and options
 * passed in through SetOptionen.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ILendingService
    {
        bool AutoBuchenMultiplePerson(List<Entities.VorgangBuchenObj> lmList, Entities.Person person);
        Action<int, int> PushStatusBar { get; set; }
        void SetOptionen(InventoryBibliothek.OptionenObj opt);
    }
}
