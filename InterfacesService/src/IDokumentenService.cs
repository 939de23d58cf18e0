/*
 * Declares storing, listing, exporting and deleting documents, either general ones by key or those
 * of one person.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IDokumentenService
    {
        /// <summary>
        /// Deletion of a person's documents is selected by document kind, person id and PersonArt
        /// and returns no result.
        /// </summary>
        void DeleteAllDokuments(string dokart, string personId, EFEntities.PersonArt art);
        bool DeleteSingleDokuments(Entities.Dokument dok);
        bool ExportAllDokuments(string exportpath, string dokart);
        List<Entities.Dokument> GetAllgemeineDokumente(string key);
        List<Entities.Dokument> GetDokumentePerson(Entities.Person p);
        bool SaveDokumentPerson(Entities.Dokument neuesDokument);
    }
}
