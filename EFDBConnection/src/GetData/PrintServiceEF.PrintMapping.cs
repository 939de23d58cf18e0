/*
 * Builds ADO.NET DataSet schemas for printed reports and fills their rows from inventory entities
 * such as learning materials, copies, packages, groups, persons, log entries and places. The two
 * Create methods build the tables, and both append the same two column blocks to a "Daten" table.
 * The mapping methods then write entity values into a DataRow. Most of them check Columns.Contains
 * first, so one method can serve tables of different shapes; the rest expect fixed columns.
 * Person, current object and school options come from fields of the partial class, and most
 * failures are caught and sent to log.
 */
using Entities;
using InventoryBibliothek;
using System;
using System.Data;
using System.Linq;
using EFEntities;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : InterfacesService.IPrintService
    {
        #region ************** intern ***********************************************************************************************

        /// <summary>
        /// Builds the log book schema: a single "Daten" table with SD_ID and SD_KLA_ID followed by
        /// both shared column blocks. Every column written by MappingLogBuchItem,
        /// MappingLogBuchPersonen and MappingLogBuchBesta exists here, so their unchecked writes
        /// succeed on its rows.
        /// </summary>
        private DataSet CreatePrintTableSubUeapLogBuch()
        {
            DataSet dsSubjDaten = new DataSet();
            DataTable dtSubjD = new DataTable("Daten");
            DataColumn cidD = new DataColumn("SD_ID", Type.GetType("System.Int32"));
            DataColumn ckidD = new DataColumn("SD_KLA_ID", Type.GetType("System.Int32"));
            dtSubjD.Columns.Add(cidD);
            dtSubjD.Columns.Add(ckidD);
            dsSubjDaten.Tables.Add(dtSubjD);

            // Block order fixes column order, block 1 before block 2. Calling either block twice
            // on the same table throws a DuplicateNameException because the column names would
            // repeat.
            SubjDatenBlock1(dtSubjD);
            SubjDatenBlock2(dtSubjD);

            // The row is created only after all columns exist, so it carries the full schema.
            // InitSchuldatenDruck receives both the table and this row with 0, 0.
            DataRow drm = dtSubjD.NewRow();
            InitSchuldatenDruck(dtSubjD, drm, 0, 0);

            return dsSubjDaten;
        }

        /// <summary>
        /// Builds a room report as three linked tables. "Daten" holds the shared header columns,
        /// "Ort" has one row per place, and "Lernmittel" has one row per material in a place. rel1
        /// links Daten.DATEN_ID to Ort.ORT_DATEN_ID, and rel2 links Ort.ORT_ID to
        /// Lernmittel.LM_ORT_ID. MappingRaumItem and MappingRaumLMItem fill the child tables with
        /// matching counter values.
        /// </summary>
        private DataSet CreatePrintTableSubUeapRaum()
        {
            var dsSubjDaten = new DataSet();
            var dtSubjD = new DataTable("Daten");
            var cidD = new DataColumn("DATEN_ID", Type.GetType("System.Int32"));
            var cNameD = new DataColumn("Bezeichnung", Type.GetType("System.String"));
            dtSubjD.Columns.Add(cidD);
            dtSubjD.Columns.Add(cNameD);

            SubjDatenBlock1(dtSubjD);
            SubjDatenBlock2(dtSubjD);

            // The Daten table must belong to the DataSet before the relations below are added.
            // DataRelationCollection.Add rejects columns whose tables are not in the same DataSet.
            dsSubjDaten.Tables.Add(dtSubjD);

            var dtRaum = new DataTable("Ort");
            var cidRaum = new DataColumn("ORT_ID", Type.GetType("System.Int32"));
            var cds_id = new DataColumn("ORT_DATEN_ID", Type.GetType("System.Int32"));
            dtRaum.Columns.Add(cidRaum);
            dtRaum.Columns.Add(cds_id);

            var cords_bez = new DataColumn("ortBezeichnung", Type.GetType("System.String"));

            dtRaum.Columns.Add(cords_bez);
            var cords_bar = new DataColumn("ortBarcode", Type.GetType("System.String"));
            dtRaum.Columns.Add(cords_bar);
            var cords_art = new DataColumn("ortArt", Type.GetType("System.String"));
            dtRaum.Columns.Add(cords_art);
            dsSubjDaten.Tables.Add(dtRaum);

            var dtLM = new DataTable("Lernmittel");
            var lmId = new DataColumn("LM_ID", Type.GetType("System.Int32"));
            dtLM.Columns.Add(lmId);
            var LMOrtId = new DataColumn("LM_ORT_ID", Type.GetType("System.Int32"));
            dtLM.Columns.Add(LMOrtId);
            dsSubjDaten.Tables.Add(dtLM);

            // The last argument false creates no constraints. Ort rows can therefore hold an
            // ORT_DATEN_ID, such as the fixed "1" from MappingRaumItem, even when no Daten row
            // with that id exists.
            DataRelation relation = new DataRelation("rel1", cidD, cds_id, false);
            dsSubjDaten.Relations.Add(relation);

            // This overload creates constraints: a unique constraint on ORT_ID and a foreign key
            // on LM_ORT_ID. Place counters must therefore be distinct, and while constraints are
            // enforced each material row must point to an existing place row.
            DataRelation relation2 = new DataRelation("rel2", cidRaum, LMOrtId);
            dsSubjDaten.Relations.Add(relation2);

            // These columns are added after the relation. A relation needs only its key columns,
            // so adding the rest later is allowed.
            var lmTitel1 = new DataColumn("LMTitel1", Type.GetType("System.String"));
            dtLM.Columns.Add(lmTitel1);
            var lmTitel2 = new DataColumn("LMTitel2", Type.GetType("System.String"));
            dtLM.Columns.Add(lmTitel2);
            var barcodeEx = new DataColumn("LMBarcode", Type.GetType("System.String"));
            dtLM.Columns.Add(barcodeEx);
            var preis = new DataColumn("Kaufpreis", Type.GetType("System.String"));
            dtLM.Columns.Add(preis);

            DataRow drm = dtSubjD.NewRow();
            InitSchuldatenDruck(dtSubjD, drm, 0, 0);

            return dsSubjDaten;
        }

        /// <summary>
        /// Appends the school address and book edition columns, all typed as string, to the given
        /// table. Each column is added once. A second call on the same table, or a table that
        /// already has a column with one of these names, makes Columns.Add throw.
        /// </summary>
        private static void SubjDatenBlock1(DataTable dtSubjD)
        {
            DataColumn column;
            column = new DataColumn("Schulname", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            column = new DataColumn("Schulname2", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            column = new DataColumn("SText1", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            column = new DataColumn("Strasse", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Hausnr", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("PLZ", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Ort", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Telefon", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("FaxNummer", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("EMail", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Url", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            column = new DataColumn("Schuljahr", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Auflage", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Jahrgang", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Autoren", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
        }

        /// <summary>
        /// Appends the columns for book, person, class, price, copy state, transaction and place.
        /// "Ort" comes from block 1, and the place columns here are "ortBezeichnung", "ortBarcode"
        /// and "ortArt". All values are strings, so callers store dates and prices already
        /// formatted.
        /// </summary>
        private static void SubjDatenBlock2(DataTable dtSubjD)
        {
            DataColumn column;
            column = new DataColumn("Buchtitel1", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Buchtitel2", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Barcode", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("BarcodeNum", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("ISBN", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            //erweiterung:SubjDaten
            column = new DataColumn("Klassenbezeichnung", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Klassenlehrer", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjVorname", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjNachname", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjBarcode", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjStrasse", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjHausnr", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjOrt", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjPLZ", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjArt", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("SubjGeschlecht", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("xDef1", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("xDef2", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("xDef3", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("xDef4", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Erziehungsberechtigter1", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Erziehungsberechtigter2", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            column = new DataColumn("LMTitel1", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("LMTitel2", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Preis_ms", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Preis_Leiher", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Preis_Schule", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Preis_Aktuell", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("Kaufpreis", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("LMBarcode", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("LMBarcodeExemplar", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("LMZustand_alt", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("LMZustand_neu", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            column = new DataColumn("Vorgang", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("VorgangDatum", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("VorgangZeit", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);

            column = new DataColumn("ortBezeichnung", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("ortBarcode", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
            column = new DataColumn("ortArt", Type.GetType("System.String"));
            dtSubjD.Columns.Add(column);
        }

        /// <summary>
        /// Adds a "B" prefix only to purely numeric ids that are exactly ten characters long. For
        /// example, "0000012345" becomes "B0000012345", while "12345" and "B0000012345" come back
        /// unchanged. Because int.TryParse is used, a ten digit value above 2147483647 fails to
        /// parse and also comes back unchanged. Null or empty input gives an empty string.
        /// </summary>
        private string PrintAddaBexemplarId(string Exemplarid)
        {
            if (string.IsNullOrEmpty(Exemplarid))
                return string.Empty;

            string _barcode = string.Empty;
            int result;
            if (int.TryParse(Exemplarid, out result))
            {
                // wenn eine Zahl, dann muss ein B vorangestellt werden
                if (Exemplarid.Length == 10)
                    _barcode = "B" + Exemplarid;
                else
                    _barcode = Exemplarid;
            }
            else
            {
                // bereits mit B und PaketCode versehen
                _barcode = Exemplarid;
            }

            return _barcode;
        }

        /// <summary>
        /// Works the same way as PrintAddaBexemplarId but adds the prefix "P". For example,
        /// "0000000077" becomes "P0000000077". Null, empty, shorter or non-numeric ids are returned
        /// as they are.
        /// </summary>
        private string PrintAddaPPaketId(string Paketid)
        {
            if (string.IsNullOrEmpty(Paketid))
                return string.Empty;

            string _barcode = string.Empty;
            int result;
            if (int.TryParse(Paketid, out result))
            {
                // wenn eine Zahl, dann muss ein P vorangestellt werden
                if (Paketid.Length == 10)
                    _barcode = "P" + Paketid;
                else
                    _barcode = Paketid;
            }
            else
            {
                // bereits mit P und PaketCode versehen
                _barcode = Paketid;
            }

            return _barcode;
        }

        /// <summary>
        /// PrintAddaGroupId: baut einen String mit Prefix "G" für Gruppe
        /// </summary>
        /// <param name="Paketid"></param>
        /// <returns></returns>
        private string PrintAddaGroupId(int Paketid)
        {
            // _barcode is Prefix "G" + PaketId
            return "G" + Paketid.ToString("0000000000");
        }

        /// <summary>
        /// Appends one row to the "Klassen" table using the counter as KLA_ID and the name of
        /// _aktuellesObj as class name. If the table or one of its columns is missing, the
        /// exception is logged and no row is added.
        /// </summary>
        private void MapPrintDataKlassen(DataSet ds, int counterKlaId)
        {
            try
            {
                DataRow nr = ds.Tables["Klassen"].NewRow();
                nr["KLA_ID"] = counterKlaId.ToString();
                nr["Klassenname"] = this._aktuellesObj?.Bezeichnung;
                ds.Tables["Klassen"].Rows.Add(nr);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Copies material master data into whichever of these columns the row's table has. When
        /// the material has copies, it then overlays copy data from the first copy only. Barcode
        /// and BarcodeNum first receive the material Id and are then overwritten with the
        /// B-prefixed copy id. The nested try blocks make a failure in one section get logged
        /// without skipping the later sections.
        /// </summary>
        private void MapPrintDataLM(ref DataRow newRow, Lernmittel tmpBesta)
        {
            try
            {
                // LernmittelDaten               
                if (newRow.Table.Columns.Contains("Buchtitel1")) newRow["Buchtitel1"] = tmpBesta?.Titel1;
                if (newRow.Table.Columns.Contains("Buchtitel2")) newRow["Buchtitel2"] = tmpBesta?.Titel2;
                if (newRow.Table.Columns.Contains("ISBN")) newRow["ISBN"] = tmpBesta?.ISBN;
                if (newRow.Table.Columns.Contains("Barcode")) newRow["Barcode"] = tmpBesta?.Id;
                if (newRow.Table.Columns.Contains("BarcodeNum")) newRow["BarcodeNum"] = tmpBesta?.Id;
                if (newRow.Table.Columns.Contains("Herausgeber")) newRow["Herausgeber"] = tmpBesta?.Herausgeber;
                // Lieferant gets the same Herausgeber value as the Herausgeber column.
                if (newRow.Table.Columns.Contains("Lieferant")) newRow["Lieferant"] = tmpBesta?.Herausgeber;

                try
                {
                    if (newRow.Table.Columns.Contains("Klassenstufe_Von")) newRow["Klassenstufe_Von"] = tmpBesta?.JahrgangAb;
                    if (newRow.Table.Columns.Contains("Klassenstufe_Bis")) newRow["Klassenstufe_Bis"] = tmpBesta?.JahrgangBis;
                    if (newRow.Table.Columns.Contains("Schulart")) newRow["Schulart"] = tmpBesta?.aktSchulart?.Bezeichnung;
                    if (newRow.Table.Columns.Contains("Fach")) newRow["Fach"] = tmpBesta?.aktFach?.Bezeichnung;
                    if (newRow.Table.Columns.Contains("Jahr")) newRow["Jahr"] = tmpBesta?.Jahrgang;
                    if (newRow.Table.Columns.Contains("Kaufdatum"))
                    {
                        // A missing intake date is written as the fixed text "01.01.1900" so the
                        // column is never left empty. A present date uses the current culture's
                        // short date format.
                        if (tmpBesta?.DatumEingang != null)
                        {
                            newRow["Kaufdatum"] = tmpBesta.DatumEingang.Value.ToShortDateString();
                        }
                        else
                        {
                            newRow["Kaufdatum"] = "01.01.1900";
                        }
                    }

                    if (newRow.Table.Columns.Contains("Datum_Eingang"))
                    {
                        if (tmpBesta?.DatumEingang != null)
                        {
                            newRow["Datum_Eingang"] = tmpBesta.DatumEingang.Value.ToShortDateString();
                        }
                        else
                        {
                            newRow["Datum_Eingang"] = "01.01.1900";
                        }
                    }
                    if (newRow.Table.Columns.Contains("Bemerkung")) newRow["Bemerkung"] = tmpBesta?.Bemerkung;

                    if (newRow.Table.Columns.Contains("Autoren")) newRow["Autoren"] = tmpBesta?.Autor;
                    if (newRow.Table.Columns.Contains("Auflage")) newRow["Auflage"] = tmpBesta?.Auflage;
                    if (newRow.Table.Columns.Contains("Jahrgang")) newRow["Jahrgang"] = tmpBesta?.Jahrgang;
                    if (newRow.Table.Columns.Contains("RaumBezeichnung")) newRow["RaumBezeichnung"] = tmpBesta?.aktOrt?.Bezeichnung;
                    if (newRow.Table.Columns.Contains("RaumBemerkung")) newRow["RaumBemerkung"] = tmpBesta?.aktOrt?.Bemerkung;
                    if (newRow.Table.Columns.Contains("LagerArt")) newRow["LagerArt"] = tmpBesta?.aktOrt?.LagerArt?.Bezeichnung;

                    try
                    {
                        // The price text with "€" removed is used as the format string, and "0.00"
                        // is only an unused argument. For example, "12,50 €" gives "12,50 " with
                        // the trailing space kept. A null price or a price containing braces
                        // throws, and the empty catch leaves the column unchanged.
                        if (newRow.Table.Columns.Contains("Kaufpreis")) newRow["Kaufpreis"] = string.Format(tmpBesta?.PreisSchueler.Replace("€", ""), "0.00");
                    }
                    catch
                    {
                    }

                    try
                    {
                        // Each price has its own try, so one unusable price does not stop the
                        // others. Kaufpreis and Preis_Leiher both come from PreisSchueler, and
                        // only Preis_ms comes from PreisListe.
                        if (newRow.Table.Columns.Contains("Preis_ms")) newRow["Preis_ms"] = string.Format(tmpBesta?.PreisListe?.Replace("€", ""), "0.00");
                    }
                    catch (Exception)
                    {
                    }

                    try
                    {
                        if (newRow.Table.Columns.Contains("Preis_Leiher")) newRow["Preis_Leiher"] = string.Format(tmpBesta?.PreisSchueler?.Replace("€", ""), "0.00");
                    }
                    catch (Exception)
                    {
                    }

                    try
                    {
                        if (newRow.Table.Columns.Contains("Preis_Schule")) newRow["Preis_Schule"] = string.Format(tmpBesta?.PreisSchule?.Replace("€", ""), "0.00");
                    }
                    catch (Exception)
                    {
                    }

                }
                catch (Exception ex)
                {
                    log.Error("#rpqrsadassr", ex);
                }

                // LernmittelExemplare
                Exemplar e = tmpBesta?.Exemplare?.FirstOrDefault();
                // A non-null copy implies that tmpBesta is non-null, so tmpBesta is dereferenced
                // directly below.
                if (e != null)
                {
                    if (newRow.Table.Columns.Contains("Barcode")) newRow["Barcode"] = PrintAddaBexemplarId(e.IdExemplar);
                    if (newRow.Table.Columns.Contains("BarcodeNum")) newRow["BarcodeNum"] = PrintAddaBexemplarId(e.IdExemplar);

                    // Ausmusterung
                    if (newRow.Table.Columns.Contains("Datum_Ausmuster")) newRow["Datum_Ausmuster"] = e.AusmusterungDatum;

                    if (newRow.Table.Columns.Contains("LMZustand_alt")) newRow["LMZustand_alt"] = e.ZustandAlt.ToString();
                    if (newRow.Table.Columns.Contains("LMZustand_neu")) newRow["LMZustand_neu"] = e.Zustand.ToString();
                    // VorgangDatum is written only when a loan date exists. Otherwise the value
                    // already in the row stays.
                    if (newRow.Table.Columns.Contains("VorgangDatum") && e.AusleihDatum.HasValue) newRow["VorgangDatum"] = e.AusleihDatum.Value.ToShortDateString();

                    if (newRow.Table.Columns.Contains("Preis_Aktuell"))
                    {
                        try
                        {
                            // The current value depends on the copy's purchase date and the
                            // student price. A failure here is logged separately, so
                            // BerechneaktuellenPreis below still runs.
                            newRow["Preis_Aktuell"] = ExemplarAbschreibung.GetAbschreibewertStr(e.BeschaffungsDatum, tmpBesta.PreisSchueler);
                        }
                        catch (Exception ex)
                        {
                            log.Error("#rp12sadassr", ex);
                        }
                    }
                    try
                    {
                        // BerechneaktuellenPreis gets the row itself and runs after Preis_Aktuell
                        // has been set above.
                        BerechneaktuellenPreis(tmpBesta?.PreisSchueler, e.BeschaffungsDatum, newRow);
                    }
                    catch (Exception ex)
                    {
                        log.Error("#rpq87dassr", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("#rgld045wohsr", ex);
            }

        }

        /// <summary>
        /// Writes one copy's state, transaction, B-prefixed barcode and dates into the columns that
        /// exist. The nullable dates are read with .Value, so a missing date throws. The exception
        /// is logged, values written before it stay, and the later columns are skipped.
        /// VorgangDatum and Datum_Ausgabe both come from ausleihdatum.
        /// </summary>
        private void MapPrintDataExempl(ref DataRow newRow, est_exemplar item)
        {
            try
            {
                if (newRow.Table.Columns.Contains("LMZustand_neu")) newRow["LMZustand_neu"] = item.zustand;
                if (newRow.Table.Columns.Contains("VorgangDatum")) newRow["VorgangDatum"] = item.ausleihdatum.Value.ToShortDateString();
                if (newRow.Table.Columns.Contains("Vorgang")) newRow["Vorgang"] = item.verbleib;
                if (newRow.Table.Columns.Contains("Barcode")) newRow["Barcode"] = PrintAddaBexemplarId(item.id);
                if (newRow.Table.Columns.Contains("BarcodeNum")) newRow["BarcodeNum"] = PrintAddaBexemplarId(item.id);
                if (newRow.Table.Columns.Contains("Datum_Eingang")) newRow["Datum_Eingang"] = item.beschdat.Value.ToShortDateString();
                if (newRow.Table.Columns.Contains("Datum_Ausgabe")) newRow["Datum_Ausgabe"] = item.ausleihdatum.Value.ToShortDateString();
                if (newRow.Table.Columns.Contains("Datum_Ruecknahme")) newRow["Datum_Ruecknahme"] = item.rueckdatum.Value.ToShortDateString();
                if (newRow.Table.Columns.Contains("Preis_Aktuell")) newRow["Preis_Aktuell"] = ExemplarAbschreibung.GetAbschreibewertStr(item.beschdat, item.preis);
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Writes the package name and the P-prefixed package id into Barcode and BarcodeNum when
        /// those columns exist. A null package gives an empty barcode because PrintAddaPPaketId
        /// returns empty for a null id.
        /// </summary>
        private void MapPrintDataPaket(ref DataRow nr, int counter, string UE_SD_ID, est_Paket p)
        {
            if (nr.Table.Columns.Contains("PaketBezeichnung")) nr["PaketBezeichnung"] = p?.bezeichnung;
            if (nr.Table.Columns.Contains("Barcode")) nr["Barcode"] = PrintAddaPPaketId(p?.id);
            if (nr.Table.Columns.Contains("BarcodeNum")) nr["BarcodeNum"] = PrintAddaPPaketId(p?.id);
        }

        /// <summary>
        /// Unlike the package variant, this method checks no columns and catches nothing. The row's
        /// table must have PaketBezeichnung, Barcode and BarcodeNum. g must also be non-null,
        /// because g.id is read directly and padded by PrintAddaGroupId, for example 42 becomes
        /// "G0000000042".
        /// </summary>
        private void MapPrintDataGruppen(ref DataRow nr, int counter, string UE_SD_ID, est_Gruppe g)
        {
            nr["PaketBezeichnung"] = g?.bezeichnung;
            nr["Barcode"] = PrintAddaGroupId(g.id);
            nr["BarcodeNum"] = PrintAddaGroupId(g.id);
        }

        /// <summary>
        /// Fills a row from the current person held in _aktuellePerson and from the school options.
        /// The running number is written even without a person. PersonenId, UE_SD_ID and Vorname
        /// are written without a column check. If the table lacks one of them, the exception is
        /// logged and all later columns, including the Def columns, stay unfilled.
        /// </summary>
        private void MapPrintDataSchuelerUEAP(ref DataRow newRow, int counter, string UE_SD_ID)
        {
            try
            {
                Person P = this._aktuellePerson;
                if (newRow.Table.Columns.Contains("Nummer")) newRow["Nummer"] = counter.ToString();
                if (newRow.Table.Columns.Contains("LFDNr")) newRow["LFDNr"] = counter.ToString();

                if (P != null)
                {
                    // Daten aus Schueler!
                    newRow["PersonenId"] = _aktuellePerson?.Id;  //PersonenId 
                    newRow["UE_SD_ID"] = UE_SD_ID;               //UebergabeId 

                    string LFDNRDummy = "";
                    // A null first name is stored as an empty string, while other null person
                    // fields are passed through as they are.
                    if (P?.Vorname == null) newRow["Vorname"] = "";
                    else newRow["Vorname"] = P?.Vorname;
                    if (newRow.Table.Columns.Contains("Nachname")) newRow["Nachname"] = P?.Name;

                    if (newRow.Table.Columns.Contains("Strasse")) newRow["Strasse"] = P?.Strasse;
                    // The check uses "Hausnr" but the write uses "hausnr". This works because
                    // DataTable column lookup by name ignores case when no exact match exists.
                    if (newRow.Table.Columns.Contains("Hausnr")) newRow["hausnr"] = P?.HausNr;
                    if (newRow.Table.Columns.Contains("PLZ")) newRow["PLZ"] = P?.PLZ;
                    if (newRow.Table.Columns.Contains("Ort")) newRow["Ort"] = P?.Ort;
                    if (newRow.Table.Columns.Contains("Geschlecht")) newRow["Geschlecht"] = P?.Geschlecht;
                    if (newRow.Table.Columns.Contains("Telefon")) newRow["Telefon"] = P?.Telefon;
                    if (newRow.Table.Columns.Contains("EMail")) newRow["EMail"] = _aktuellePerson?.eMail;

                    // The guarantee date is always twelve months from the moment of printing and
                    // is not read from the person.
                    if (newRow.Table.Columns.Contains("GarantieBis")) newRow["GarantieBis"] = DateTime.Now.AddMonths(12);

                    if (newRow.Table.Columns.Contains("Barcode")) newRow["Barcode"] = _aktuellePerson?.Id;
                    if (newRow.Table.Columns.Contains("BarcodeNum")) newRow["BarcodeNum"] = _aktuellePerson?.Id;
                    // These three columns are always filled with the empty LFDNRDummy string.
                    if (newRow.Table.Columns.Contains("SerienNr")) newRow["SerienNr"] = LFDNRDummy;
                    if (newRow.Table.Columns.Contains("Standort")) newRow["Standort"] = LFDNRDummy;
                    if (newRow.Table.Columns.Contains("Stueckzahl")) newRow["Stueckzahl"] = LFDNRDummy;

                    // This is an exact type comparison, so an object of a class derived from
                    // Schueler does not get the guardian columns.
                    if (typeof(Schueler) == P.GetType())
                    {
                        if (newRow.Table.Columns.Contains("Verantwortlicher"))
                            newRow["Verantwortlicher"] = ((Schueler)P).ErzVornamen + " " + ((Schueler)P).ErzNachnamen;
                        if (newRow.Table.Columns.Contains("Erziehungsberechtigter1"))
                            newRow["Erziehungsberechtigter1"] = ((Schueler)P).ErzVornamen;
                        if (newRow.Table.Columns.Contains("Erziehungsberechtigter2"))
                            newRow["Erziehungsberechtigter2"] = ((Schueler)P).ErzNachnamen;
                    }
                }

                // Pseudospalten          
                if (newRow.Table.Columns.Contains("Def1")) newRow["Def1"] = _optionen.Schulname;
                // Def2 joins the school address from the options as street, house number, a
                // hyphen, postcode and place, for example "Street 5-12345 Place".
                if (newRow.Table.Columns.Contains("Def2")) newRow["Def2"] = _optionen.Strasse + " " + _optionen.Hausnr + "-" + _optionen.PLZ + " " + _optionen.Ort;
                if (newRow.Table.Columns.Contains("Def3")) newRow["Def3"] = GetPersonenPicPath(_aktuellePerson?.Id);
                if (newRow.Table.Columns.Contains("Def4")) newRow["Def4"] = P?.GebDat;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Copies a person into the Subj columns of a log book row. These columns are not checked
        /// for existence, and the log book table supplies all of them. SubjStrasse joins street and
        /// house number without a separator, and the house number also goes alone into SubjHausnr.
        /// A null person leaves the row untouched.
        /// </summary>
        private static void MappingLogBuchPersonen(DataRow nr, Person pers)
        {
            try
            {
                if (pers != null)
                {
                    nr["SubjBarcode"] = pers.Id;
                    nr["SubjArt"] = pers.personArt.ToString();
                    nr["SubjNachname"] = pers.Name;
                    nr["SubjVorname"] = pers.Vorname;
                    nr["SubjOrt"] = pers.Ort;
                    nr["SubjStrasse"] = pers.Strasse + pers.HausNr;
                    nr["SubjPLZ"] = pers.PLZ;
                    nr["SubjHausnr"] = pers.HausNr;
                    nr["SubjGeschlecht"] = pers.Geschlecht;
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        /// <summary>
        /// Copies material data into a log book row. "LMtitel1" and "LMtitel2" still find the
        /// "LMTitel1" and "LMTitel2" columns because name lookup ignores case. Preis_Aktuell and
        /// Kaufpreis are set to empty text rather than computed. A null material leaves the row
        /// untouched.
        /// </summary>
        private static void MappingLogBuchBesta(est_lernmittel bube, DataRow dr)
        {
            if (bube != null)
            {
                if (dr.Table.Columns.Contains("LMtitel1")) dr["LMtitel1"] = bube.buchtitel1;
                if (dr.Table.Columns.Contains("LMtitel2")) dr["LMtitel2"] = bube.buchtitel2;
                if (dr.Table.Columns.Contains("LMBarcode")) dr["LMBarcode"] = bube.buchid;
                if (dr.Table.Columns.Contains("ISBN")) dr["ISBN"] = bube.isbnnr;

                if (dr.Table.Columns.Contains("Preis_ms")) dr["Preis_ms"] = bube.preis_ms;
                if (dr.Table.Columns.Contains("Preis_Leiher")) dr["Preis_Leiher"] = bube.preis_leiher;
                if (dr.Table.Columns.Contains("Preis_Schule")) dr["Preis_Schule"] = bube.preis_schule;
                if (dr.Table.Columns.Contains("Preis_Aktuell")) dr["Preis_Aktuell"] = "";
                if (dr.Table.Columns.Contains("Kaufpreis")) dr["Kaufpreis"] = "";
            }
        }

        /// <summary>
        /// The school name is written even when item is null. The remaining columns require a
        /// non-null log entry. VorgangZeit and VorgangDatum both receive the full datum.ToString()
        /// text in the current culture, so they hold the same value.
        /// </summary>
        private void MappingLogBuchItem(est_Log item, DataRow nr)
        {
            nr["Schulname"] = _optionen.Schulname;
            if (item != null)
            {
                nr["LMBarcodeExemplar"] = item.exemplarid;
                nr["VorgangZeit"] = item.datum.ToString();
                nr["VorgangDatum"] = item.datum.ToString();
                nr["Vorgang"] = item.vorgang.ToString();
                nr["LMZustand_alt"] = item.zustandalt;
                nr["LMZustand_neu"] = item.zustandjetzt;
            }
        }

        /// <summary>
        /// Fills one "Ort" row from the room report. The counter becomes ORT_ID and must be
        /// distinct per place because of rel2's unique constraint. ORT_DATEN_ID is always "1", and
        /// the string is converted to the Int32 column type on assignment. A null bezeichnung
        /// throws at ToString, the exception is logged, and barcode and type stay unset.
        /// </summary>
        private void MappingRaumItem(est_Ort item, DataRow nr, int counter)
        {
            if (item != null)
            {
                try
                {
                    nr["ORT_ID"] = counter.ToString();
                    nr["ORT_DATEN_ID"] = "1";

                    nr["ortBezeichnung"] = item.bezeichnung.ToString();
                    nr["ortBarcode"] = item.barcode;
                    nr["ortArt"] = item?.ortart?.bezeichnung;
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
            }
        }

        /// <summary>
        /// Fills one "Lernmittel" row. counter must equal the ORT_ID of the place row it belongs
        /// to, so rel2 links the material to that place, and counterLM numbers the material. A null
        /// buchtitel2 or buchid throws at ToString, the exception is logged, and the remaining
        /// columns stay unset.
        /// </summary>
        private void MappingRaumLMItem(est_lernmittel item, DataRow nr, int counter, int counterLM)
        {
            if (item != null)
            {
                try
                {
                    nr["LM_ORT_ID"] = counter.ToString();
                    nr["LM_ID"] = counterLM.ToString();

                    nr["LMTitel1"] = item.buchtitel1;
                    nr["LMTitel2"] = item.buchtitel2.ToString();
                    nr["LMBarcode"] = item.buchid.ToString();
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
            }
        }
        #endregion ************** intern ***********************************************************************************************
    }
}
