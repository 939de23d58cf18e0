/*
 * Reads and writes teaching-material packages (Paket) and their membership rows through the
 * database object held in a shared BaseDBData instance. Read methods turn each DataRow into a
 * Paket or a Paket_Besta. GetElementsOfPaketByIdAsBesta builds on GetElementsOfPaketById and loads
 * each member material with one extra query per row. Saving chooses between insert and update by
 * whether the package Id is empty. DeletePaket is the only method that catches exceptions; every
 * other database failure reaches the caller.
 */
using EFEntities;
using InventoryBibliothek;
using InterfacesService;
using System;
using System.Collections.Generic;
using Entities;
using System.Data;
using ServerEntities;
using Paket = Entities.Paket;

namespace WpfInventory.Common.Services
{
    public class PaketeService : IPaketeService
    {
        /// <summary>
        /// Shared holder: db runs the queries, and EM receives the errors that DeletePaket
        /// swallows.
        /// </summary>
        BaseDBData b;

        public PaketeService(BaseDBData u_base)
        {
            this.b = u_base;
        }

        public List<Paket> GetPaketeAlle()
        {
            var dataTable = this.b.db.getDB_bu_paketAlle();
            List<Paket> pakete = new List<Paket>();
            foreach (DataRow dr in dataTable.Rows)
            {
                pakete.Add(MapRowToPaket(dr));
            }
            return pakete;
        }

        public Paket GetPaketByID(string PaketID)
        {
            var dataTable = this.b.db.getDB_bu_paketById(PaketID);
            // Only the first row is mapped and any further rows are ignored; an empty table yields
            // null.
            foreach (DataRow dr in dataTable.Rows)
            {
                return MapRowToPaket(dr);
            }
            return null;
        }

        Paket MapRowToPaket(DataRow dr)
        {
            Paket p = new Paket();
            p.Id = dr["Id"].ToString();
            p.Bezeichnung = dr["Paket_Bez"].ToString();
            p.Schulart = dr["Schulart"].ToString();
            p.Fach = dr["Fach"].ToString();
            p.Jahrgang = dr["Jahrgang"].ToString();
            int sort;
            // A DBNull or non-numeric sort column fails the parse, which leaves SortOrder at the
            // value the new Paket already has.
            if (int.TryParse(dr["sort"].ToString(), out sort))
            {
                p.SortOrder = sort;
            }

            return p;
        }

        public bool SaveUpdatePaket(Paket p)
        {
            // A null or empty Id means the package has not been stored yet.
            if (string.IsNullOrEmpty(p.Id))
            {
                // insert
                string newId = this.b.db.getDB_bu_paket_ID();
                // newId is not assigned back to p, so p.Id is still empty after the insert.
                this.b.db.insertDB_bu_paket(newId, p.Bezeichnung, p.Schulart, p.Fach, p.Jahrgang, p.SortOrder);
            }
            else
            {
                
                    // udapate dieser
                    this.b.db.updateDB_bu_paket(p.Id, p.Bezeichnung, p.Schulart, p.Fach, p.Jahrgang, p.SortOrder);
                
            }

            // Both paths return true; a failing insert or update throws instead of returning
            // false.
            return true;
        }

        public void addLMToPaket(string LMid, string paketId,int sort)
        {
           this.b.db.insertDB_bu_paket_besta(LMid, paketId, sort);
        }


        public void RemoveLernmittelFromPaket(string LMid, string paketId)
        {
            // The delete call takes the package ID first, the reverse of this method's parameter
            // order.
            this.b.db.deleteDB_bu_paket_besta(paketId, LMid);
        }

        public bool DeletePaket(Paket objPaket)
        {
            try
            {
                this.b.db.deleteDB_bu_paket(objPaket.Id);
                return true;
            }
            catch (Exception ex)
            {
                // The exception is passed on with an empty message, and the caller only sees
                // false.
                this.b.EM.ErrorHandlingSilent(ex,"");
                return false;
            }
        }

        public List<Paket_Besta> GetElementsOfPaketById(string PaketId)
        {
            List<Paket_Besta> pakBe = new List<Paket_Besta>();
            var dataTable = this.b.db.getDB_bu_paket_besta(PaketId);
            foreach (DataRow dr in dataTable.Rows)
            {
                Paket_Besta pb = new Paket_Besta();
                // Columns are read by position: index 1 is the package ID, 2 the material ID and 3
                // the sort value. Index 0 is not read, so the query's column order must stay
                // fixed.
                pb.BestaId = dr[2].ToString();
                pb.PaketId = dr[1].ToString();
                
                int si;
                if (int.TryParse(dr[3].ToString(), out si))
                { pb.Sort = si; }

                pakBe.Add(pb);
            }

            return pakBe;
        }

        public List<Lernmittel> GetElementsOfPaketByIdAsBesta(string PaketId)
        {
            List<Lernmittel> Lms = new List<Lernmittel>();

            foreach (Paket_Besta lmId in GetElementsOfPaketById(PaketId))
            {
                // Each membership row costs one lookup, so a package with 20 materials takes 21
                // queries. The result keeps the order of the membership rows.
                var tmpDR = this.b.db.GetDB_BU_BESTA_Element(lmId.BestaId);
                Lernmittel lm = new Lernmittel();
                mapInventoryObj.MapLernmittel(tmpDR, ref lm);
                Lms.Add(lm);
            }

            return Lms;
        }

        public void SortOrderLernmittel(Lernmittel aktuellesLernmittel, Paket aktuellesPaket)
        {
            this.b.db.updateDB_bu_paket_bestaSort(aktuellesLernmittel.Id, aktuellesPaket.Id, aktuellesLernmittel.sort);
        }

        public List<Lernmittel> GetLmOfPaketByPakId(string PaketId)
        {
            return GetElementsOfPaketByIdAsBesta(PaketId);
        }

        /// <summary>
        /// The interface versions wrap the void methods and report true whenever no exception is
        /// thrown.
        /// </summary>
        bool IPaketeService.addLMToPaket(string LMid, string paketId, int sort)
        {
            this.addLMToPaket(LMid, paketId, sort);
            return true;
        }

        bool IPaketeService.RemoveLernmittelFromPaket(string LMid, string paketId)
        {
            this.RemoveLernmittelFromPaket(LMid,paketId);
            return true;
        }
    }
}
