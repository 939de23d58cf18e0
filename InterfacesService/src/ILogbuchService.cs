/*
 * Declares writing entries to the logbook of copies and reading a person's logbook entries.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface ILogbuchService
    {
        /// <summary>
        /// WriteLogMessage has three overloads: from a database copy row with the operation and
        /// current state, from a booking line, or from a copy with the operation.
        /// </summary>
        bool WriteLogMessage(EFEntities.est_exemplar exemplar, EFEntities.VorgangVergabe vorgang, InventoryBibliothek.enumLernmittelZustand zustandjetzt);
        List<Entities.LogbuchEintrag> GetLogbuchDerPerson(Entities.Person person);
        Action<int, int> PushStatusBar { get; set; }
        bool WriteLogMessage(Entities.VorgangBuchenObj item);
        bool WriteLogMessage(Entities.Exemplar exemplar, EFEntities.VorgangVergabe vorgang);
    }
}
