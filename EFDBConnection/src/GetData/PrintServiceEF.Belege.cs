/*
 * Builds the DataSets behind the Leihschein, Haftschein, ID card, label, inventory, Mahnung,
 * Gutschein and logbook printouts, and hands each one to an LLPrintExecutor as list or label
 * output. Most methods follow the same path: create a dataset with CreatePrintTableSubUeap (or the
 * logbook variant), append one row per loaded record through the shared MapPrintData helpers,
 * usually drop row 0, then start the layout described by a DrucklistenVorschau. The selection
 * fields _aktuellePerson and _aktuellesObj are shared state: the private DL methods read them, and
 * several methods overwrite them, so they stay changed after a print. Loan rows come from BU_Indi
 * and logbook rows from BU_Log through short-lived ModelDBInventory contexts, while Lernmittel and
 * Exemplar details come from _serviceLernmittel.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using log4net;
using InventoryBibliothek;
using Entities;
using Business;
using InterfacesService;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {

        /// <summary>
        ///  Ausgabe Leihschein Person
        /// </summary>
        /// <param name="tmpDL"></param>
        /// <param name="lpe"></param>
        private void DL9LmLeh(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            // A person must be selected in the shared field; otherwise nothing is printed and only
            // an info message is shown.
            if (_aktuellePerson != null)
            {
                // Running position written into each row, starting at 1, so three loans are
                // numbered 1, 2 and 3.
                int printCounter = 1;
                // The context is disposed at the end of the using block, so the query results are
                // loaded with ToList before iteration and the print is started inside the block.
                using (ModelDBInventory edc = new ModelDBInventory())
                {
                    //Klasse exist - Daten sammeln, Einträge für DL management
                    DataSet ds = CreatePrintTableSubUeap();

                    // Loans of the selected person: both id and person type must match, with the
                    // enum values compared as ints, and rows whose geloeschtjn is true are
                    // skipped, while false and null both count as not deleted.
                    var results = edc.BU_Indi.Where(u => u.personid == _aktuellePerson.Id && (int)u.personart == (int)_aktuellePerson.personArt && (u.geloeschtjn == false || u.geloeschtjn == null)).ToList();


                    foreach (var item in results)
                    {
                        // Each loan is joined to its full Lernmittel through the service by
                        // buchid, one lookup per row.
                        var lm = _serviceLernmittel.GetLernmittelById(item.buchid);
                        DataRow row = ds.Tables["UEAP"].NewRow();

                        // The loaned copy is attached to the Lernmittel object so the mapping
                        // helpers see it with the title.
                        lm.Exemplare.Add(Mapping.MapExemplar(item));
                        MapPrintDataSchuelerUEAP(ref row, printCounter, "0");
                        MapPrintDataLM(ref row, lm);
                        MapPrintDataExempl(ref row, item);


                        // The current price is derived from the pupil price and the acquisition
                        // date of this copy and written into the row.
                        BerechneaktuellenPreis(lm.PreisSchueler, item.beschdat, row);

                        ds.Tables["UEAP"].Rows.Add(row);
                        printCounter += 1;
                    }
                    // The loop only appends, so any row the fresh dataset already held stays at
                    // index 0 and is what this removal targets.
                    if (ds.Tables["UEAP"].Rows.Count > 0)
                    {
                        ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
                    }

                    var tmpdataset_temp = ds;
                    var tmpdataset = SortLMonDataset(tmpdataset_temp);
                    // The count shown in the layout is taken after the removal, so it matches the
                    // number of loan rows; this assumes SubjDaten holds at least one row, or the
                    // indexer throws.
                    tmpdataset.Tables["SubjDaten"].Rows[0]["xDef4"] = ("Anzahl Lernmittel: " + ds.Tables["UEAP"].Rows.Count);

                    //Drucklistenausgabe Verzweigung abarbeiten
                    lpe.StartDataList(GetDrucklisteFromDB(tmpDL), tmpdataset, tmpDL, "SubjDaten");
                }
            }
            else
            {
                var msgError = new InfoMsg("Wählen Sie bitte eine Person aus.", enumErrorIcons.Information);
                _serviceMSGRepo.SetInfoMessage(msgError);
            }
        }


        /// <summary>
        /// Haftschein Persons
        /// </summary>
        private void DL5LmSch(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            // With no class selected the Haftschein cannot be printed, whether or not a person is
            // selected, so both of the first two branches end with the same message.
            if (_aktuellesObj == null && _aktuellePerson == null)
            {
                var msgError = new InfoMsg("Wählen Sie bitte eine Klasse/Person aus.", enumErrorIcons.Information);
                _serviceMSGRepo.SetInfoMessage(msgError);
            }
            else if (_aktuellesObj == null && _aktuellePerson != null)
            {
                var msgError = new InfoMsg("Wählen Sie bitte eine Klasse/Person aus.", enumErrorIcons.Information);
                _serviceMSGRepo.SetInfoMessage(msgError);
            }
            else
            {

                int printCounter = 1;
                DataSet ds = CreatePrintTableSubUeap();

                // Class-like selections print one Haftschein per member; the cast to MetaKlasse
                // relies on each of these three types being a MetaKlasse.
                if (_aktuellesObj.GetType() == typeof(Klasse) || _aktuellesObj.GetType() == typeof(MetaKlasse) || _aktuellesObj.GetType() == typeof(Gruppe))
                {

                    foreach (var person in ((MetaKlasse)_aktuellesObj).Personen)
                    {
                        // HaftscheinPerson reads the shared _aktuellePerson, so it is set before
                        // each call, and it keeps the last member once the loop ends.
                        _aktuellePerson = person;
                        // A fresh dataset per member makes every person a separate print job
                        // without rows from earlier members.
                        ds = CreatePrintTableSubUeap();
                        // printCounter is passed by value and never changed here, so each member's
                        // positions start again at 1.
                        HaftscheinPerson(tmpDL, lpe, ds, printCounter);

                        if (ds.Tables["UEAP"].Rows.Count > 0)
                        {
                            ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
                        }
                        var sortedSD = SortLMonDataset(ds);
                        sortedSD.Tables["SubjDaten"].Rows[0]["xDef4"] = ("Anzahl Lernmittel: " + ds.Tables["UEAP"].Rows.Count);
                        //Drucklistenausgabe Verzweigung abarbeiten

                        lpe.StartDataList(GetDrucklisteFromDB(tmpDL), sortedSD, tmpDL, "SubjDaten");

                        //Print provisorisch, Starting immer nur 1.Person anzeigen für Designer
                        if (tmpDL.printWithDesigner)
                        {
                            // In designer mode only the first member is sent, so the layout
                            // designer opens once instead of once per person.
                            return;
                        }
                    }
                }
                else
                {
                    // Any other selection type falls back to the selected person, if there is one.
                    if (_aktuellePerson != null)
                    {
                        HaftscheinPerson(tmpDL, lpe, ds, printCounter);
                        if (ds.Tables["UEAP"].Rows.Count > 0)
                        {
                            ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
                        }

                        var tmpdataset = SortLMonDataset(ds);
                        tmpdataset.Tables["SubjDaten"].Rows[0]["xDef4"] = ("Anzahl Lernmittel: " + ds.Tables["UEAP"].Rows.Count);

                        //Drucklistenausgabe Verzweigung abarbeiten
                        lpe.StartDataList(GetDrucklisteFromDB(tmpDL), tmpdataset, tmpDL, "SubjDaten");
                    }
                    else
                    {
                        var msgError = new InfoMsg("Wählen Sie bitte eine Klasse/Person aus.", enumErrorIcons.Information);
                        _serviceMSGRepo.SetInfoMessage(msgError);
                    }

                }
            }



        }

        /// <summary>
        /// Für DL5: Datensätze aus der Datenbank holen, und Datenset befüllen
        /// bzw. für jede Person in der aktuellen Klasse
        /// </summary>
        /// <param name="tmpDL"></param>
        /// <param name="lpe"></param>
        private void HaftscheinPerson(DrucklistenVorschau tmpDL, LLPrintExecutor lpe, DataSet ds, int counter)
        {
            // Without a selected person the dataset is left untouched, so callers then print only
            // what CreatePrintTableSubUeap supplied.
            if (_aktuellePerson != null)
            {
                using (ModelDBInventory edc = new ModelDBInventory())
                {
                    //Klasse exist - Daten sammeln, Einträge für DL management

                    var results = edc.BU_Indi.Where(u => u.personid == _aktuellePerson.Id && (int)u.personart == (int)_aktuellePerson.personArt && (u.geloeschtjn == false || u.geloeschtjn == null)).ToList();

                    // Same row building as the Leihschein; counter is a value parameter, so the
                    // increments stay local and the caller's value is unchanged.
                    foreach (var item in results)
                    {
                        var lm = _serviceLernmittel.GetLernmittelById(item.buchid);
                        DataRow row = ds.Tables["UEAP"].NewRow();

                        lm.Exemplare.Add(Mapping.MapExemplar(item));
                        MapPrintDataSchuelerUEAP(ref row, counter, "0");
                        MapPrintDataLM(ref row, lm);
                        MapPrintDataExempl(ref row, item);

                        BerechneaktuellenPreis(lm.PreisSchueler, item.beschdat, row);

                        ds.Tables["UEAP"].Rows.Add(row);
                        counter += 1;
                    }
                }
            }
        }

        /// <summary>
        /// Print Datenset mit 1 leeren Datensatz bzw.
        /// </summary>
        /// <param name="tmpDL"></param>
        /// <param name="lpe"></param>
        private void DLNoData(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            // Prints the layout with no item rows: the fresh dataset loses its first UEAP row, and
            // only the SubjDaten table feeds the list.
            DataSet ds = CreatePrintTableSubUeap();
            if (ds.Tables["UEAP"].Rows.Count > 0)
            {
                ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
            }

            //Drucklistenausgabe Verzweigung abarbeiten
            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
        }


        /// <summary>
        /// ID cards are printed as labels, one UEAP row per member of the selected class or group.
        /// </summary>
        private void Ausweisdruck(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            // Mitglieder der Klasse holen
            // Daten umfüllen, sammeln
            if (_aktuellesObj == null)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Fehler Person!", enumErrorIcons.Warning));
                return;
            }

            // Only Klasse or Gruppe is accepted here, so a plain MetaKlasse selection is rejected,
            // unlike in the Haftschein.
            if (_aktuellesObj.GetType() != typeof(Klasse) && _aktuellesObj.GetType() != typeof(Gruppe))
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Bitte Klasse oder Gruppe im Navigator auswählen!", enumErrorIcons.Information));
                return;
            }

            DataSet ds = CreatePrintTableSubUeap();
            // Positions start at 0 here, while the list printouts start counting at 1.
            int iterator = 0;

            // Null entries in the member list are skipped and get no position number.
            foreach (Entities.Person item in ((MetaKlasse)_aktuellesObj).Personen)
            {
                if (item != null)
                {

                    // The shared person is set per member before the row is mapped, and it keeps
                    // the last member after the loop.
                    _aktuellePerson = item;
                    DataRow row = ds.Tables["UEAP"].NewRow();

                    InitUEAPDruck(ref row);
                    MapPrintDataSchuelerUEAP(ref row, iterator, "0");

                    ds.Tables["UEAP"].Rows.Add(row);
                    iterator += 1;
                }
            }

            if (ds.Tables["UEAP"].Rows.Count > 0)
            {
                ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
            }

            // UEAP is the root table for the label run, not SubjDaten as in the list printouts.
            lpe.StartDataLabel(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "UEAP");
        }

        /// <summary>
        /// Each Lernmittel chosen in the dialog is reloaded by id so the row is mapped from the
        /// full record rather than the dialog's copy.
        /// </summary>
        private void DL4(DrucklistenVorschau tmpDL, List<Lernmittel> ListeVonDialog, LLPrintExecutor lpe)
        {
            DataSet ds = CreatePrintTableSubUeap();

            foreach (var item in ListeVonDialog)
            {
                var fullLernmittelDB = _serviceLernmittel.GetLernmittelById(item.Id);
                DataRow row = ds.Tables["UEAP"].NewRow();
                MapPrintDataLM(ref row, fullLernmittelDB);
                // UE_SD_ID is set to 0 for every row; no pupil data is mapped for this list.
                row["UE_SD_ID"] = 0;

                ds.Tables["UEAP"].Rows.Add(row);
            }

            if (ds.Tables["UEAP"].Rows.Count > 0)
            {
                ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
            }


            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// One row per exemplar in the dialog list, each carrying the data of its Lernmittel and
        /// the copy's id as barcode.
        /// </summary>
        private void DLInventur(DrucklistenVorschau tmpDL, List<Exemplar> ListeVonDialog, LLPrintExecutor lpe)
        {
            DataSet ds = CreatePrintTableSubUeap();
            Lernmittel fullLernmittelDB = null;

            foreach (var exemplar in ListeVonDialog)
            {
                // The last loaded Lernmittel is reused while consecutive exemplars share its id;
                // for ids A, A, B, A this makes three lookups, so a list sorted by Lernmittel
                // needs the fewest.
                if (fullLernmittelDB == null || fullLernmittelDB.Id != exemplar.IdLernmittel)
                {
                    fullLernmittelDB = _serviceLernmittel.GetLernmittelById(exemplar.IdLernmittel);
                }

                DataRow row = ds.Tables["UEAP"].NewRow();

                MapPrintDataLM(ref row, fullLernmittelDB);

                // The barcode columns are written only if the UEAP table defines them, so a
                // dataset without them still prints.
                if (row.Table.Columns.Contains("Barcode"))
                {
                    row["Barcode"] = exemplar?.IdExemplar;
                }
                if (row.Table.Columns.Contains("BarcodeNum"))
                {
                    row["BarcodeNum"] = exemplar?.IdExemplar;

                }

                ds.Tables["UEAP"].Rows.Add(row);
            }

            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Builds the same rows as DLInventur, also caching the Lernmittel across consecutive
        /// exemplars of the same id.
        /// </summary>
        private void DLInventurExemplare(DrucklistenVorschau tmpDL, List<Exemplar> ListeVonDialog, LLPrintExecutor lpe)
        {
            DataSet ds = CreatePrintTableSubUeap();
            Lernmittel lm = null;

            foreach (var item in ListeVonDialog)
            {
                DataRow row = ds.Tables["UEAP"].NewRow();

                if (lm == null || lm.Id != item.IdLernmittel)
                {
                    lm = _serviceLernmittel.GetLernmittelById(item.IdLernmittel);
                }

                MapPrintDataLM(ref row, lm);

                if (row.Table.Columns.Contains("Barcode"))
                {
                    row["Barcode"] = item?.IdExemplar;
                }
                if (row.Table.Columns.Contains("BarcodeNum"))
                {
                    row["BarcodeNum"] = item?.IdExemplar;
                }

                ds.Tables["UEAP"].Rows.Add(row);
            }


            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Builds one label row per exemplar and prints them with the fixed Lernmittel label
        /// layout, opening the designer when designer is true.
        /// </summary>
        public void PrintExmplarLabelList(List<Exemplar> exemplare, bool designer = false)
        {
            DrucklistenVorschau tmpDL = new DrucklistenVorschau(22);

            tmpDL.RelativPath = "Listen\\LabelLernmittel.lbl";
            tmpDL.FileName = "LabelLernmittel.lbl";
            tmpDL.printWithDesigner = designer;


            int printCounter = 1;

            DataSet ds = CreatePrintTableSubUeap();

            foreach (var item in exemplare)
            {

                DataRow row = ds.Tables["UEAP"].NewRow();

                Lernmittel lm = _serviceLernmittel.GetLernmittelById(item.IdLernmittel);
                // The exemplar is attached to its Lernmittel before mapping; the Lernmittel is
                // looked up for every exemplar, with no reuse between rows.
                lm.Exemplare.Add(item);
                MapPrintDataLM(ref row, lm);

                row["UE_SD_ID"] = 0;

                // Unlike the inventory lists, these columns are written without a Contains check,
                // so the UEAP table must define Barcode, BarcodeNum and Bemerkung, or the DataRow
                // indexer throws.
                row["Barcode"] = PrintAddaBexemplarId(item.IdExemplar);
                row["BarcodeNum"] = PrintAddaBexemplarId(item.IdExemplar);
                row["Bemerkung"] = item.Bemerkung;

                ds.Tables["UEAP"].Rows.Add(row);
                printCounter += 1;
            }

            if (ds.Tables["UEAP"].Rows.Count > 0)
            {
                ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
            }

            // The executor is created here rather than passed in, so this public method can be
            // called on its own.
            LLPrintExecutor lpe = CreatePrintExecutor();
            lpe.StartDataLabel(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "UEAP");
        }

        /// <summary>
        /// Druckt alle Mahnstufen in eine Tabelle für einen Schüler.
        /// </summary>
        /// <param name="listMahn"></param>
        /// <param name="person"></param>
        /// <param name="designer"></param>
        public void PrintMahnstufe(List<MahnwesenObj> listMahn, Person person, bool designer = false, string Filename = "")
        {
            // Both shared selection fields are overwritten with this person and stay so after the
            // call.
            _aktuellePerson = person;
            _aktuellesObj = person;

            DrucklistenVorschau tmpDL = new DrucklistenVorschau(29);
            // With no file name the default reminder layout is used; otherwise the given file is
            // expected in the Listen folder.
            if (string.IsNullOrEmpty(Filename))
            {
                tmpDL.RelativPath = "Listen\\MahnungSchueler.lst";
                tmpDL.FileName = "MahnungSchueler.lst";
            }
            else
            {
                tmpDL.RelativPath = "Listen\\" + Filename;
                tmpDL.FileName = Filename;
            }

            tmpDL.printWithDesigner = designer;

            int printCounter = 1;

            DataSet ds = CreatePrintTableSubUeap();
            // One invoice number is generated per call, before the loop, so all reminder rows of
            // this printout share it; three reminders give three rows with the same
            // Rechnungsnummer.
            String RechnungsNr = GenerateNewRechnungsnummer();

            foreach (var item in listMahn)
            {

                var lm = _serviceLernmittel.GetLernmittelById(item.LernmittelID);
                DataRow row = ds.Tables["UEAP"].NewRow();

                MapPrintDataLM(ref row, lm);

                if (row.Table.Columns.Contains("Rechnungsnummer"))
                {
                    row["Rechnungsnummer"] = RechnungsNr;
                }
                //Exemplar holen, dieses Lernmittel betrifft.
                var exemplar = _serviceLernmittel.GetExemplarById(item.ExemplarId);
                // Zum Druck bekommt das Exemplar den Schülerpreis des Lernmittels als aktuellen Preis.
                exemplar.AktuellerPreis = lm.PreisSchueler;

                // The service exemplar is converted with Mapping.MapExemplar into the form
                // MapPrintDataExempl accepts, the same form the BU_Indi rows have elsewhere.
                MapPrintDataExempl(ref row, Mapping.MapExemplar(exemplar, null));
                // The date printed for each row is the date the reminder entry was created.
                row["Datum_Mahnung"] = item.DatumAnlage;

                ds.Tables["UEAP"].Rows.Add(row);

                printCounter += 1;
            }

            if (ds.Tables["UEAP"].Rows.Count > 0)
            {
                ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
            }

            var LL = CreatePrintExecutor();
            LL.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");

        }

        /// <summary>
        /// Exmplar Label ausgabe
        /// </summary>
        /// <param name="exmplar"></param>
        public void PrintExmplarLabelSingle(Exemplar exmplar)
        {
            var lpe = CreatePrintExecutor();
            DrucklistenVorschau tmpDL = new DrucklistenVorschau(22);

            tmpDL.RelativPath = "Listen\\LabelLernmittel.lbl";
            tmpDL.printWithDesigner = false;
        }

        /// <summary>
        /// Gutschein printout for a person from booking entries, using the LeihePerson layout with
        /// the print options dialog suppressed.
        /// </summary>
        public void PrintGutschein(Person person, List<VorgangBuchenObj> listVorgang, bool designer = false)
        {
            // addierterPreis is a field that accumulates across rows, so it is reset to 0 at the
            // start of every call.
            addierterPreis = 0;
            _aktuellesObj = person;
            _aktuellePerson = person;

            DrucklistenVorschau tmpDL = new DrucklistenVorschau(45);
            tmpDL.RelativPath = "Listen\\LeihePerson.lst";
            tmpDL.FileName = "LeihePerson.lst";
            tmpDL.printWithDesigner = designer;


            int printCounter = 1;
            // Buchtyp stays 0, so every row is mapped with booking type "0".
            int Buchtyp = 0;
            DataSet ds = CreatePrintTableSubUeap();


            using (ModelDBInventory edc = new ModelDBInventory())
            {
                foreach (var item in listVorgang)
                {
                    var lernmittel = _serviceLernmittel.GetLernmittelById(item.IdLernmittel);
                    // Entries without an exemplar id are priced from the Lernmittel alone.
                    if (!string.IsNullOrEmpty(item.IdExemplar))
                    {
                        lernmittel.Exemplare.Add(
                            _serviceLernmittel.GetExemplarById(item.IdExemplar)
                            );
                    }
                    DataRow row = ds.Tables["UEAP"].NewRow();

                    MapPrintDataSchuelerUEAP(ref row, printCounter, Buchtyp.ToString());
                    MapPrintDataLM(ref row, lernmittel);

                    Exemplar exemplar = null;
                    if (!string.IsNullOrEmpty(item.IdExemplar))
                    {
                        exemplar = _serviceLernmittel.GetExemplarById(item.IdExemplar);
                        // With a copy, the entry's own current price and the copy's acquisition
                        // date feed the price calculation.
                        BerechneaktuellenPreis(item.AktuellerPreis, exemplar?.BeschaffungsDatum, row);
                    }
                    else
                    {
                        // Without a copy, the pupil price and the Lernmittel's receipt date are
                        // used instead.
                        BerechneaktuellenPreis(lernmittel.PreisSchueler, lernmittel.DatumEingang, row);
                    }
                    // The total is summed from the Preis_Aktuell text read back from each row, so
                    // it matches the prices the rows print.
                    addierterPreis += GetPreisFromString(row["Preis_Aktuell"].ToString());

                    ds.Tables["UEAP"].Rows.Add(row);

                    printCounter += 1;
                }
            }

            //Gesamtpreis setzen
            ds.Tables["SubjDaten"].Rows[0]["xDef2"] = addierterPreis.ToString("C", System.Globalization.CultureInfo.GetCultureInfo("de-DE"));

            // The total is set before this removal, but it only summed rows added in the loop, so
            // the removed row does not affect it.
            if (ds.Tables["UEAP"].Rows.Count > 0)
            {
                ds.Tables["UEAP"].Rows.RemoveAt(0); //if > 0 1st empty row remove
            }

            // When no entries remain, the print is skipped and an info message naming the person
            // is shown.
            if (ds.Tables["UEAP"].Rows.Count == 0)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Lernmittel für den Ausdruck vorhanden" + person.Bezeichnung, System.DateTime.Now, enumErrorIcons.Information));
                return;
            }

            var LL = CreatePrintExecutor();

            // The print options dialog is switched off for this run only and switched back on
            // after the list has been started.
            LL._listLabel.AutoShowPrintOptions = false;

            LL.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");

            LL._listLabel.AutoShowPrintOptions = true;

        }


        /// <summary>
        /// Logbuch Eintrag eines Exemplares wird ausgedruckt
        /// </summary>
        /// <param name="le"></param>
        /// <param name="designer"></param>
        public void PrintHistoryExemplar(LogbuchEintrag le, bool designer = false)
        {
            // Both shared selection fields are cleared first, and _aktuellePerson is then set per
            // logbook entry below.
            _aktuellesObj = null;
            _aktuellePerson = null;

            DrucklistenVorschau tmpDL = new DrucklistenVorschau(11);

            tmpDL.RelativPath = "Listen\\LogBuchLM.lst";
            tmpDL.FileName = "LogBuchLM.lst";
            tmpDL.printWithDesigner = designer;


            int printCounter = 1;

            // The logbook uses its own dataset layout, with a Daten table in place of UEAP.
            DataSet ds = CreatePrintTableSubUeapLogBuch();
            bool DatenVorhanden = false;
            using (ModelDBInventory edc = new ModelDBInventory())
            {
                // alle Logbuch-Einträge des Exemplars, neueste zuerst
                var ausgabe_list = edc.BU_Log.Where(u => u.exemplarid == le.ExemplarID).OrderByDescending(o => o.datum).ToList();

                // ToList does not return null, so in practice only the count decides whether
                // entries are mapped.
                if (ausgabe_list != null && ausgabe_list.Count > 0)
                {
                    foreach (var item in ausgabe_list)
                    {
                        DatenVorhanden = true;
                        // The person of each logbook entry is loaded by id and type and kept in
                        // the shared field, which holds the last entry's person afterwards.
                        _aktuellePerson = _servicePersonen.GetPersonById(item.personid, item.personart);
                        // The Lernmittel comes from BU_Besta and is null when no stock row matches
                        // the entry.
                        EFEntities.est_lernmittel lernmittelDB = edc.BU_Besta.Where(b => b.buchid == item.lernmittelid).FirstOrDefault();

                        DataRow row = ds.Tables["Daten"].NewRow();
                        MappingLogBuchBesta(lernmittelDB, row);
                        MappingLogBuchItem(item, row);
                        MappingLogBuchPersonen(row, _aktuellePerson);


                        ds.Tables["Daten"].Rows.Add(row);
                        printCounter += 1;
                    }
                }
            }



            LLPrintExecutor lpe = CreatePrintExecutor();
            if (ds.Tables["Daten"].Rows.Count > 0)
            {
                ds.Tables["Daten"].Rows.RemoveAt(0); //if > 0 1st empty row remove
            }
            // The flag is set only when at least one logbook entry was found, so the decision to
            // print does not depend on the row count left after the removal.
            if (DatenVorhanden)
            {
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "Daten");
            }
            else
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Daten im Log-Buch!", System.DateTime.Now, enumErrorIcons.Information));
            }
        }//printHistory
    }
}
