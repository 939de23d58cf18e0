/*
 * Declares saving or updating a Praktikant, which returns a string, and deleting one.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IPraktikantenService
    {
        string SaveUpdatePraktikant(Entities.Praktikant s);
        bool DeletePraktikant(Entities.Praktikant schueler);
    }
}
