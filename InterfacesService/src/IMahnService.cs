/*
 * Declares the reminder process: opening, listing, extending and closing reminder cases, updating
 * a person's reminder status, sending mail, and the options the service uses.
 */
using System;
using System.Collections.Generic;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;

namespace InterfacesService
{
    public interface IMahnService
    {
        string OpenVorgangMahnwesen(Entities.MahnwesenObj mwo);
        bool UpdatePersonStatus(string PersonId, enuStatusMahnwesen enuStatus);
        /// <summary>
        /// CloseVorgangSimple takes only a copy id, while CloseVorgang takes the cases and how they
        /// finish.
        /// </summary>
        void CloseVorgangSimple(string exemplarid);
        /// <summary>
        /// GetMahnVorgangAlle returns nested lists, while the Aktiv and InAktiv queries return flat
        /// lists for the same person.
        /// </summary>
        List<List<Entities.MahnwesenObj>> GetMahnVorgangAlle(Entities.Person AktuellePerson);
        bool SendMail(List<Entities.Exemplar> listExemplare, Entities.Person pers);
        bool UpdateStatusMahnVorgang(List<Entities.MahnwesenObj> listMahnwesenObjs);
        void CloseVorgang(List<Entities.MahnwesenObj> listMahnObjs, InventoryBibliothek.enumMahnwesenStatusFinishVorgang Vorgangart);
        bool FristVerlaengern(List<Entities.MahnwesenObj> listMahnwesenObjs, DateTime DatumFrist);
        List<Entities.MahnwesenObj> GetMahnVorgangAktiv(Entities.Person AktuellePerson);
        List<Entities.MahnwesenObj> GetMahnVorgangInAktiv(Entities.Person AktuellePerson);
        void SetOptionen(InventoryBibliothek.OptionenObj opt);
        bool SendMail(List<Entities.MahnwesenObj> listMahnwesenObjs, Entities.Person pers);
    }
}
