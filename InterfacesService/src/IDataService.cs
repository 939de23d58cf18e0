/*
 * Declares the data lookups the views use: students, teachers, copies and textbook titles by id,
 * word lists of subjects, school types, denominations and language order, the class navigator of a
 * school year, and user accounts.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace InterfacesService
{
    public interface IDataService
    {
        /// <summary>
        /// Persons and copies come back typed as the base InvBase, while titles come back as
        /// Lernmittel.
        /// </summary>
        InventoryBibliothek.InvBase GetSchuelerById(string v);
        InventoryBibliothek.InvBase GetLehrerById(string v);
        List<Entities.Lernmittel> GetInitBestandLernmittel();
        Entities.Lernmittel GetLernmittelById(string v);
        InventoryBibliothek.InvBase GetSchuelerByIdAusweis(string v);
        List<Entities.Fach> GetWLFaecher();
        List<Entities.Schulart> GetWLSchulart();
        InventoryBibliothek.InvBase GetExemplarById(string val);
        Entities.Fach GetFachbyBez(string bezeichnung);
        List<Entities.ListeMapKeyValue> GetKonfessionen();
        List<Entities.MetaKlasse> GetNavigatorSchuljahrLazyLoad(InventoryBibliothek.Schuljahr schuljahr, bool lizenzValide);
        List<Entities.ListeMapKeyValue> GetRegligionsunterricht();
        Entities.Schulart GetSchulartbyBez(string bezeichnung);
        List<Entities.ListeMapKeyValue> GetSprachfolge();
        Entities.MetaKlasse InitGaeste();
        /// <summary>
        /// Takes the class by ref, so the implementation can replace the caller's MetaKlasse
        /// reference, not just fill it.
        /// </summary>
        void InitSchuelerLazyLoad(ref Entities.MetaKlasse tmpKL);
        /// <summary>
        /// Maps one row of an ADO.NET DataTable to a Lernmittel.
        /// </summary>
        Entities.Lernmittel MapLernmittelFromDataRow(DataRow item);
        void SetContainer(Unity.IUnityContainer container);
        bool SetFach(Entities.Fach fa);
        bool SetSchulart(Entities.Schulart sa);
        void SetUserPasswort(InventoryBibliothek.Users user);
        List<InventoryBibliothek.Users> GetAllUsers();
    }
}
