/*
 * Declares places and place kinds: listing, looking up by a double id, creating, updating and
 * deleting, and finding the Betrieb of a student.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IOrteService
    {
        List<Entities.Ort> GetOrte();
        Entities.Ort GetOrteById(double OrtId);
        bool DeleteOrt(Entities.Ort aktuellerOrt);
        Entities.Betrieb GetBetriebBySchuelerId(string SchuelerId);
        List<Entities.Ort_Art> GetOrte_Art();
        void SaveNewOrt(Entities.Ort neuerOrt);
        bool UpdateOrt(Entities.Ort mdifiedOrt);
        bool SaveNewOrt_Art(Entities.Ort_Art oa);
    }
}
