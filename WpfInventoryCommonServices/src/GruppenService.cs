/*
 * Turns group rows from b.db into Gruppe objects and passes create, update and delete calls for
 * groups and their members on to b.db. A membership row carries either a schueler_id or a
 * lehrer_id. GetPersonenDerGruppe resolves each one to a full person through IDataService, while
 * GetGruppeById fills in only the member ids.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Entities;
using InventoryBibliothek;

using InterfacesService;
using InvClient;

namespace WpfInventory.Common.Services
{
    public class GruppenService : IGruppenService
    {
        private BaseDBData b;
        private IDataService serviceData;

        public GruppenService(BaseDBData u_base, IDataService dataservice)
        {
            b = u_base;
            this.serviceData = dataservice;
        }


        public List<Gruppe> GetGruppeAlle()
        {
            DataTable resultSet = b.db.getDB_bu_GruppeAlle();

            List<Gruppe> list = new List<Gruppe>();

            foreach (DataRow item in resultSet.Rows)
            {
                list.Add(MapGruppe(item));
            }
            return list;

        }


        /// <summary>
        /// Each column name must exist or the DataRow indexer throws; DBNull values become empty
        /// strings through ToString.
        /// </summary>
        public Gruppe MapGruppe(DataRow item)
        {
            Gruppe g = new Gruppe();
            g.Id = item["Id"].ToString();
            g.Bezeichnung = item["Gruppe_Bez"].ToString();
            g.Schulart = item["Schulart"].ToString();
            g.Fach = item["Fach"].ToString();
            g.Jahrgang = item["Jahrgang"].ToString();
            return g;
        }

        /// <summary>
        /// Fills only Id and Personen; Bezeichnung, Schulart, Fach and Jahrgang stay unset. Each
        /// membership row becomes a Schueler that holds only the Schueler_ID value.
        /// </summary>
        public Gruppe GetGruppeById(string GruppeId)
        {
            DataTable resultSet = b.db.getDB_bu_gruppe_person(GruppeId);
            Gruppe g = new Gruppe();
            g.Id = GruppeId;

            foreach (DataRow item in resultSet.Rows)
            {
                Person o = new Schueler();
                o.Id = item["Schueler_ID"].ToString();
                g.Personen.Add(o);
            }

            return g;
        }

        public string InsertGruppe(Gruppe g)
        {
            // Gets the next id first and passes it into the insert; the method returns whatever
            // the insert returns.
            var nextId = b.db.getDB_bu_gruppe_ID();
            return b.db.insertDB_bu_gruppe(nextId, g.Bezeichnung, g.Schulart, g.Fach, g.Jahrgang);
        }

        public bool InsertPersonInGruppe(Gruppe grup, Person pers)
        {
            // Compares the exact runtime type name, so only Entities.Schueler itself counts as a
            // pupil; a derived type would count as false.
            bool istschueler = pers.GetType().ToString() == "Entities.Schueler";

            b.db.insertDB_bu_gruppe_person(grup.Id, pers.Id, istschueler);
            return true;
        }

        public bool DeletePersonFromGruppe(Gruppe grup, Person pers)
        {
            var istLeer = b.db.deleteDB_bu_gruppe_person(grup.Id, pers.Id);
            if (istLeer)
            { 

                return true;
            }

            return false;
        }
        public Klasse GetKlasseById(string GruppeId)
        {
            b.EM.ErrorHandlingSilent(new Exception(), "not impemented error#384372");
            return null;
        }


        public List<Person> GetPersonenDerGruppe(string GruppenId)
        {
            DataTable table = b.db.getDB_bu_gruppe_person(GruppenId);
            List<Person> list = new List<Person>();

            foreach (DataRow r in table.Rows)
            {
                // The starting Person is replaced in both branches; a null result from the lookup
                // is not added to the list.
                InvBase ip = new Person();

                // An empty schueler_id, DBNull included, sends the row to the teacher lookup with
                // lehrer_id.
                if (!string.IsNullOrEmpty(r["schueler_id"].ToString()))
                {
                    ip = serviceData.GetSchuelerById(r["schueler_id"].ToString());
                }
                else
                {
                    ip = serviceData.GetLehrerById(r["lehrer_id"].ToString());
                }
                if (ip != null)
                {
                    list.Add((Person)ip);
                }

            }
            return list;
        }

        public bool DeleteGruppe(Gruppe gruppe)
        {
            return b.db.deleteDB_bu_gruppe((gruppe.Id));
        }

        public void UpdateGruppe(Gruppe g)
        {
            b.db.updateDB_bu_gruppe(g.Id, g.Bezeichnung, g.Schulart, g.Fach, g.Jahrgang);
        }

        public Gruppe GetGruppeByName(string GruppenName)
        {
            return null;
        }
    }
}
