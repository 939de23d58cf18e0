/*
 * Declares group management: create, update and delete groups, add and remove persons, and look
 * groups up by id or name.
 */
using System;
using System.Collections.Generic;

namespace InterfacesService
{
    public interface IGruppenService
    {
        bool InsertPersonInGruppe(Entities.Gruppe g, Entities.Person pers);
        /// <summary>
        /// InsertGruppe returns a string, unlike the bool of the other writes; GetKlasseById takes
        /// a group id and returns a Klasse.
        /// </summary>
        string InsertGruppe(Entities.Gruppe g);
        Entities.Gruppe GetGruppeById(string GruppeId);
        Entities.Gruppe GetGruppeByName(string GruppenName);
        bool DeleteGruppe(Entities.Gruppe gruppe);
        bool DeletePersonFromGruppe(Entities.Gruppe grup, Entities.Person pers);
        List<Entities.Gruppe> GetGruppeAlle();
        Entities.Klasse GetKlasseById(string GruppeId);
        List<Entities.Person> GetPersonenDerGruppe(string GruppenId);
        void UpdateGruppe(Entities.Gruppe g);
    }
}
