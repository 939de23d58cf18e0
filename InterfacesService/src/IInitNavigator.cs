/*
 * Declares one call that returns the textbook titles for the navigator.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IInitNavigator
    {
        List<Entities.Lernmittel> GetLernmittel();
    }
}
