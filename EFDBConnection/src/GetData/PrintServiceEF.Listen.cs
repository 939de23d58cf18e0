// Members of PrintServiceEF that the dispatcher (PrintServiceEF.cs) and the invoice methods
// (PrintServiceEF.Rechnungen.cs) call but no file of the repository holds. Written from their callers, the
// list names and descriptions in PictureProviderEF.GetDrucklistenIcons and the sibling builders
// (DL5LmSch, DL7LmKla, DL25LmSch, HaftscheinPerson, PrintGutschein, InventurShow*).
using Business;
using EFEntities;
using Entities;
using InventoryBibliothek;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF
    {
        /// <summary>
        /// Members of the chosen class or group, else the chosen person alone; null (with a
        /// prompt) when neither is chosen.
        /// </summary>
        private List<Person> PersonenDerAuswahl()
        {
            if (_aktuellesObj is MetaKlasse mk)
                return mk.Personen.Where(p => p != null).ToList();
            if (_aktuellePerson != null)
                return new List<Person> { _aktuellePerson };
            _serviceMSGRepo.SetInfoMessage(new InfoMsg("Wählen Sie bitte eine Klasse/Person aus.", enumErrorIcons.Information));
            return null;
        }

        /// <summary>
        /// Lists 6, 16, 17, 21, 38, 39: each person of the selection with the copies it holds, one
        /// SubjDaten row per person and its UEAP rows under it (rel2).
        /// </summary>
        private void DL6KLALmSch(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            var personen = PersonenDerAuswahl();
            if (personen == null) return;

            DataSet ds = CreatePrintTableSubUeap();
            DataTable ueap = ds.Tables["UEAP"];
            int counterS = 0;
            foreach (var pers in personen)
            {
                _aktuellePerson = pers;
                counterS++;
                InitSchuldatenDruck(ds.Tables["SubjDaten"], ds.Tables["SubjDaten"].NewRow(), counterS);
                int vorher = ueap.Rows.Count;
                HaftscheinPerson(tmpDL, lpe, ds, 1);
                for (int r = vorher; r < ueap.Rows.Count; r++)
                    ueap.Rows[r]["UE_SD_ID"] = counterS;
            }
            // The blank first UEAP row and the person-less SubjDaten row 0 are dropped.
            ueap.Rows.RemoveAt(0);
            ds.Tables["SubjDaten"].Rows.RemoveAt(0);
            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Lists 12 and 51: the members of the class or group, one row each.
        /// </summary>
        private void DL12Sch(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            if (!(_aktuellesObj is MetaKlasse mk))
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Bitte Klasse oder Gruppe im Navigator auswählen!", enumErrorIcons.Warning));
                return;
            }

            DataSet ds = CreatePrintTableSubUeap();
            int i = 1;
            foreach (var pers in mk.Personen.Where(p => p != null))
            {
                _aktuellePerson = pers;
                DataRow row = ds.Tables["UEAP"].NewRow();
                MapPrintDataSchuelerUEAP(ref row, i++, "0");
                ds.Tables["UEAP"].Rows.Add(row);
            }
            ds.Tables["UEAP"].Rows.RemoveAt(0);
            lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Lists 15 and 50: every copy held by the persons of the selection, one row per copy with
        /// its holder, ordered by the textbook.
        /// </summary>
        private void DL15LmSch(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            DataSet ds = ExemplareDerAuswahl(tmpDL, lpe);
            if (ds != null)
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), SortLMonDataset(ds), tmpDL, "SubjDaten");
        }

        /// <summary>
        /// Lists 29, 52, 53: the copies held by the members of the passed class, person by person.
        /// </summary>
        private void DL52Exemplare(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            DataSet ds = ExemplareDerAuswahl(tmpDL, lpe);
            if (ds != null)
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
        }

        private DataSet ExemplareDerAuswahl(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            var personen = PersonenDerAuswahl();
            if (personen == null) return null;

            DataSet ds = CreatePrintTableSubUeap();
            foreach (var pers in personen)
            {
                _aktuellePerson = pers;
                HaftscheinPerson(tmpDL, lpe, ds, ds.Tables["UEAP"].Rows.Count);
            }
            ds.Tables["UEAP"].Rows.RemoveAt(0);
            return ds;
        }

        /// <summary>
        /// List 44 (Verpflichtungserklärung): one sheet per person of the selection with its
        /// copies; in the designer only the first person.
        /// </summary>
        private void DL44Sch(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            var personen = PersonenDerAuswahl();
            if (personen == null) return;

            foreach (var pers in personen)
            {
                _aktuellePerson = pers;
                DataSet ds = CreatePrintTableSubUeap();
                HaftscheinPerson(tmpDL, lpe, ds, 1);
                ds.Tables["UEAP"].Rows.RemoveAt(0);
                lpe.StartDataList(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "SubjDaten");
                if (tmpDL.printWithDesigner) return;
            }
        }

        /// <summary>
        /// List 8: labels for every copy of the chosen textbooks, printed or not.
        /// </summary>
        private void DL8LmSch(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            var lernmittel = tmpDL.printThumbnail ? GetDefaultLernmittel() : funcGetLernmittelDruckliste();
            if (lernmittel == null) return;

            using (ModelDBInventory context = new ModelDBInventory())
            {
                var ids = lernmittel.Select(l => l.Id).ToList();
                var exemplare = context.BU_Indi.Where(s => ids.Contains(s.buchid) && (s.geloeschtjn == null || s.geloeschtjn == false)).ToList();
                EtikettenDruck(tmpDL, lpe, lernmittel, exemplare);
            }
        }

        /// <summary>
        /// List 22: labels for all copies whose label is not printed yet; after printing (not in
        /// the designer) they count as printed.
        /// </summary>
        private void DL22LmSch(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                var exemplare = context.BU_Indi.Where(s => s.bcdruckjn == false && (s.geloeschtjn == null || s.geloeschtjn == false)).OrderBy(s => s.buchid).ToList();
                var lernmittel = exemplare.Select(e => e.buchid).Distinct().Select(id => _serviceLernmittel.GetLernmittelById(id)).Where(l => l != null).ToList();
                EtikettenDruck(tmpDL, lpe, lernmittel, exemplare);

                if (!tmpDL.printWithDesigner)
                {
                    exemplare.ForEach(e => e.bcdruckjn = true);
                    context.SaveChanges();
                }
            }
        }

        private void EtikettenDruck(DrucklistenVorschau tmpDL, LLPrintExecutor lpe, List<Lernmittel> lernmittel, List<est_exemplar> exemplare)
        {
            DataSet ds = CreatePrintTableSubUeap();
            int i = 1;
            foreach (var lm in lernmittel)
            {
                foreach (var ex in exemplare.Where(e => e.buchid == lm.Id))
                {
                    DataRow row = ds.Tables["UEAP"].NewRow();
                    lm.Exemplare.Add(Mapping.MapExemplar(ex));
                    MapPrintDataSchuelerUEAP(ref row, i++, "0");
                    MapPrintDataLM(ref row, lm);
                    row["Barcode"] = PrintAddaBexemplarId(ex.id);
                    row["BarcodeNum"] = PrintAddaBexemplarId(ex.id);
                    BerechneaktuellenPreis(lm.PreisSchueler, ex.beschdat, row);
                    ds.Tables["UEAP"].Rows.Add(row);
                }
            }
            ds.Tables["UEAP"].Rows.RemoveAt(0);
            lpe.StartDataLabel(GetDrucklisteFromDB(tmpDL), ds, tmpDL, "UEAP");
        }

        /// <summary>List 23: copies counted in the stock-taking.</summary>
        private void DL23LmInv(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            DLInventur(tmpDL, _serviceLernmittel.GetExemplareInventur(true).OrderBy(s => s.IdLernmittel).ThenBy(s => s.IdExemplar).ToList(), lpe);
        }

        /// <summary>List 24: copies not counted in the stock-taking.</summary>
        private void DL23LmInv2(DrucklistenVorschau tmpDL, LLPrintExecutor lpe)
        {
            DLInventur(tmpDL, _serviceLernmittel.GetExemplareInventur(false).OrderBy(s => s.IdLernmittel).ThenBy(s => s.IdExemplar).ToList(), lpe);
        }

        /// <summary>
        /// One invoice row: person, textbook, copy barcode, invoice number and current price; the
        /// price is added to addierterPreis. Returns the next row number.
        /// </summary>
        private int MapDataRowInSubjUEAP(VorgangBuchenObj vgb, Exemplar exemplar, ref int counterS, ref DataSet ds, ref string newRNGNr)
        {
            var lernmittel = _serviceLernmittel.GetLernmittelById(vgb.IdLernmittel ?? exemplar?.IdLernmittel);
            if (exemplar != null)
                lernmittel.Exemplare.Add(exemplar);

            DataRow row = ds.Tables["UEAP"].NewRow();
            MapPrintDataSchuelerUEAP(ref row, counterS, "0");
            MapPrintDataLM(ref row, lernmittel);
            row["LMZustand_alt"] = vgb.Zustand.ToString();
            if (row.Table.Columns.Contains("Barcode")) row["Barcode"] = PrintAddaBexemplarId(exemplar?.IdExemplar);
            if (row.Table.Columns.Contains("BarcodeNum")) row["BarcodeNum"] = PrintAddaBexemplarId(exemplar?.IdExemplar);
            if (row.Table.Columns.Contains("Rechnungsnummer")) row["Rechnungsnummer"] = newRNGNr;
            BerechneaktuellenPreis(vgb.AktuellerPreis ?? exemplar?.AktuellerPreis ?? lernmittel.PreisSchueler, exemplar?.BeschaffungsDatum, row);
            addierterPreis += GetPreisFromString(row["Preis_Aktuell"].ToString());

            ds.Tables["UEAP"].Rows.Add(row);
            return counterS + 1;
        }

        /// <summary>Company invoice (list 40): the rows are those of the person invoice.</summary>
        private int MapDataRowInSubjUEAP2(VorgangBuchenObj vgb, Exemplar exemplar, ref int counterS, ref DataSet ds, ref string newRNGNr)
        {
            return MapDataRowInSubjUEAP(vgb, exemplar, ref counterS, ref ds, ref newRNGNr);
        }

        /// <summary>Sales invoice (list 43): the rows are those of the person invoice.</summary>
        private int MapListVerkaufSubjUEAP(VorgangBuchenObj vgb, Exemplar exemplar, ref int counterS, ref DataSet ds, ref string newRNGNr)
        {
            return MapDataRowInSubjUEAP(vgb, exemplar, ref counterS, ref ds, ref newRNGNr);
        }
    }
}
