/*
 * Builds ADO.NET DataSets for invoices, dunning letters, lists of sold or retired teaching
 * materials and labels, and hands each set with its report template to a print executor. A print
 * run picks a DrucklistenVorschau template, which is a fixed .lst or .lbl path unless the caller
 * passes one. It then fills the UEAP item table and, where used, Klassen and SubjDaten rows
 * through shared mapping helpers, and calls StartDataList or StartDataLabel with the name of the
 * report's root table. The runs share instance state: _aktuellesObj and _aktuellePerson are
 * cleared or pointed at the current person before mapping, addierterPreis is zeroed before a total
 * is built, and GenerateNewRechnungsnummer advances and saves the running invoice counter held in
 * _optionen. Runs that draw an invoice number draw it once: the sold-copies and dunning runs stamp
 * it on each item row whose table has a Rechnungsnummer column, and the invoice runs pass it by
 * ref to their row-mapping helpers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using Business;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {
        #region public methods

        /// <summary>
        ///     Anzeigen der verkauften Exemplare als Mdp3 Report im DOC-Format
        /// </summary>
        public void PrintVerkaufteExemplare(List<LernmittelKlaSch> lks, bool designer = false)
        {
            // The list is sorted by PersonName and then re-sorted by Klassenbezeichnung. Because
            // LINQ's OrderBy is stable, the result is grouped by class with names in order inside
            // each class, which the class and person change checks in the loop depend on. Any
            // exception in this run, including a null list or an entry with no Exemplare, ends in
            // the catch, which shows the same info message as an empty run.
            try
            {
                var rs = CreatePrintExecutor();
                // sortiere die Liste
                lks = lks.OrderBy(l => l.PersonName).OrderBy(l => l.Klassenbezeichnung).ToList();

                _aktuellesObj = null;
                // Clearing _aktuellePerson makes the first non-null entry open a new SubjDaten
                // row.
                _aktuellePerson = null;

                // Drawn once before the loop, so every row of this run carries the same invoice
                // number; the counter is advanced and saved even when the run ends with no data.
                var newRNGNr = GenerateNewRechnungsnummer();
                // Fixed template for this report; printWithDesigner carries the caller's designer
                // flag on to the print executor.
                var liste = new DrucklistenVorschau((int)DruckListenNamen.alleLernmitteldesSchuelers);
                liste.RelativPath = "Listen\\alleLernmitteldesSchuelers3.lst";
                liste.FileName = "alleLernmitteldesSchuelers3.lst";
                liste.printWithDesigner = designer;

                // counterS starts at 1 and is raised before each new person, so the first person
                // gets number 2. counterU numbers every list position, null entries included,
                // because it is raised outside the null check. counterK numbers the class groups
                // from 1.
                var counterS = 1;
                var counterU = 0;
                var counterK = 0;

                var ds = CreatePrintTableKlaSubUeap();

                // Stays false unless at least one non-null entry produced a UEAP row, so an empty
                // list ends in the info message instead of a print.
                var druckbereit = false;

                // Seeds the class tracker with a placeholder name so the first entry goes through
                // the comparison below. Example: with classes 5a, 5a, 6b, the first 5a differs
                // from the placeholder and opens group 1, the second 5a matches and adds nothing,
                // and 6b opens group 2.
                _aktuellesObj = new Klasse();
                _aktuellesObj.Bezeichnung = "Klasse 1";
                foreach (var lk in lks)
                {
                    if (lk != null)
                    {
                        var row = ds.Tables["UEAP"].NewRow();

                        #region Klassendaten setzen

                        // This branch takes an entry whose class matches the tracked one or has
                        // none. It maps a class row only while the Klassen table is still empty,
                        // which covers a first entry named like the placeholder or without a
                        // class; a null class name then becomes the tracked name.
                        if (_aktuellesObj?.Bezeichnung == lk.Klassenbezeichnung || lk.Klassenbezeichnung == null)
                        {
                            if (ds.Tables["Klassen"].Rows.Count == 0)
                            {
                                counterK++;
                                _aktuellesObj.Bezeichnung = lk.Klassenbezeichnung;
                                MapPrintDataKlassen(ds, counterK);
                            }
                        }
                        else
                        {
                            // A different class name starts a new group: the counter advances
                            // before mapping, so the class row is mapped with the new group
                            // number.
                            counterK++;
                            _aktuellesObj = new Klasse();
                            _aktuellesObj.Bezeichnung = lk.Klassenbezeichnung;
                            MapPrintDataKlassen(ds, counterK);
                        }

                        #endregion Klassendaten setzen

                        #region SchuelerDaten setzen

                        // A new SubjDaten row starts whenever the id or the personArt differs from
                        // the tracked person, because persons are looked up by both values
                        // together. Entries of one person must be adjacent in the sorted list;
                        // otherwise that person gets a second row with a fresh number.
                        if (_aktuellePerson == null || _aktuellePerson.Id != lk.PersonId ||
                            _aktuellePerson.personArt != lk.personArt)
                        {
                            counterS++;
                            _aktuellePerson = _servicePersonen.GetPersonById(lk.PersonId, lk.personArt);

                            DataRow rowS = ds.Tables["SubjDaten"].NewRow();
                            // The person row is tied to the current class through counterK, so
                            // this block must run after the class block above.
                            InitSchuldatenDruck(ds.Tables["SubjDaten"], rowS, counterS, counterK);
                        }

                        #endregion SchuelerDaten setzen

                        // Each item row gets its list position and the number of the person it
                        // belongs to.
                        MapPrintDataSchuelerUEAP(ref row, counterU, counterS.ToString());

                        // Loads the full Lernmittel record by the entry's Id for the column
                        // mapping that follows.
                        var lm = _serviceLernmittel.GetLernmittelById(lk.Id);

                        // Mapping der Benötigten Spalten
                        MapPrintDataLM(ref row, lm);

                        // Vorgang setzen
                        if (lk.Bezahlt)
                            row["Vorgang"] = "verkauft";
                        else
                            row["Vorgang"] = "nicht bezahlt";

                        // Barcode setzen
                        row["Barcode"] =
                            PrintAddaBexemplarId(lk
                                .Exemplare[0].IdExemplar);
                        // Barcode and BarcodeNum get the same value, built from the first
                        // exemplar's id. An entry with an empty Exemplare list throws here, and
                        // the whole run ends in the catch.
                        row["BarcodeNum"] =
                            PrintAddaBexemplarId(lk.Exemplare[0].IdExemplar);

                        // Filled only when the UEAP table defines this column, so tables without
                        // it are filled without error.
                        if (row.Table.Columns.Contains("Rechnungsnummer")) row["Rechnungsnummer"] = newRNGNr;

                        // Price step for the row, fed from the entry's PreisAbschreibung and the
                        // first exemplar's BeschaffungsDatum.
                        BerechneaktuellenPreis(lk.PreisAbschreibung,
                            lk.Exemplare[0]?.BeschaffungsDatum, row);

                        ds.Tables["UEAP"].Rows.Add(row);
                        druckbereit = true;
                    }

                    counterU++;
                }

                var pd = new DataSet();

                pd.Tables.Add(ds.Tables["Klassen"].DefaultView.ToTable());
                pd.Tables.Add(ds.Tables["SubjDaten"].DefaultView.ToTable());
                pd.Tables.Add(ds.Tables["UEAP"].DefaultView.ToTable());

                var relation = new DataRelation("rel1", pd.Tables["Klassen"].Columns[0],
                    pd.Tables["SubjDaten"].Columns[1]);
                pd.Relations.Add(relation);

                var relation1 = new DataRelation("rel2", pd.Tables["SubjDaten"].Columns[0],
                    pd.Tables["UEAP"].Columns[0]);
                pd.Relations.Add(relation1);

                var myRs = CreatePrintExecutor();
                // Printing starts only when at least one row was added. Klassen is named as the
                // root table, matching the class, person and item grouping built in the loop.
                if (druckbereit)
                    myRs.StartDataList(GetDrucklisteFromDB(liste), ds, liste, "Klassen");
                else
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Daten im vorhanden!", DateTime.Now,
                        enumErrorIcons.Info));
            }
            catch (Exception ex)
            {
                // Every failure shows the same info message as a run without data.
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Daten im vorhanden!", DateTime.Now,
                    enumErrorIcons.Info));
            }
        }

        /// <summary>
        ///     Anzeigen der verkauften Exemplare als Mpd.3 Report im DOC-Format
        /// </summary>
        public void PrintVerkaufteExemplare2(List<LernmittelKlaSch> lks, DrucklistenVorschau tmpDLV = null,
            bool designer = false)
        {
            // Sorts the same way as PrintVerkaufteExemplare, then keeps only the entries of the
            // person that sorts first (lowest class, then name). An empty list fails on lks[0] and
            // ends in the catch with the info message.
            try
            {
                // sortiere die Liste
                lks = lks.OrderBy(l => l.PersonName).OrderBy(l => l.Klassenbezeichnung).ToList();
                // nehme id der/dem Person und artder Person

                var firstID = lks[0].PersonId;
                var firstArt = lks[0].personArt;
                // Filters on both PersonId and personArt of that first entry, so the report covers
                // a single person even when several were passed.
                var newLks = lks.Where(s => s.PersonId == firstID && s.personArt == firstArt).ToList();

                // Drawn before the template is chosen, so the counter advances even if the run
                // fails later.
                var newRNGNr = GenerateNewRechnungsnummer();
                _aktuellesObj = null;
                _aktuellePerson = null;


                DrucklistenVorschau liste = null;
                // A caller-supplied template replaces the default, including its own designer
                // setting; the designer argument is used only for the default.
                if (tmpDLV == null)
                {
                    liste = new DrucklistenVorschau((int)DruckListenNamen.MahnungSchuelerVerkauf);
                    liste.RelativPath = "Listen\\MahnungPersonVerkauf.lst";
                    liste.FileName = "MahnungPersonVerkauf.lst";
                    liste.printWithDesigner = designer;
                }
                else
                {
                    liste = tmpDLV;
                }

                // Same counters as in PrintVerkaufteExemplare; with a single person, counterS ends
                // at 2 for every row.
                var counterS = 1;
                var counterU = 0;
                var counterK = 0;

                var ds = CreatePrintTableKlaSubUeap();

                var druckbereit = false;

                // Placeholder class name that forces the first entry through the class comparison,
                // as in PrintVerkaufteExemplare.
                _aktuellesObj = new Klasse();
                _aktuellesObj.Bezeichnung = "testdummyklasse";
                foreach (var lk in newLks)
                {
                    if (lk != null)
                    {
                        var row = ds.Tables["UEAP"].NewRow();

                        #region Klassendaten setzen

                        if (_aktuellesObj?.Bezeichnung == lk.Klassenbezeichnung || lk.Klassenbezeichnung == null)
                        {
                            if (ds.Tables["Klassen"].Rows.Count == 0)
                            {
                                counterK++;
                                _aktuellesObj.Bezeichnung = lk.Klassenbezeichnung;
                                MapPrintDataKlassen(ds, counterK);
                            }
                        }
                        else
                        {
                            counterK++;
                            _aktuellesObj = new Klasse();
                            _aktuellesObj.Bezeichnung = lk.Klassenbezeichnung;
                            MapPrintDataKlassen(ds, counterK);
                        }

                        #endregion Klassendaten setzen

                        #region SchuelerDaten setzen

                        // Since all entries share one PersonId and personArt, this opens the
                        // person row once, on the first non-null entry.
                        if (_aktuellePerson == null || _aktuellePerson.Id != lk.PersonId ||
                            _aktuellePerson.personArt != lk.personArt)
                        {
                            counterS++;
                            _aktuellePerson = _servicePersonen.GetPersonById(lk.PersonId, lk.personArt);

                            DataRow rowS = ds.Tables["SubjDaten"].NewRow();
                            InitSchuldatenDruck(ds.Tables["SubjDaten"], rowS, counterS, counterK);
                        }

                        #endregion SchuelerDaten setzen

                        MapPrintDataSchuelerUEAP(ref row, counterU, counterS.ToString());

                        var lm = _serviceLernmittel.GetLernmittelById(lk.Id);

                        // Mapping der Benötigten Spalten
                        MapPrintDataLM(ref row, lm);

                        // Vorgang setzen
                        if (lk.Bezahlt)
                            row["Vorgang"] = "verkauft";
                        else
                            row["Vorgang"] = "nicht bezahlt";

                        // Barcode setzen
                        row["Barcode"] =
                            PrintAddaBexemplarId(lk
                                .Exemplare[0].IdExemplar);
                        // An entry without exemplars throws here and ends in the catch.
                        row["BarcodeNum"] =
                            PrintAddaBexemplarId(lk.Exemplare[0].IdExemplar);

                        // entferne das €
                        row["Kaufpreis"] = row["Kaufpreis"].ToString().Replace('€', ' ').Trim();
                        // Each price text has its € replaced by a space and is then trimmed, so
                        // "12,50 €" becomes "12,50". This acts on the text these columns hold
                        // after the mapping calls above; a € inside the text would leave an inner
                        // space.
                        row["Preis_ms"] = row["Preis_ms"].ToString().Replace('€', ' ').Trim();
                        row["Preis_Schule"] = row["Preis_Schule"].ToString().Replace('€', ' ').Trim();
                        row["Preis_Leiher"] = row["Preis_Leiher"].ToString().Replace('€', ' ').Trim();
                        
                        // This method does not call BerechneaktuellenPreis, so the price columns
                        // keep the values set by the mapping calls.
                        if (row.Table.Columns.Contains("Rechnungsnummer")) row["Rechnungsnummer"] = newRNGNr;

                        ds.Tables["UEAP"].Rows.Add(row);
                        druckbereit = true;
                    }

                    counterU++;
                }

                var pd = new DataSet();

                pd.Tables.Add(ds.Tables["Klassen"].DefaultView.ToTable());
                pd.Tables.Add(ds.Tables["SubjDaten"].DefaultView.ToTable());
                pd.Tables.Add(ds.Tables["UEAP"].DefaultView.ToTable());

                var relation = new DataRelation("rel1", pd.Tables["Klassen"].Columns[0],
                    pd.Tables["SubjDaten"].Columns[1]);
                pd.Relations.Add(relation);

                var relation1 = new DataRelation("rel2", pd.Tables["SubjDaten"].Columns[0],
                    pd.Tables["UEAP"].Columns[0]);
                pd.Relations.Add(relation1);

                // Klassen is the root table, as in PrintVerkaufteExemplare; a run without any row
                // shows the info message instead.
                if (druckbereit)
                    CreatePrintExecutor().StartDataList(GetDrucklisteFromDB(liste), ds, liste, "Klassen");
                else
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Daten im vorhanden!", DateTime.Now,
                        enumErrorIcons.Info));
            }
            catch (Exception ex)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Daten im vorhanden!", DateTime.Now,
                    enumErrorIcons.Info));
            }
        }

        /// <summary>
        ///     druckt den vorgegebenen Barcode
        /// </summary>
        public void PrintLernmittelScannerVorlage()
        {
            var rs = CreatePrintExecutor();
            var Liste = new DrucklistenVorschau((int)DruckListenNamen.Scanliste);
            Liste.RelativPath = "Listen\\LabelLernmittel.lbl";
            Liste.printWithDesigner = false;
        }

        /// <summary>
        ///     Startet den Mpd3Print Vorgang für den angegebenen Schüler
        /// </summary>
        /// <param name="person">Person</param>
        /// <param name="listVorgang">Liste von Vorgängen</param>
        public void PrintProtPerson(Person person, List<VorgangBuchenObj> listVorgang)
        {
            var rs = CreatePrintExecutor();
            var Liste = new DrucklistenVorschau((int)DruckListenNamen.PrintProtPerson);
            Liste.RelativPath = "Listen\\LogBuch.lst";
            Liste.printWithDesigner = false;
        }

        /// <summary>
        ///     Startet den Mpd3Print Vorgang für den angegebenen Schüler
        /// </summary>
        /// <param name="person">Person</param>
        /// <param name="listVorgang">Liste von Vorgängen</param>
        public void PrintProtPersonAuswahl(Person person, List<VorgangBuchenObj> listVorgang)
        {
            var rs = CreatePrintExecutor();
            var Liste = new DrucklistenVorschau((int)DruckListenNamen.PrintProtPerson);
            Liste.RelativPath = "Listen\\LogBuch.lst";
            Liste.printWithDesigner = false;
        }

        /// <summary>
        ///     Druck einer Rechnung für den selectierten Schüler
        /// </summary>
        /// <param name="person"></param>
        /// <param name="listVorgang"></param>
        /// <param name="designer"></param>
        /// <param name="bezahlt"></param>
        public void PrintRechnung(Person person, List<VorgangBuchenObj> listVorgang, DrucklistenVorschau dlv,
            bool designer = false, bool bezahlt = false)
        {
            // Without a person the method returns before drawing an invoice number, so the counter
            // is not advanced.
            if (person == null)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Person im Navigator ausgewählt.", enumErrorIcons.Info));
                return;
            }

            var liste = new DrucklistenVorschau((int)DruckListenNamen.Rechnung);
            // A passed template replaces the default completely; designer only affects the default
            // template.
            if (dlv != null)
            {
                liste = dlv;
            }
            else
            {
                liste.RelativPath = "Listen\\RechnungPerson.lst";
                liste.FileName = "RechnungPerson.lst";
                liste.printWithDesigner = designer;
            }

            // One number for the whole invoice, passed by ref into every row-mapping call.
            var newRNGNr = GenerateNewRechnungsnummer();

            // addierterPreis is a field shared by the print methods, so it is reset before this
            // run; its value after the mapping calls is written as the total further down.
            addierterPreis = 0;

            // Both trackers point at the invoiced person before any mapping runs, so helpers
            // reading them during this run see this person and not one left from an earlier run.
            _aktuellesObj = person;
            _aktuellePerson = person;

            var counterS = 1;


            var ds = CreatePrintTableSubUeap();

            using (var db = new ModelDBInventory())
            {
                // wenn die Liste leer ist, dann alle Lernmittel des Schülers suchen. Ansonsten wurde gerade etwas verkauft und es muss ein Dialog aufgehen.
                if (listVorgang == null || listVorgang.Count == 0)
                {
                    // With no Vorgang list, the invoice is built from all exemplars the person
                    // holds, fetched by id and personArt; a null result leaves the table without
                    // item rows.
                    var transList = _serviceLernmittel.GetExemplarePerson(person.Id,
                        person.personArt);
                    if (transList != null)
                    {
                        // Only sold exemplars are considered. One whose BezahltDatum text contains
                        // "1900" is always included. Any other sold exemplar, including one with
                        // no BezahltDatum (whose text is empty), is included only when bezahlt is
                        // true.
                        foreach (var item in transList)
                            if (item.Status == enumLernmittelStatus.verkauft)
                            {
                                if (item.BezahltDatum.ToString().Contains("1900"))
                                {
                                    var vgb = new VorgangBuchenObj();
                                    vgb.IdLernmittel = item.IdLernmittel;
                                    vgb.Zustand = item.Zustand;
                                    // The helper both updates counterS by ref and returns it; the
                                    // returned value is the one kept.
                                    counterS = MapDataRowInSubjUEAP(vgb, item, ref counterS, ref ds, ref newRNGNr);
                                    continue;
                                }

                                if (item.Status == enumLernmittelStatus.verkauft && bezahlt)
                                {
                                    var vgb = new VorgangBuchenObj();
                                    vgb.IdLernmittel = item.IdLernmittel;
                                    vgb.Zustand = item.Zustand;
                                    counterS = MapDataRowInSubjUEAP(vgb, item, ref counterS, ref ds, ref newRNGNr);
                                    continue;
                                }

                                continue;
                            }
                    }
                }
                else
                {
                    // With a Vorgang list, every entry is invoiced whatever its Vorgang, each with
                    // its exemplar looked up by IdExemplar.
                    foreach (var item in listVorgang)
                    {
                        var exemplar = _serviceLernmittel.GetExemplarById(item.IdExemplar);

                        counterS = MapDataRowInSubjUEAP(item, exemplar, ref counterS, ref ds, ref newRNGNr);
                    }
                }
            }

            // Writes the total into the first SubjDaten row as German currency text, so 12.5
            // becomes "12,50 €". This expects the set to hold at least one SubjDaten row at this
            // point.
            ds.Tables["SubjDaten"].Rows[0]["xDef2"] = addierterPreis.ToString("C", CultureInfo.GetCultureInfo("de-DE"));

            // Drops the row at index 0 whenever there is one, so the check below sees one row
            // fewer than were added: 3 rows become 2, and a single row leaves the table empty.
            if (ds.Tables["UEAP"].Rows.Count > 0)
                ds.Tables["UEAP"].Rows.RemoveAt(0);
            // An empty item table ends the run with a message worded by bezahlt instead of a
            // print.
            if (ds.Tables["UEAP"].Rows.Count == 0)
            {
                if (bezahlt)
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg(
                        "Keine bezahlten/unbezahlten Lernmittel für den Ausdruck vorhanden " + person.Bezeichnung,
                        DateTime.Now, enumErrorIcons.Info));
                else
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg(
                        "Keine unbezahlten Lernmittel für den Ausdruck vorhanden " + person.Bezeichnung, DateTime.Now,
                        enumErrorIcons.Info));
                return;
            }

            var myRs = CreatePrintExecutor();

            // SubjDaten is the root table here, since invoices have no Klassen level.
            myRs.StartDataList(GetDrucklisteFromDB(liste), ds, liste, "SubjDaten");
        }

        /// <summary>
        /// Builds a sales invoice addressed to the company found for the person, with the person's
        /// name kept in the name field. Rows come from MapDataRowInSubjUEAP2, and from a passed
        /// list only entries booked as verkauft are taken.
        /// </summary>
        public void PrintRechnungVerkaufBetrieb(Person person, List<VorgangBuchenObj> listVorgang,
            DrucklistenVorschau dlv, bool designer = false, bool bezahlt = false)
        {
            // Returns before resetting shared state or drawing a number when no person is given.
            if (person == null)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Keine Person im Navigator ausgewählt.", enumErrorIcons.Info));
                return;
            }

            addierterPreis = 0;

            _aktuellesObj = person;
            _aktuellePerson = person;

            var newRNGNr = GenerateNewRechnungsnummer();

            // Fixed template for company invoices; a passed dlv replaces it along with its own
            // designer setting.
            var liste = new DrucklistenVorschau((int)DruckListenNamen.RechnungVerkaufBetrieb);
            if (dlv != null)
            {
                liste = dlv;
            }
            else
            {
                liste.RelativPath = "Listen\\RechnungBetriebVerkauf.lst";
                liste.FileName = "RechnungBetriebVerkauf.lst";
                liste.printWithDesigner = designer;
            }

            var counterS = 1;

            var ds = CreatePrintTableSubUeap();

            using (var db = new ModelDBInventory())
            {
                // wenn die Liste leer ist, dann alle Lernmittel des Schülers suchen. Ansonsten wurde gerade etwas verkauft und es muss ein Dialog aufgehen.
                if (listVorgang == null || listVorgang.Count == 0)
                {
                    var transList = _serviceLernmittel.GetExemplarePerson(person.Id,
                        person.personArt);
                    if (transList != null)
                    {
                        foreach (var item in transList)
                            if (item.Status == enumLernmittelStatus.verkauft)
                            {
                                // The year is read through .Value, so every sold exemplar reaching
                                // this line must have a BezahltDatum; a missing one throws
                                // InvalidOperationException out of this method. Year 1900 includes
                                // the item whatever bezahlt is.
                                if (item.BezahltDatum.Value.Year == 1900)
                                {
                                    var vgb = new VorgangBuchenObj();
                                    vgb.IdLernmittel = item.IdLernmittel;
                                    vgb.Zustand = item.Zustand;
                                    counterS = MapDataRowInSubjUEAP2(vgb, item, ref counterS, ref ds, ref newRNGNr);
                                    continue;
                                }

                                // Other sold exemplars are included only when bezahlt is true.
                                if (item.Status == enumLernmittelStatus.verkauft && bezahlt)
                                {
                                    var vgb = new VorgangBuchenObj();
                                    vgb.IdLernmittel = item.IdLernmittel;
                                    vgb.Zustand = item.Zustand;
                                    counterS = MapDataRowInSubjUEAP2(vgb, item, ref counterS, ref ds, ref newRNGNr);
                                    continue;
                                }

                                continue;
                            }
                    }
                }
                else
                {
                    foreach (var item in listVorgang)
                    {
                        // Only entries booked as verkauft are invoiced; other Vorgang values in
                        // the list are skipped.
                        if (item.Vorgang == VorgangAusgabeScanner.verkauft)
                        {
                            var exemplar = _serviceLernmittel.GetExemplarById(item.IdExemplar);

                            counterS = MapDataRowInSubjUEAP2(item, exemplar, ref counterS, ref ds, ref newRNGNr);
                        }
                    }
                }
            }

            // The total goes into the first SubjDaten row before the address fields of that row
            // are replaced below.
            ds.Tables["SubjDaten"].Rows[0]["xDef2"] = addierterPreis.ToString("C", CultureInfo.GetCultureInfo("de-DE"));

            // Replaces the address fields of the first SubjDaten row with those of the company
            // found for the person's id. The company name goes into SubjVorname and the person's
            // first and last name into SubjNachname. Any failure here is logged, the row keeps its
            // earlier values, and the run continues.
            try
            {
                var btr = _serviceOrte.GetBetriebBySchuelerId(person.Id);
                // With no company found, the row keeps its values.
                if (btr != null)
                {
                    ds.Tables["SubjDaten"].Rows[0]["SubjVorname"] = btr.Bezeichnung.ToString();
                    ds.Tables["SubjDaten"].Rows[0]["SubjNachname"] = person.Vorname + " " + person.Name;
                    ds.Tables["SubjDaten"].Rows[0]["SubjStrasse"] = btr.Strasse;
                    ds.Tables["SubjDaten"].Rows[0]["Subjhausnr"] = btr.HausNr;
                    ds.Tables["SubjDaten"].Rows[0]["SubjPLZ"] = btr.PLZ;
                    ds.Tables["SubjDaten"].Rows[0]["SubjOrt"] = btr.Ort;
                }
            }
            catch (Exception e)
            {
                log.Error(e);
            }

            // Same index 0 removal and emptiness check as in PrintRechnung.
            if (ds.Tables["UEAP"].Rows.Count > 0)
                ds.Tables["UEAP"].Rows.RemoveAt(0);
            if (ds.Tables["UEAP"].Rows.Count == 0)
            {
                if (bezahlt)
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg(
                        "Keine bezahlten/unbezahlten Lernmittel für den Ausdruck vorhanden " + person.Bezeichnung,
                        DateTime.Now, enumErrorIcons.Info));
                else
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg(
                        "Keine unbezahlten Lernmittel für den Ausdruck vorhanden " + person.Bezeichnung, DateTime.Now,
                        enumErrorIcons.Info));
                return;
            }

            var myRs = CreatePrintExecutor();

            myRs.StartDataList(GetDrucklisteFromDB(liste), ds, liste, "SubjDaten");
        }

        /// <summary>
        ///     Druck einer Verkaufsrechnung für den selectierten Schüler
        /// </summary>
        /// <param name="person"></param>
        /// <param name="listVorgang"></param>
        /// <param name="dlv"></param>
        /// <param name="designer"></param>
        /// <param name="bezahlt"></param>
        public void PrintRechnungVerkauf(Person person, List<VorgangBuchenObj> listVorgang, DrucklistenVorschau dlv,
            bool designer = false, bool bezahlt = false)
        {
            // Same guard as in PrintRechnung: nothing is reset or drawn when person is null.
            if (person == null)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg(
                    "Keine Person im Navigator ausgewählt. Kein Datenbezug.", enumErrorIcons.Info));
                return;
            }

            var newRNGNr = GenerateNewRechnungsnummer();

            addierterPreis = 0;

            _aktuellesObj = person;
            _aktuellePerson = person;

            var liste = new DrucklistenVorschau((int)DruckListenNamen.RechnungVerkauf);
            if (dlv != null)
            {
                liste = dlv;
            }
            else
            {
                liste.RelativPath = "Listen\\RechnungPersonVerkauf.lst";
                liste.FileName = "RechnungPersonVerkauf.lst";
                liste.printWithDesigner = designer;
            }

            var counterS = 1;
            var counterK = 0;

            var ds = CreatePrintTableSubUeap();

            using (var db = new ModelDBInventory())
            {
                // wenn die Liste leer ist, dann alle Lernmittel des Schülers suchen. Ansonsten wurde gerade etwas verkauft und es muss ein Dialog aufgehen.
                if (listVorgang == null || listVorgang.Count == 0)
                {
                    var transList = _serviceLernmittel.GetExemplarePerson(person.Id,
                        person.personArt);
                    if (transList != null)
                    {
                        // Same selection as PrintRechnung: a BezahltDatum text containing "1900"
                        // is always included, and other sold exemplars only when bezahlt is true.
                        // Rows are built by MapListVerkaufSubjUEAP.
                        foreach (var item in transList)
                            if (item.Status == enumLernmittelStatus.verkauft)
                            {
                                if (item.BezahltDatum.ToString().Contains("1900"))
                                {
                                    var vgb = new VorgangBuchenObj();
                                    vgb.IdLernmittel = item.IdLernmittel;
                                    vgb.Zustand = item.Zustand;
                                    counterS = MapListVerkaufSubjUEAP(vgb, item, ref counterS, ref ds, ref newRNGNr);
                                    continue;
                                }

                                if (item.Status == enumLernmittelStatus.verkauft && bezahlt)
                                {
                                    var vgb = new VorgangBuchenObj();
                                    vgb.IdLernmittel = item.IdLernmittel;
                                    vgb.Zustand = item.Zustand;
                                    counterS = MapListVerkaufSubjUEAP(vgb, item, ref counterS, ref ds, ref newRNGNr);
                                    continue;
                                }

                                continue;
                            }
                    }
                }
                else
                {
                    foreach (var item in listVorgang)
                    {
                        // As in PrintRechnungVerkaufBetrieb, only verkauft entries of a passed
                        // list are invoiced.
                        if (item.Vorgang == VorgangAusgabeScanner.verkauft)
                        {
                            var exemplar = _serviceLernmittel.GetExemplarById(item.IdExemplar);

                            counterS = MapListVerkaufSubjUEAP(item, exemplar, ref counterS, ref ds, ref newRNGNr);
                        }
                    }
                }
            }

            // The total is written before the first UEAP row is dropped below.
            ds.Tables["SubjDaten"].Rows[0]["xDef2"] = addierterPreis.ToString("C", CultureInfo.GetCultureInfo("de-DE"));

            if (ds.Tables["UEAP"].Rows.Count > 0)
                ds.Tables["UEAP"].Rows.RemoveAt(0);
            if (ds.Tables["UEAP"].Rows.Count == 0)
            {
                if (bezahlt)
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg(
                        "Keine bezahlten/unbezahlten Lernmittel für den Ausdruck vorhanden " + person.Bezeichnung,
                        DateTime.Now, enumErrorIcons.Info));
                else
                    _serviceMSGRepo.SetInfoMessage(new InfoMsg(
                        "Keine unbezahlten Lernmittel für den Ausdruck vorhanden " + person.Bezeichnung, DateTime.Now,
                        enumErrorIcons.Info));
                return;
            }

            var myRs = CreatePrintExecutor();

            myRs.StartDataList(GetDrucklisteFromDB(liste), ds, liste, "SubjDaten");
        }

        /// <summary>
        /// Druck einer Mahnung für den selectierten Schüler
        /// </summary>
        /// <param name="person"></param>
        /// <param name="listVorgang"></param>
        /// <param name="designer"></param>
        public void PrintMahnung(Person person, List<VorgangBuchenObj> listVorgang, bool designer = false)
        {
            // Each selected entry (Auswahl true) first opens a dunning case from its mapped
            // Vorgang; the letter below still lists every entry of listVorgang, selected or not. A
            // null listVorgang throws here, before any state is touched.
            foreach (var item in listVorgang)
                if (item.Auswahl)
                    _serviceMahn.OpenVorgangMahnwesen(Mapping.MapVorgangBuchenObjToVorgang(item));
            // Reset before the loop adds each row's current price to it.
            addierterPreis = 0;

            _aktuellesObj = person;
            _aktuellePerson = person;


            // Fixed template; this method accepts no caller template.
            var liste = new DrucklistenVorschau((int)DruckListenNamen.Mahnung);
            liste.RelativPath = "Listen\\MahnungSchueler.lst";
            liste.FileName = "MahnungSchueler.lst";
            liste.printWithDesigner = designer;

            // counterU numbers the rows from 1, while counterS stays 0, so every row carries the
            // person number "0".
            var counterU = 1;
            var counterS = 0;

            var ds = CreatePrintTableSubUeap();

            using (var db = new ModelDBInventory())
            {
                // One number for the whole letter, written on each row whose table has the column.
                var newRNGNr = GenerateNewRechnungsnummer();
                foreach (var item in listVorgang)
                {
                    Exemplar exm = null;
                    // The Lernmittel record is the base; when the entry names an exemplar, that
                    // exemplar is loaded and appended to the record's Exemplare before the row is
                    // mapped.
                    var lms = _serviceLernmittel.GetLernmittelById(item.IdLernmittel);
                    if (!string.IsNullOrEmpty(item.IdExemplar))
                    {
                        exm = _serviceLernmittel.GetExemplarById(item.IdExemplar);
                        lms.Exemplare.Add(exm);
                    }

                    var row = ds.Tables["UEAP"].NewRow();
                    MapPrintDataSchuelerUEAP(ref row, counterU, counterS.ToString());
                    MapPrintDataLM(ref row, lms);
                    if (row.Table.Columns.Contains("Rechnungsnummer")) row["Rechnungsnummer"] = newRNGNr;
                    // The row is added before its price is set; writes through the row reference
                    // still land in the table.
                    ds.Tables["UEAP"].Rows.Add(row);

                    // Price source: the exemplar's AktuellerPreis and BeschaffungsDatum when an
                    // exemplar with an id was loaded, otherwise the Lernmittel's PreisSchueler and
                    // DatumEingang.
                    if (!string.IsNullOrEmpty(exm?.IdExemplar))
                        BerechneaktuellenPreis(exm?.AktuellerPreis, exm?.BeschaffungsDatum, row);
                    else
                        BerechneaktuellenPreis(lms?.PreisSchueler, lms?.DatumEingang, row);

                    // Reads back the text that the price step left in Preis_Aktuell and adds its
                    // parsed value to the running total.
                    addierterPreis += GetPreisFromString(row["Preis_Aktuell"].ToString());

                    counterU++;
                }
            }

            // The total goes into the first SubjDaten row as German currency text, as in the
            // invoice methods.
            ds.Tables["SubjDaten"].Rows[0]["xDef2"] = addierterPreis.ToString("C", CultureInfo.GetCultureInfo("de-DE"));

            if (ds.Tables["UEAP"].Rows.Count > 0)
                ds.Tables["UEAP"].Rows.RemoveAt(0);

            // SubjDaten is the root table, as for invoices.
            CreatePrintExecutor().StartDataList(GetDrucklisteFromDB(liste), ds, liste, "SubjDaten");
        }


        /// <summary>
        ///     generiert eine neue Rechnungsnummer im Format Präfix-xxxx, wobei x von 0 bis 9 geht.
        ///     Ausgehend von der zuletzt vergebenen laufenden Nummer.
        /// </summary>
        /// <returns></returns>
        private string GenerateNewRechnungsnummer()
        {
            try
            {
                // The counter in _optionen is raised before formatting, so the returned number is
                // one past the last one issued. Example: prefix "RE" with counter 41 gives
                // "RE-0042"; the 0000 format only pads, so 12345 gives "RE-12345".
                var praefix = _optionen.mwRechnungsnummerPraefix;
                _optionen.mwRechnungsnummerLfdNr += 1;
                var trennzeichen = "-";
                var lfdNr = _optionen.mwRechnungsnummerLfdNr;
                var letztenID = $"{praefix}{trennzeichen}{lfdNr:0000}";
                // The new counter is saved right away; if saving throws, the in-memory counter
                // stays raised while the caller receives an empty string.
                _serviceOptionen.SaveOptionenRNGNr(_optionen.mwRechnungsnummerLfdNr);
                return letztenID;
            }
            catch (Exception e)
            {
                log.Error(e);
                // Callers then carry an empty invoice number into their rows.
                return string.Empty;
            }
        }

        /// <summary>
        /// Prints one label per Lernmittel: each is mapped into a UEAP row, the row at index 0 is
        /// dropped, and StartDataLabel runs on the executor created first, with UEAP as the root
        /// table.
        /// </summary>
        public void PrintLernmittel(List<Lernmittel> dt)
        {
            var rs = CreatePrintExecutor();
            var Liste = new DrucklistenVorschau((int)DruckListenNamen.LernmittelsListe);
            Liste.RelativPath = "Listen\\LabelLernmittel.lbl";
            Liste.FileName = "LabelLernmittel.lbl";
            Liste.printWithDesigner = false;

            var ds = CreatePrintTableSubUeap();
            // A null list throws here; an empty one still reaches StartDataLabel.
            foreach (var lm in dt)
            {
                var row = ds.Tables["UEAP"].NewRow();
                MapPrintDataLM(ref row, lm);
                ds.Tables["UEAP"].Rows.Add(row);
            }

            if (ds.Tables["UEAP"].Rows.Count > 0)
                ds.Tables["UEAP"].Rows.RemoveAt(0);

            rs.StartDataLabel(GetDrucklisteFromDB(Liste), ds, Liste, "UEAP");
        }

        /// <summary>
        /// Ausdruck der ausgemusterten Lernmittel
        /// </summary>
        /// <param name="listExemplareSelected"></param>
        /// <param name="designer"></param>
        public void PrintAusmusterSelection(IList listExemplareSelected, bool designer = false)
        {
            // Clears both trackers, since this list belongs to no class or person.
            _aktuellesObj = null;
            _aktuellePerson = null;

            var liste = new DrucklistenVorschau((int)DruckListenNamen.alleLernmittelesSchuelers);
            liste.RelativPath = "Listen\\alleLernmittelAusgemustert.lst";
            liste.FileName = "alleLernmittelAusgemustert.lst";
            liste.printWithDesigner = designer;


            var counterU = 1;

            var ds = CreatePrintTableSubUeap();
            using (var db = new ModelDBInventory())
            {
                // The non-generic list is cast element by element, so each selected item must be
                // an ExemplarDeleted; any other type raises InvalidCastException and ends the
                // method.
                foreach (ExemplarDeleted item in listExemplareSelected)
                {
                    // The retired exemplar is loaded by its id and appended to its Lernmittel's
                    // Exemplare before the row is mapped from that Lernmittel.
                    var lms = _serviceLernmittel.GetLernmittelById(item.IdLernmittel);
                    var exm = _serviceLernmittel.GetExemplarById(item.IdExemplar);
                    lms.Exemplare.Add(exm);



                    #region  schreibe die Lernmitteldaten in UEAP

                    var row = ds.Tables["UEAP"].NewRow();
                    MapPrintDataLM(ref row, lms);
                    ds.Tables["UEAP"].Rows.Add(row);

                    counterU++;

                    #endregion schreibe die Lernmitteldaten in UEAP
                }
            }

            // As in the other lists, the row at index 0 is dropped before printing.
            if (ds.Tables["UEAP"].Rows.Count > 0)
                ds.Tables["UEAP"].Rows.RemoveAt(0);

            CreatePrintExecutor().StartDataList(GetDrucklisteFromDB(liste), ds, liste, "SubjDaten");
        }

        #endregion public methods
    }
}
