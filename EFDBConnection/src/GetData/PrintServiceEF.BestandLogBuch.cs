/*
 * Builds DataSets of inventory, package, room and log-book records and passes each one, with a
 * list template from GetDrucklisteFromDB, to an LLPrintExecutor through StartDataList. Most list
 * methods start from a DataSet made by a CreatePrintTable helper and add one row per record
 * through the Map/Mapping helpers. Most of them also drop the first row of the detail table before
 * printing. Records come from the Lernmittel and Pakete services or straight from ModelDBInventory
 * contexts. The shared fields _aktuellePerson and _aktuellesObj are set by the PrintLogBuch
 * methods, cleared by the DL30 methods and read by DL11LogPreis, so that method depends on the
 * calls made before it.
 */
using Business;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {
        /// <summary>
        /// Lists the exemplars returned by GetExemplareLeihname for the given loan flag on the
        /// Exemplare.lst template without the designer; they are sorted by IdLernmittel and then
        /// IdExemplar before ToList, so DLInventurExemplare receives them in that order.
        /// </summary>
        public void InventurShowAusgeliehenJN(bool ausgeliehenJN)
        {
            LLPrintExecutor lpe = CreatePrintExecutor();
            DrucklistenVorschau tmpDL = new DrucklistenVorschau((int)PrintValues.Inventur_Ausgeliehen);
            tmpDL.RelativPath = "Listen\\Exemplare.lst";
            tmpDL.FileName = "Exemplare.lst";
            tmpDL.printWithDesigner = false;

            var exemplare = _serviceLernmittel.GetExemplareLeihname(ausgeliehenJN).OrderBy(s => s.IdLernmittel).ThenBy(s => s.IdExemplar);
            DLInventurExemplare(tmpDL, exemplare.ToList(), lpe);
        }

        /// <summary>
        /// Uses the same print value as InventurShowAusgeliehenJN, but with the Lernmittel.lst
        /// template and the exemplars from GetExemplareInventur(false), handed to DLInventur in
        /// IdLernmittel then IdExemplar order.
        /// </summary>
        public void InventurShowAusgeliehen()
        {
            LLPrintExecutor lpe = CreatePrintExecutor();
            DrucklistenVorschau tmpDL = new DrucklistenVorschau((int)PrintValues.Inventur_Ausgeliehen);
            tmpDL.RelativPath = "Listen\\Lernmittel.lst";
            tmpDL.FileName = "Lernmittel.lst";
            tmpDL.printWithDesigner = false;

            var exemplare = _serviceLernmittel.GetExemplareInventur(false).OrderBy(s => s.IdLernmittel).ThenBy(s => s.IdExemplar);
            DLInventur(tmpDL, exemplare.ToList(), lpe);
        }

        /// <summary>
        /// Sorting the DefaultView alone does not reorder rows, so both tables are copied with
        /// ToTable into a new DataSet, which makes the sorted order the physical row order for the
        /// report.
        /// </summary>
        private static System.Data.DataSet SortLMonDataset(System.Data.DataSet ds)
        {
            //wird nur für LM genutzt
            string ueberschrift = "SubjDaten", unterueberschrift = "UEAP";
            ds.Tables[unterueberschrift].DefaultView.Sort = "Buchtitel1 ASC";
            DataSet ds1 = new DataSet();
            ds1.Tables.Add(ds.Tables[ueberschrift].DefaultView.ToTable());
            ds1.Tables.Add(ds.Tables[unterueberschrift].DefaultView.ToTable());
            // By default this relation creates constraints, so adding it throws unless every UEAP
            // first-column value matches a SubjDaten first-column value and the SubjDaten values
            // are unique.
            DataRelation dr = new DataRelation("rel2", ds1.Tables[ueberschrift].Columns[0], ds1.Tables[unterueberschrift].Columns[0]);
            ds1.Relations.Add(dr);
            // Renumbers Nummer and lfdnr after sorting, replacing the numbers the callers assigned
            // before it; rows "B" (1) and "A" (2) end up as "A" = 1 and "B" = 2.
            int i = 1;
            foreach (DataRow var in ds1.Tables[unterueberschrift].Rows)
            {
                var["Nummer"] = i.ToString();
                var["lfdnr"] = i.ToString();
                i++;
            }

            return ds1;
        }

        /// <summary>
        /// Prints the learning materials for one Verbleib and writes the sum of their pupil prices
        /// into the header table.
        /// </summary>
        private void DL30Lm(DrucklistenVorschau tmpDL, LLPrintExecutor lpe, Verbleib verbleib)
        {
            // count numbers the rows from 1 in the order the service returns them; gesPreis totals
            // the values parsed by GetPreisFromString, so prices of 12.50 and 7.50 give 20.0.
            int count = 1; double gesPreis = 0.0;

            DataSet printTable;
            _aktuellePerson = null;
            _aktuellesObj = null;
            printTable = this.CreatePrintTableSubUeap();

            // A null list prints nothing at all, because StartDataList is only reached inside this
            // branch; an empty list still prints with a total of 0.
            List<Lernmittel> listAwd = _serviceLernmittel.GetLernmittelVerbleib(verbleib);
            if (listAwd != null)
            {
                foreach (Lernmittel awd in listAwd)
                {
                    DataRow dr = printTable.Tables["UEAP"].NewRow();

                    MapPrintDataLM(ref dr, awd);
                    // The row number is only set when the template table defines a Nummer column.
                    if (dr.Table.Columns.Contains("Nummer"))//nummer des datensatzes
                    {
                        dr["Nummer"] = count.ToString();
                    }

                    printTable.Tables["UEAP"].Rows.Add(dr);
                    gesPreis += GetPreisFromString(awd.PreisSchueler);
                    count++;
                }

                // The total goes into the first SubjDaten row, so the header table must already
                // hold a row when it is created.
                printTable.Tables["SubjDaten"].Rows[0]["xDef2"] = gesPreis;
                if (printTable.Tables["UEAP"].Rows.Count > 0)
                {
                    //remove LEERZEILE im Drucklisten-Template-Table
                    printTable.Tables["UEAP"].Rows.RemoveAt(0);
                }
                // Sorting runs after the first row is removed, so the renumbering in
                // SortLMonDataset starts at 1 with the first remaining row.
                var printTableSorted = SortLMonDataset(printTable);
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), printTableSorted, tmpDL, "SubjDaten");
            }
        }

        /// <summary>
        /// Follows the same steps as DL30Lm but takes its records from
        /// GetLernmittelVerbleibausgemustert and writes no price total, so xDef2 keeps whatever
        /// CreatePrintTableSubUeap put there.
        /// </summary>
        private void DL30Lmausgemu(DrucklistenVorschau tmpDL, LLPrintExecutor lpe, Verbleib verbleib)
        {
            int count = 1;

            DataSet printTable;
            _aktuellePerson = null;
            _aktuellesObj = null;
            printTable = this.CreatePrintTableSubUeap();

            List<Lernmittel> listAwd = _serviceLernmittel.GetLernmittelVerbleibausgemustert();
            if (listAwd != null)
            {
                foreach (Lernmittel awd in listAwd)
                {
                    DataRow dr = printTable.Tables["UEAP"].NewRow();

                    MapPrintDataLM(ref dr, awd);
                    if (dr.Table.Columns.Contains("Nummer"))//nummer des datensatzes
                    {
                        dr["Nummer"] = count.ToString();
                    }

                    printTable.Tables["UEAP"].Rows.Add(dr);
                    count++;
                }
                if (printTable.Tables["UEAP"].Rows.Count > 0)
                {
                    //remove LEERZEILE im Drucklisten-Template-Table
                    printTable.Tables["UEAP"].Rows.RemoveAt(0);
                }
                var printTableSorted = SortLMonDataset(printTable);
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), printTableSorted, tmpDL, "SubjDaten");
            }
        }

        /// <summary>
        /// Lists the learning materials of each package in one flat UEAP table, and count keeps
        /// running across packages.
        /// </summary>
        private void DL18LmPak(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            int count = 1;

            DataSet printTable;
            printTable = this.CreatePrintTableSubUeap();

            List<Paket> listPak = null;
            // With printThumbnail set, the packages from GetDefaultPaket are used; otherwise the
            // list comes from the funcGetPaketeDruckliste delegate.
            if (tmpDL.printThumbnail)
            {
                listPak = GetDefaultPaket();
            }
            else
                listPak = funcGetPaketeDruckliste();
            if (listPak != null)
            {
                foreach (Paket pak in listPak)
                {
                    var listLmp = _servicePakete.GetLmOfPaketByPakId(pak.Id).ToList(); ;
                    foreach (Lernmittel lm in listLmp)
                    {
                        DataRow dr = printTable.Tables["UEAP"].NewRow();
                        MapPrintDataLM(ref dr, lm);
                        if (dr.Table.Columns.Contains("Nummer"))//nummer des datensatzes
                        {
                            dr["Nummer"] = count.ToString();
                        }
                        // Every row gets UE_SD_ID 0, whichever package it came from.
                        dr["UE_SD_ID"] = 0;
                        printTable.Tables["UEAP"].Rows.Add(dr);
                        count++;
                    }
                }
                if (printTable.Tables["UEAP"].Rows.Count > 0)
                {
                    //remove LEERZEILE im Drucklisten-Template-Table
                    printTable.Tables["UEAP"].Rows.RemoveAt(0);
                }

                var printTableSorted = SortLMonDataset(printTable);
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), printTableSorted, tmpDL, "SubjDaten");
            }
        }

        /// <summary>
        /// Fills three tables: one Ort row per room and, after it, one Lernmittel row for each
        /// record whose ort.id matches that room. iKapLabel counts rooms, while iLmLabel keeps
        /// counting across rooms, so if room 1 holds two items, room 2's first item is labelled 3.
        /// </summary>
        private void DL48Raum(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            try
            {
                DataSet printTable = CreatePrintTableSubUeapRaum();
                int iKapLabel = 1;//startwert für kapitel
                int iLmLabel = 1;//startwert für lernmittel
                using (var db = new ModelDBInventory())
                {
                    List<est_lernmittel> lms = db.BU_Besta.Include("ort").OrderBy(s => s.bezeichnung).ToList();
                    List<est_Ort> raeume = db.BU_Ort.ToList();
                    // Writes 1 into the first cell of the Daten template row, which must already
                    // exist.
                    printTable.Tables["Daten"].Rows[0][0] = 1;
                    if (raeume != null)
                    {
                        foreach (var item in raeume)
                        {
                            DataRow dr = printTable.Tables["Ort"].NewRow();
                            MappingRaumItem(item, dr, iKapLabel);
                            printTable.Tables["Ort"].Rows.Add(dr);
                            // Runs one query per room to load that room's records.
                            var lmsots = db.BU_Besta.Where(s => s.ort.id == item.id).ToList();

                            foreach (var lmi in lmsots)
                            {
                                DataRow drI = printTable.Tables["Lernmittel"].NewRow();
                                MappingRaumLMItem(lmi, drI, iKapLabel, iLmLabel);

                                printTable.Tables["Lernmittel"].Rows.Add(drI);
                                iLmLabel++;
                            }
                            // Commits the pending row states after each room.
                            printTable.AcceptChanges();
                            iKapLabel++;
                        }
                    }
                }
                // Unlike the other lists, the first Ort row is removed only when more than one row
                // exists, so with no rooms the template row remains.
                if (printTable.Tables["Ort"].Rows.Count > 1)
                {
                    //remove LEERZEILE im Drucklisten-Template-Table
                    printTable.Tables["Ort"].Rows.RemoveAt(0);
                }
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), printTable, tmpDL, "Daten");
            }
            catch (Exception ex)
            {
                // Any failure is logged and swallowed, so nothing is printed and the caller gets
                // no exception.
                log.Error(ex);
            }
        }

        /// <summary>
        /// Falls back to the first person of the current class or group when no person is set. The
        /// exact type test matches only Klasse and Gruppe, not subclasses of them. The method
        /// returns without printing if that still yields no person.
        /// </summary>
        private void DL11LogPreis(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)//PREIS AUSGABE
        {
            if (_aktuellePerson == null)
                if (_aktuellesObj.GetType() == typeof(Klasse) ||
                    _aktuellesObj.GetType() == typeof(Gruppe))
                    if (((MetaKlasse)_aktuellesObj).Personen.Count > 0)
                        _aktuellePerson = ((MetaKlasse)_aktuellesObj).Personen[0];
            if (_aktuellePerson == null)
                return;

            DataSet printTable;
            printTable = CreatePrintTableSubUeapLogBuch();
            int counter = 1;

            using (ModelDBInventory dbContext = new ModelDBInventory())
            {
                // Entries are filtered by both id and personArt and ordered by lernmittelid, which
                // lets the loop below reuse the loaded record for consecutive entries; entries for
                // items 5, 5, 7 cause two queries.
                List<est_Log> lb = dbContext.BU_Log.Where(u => u.personid == this._aktuellePerson.Id && u.personart == this._aktuellePerson.personArt).OrderBy(o => o.lernmittelid).ToList();
                if (lb != null)
                {
                    est_lernmittel t = null;
                    foreach (var entry in lb)
                    {
                        // t is fetched again whenever the entry's lernmittelid differs from the
                        // loaded record, while the entries are ordered by lernmittelid.
                        if (t == null || t.buchid != entry.lernmittelid)
                            t = dbContext.BU_Besta.Where(b => b.buchid == entry.lernmittelid).FirstOrDefault();
                        DataRow drUeap = printTable.Tables["Daten"].NewRow();
                        // Each new row starts as a copy of the first Daten row's values, so
                        // columns that no mapping fills keep the template's defaults.
                        drUeap.ItemArray = printTable.Tables["Daten"].Rows[0].ItemArray.Clone() as object[];

                        MappingLogBuchBesta(t, drUeap);
                        // Exemplar-specific columns are only filled when the entry names an
                        // exemplar and that exemplar is found in BU_Indi.
                        if (!String.IsNullOrEmpty(entry.exemplarid))
                        {
                            var temp3 = dbContext.BU_Indi.Where(u => u.id == entry.exemplarid).FirstOrDefault();
                            if (temp3 != null)
                            {
                                Lernmittel lernmittel = Mapping.MapLernmittel(t);
                                Exemplar exemplar = Mapping.MapExemplar(temp3);

                                SubjDatenExtraMappingLM(lernmittel, exemplar, drUeap);
                            }
                        }

                        MappingLogBuchItem(entry, drUeap);
                        // The person is looked up again for each entry; because of the filter
                        // above, every entry belongs to the same person.
                        Person user = _servicePersonen.GetPersonById(entry.personid, entry.personart);

                        MappingLogBuchPersonen(drUeap, user);
                        printTable.Tables["Daten"].Rows.Add(drUeap);
                        counter++;
                    }
                }
            }
            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), printTable, tmpDL, "Daten");
        }

        /// <summary>
        /// Prints the pupil's whole log book in date order; both shared fields are set to the pupil
        /// first, so later code that reads them sees this person.
        /// </summary>
        public void PrintLogBuchGesamt(Person aktSchueler, bool designer = false)
        {
            _aktuellesObj = aktSchueler;
            _aktuellePerson = aktSchueler;
            DrucklistenVorschau tmpDL = new DrucklistenVorschau((int)PrintValues.Liste_LogBuch);
            tmpDL.RelativPath = "Listen\\LogBuch.lst";
            tmpDL.FileName = Path.GetFileName(tmpDL.RelativPath);
            tmpDL.printWithDesigner = designer;

            int counter = 1;

            DataSet printTable = CreatePrintTableSubUeapLogBuch();
            using (ModelDBInventory dbContext = new ModelDBInventory())
            {
                List<est_Log> lb = dbContext.BU_Log.Where(u => u.personart == aktSchueler.personArt && u.personid == aktSchueler.Id).OrderBy(o => o.datum).ToList();
                if (lb != null)
                {
                    foreach (var entry in lb)
                    {
                        // Runs two queries per entry; either result may be null, and a missing
                        // item record is passed to MappingLogBuchBesta unchanged.
                        var temp2 = dbContext.BU_Besta.Where(b => b.buchid == entry.lernmittelid).FirstOrDefault();
                        var temp3 = dbContext.BU_Indi.Where(u => u.id == entry.exemplarid).FirstOrDefault();
                        DataRow drUeap = printTable.Tables["Daten"].NewRow();
                        MappingLogBuchBesta(temp2, drUeap);
                        MappingLogBuchItem(entry, drUeap);
                        MappingLogBuchPersonen(drUeap, this._aktuellePerson);
                        // Computes the current price from the row's Preis_Leiher, as it stands
                        // after the three mapping calls, and from the exemplar's beschdat; this is
                        // only done when the exemplar record exists.
                        if (temp3 != null)
                            BerechneaktuellenPreis(drUeap["Preis_Leiher"].ToString(), temp3.beschdat, drUeap);
                        printTable.Tables["Daten"].Rows.Add(drUeap);
                        counter++;
                    }
                }
            }
            // The first row is removed after the loop, so the added entries stay in date order.
            if (printTable.Tables["Daten"].Rows.Count > 0)
            {
                //remove LEERZEILE im Drucklisten-Template-Table
                printTable.Tables["Daten"].Rows.RemoveAt(0);
            }
            LLPrintExecutor lpe = CreatePrintExecutor();
            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), printTable, tmpDL, "Daten");
        }
        /// <summary>
        /// Same as PrintLogBuchGesamt but limited to entries from the last 24 hours.
        /// </summary>
        public void PrintLogBuchAktuell(Person aktSchueler, bool designer = false)
        {
            _aktuellesObj = aktSchueler;
            _aktuellePerson = aktSchueler;
            DrucklistenVorschau tmpDL = new DrucklistenVorschau((int)PrintValues.Liste_LogBuch);
            tmpDL.RelativPath = "Listen\\LogBuch.lst";
            tmpDL.FileName = Path.GetFileName(tmpDL.RelativPath);
            tmpDL.printWithDesigner = designer;

            int counter = 1;

            DataSet printTable = CreatePrintTableSubUeapLogBuch();
            using (ModelDBInventory dbContext = new ModelDBInventory())
            {
                // The cutoff is the current time minus one day: a run at 10:00 includes entries
                // dated after 10:00 on the previous day.
                DateTime suchdatum = DateTime.Now.AddDays(-1);
                List<est_Log> lb = dbContext.BU_Log.Where(u => u.personart == aktSchueler.personArt && u.personid == aktSchueler.Id && u.datum > suchdatum).OrderBy(o => o.datum).ToList();
                if (lb != null)
                {
                    foreach (var entry in lb)
                    {
                        var temp2 = dbContext.BU_Besta.Where(b => b.buchid == entry.lernmittelid).FirstOrDefault();
                        var temp3 = dbContext.BU_Indi.Where(u => u.id == entry.exemplarid).FirstOrDefault();
                        DataRow drUeap = printTable.Tables["Daten"].NewRow();
                        MappingLogBuchBesta(temp2, drUeap);
                        MappingLogBuchItem(entry, drUeap);
                        MappingLogBuchPersonen(drUeap, _aktuellePerson);
                        if (temp3 != null)
                            BerechneaktuellenPreis(drUeap["Preis_Leiher"].ToString(), temp3.beschdat, drUeap);
                        printTable.Tables["Daten"].Rows.Add(drUeap);
                        counter++;
                    }

                }
            }
            if (printTable.Tables["Daten"].Rows.Count > 0)
            {
                //remove LEERZEILE im Drucklisten-Template-Table
                printTable.Tables["Daten"].Rows.RemoveAt(0);
            }
            LLPrintExecutor lpe = CreatePrintExecutor();
            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), printTable, tmpDL, "Daten");
        }
    }
}
