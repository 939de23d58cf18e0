/*
 * Builds the DataSets behind several print jobs: a log book for one title, per-title stock
 * statistics, the titles held by a class or group, the package and group lists, and labels for
 * single copies. Each is then handed to the LLPrintExecutor. Each method opens its own
 * ModelDBInventory context, reads BU_* tables, fills rows through the shared Map… helpers and ends
 * with StartDataList or StartDataLabel. Where titles are needed, they come from
 * GetDefaultLernmittel when the preview wants a thumbnail, otherwise from
 * funcGetLernmittelDruckliste. DL7LmKla reads _aktuellesObj and writes _aktuellePerson, which are
 * class fields.
 */
using Business;
using EFEntities;
using Entities;
using InterfacesService;
using InvClient;
using InventoryBibliothek;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {
        /// <summary>
        /// Prints the log entries of a single title into the "Daten" table, one row per BU_Log
        /// record, each row joined with the title's stock record and the person named in the entry.
        /// </summary>
        private void DL11Log(Entities.DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            List<Entities.Lernmittel> tmpLoesungsheft = null;

            // A thumbnail preview takes the default title list instead of the user's print
            // selection.
            if (tmpDL.printThumbnail)
            {
                tmpLoesungsheft = GetDefaultLernmittel();
            }
            else
            {
                tmpLoesungsheft = funcGetLernmittelDruckliste();
            }

            if (tmpLoesungsheft != null)
            {
                DataSet tmpPrintdataset = CreatePrintTableSubUeapLogBuch();
                // Only the first title of the list is logged; an empty list leaves "Daten" empty,
                // but the list is still printed.
                var lm = tmpLoesungsheft.FirstOrDefault();

                if (lm != null)
                {
                    int i = 1;

                    using (ModelDBInventory context = new ModelDBInventory())
                    {
                    var tmplist = context.BU_Log.Where(u => u.lernmittelid == lm.Id).OrderBy(o => o.lernmittelid).ToList();
                    if (tmplist != null)
                    {
                            EFEntities.est_lernmittel tmp = null;

                            foreach(var item in tmplist)
                            {
                                // The stock record is fetched on the first row only; every log row
                                // matched lernmittelid == lm.Id, so that one record fits all of
                                // them and later rows reuse it.
                                if (tmp == null)
                                {
                                    tmp = context.BU_Besta.Where(b => b.buchid == item.lernmittelid).FirstOrDefault();
                                }
                                DataRow tmprow = tmpPrintdataset.Tables["Daten"].NewRow();
                                MappingLogBuchBesta(tmp, tmprow);
                                MappingLogBuchItem(item, tmprow);
                                // The person is looked up for each row by id and person kind, so
                                // one log can mix several people.
                                var pers = _servicePersonen.GetPersonById(item.personid, item.personart);
                                MappingLogBuchPersonen(tmprow, pers);
                                tmpPrintdataset.Tables["Daten"].Rows.Add(tmprow);
                                i++;
                            }
                        }
                    }
                }                

                lpe.StartDataList(this.GetDrucklisteFromDB(tmpDL), tmpPrintdataset, tmpDL, "Daten");
            }
        }

        /// <summary>
        /// Prints one UEAP row per selected title, holding the title's data, a purchase-year
        /// summary and statistics over the condition and location of its copies.
        /// </summary>
        private void DL10Stat(Entities.DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            List<Entities.Lernmittel> tmpLoesungsheft = null;

            if (tmpDL.printThumbnail)
            {
                tmpLoesungsheft = GetDefaultLernmittel();
                // All defaults are marked selected, so the isSelected filter below keeps every one
                // of them.
                tmpLoesungsheft.ForEach(s => s.isSelected = true);
            }
            else
            {
                tmpLoesungsheft = funcGetLernmittelDruckliste();
            }

            if (tmpLoesungsheft != null)
            {
                // Only selected titles are printed, in order of Titel1.
                var tmplist = tmpLoesungsheft.Where(s => s.isSelected == true).OrderBy(s => s.Titel1).ToList();

                if (tmplist != null)
                {
                    Int32 i = 1;
                    DataSet tmpPrintdataset = CreatePrintTableSubUeap();
                    DataRow tmpPrintdatasetrow = tmpPrintdataset.Tables["SubjDaten"].Rows[0];

                    using (ModelDBInventory context = new ModelDBInventory())
                    {
                        foreach (var tmpLM in tmplist)
                        {
                            List<ZustVerblMatcher> tmpzust = new List<ZustVerblMatcher>();
                            // A copy counts as present when geloeschtjn is null or false; deleted
                            // copies take no part in the year summary or the statistics.
                            var tmpindis = context.BU_Indi.Where(s => s.buchid == tmpLM.Id && (s.geloeschtjn == null || s.geloeschtjn == false)).ToList();

                            if (tmpindis != null)
                            {
                                // Groups the copies by purchase year, in ascending order.
                                var listyear = tmpindis.GroupBy(d => d.beschdat.Value.Year).OrderBy(g => g.Key);
                                string anschaffungsjahr_mit_anzahl = "";

                                // With no copies the summary is just the text " Keine Exemplare
                                // verfügbar." and the year loop below adds nothing.
                                if(listyear.Count() == 0)
                                {
                                    anschaffungsjahr_mit_anzahl += " Keine Exemplare verfügbar.";

                                }

                                foreach (var item in listyear)
                                {
                                    // For two copies from 2019 and one from 2021 this gives
                                    // "Jahr:2019-2Stück --Jahr:2021-1Stück --".
                                    anschaffungsjahr_mit_anzahl += "Jahr:" + item.Key.ToString() + "-" + item.Count().ToString() + "Stück --";
                                }

                                foreach (var tmp in tmpindis)
                                {
                                    var tm = new ZustVerblMatcher();
                                    tm.verbleib = tmp.verbleib;
                                    tm.zustand = tmp.zustand;
                                    tmpzust.Add(tm);
                                    // Adds the copies to the Exemplare of the title object that
                                    // came in, so the title is changed in place.
                                    tmpLM.Exemplare.Add(Mapping.MapExemplar(tmp));
                                }

                                DataRow tmprow = tmpPrintdataset.Tables["UEAP"].NewRow();
                                // Def1 is written only if the table from CreatePrintTableSubUeap
                                // has that column.
                                if (tmprow.Table.Columns.Contains("Def1"))
                                {
                                    tmprow["Def1"] = anschaffungsjahr_mit_anzahl;
                                }
                                MapPrintDataLM(ref tmprow, tmpLM);
                                // Statistics come from the zustand/verbleib pairs collected for
                                // this title's copies.
                                MapPrintStatistik(ref tmprow, tmpzust);
                                tmpPrintdataset.Tables["UEAP"].Rows.Add(tmprow);
                                i++;
                            }
                        }
                    }

                    // Removes the row at index 0 of UEAP whenever the table has rows, before the
                    // set is printed with SubjDaten as the driving table.
                    if (tmpPrintdataset.Tables["UEAP"].Rows.Count > 0)
                    {
                        tmpPrintdataset.Tables["UEAP"].Rows.RemoveAt(0);
                    }

                    lpe.StartDataList(this.GetDrucklisteFromDB(tmpDL), tmpPrintdataset, tmpDL, "SubjDaten");
                }
            }
        }


        /// <summary>
        /// Lists each distinct title that any member of the class or group selected in the
        /// navigator holds at least one non-deleted copy of.
        /// </summary>
        private void DL7LmKla(Entities.DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            Int32 i = 1;

            if (_aktuellesObj == null)
            {
                _serviceMSGRepo.SetInfoMessage(new Entities.InfoMsg("Bitte Klasse oder Gruppe im Navigator auswählen!", enumErrorIcons.Warning));
                return;
            }

            // The check compares exact types, so any other type gets the same warning and nothing
            // is printed.
            if (_aktuellesObj.GetType() != typeof(Entities.Klasse) && _aktuellesObj.GetType() != typeof(Entities.Gruppe))
            {
                _serviceMSGRepo.SetInfoMessage(new Entities.InfoMsg("Bitte Klasse oder Gruppe im Navigator auswählen!", enumErrorIcons.Warning));
                return;
            }

            DataSet tmpPrintdataset = CreatePrintTableSubUeap();
            List<Entities.Lernmittel> mylist = new List<Entities.Lernmittel>();

            using (ModelDBInventory context = new ModelDBInventory())
            {
                // Klasse and Gruppe are both read through MetaKlasse to get their Personen.
                foreach (var pers in ((Entities.MetaKlasse)_aktuellesObj).Personen)
                {
                    if (pers != null)
                    {
                        // Overwritten for every non-null member, so after the loop it holds the
                        // last member handled.
                        _aktuellePerson = pers;
                        // Matches copies by both person kind and person id and skips deleted ones.
                        var tmpindi = context.BU_Indi.Where(s => (int)s.personart == (int)pers.personArt && s.personid == pers.Id).Where(s => s.geloeschtjn == null || s.geloeschtjn == false).ToList();

                        if (tmpindi != null)
                        {
                            foreach (var item in tmpindi)
                            {
                                // schauen ob es das buch schon gibt in der mylist
                                if (mylist.Where(s => s.Id == item.buchid).FirstOrDefault() == null)
                                {
                                    // nein - also hinzufügen
                                    var besta = context.BU_Besta.Where(u => u.buchid == item.buchid).FirstOrDefault();
                                    // Each title is added once, however many copies the members
                                    // hold; if no stock record matches buchid, besta is null and
                                    // goes to MapLernmittel as such.
                                    mylist.Add(Mapping.MapLernmittel(besta));
                                }
                            }
                        }
                    }
                }
            }

            foreach (var myLM in mylist)
            {
                DataRow tmprow = tmpPrintdataset.Tables["UEAP"].NewRow();
                MapPrintDataLM(ref tmprow, myLM);
                // Every title row gets the same UE_SD_ID "0".
                tmprow["UE_SD_ID"] = "0";

                i++;
                tmpPrintdataset.Tables["UEAP"].Rows.Add(tmprow);
            }

            // As in the other lists, the row at index 0 of UEAP is removed before the set is
            // sorted with SortLMonDataset and printed.
            if (tmpPrintdataset.Tables["UEAP"].Rows.Count > 0)
            {
                tmpPrintdataset.Tables["UEAP"].Rows.RemoveAt(0);
            }
            var tmpPrintdataset2 = SortLMonDataset(tmpPrintdataset);
            lpe.StartDataList(this.GetDrucklisteFromDB(tmpDL), tmpPrintdataset2, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Prints every BU_Paket record as one UEAP row, in order of bezeichnung.
        /// </summary>
        private void DL14Pak(Entities.DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            Int32 i = 1;
            Int32 j = 0;

            DataSet tmpPrintdataset = CreatePrintTableSubUeap();

            using (ModelDBInventory context = new ModelDBInventory())
            {
                var tmp = context.BU_Paket.OrderBy(s => s.bezeichnung).ToList();

                if (tmp != null)
                {
                    foreach (var tmpitem in tmp)
                    {
                        DataRow tmprow = tmpPrintdataset.Tables["UEAP"].NewRow();
                        // i numbers the rows 1, 2, 3…, while j is never changed, so the second
                        // argument is always "0".
                        MapPrintDataSchuelerUEAP(ref tmprow, i, j.ToString());
                        MapPrintDataPaket(ref tmprow, i, j.ToString(), tmpitem);

                        tmpPrintdataset.Tables["UEAP"].Rows.Add(tmprow);
                        i++;
                    }
                }
            }

            if (tmpPrintdataset.Tables["UEAP"].Rows.Count > 0)
            {
                tmpPrintdataset.Tables["UEAP"].Rows.RemoveAt(0);
            }

            lpe.StartDataList(this.GetDrucklisteFromDB(tmpDL), tmpPrintdataset, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Prints every BU_Gruppe record as one UEAP row, in order of bezeichnung, using the same
        /// counters as DL14Pak.
        /// </summary>
        private void DL14Gruppe(Entities.DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            Int32 i = 1;
            Int32 j = 0;

            DataSet tmpPrintdataset = CreatePrintTableSubUeap();

            using (ModelDBInventory context = new ModelDBInventory())
            {
                var tmp = context.BU_Gruppe.OrderBy(s => s.bezeichnung).ToList();

                if (tmp != null)
                {
                    foreach (var tmpitem in tmp)
                    {
                        DataRow tmprow = tmpPrintdataset.Tables["UEAP"].NewRow();
                        MapPrintDataGruppen(ref tmprow, i, j.ToString(), tmpitem);

                        tmpPrintdataset.Tables["UEAP"].Rows.Add(tmprow);
                        i++;
                    }
                }
            }

            if (tmpPrintdataset.Tables["UEAP"].Rows.Count > 0)
            {
                tmpPrintdataset.Tables["UEAP"].Rows.RemoveAt(0);
            }

            lpe.StartDataList(this.GetDrucklisteFromDB(tmpDL), tmpPrintdataset, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Prints one label per copy of each title whose bcdruckjn is false and which is not
        /// deleted.
        /// </summary>
        private void DL25LmSch(Entities.DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            List<Entities.Lernmittel> tmpLoesungsheft = null;

            if (tmpDL.printThumbnail)
            {
                tmpLoesungsheft = GetDefaultLernmittel();
            }
            else
            {
                tmpLoesungsheft = funcGetLernmittelDruckliste();
            }

            Int32 i = 1;
            Int32 j = 0;

            DataSet tmpPrintdataset = CreatePrintTableSubUeap();

            // If no title list comes back, nothing is printed and no message is shown.
            if (tmpLoesungsheft != null)
            {


                using (ModelDBInventory context = new ModelDBInventory())
                {
                    foreach (var item in tmpLoesungsheft)
                    {
                        var tmpindis = context.BU_Indi.Where(s => s.bcdruckjn == false && s.buchid == item.Id && (s.geloeschtjn == null || s.geloeschtjn == false)).ToList();
                        if (tmpindis != null)
                        {
                            foreach (var tmpindi in tmpindis)
                            {
                                DataRow tmprow = tmpPrintdataset.Tables["UEAP"].NewRow();
                                // Each matching copy is also added to the title's Exemplare before
                                // the row is mapped.
                                item.Exemplare.Add(Mapping.MapExemplar(tmpindi));
                                MapPrintDataSchuelerUEAP(ref tmprow, i, j.ToString());
                                MapPrintDataLM(ref tmprow, item);
                                // Barcode and BarcodeNum hold the same value, both built from the
                                // copy id.
                                tmprow["Barcode"] = PrintAddaBexemplarId(tmpindi.id);
                                tmprow["BarcodeNum"] = PrintAddaBexemplarId(tmpindi.id);

                                // The price is worked out from the title's PreisSchueler and the
                                // copy's purchase date and written into the row.
                                BerechneaktuellenPreis(item.PreisSchueler, tmpindi.beschdat.Value, tmprow);

                                tmpPrintdataset.Tables["UEAP"].Rows.Add(tmprow);
                                i++;
                            }
                        }
                    }
                }

                if (tmpPrintdataset.Tables["UEAP"].Rows.Count > 0)
                {
                    tmpPrintdataset.Tables["UEAP"].Rows.RemoveAt(0);
                }

                // Unlike the other jobs, this one goes to StartDataLabel with UEAP as the driving
                // table.
                lpe.StartDataLabel(this.GetDrucklisteFromDB(tmpDL), tmpPrintdataset, tmpDL, "UEAP");
            }
        }

    }
}
