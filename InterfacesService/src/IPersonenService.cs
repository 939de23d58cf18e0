/*
 * Declares person lookups and imports: students, teachers and persons by id and PersonArt, schools
 * and school years, and the class navigator. The import and sync methods each take a DataTable,
 * except the two Sax variants, which take a file path.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace InterfacesService
{
    public interface IPersonenService
    {
        Entities.Person GetPersonById(string idLeihnehmer, EFEntities.PersonArt personArt);
        Entities.Schueler GetSchuelerById(string Id);
        Entities.Schueler GetSchuelerByIdAusweis(string Id);
        List<InventoryBibliothek.Schule> InitSchulen();
        Action<int, int> PushStatusBar { get; set; }
        void SchuelerImportToDBBasis(DataTable schimp);
        void BestandImportToDBBasis(DataTable schimp);
        Entities.Lehrer GetLehrerById(string Id);
        /// <summary>
        /// Two navigator overloads: this one with explicit school, year and licence flag, the last
        /// one without; both take progress callbacks.
        /// </summary>
        List<Entities.MetaKlasse> GetNavigatorSchuljahrLazyLoad(InventoryBibliothek.Schule aktuelleSchule, InventoryBibliothek.Schuljahr aktuellesSchuljahr, bool lizenzValide, Action progressBarAction, Action<double> setProgressBarMaxValue);
        /// <summary>
        /// Takes the class by ref, so the implementation may replace the caller's MetaKlasse
        /// reference.
        /// </summary>
        void InitSchuelerLazyLoad(ref Entities.MetaKlasse tmpKL);
        void LehrerImportToDBBasis(DataTable schimp);
        void SchuelerUpdateToDBSync(DataTable schimp);
        void BestandImportToDBBasisSK(DataTable schimp);
        Entities.Klasse GetKlassebyId(string KlassenId);
        /// <summary>
        /// Both person lookups take the id together with PersonArt, as GetPersonById does.
        /// </summary>
        Entities.Person GetLernmittelLostPersonNurImSchuljahr(string idLeihnehmer, EFEntities.PersonArt personArt);
        Entities.Person GetPersonByIdoSJahr(string idLeihnehmer, EFEntities.PersonArt personArt);
        Entities.MetaKlasse InitGaeste();
        List<InventoryBibliothek.Schuljahr> InitSchuljahr(InventoryBibliothek.Schule schu);
        void KlasseSchImportToDBBasis(DataTable schimp);
        void LehrerImportToDBBasisSync(DataTable dataTable);
        bool SchuelerUpdateToDBSyncSaxSVS(string filepath, string jahrgang);
        bool SchuelerUpdateToDBSyncSaxSVSmini(string filepath);
        void SetContainer(Unity.IUnityContainer cont);
        List<Entities.MetaKlasse> GetNavigatorSchuljahrLazyLoad(Action progressBarAction, Action<double> setProgressBarMaxValue);
    }
}
