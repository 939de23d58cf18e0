/*
 * Declares packages of textbook titles: listing, saving and deleting packages, adding a title at a
 * position, removing it, and reordering a title within a package. Titles are addressed by id
 * strings when added or removed.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IPaketeService
    {
        Entities.Paket GetPaketByID(string PaketID);
        void SortOrderLernmittel(Entities.Lernmittel aktuellesLernmittel, Entities.Paket aktuellesPaket);
        List<Entities.Lernmittel> GetLmOfPaketByPakId(string PaketId);
        List<Entities.Paket> GetPaketeAlle();
        bool addLMToPaket(string LMid, string paketId, int position);
        bool DeletePaket(Entities.Paket objPaket);
        bool RemoveLernmittelFromPaket(string LMid, string paketId);
        bool SaveUpdatePaket(Entities.Paket objPaket);
    }
}
