/*
 * Prepares data for the inventory-check print lists of book copies. The three public entry points
 * each create a print executor and a preview setup for the list layout "Listen\Exemplare.lst" with
 * the designer turned off. They then pass a list of copies to DLInventur. That list comes from the
 * learning-material service, or from a caller-supplied selection. The private helpers fill DataRow
 * fields: one tallies copies by whereabouts and condition into statistic columns, the others copy
 * title, ISBN, barcode, author and price data into optional columns of a row.
 */
using System.Windows;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Entity;
using System.Linq;
using Business;
using Entities;
using InventoryBibliothek;
using InterfacesService;
using System.Windows.Documents;
using EFEntities;
using Exemplar = Entities.Exemplar;
using Exportklasse = Entities.Exportklasse;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {
        /// <summary>
        /// Fills one DataRow with counts taken from liVerbleib, which pairs a whereabouts value
        /// with a condition value for each entry. Every column is written without checking that it
        /// exists, so the row's table must define each of these names, or the DataRow indexer
        /// throws. An empty list gives zero in every cell. Each cell is a separate pass over the
        /// list, so the work grows with the number of cells times the list length.
        /// </summary>
        private void MapPrintStatistik(ref DataRow newRow, List<ZustVerblMatcher> liVerbleib)
        {
            // The first four totals count by whereabouts only: in stock, lent, sold and lost.
            // Example: two good copies on loan plus one new copy in stock give lent 2 and in stock
            // 1.
            newRow["stat_iLager_Gesamt"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock).Count();
            newRow["stat_verliehen_Gesamt"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent).Count();
            newRow["stat_verkauft_gesamt"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold).Count();
            newRow["stat_verschwunden_gesamt"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost).Count();
            // These totals count by condition only, whatever the whereabouts. The same three
            // copies give good 2 and new 1.
            newRow["stat_unbek_Gesamt"] = liVerbleib.Where(u => u.zustand == enumLernmittelZustand.Unknown).Count();
            newRow["stat_sehrschlecht_Gesamt"] = liVerbleib.Where(u => u.zustand == enumLernmittelZustand.verybad).Count();
            newRow["stat_schlecht_Gesamt"] = liVerbleib.Where(u => u.zustand == enumLernmittelZustand.bad).Count();
            newRow["stat_mittel_Gesamt"] = liVerbleib.Where(u => u.zustand == enumLernmittelZustand.medium).Count();
            newRow["stat_gut_Gesamt"] = liVerbleib.Where(u => u.zustand == enumLernmittelZustand.good).Count();
            newRow["stat_sehrgut_Gesamt"] = liVerbleib.Where(u => u.zustand == enumLernmittelZustand.verygood).Count();
            newRow["stat_neu_Gesamt"] = liVerbleib.Where(u => u.zustand == enumLernmittelZustand.New).Count();
            // The grand total is the plain list length, so it also counts entries whose
            // whereabouts or condition matches none of the filters above.
            newRow["stat_Gesamt_gesamt"] = liVerbleib.Count();

            // From here on, each block crosses one condition with the four whereabouts values.
            // With the three sample copies, stat_neu_iLager is 1, stat_gut_verliehen is 2 and
            // every other cross cell is 0.
            newRow["stat_neu_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.New).Count();
            newRow["stat_neu_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.New).Count();
            newRow["stat_neu_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.New).Count();
            newRow["stat_neu_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.New).Count();

            newRow["stat_sehrgut_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.verygood).Count();
            newRow["stat_sehrgut_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.verygood).Count();
            newRow["stat_sehrgut_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.verygood).Count();
            newRow["stat_sehrgut_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.verygood).Count();

            newRow["stat_gut_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.good).Count();
            newRow["stat_gut_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.good).Count();
            newRow["stat_gut_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.good).Count();
            newRow["stat_gut_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.good).Count();

            newRow["stat_mittel_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.medium).Count();
            newRow["stat_mittel_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.medium).Count();
            newRow["stat_mittel_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.medium).Count();
            newRow["stat_mittel_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.medium).Count();

            newRow["stat_schlecht_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.bad).Count();
            newRow["stat_schlecht_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.bad).Count();
            newRow["stat_schlecht_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.bad).Count();
            newRow["stat_schlecht_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.bad).Count();

            newRow["stat_sehrschlecht_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.verybad).Count();
            newRow["stat_sehrschlecht_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.verybad).Count();
            newRow["stat_sehrschlecht_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.verybad).Count();
            newRow["stat_sehrschlecht_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.verybad).Count();

            newRow["stat_unbek_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.Unknown).Count();
            newRow["stat_unbek_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.Unknown).Count();
            newRow["stat_unbek_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.Unknown).Count();
            newRow["stat_unbek_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.Unknown).Count();

            // The insufficient condition appears only in cross cells; no stat_unzureichend_Gesamt
            // column is written above.
            newRow["stat_unzureichend_verliehen"] = liVerbleib.Where(u => u.verbleib == Verbleib.lent && u.zustand == enumLernmittelZustand.insufficient).Count();
            newRow["stat_unzureichend_iLager"] = liVerbleib.Where(u => u.verbleib == Verbleib.inStock && u.zustand == enumLernmittelZustand.insufficient).Count();
            newRow["stat_unzureichend_verschwunden"] = liVerbleib.Where(u => u.verbleib == Verbleib.Lost && u.zustand == enumLernmittelZustand.insufficient).Count();
            newRow["stat_unzureichend_verkauft"] = liVerbleib.Where(u => u.verbleib == Verbleib.sold && u.zustand == enumLernmittelZustand.insufficient).Count();
        }
        /// <summary>
        /// Copies title, ISBN, barcode and author of a learning material into the row. Each column
        /// is set only when the row's table has it, so the same helper serves layouts with
        /// different column sets. The ?. operator means a null LM writes null instead of throwing
        /// NullReferenceException.
        /// </summary>
        private static void SubjDatenExtraMapping(Lernmittel LM, DataRow dr)
        {
            //F25c&& der Version 1.839.25c wird der Titel1 und Titel2 zusätzlich zum Text_kurz angedruckt.
            // Diese Erweiterung geschieht im Veranstaltungsformulardesigner und im 10er Block im Zuordnungsformular.
            // Hier also zunächst Felder bereitstellen! Der Zugriff von der Exemplar-Tabelle auf die LM-Tabelle geht im Hintergrund.
            if (dr.Table.Columns.Contains("Buchtitel1"))
                dr["Buchtitel1"] = LM?.Titel1;
            if (dr.Table.Columns.Contains("Buchtitel2"))
                dr["Buchtitel2"] = LM?.Titel2;
            if (dr.Table.Columns.Contains("ISBN"))
                dr["ISBN"] = LM?.ISBN;
            // For a Lernmittel, the barcode column receives its Id.
            if (dr.Table.Columns.Contains("Barcode"))
                dr["Barcode"] = LM?.Id;
            if (dr.Table.Columns.Contains("Autoren"))
                dr["Autoren"] = LM?.Autor;
        }
        /// <summary>
        /// This overload takes a MahnwesenObj instead and follows the same check-then-assign
        /// pattern.
        /// </summary>
        private static void SubjDatenExtraMapping(MahnwesenObj MO, DataRow dr)
        {
            //F25c&& der Version 1.839.25c wird der Titel1 und Titel2 zusätzlich zum Text_kurz angedruckt.
            // Diese Erweiterung geschieht im Veranstaltungsformulardesigner und im 10er Block im Zuordnungsformular.
            // Hier also zunächst Felder bereitstellen! Der Zugriff von der Exemplar-Tabelle auf die LM-Tabelle geht im Hintergrund.
            if (dr.Table.Columns.Contains("Buchtitel1"))
                dr["Buchtitel1"] = MO?.Titel1;
            // It writes no Autoren column, so rows filled through this overload keep whatever that
            // column already held.
            if (dr.Table.Columns.Contains("Buchtitel2"))
                dr["Buchtitel2"] = MO?.Titel2;
            if (dr.Table.Columns.Contains("ISBN"))
                dr["ISBN"] = MO?.ISBN;
            // Here the barcode comes from LernmittelID rather than from an Id property.
            if (dr.Table.Columns.Contains("Barcode"))
                dr["Barcode"] = MO?.LernmittelID;
        }

        /// <summary>
        /// Copies the price fields of a learning material, and values derived from the copy, into
        /// whichever of these columns exist. Either argument may be null, because every access uses
        /// ?.
        /// </summary>
        private static void SubjDatenExtraMappingLM(Lernmittel lm, Exemplar ex, DataRow dr)
        {
            if (dr.Table.Columns.Contains("Preis_leiher"))
                dr["Preis_leiher"] = lm?.PreisSchueler;
            if (dr.Table.Columns.Contains("Preis_schule"))
                dr["Preis_schule"] = lm?.PreisSchule;
            if (dr.Table.Columns.Contains("Preis_ms"))
                dr["Preis_ms"] = lm?.PreisListe;
            // Kaufpreis and Preis_Aktuell both receive the result of GetAbschreibewertStr, called
            // with the copy's procurement date and the student price. The two columns therefore
            // hold the same string.
            if (dr.Table.Columns.Contains("Kaufpreis"))
                dr["Kaufpreis"] =  InventoryBibliothek.ExemplarAbschreibung.GetAbschreibewertStr(ex?.BeschaffungsDatum, lm?.PreisSchueler);
            if (dr.Table.Columns.Contains("Preis_Aktuell"))
                dr["Preis_Aktuell"] = InventoryBibliothek.ExemplarAbschreibung.GetAbschreibewertStr(ex?.BeschaffungsDatum, lm?.PreisSchueler);
        }       
        /// <summary>
        /// Angezeigt werden sollen alle Bücher, die in der Datenbank als Flag gesetzt sind.
        /// </summary>
        public void InventurShowSelected()
        {
            // Each entry point builds its own executor and preview object. None are kept in
            // fields, so the calls share no print state.
            LLPrintExecutor printEx = CreatePrintExecutor();
            // The constructor argument 4 is identical in all three entry points. The layout file
            // name and relative path must stay in step with each other.
            DrucklistenVorschau dlv = new DrucklistenVorschau(4);
            dlv.RelativPath = "Listen\\Exemplare.lst";
            dlv.FileName = "Exemplare.lst";
            // With the designer turned off, the list goes straight to preview or print using the
            // existing layout.
            dlv.printWithDesigner = false;
            //Liste sortieren und nach IdLernmittel und Id Exemplar ordnen

            IOrderedEnumerable<Exemplar> exsel = _serviceLernmittel.GetExemplareInventur(true).OrderBy(s => s.IdLernmittel).ThenBy(s => s.IdExemplar);

            // The query orders copies by learning-material id and then by copy id, so copies of
            // the same title appear together in ascending order. ToList runs the query once before
            // the print routine receives it.
            DLInventur(dlv, exsel.ToList(), printEx);
        }

        /// <summary>
        /// 09.02.2021 - alt / neu
        /// Angezeigt werden sollen die in der Liste selection enthaltenen LM
        /// </summary>
        /// <param name="selection">die Vorselektion i.d.R. per Alt+F3</param>
        public void InventurShowManualSelected(List<Exemplar> selection)
        {
            // Same setup as InventurShowSelected, but the copies come from the caller.
            LLPrintExecutor printEx = CreatePrintExecutor();
            DrucklistenVorschau dlv = new DrucklistenVorschau(4);
            dlv.RelativPath = "Listen\\Exemplare.lst";
            dlv.FileName = "Exemplare.lst";
            dlv.printWithDesigner = false;
            // The selection is passed as given, with no sorting, so the printed order is the
            // caller's order.
            DLInventur(dlv, selection, printEx);
        }
        /// <summary>
        /// Angezeigt werden sollen alle Bücher, die in der Datenbank nicht als Flag in dieser Inventurprüfung gesetzt sind.
        /// </summary>
        public void InventurShowUnSelected()
        {
            // Mirrors InventurShowSelected, except that it asks the service with false instead of
            // true.
            LLPrintExecutor printEx = CreatePrintExecutor();
            DrucklistenVorschau dlv = new DrucklistenVorschau(4);
            dlv.RelativPath = "Listen\\Exemplare.lst";
            dlv.FileName = "Exemplare.lst";
            dlv.printWithDesigner = false;
            //Liste sortieren und nach IdLernmittel und Id Exemplar ordnen

            IOrderedEnumerable<Exemplar> exsel = _serviceLernmittel.GetExemplareInventur(false).OrderBy(s => s.IdLernmittel).ThenBy(s => s.IdExemplar);
            // The same ordering and materialisation apply here, so both flagged and unflagged
            // lists print in the same sequence.
            DLInventur(dlv, exsel.ToList(), printEx);
        }



    }
}
