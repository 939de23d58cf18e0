/*
 * Builds sample Excel workbooks through Excel COM automation, and converts Excel files into a
 * DataSet. Failures are reported to the user through the message repository given to the
 * constructor. Each workbook method starts an Excel instance and writes a header row; the
 * price-list method also writes one row per Lernmittel. It then saves the workbook in the .xls
 * format into the given folder. In finally it quits Excel and releases the worksheet, workbook and
 * application COM objects in that order. The private helpers reshape the first table of an
 * imported DataSet, either dropping fixed lists of columns or adding a missing LehrerKZ column.
 */
using Business;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using Microsoft.Office.Interop.Excel;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.InteropServices;

namespace EFDBConnection.GetData
{
    public class ImportExcel
    {
        /// <summary>
        /// Only ConvertExcelBlattToDataSet calls this with the null-conditional operator, so the
        /// workbook methods need a non-null repository.
        /// </summary>
        private readonly IInfoMsgRepository _imr;

        public ImportExcel(IInfoMsgRepository imr)
        {
            _imr = imr;
        }
        /// <summary>
        /// Writes headers in row 1 and one row per Lernmittel from row 2 on, then saves
        /// MusterPreislistenImport.xls into the folder FilePath. A COMException, such as the one
        /// thrown when the Excel application cannot be created, is reported as "Excel not
        /// installed". Any other exception is reported with its own text. Both cases return false.
        /// Each Lernmittel needs non-null aktSchulart and aktFach, or the row write throws into the
        /// general catch.
        /// </summary>
        public bool CreateExcelFileSamplePreisliste(string FilePath, List<Lernmittel> ListeLernmittel)
        {
            Application excelApp = null;
            Workbook wb = null;
            Worksheet ws = null;
            try
            {
                excelApp = new Application();

                if (excelApp == null)
                {
                    _imr.SetInfoMessage(new InfoMsg("Excel ist nicht installiert", enumErrorIcons.Error));
                }
                object misValue = System.Reflection.Missing.Value;
                wb = excelApp.Workbooks.Add(misValue);
                // The sheet is looked up by the name "Tabelle1", the default first-sheet name of a
                // German Excel installation.
                ws = wb.Sheets["Tabelle1"];
                ws.Cells[1, 1] = "ISBN";
                ws.Cells[1, 2] = "PreisListe";
                ws.Cells[1, 3] = "PreisSchueler";
                ws.Cells[1, 4] = "PreisSchule";
                ws.Cells[1, 5] = "Anzahl neuer Elemente";
                ws.Cells[1, 6] = "Titel";
                ws.Cells[1, 7] = "Schulart";
                ws.Cells[1, 8] = "Fach";
                // Row counter: row 1 holds the headers, so the k-th item lands in row k+1. Three
                // items fill rows 2 to 4.
                int i = 2;
                foreach (Lernmittel lm in ListeLernmittel)
                {
                    ws.Cells[i, 1] = lm.ISBN;
                    ws.Cells[i, 2] = lm.PreisListe;
                    ws.Cells[i, 3] = lm.PreisSchueler;
                    ws.Cells[i, 4] = lm.PreisSchule;
                    // The count of new items always starts at 0 for the user to fill in.
                    ws.Cells[i, 5] = 0;
                    ws.Cells[i, 6] = lm.Titel1;
                    ws.Cells[i, 7] = lm.aktSchulart.Bezeichnung;
                    ws.Cells[i, 8] = lm.aktFach.Bezeichnung;
                    i++;
                }
                // Column A is formatted as text. EntireColumn widens the D and E ranges to whole
                // columns, headers included, and format "0" shows their numbers without decimals.
                ws.Range["A1"].EntireColumn.NumberFormat = "@";
                ws.Range["D2:D1000"].EntireColumn.NumberFormat = "0";
                ws.Range["E2:E1000"].EntireColumn.NumberFormat = "0";
                // FilePath is treated as a folder, and a backslash plus the file name are
                // appended. XlFileFormat.xlExcel8 writes the Excel 97-2003 .xls format.
                wb.SaveAs(FilePath + @"\MusterPreislistenImport.xls", XlFileFormat.xlExcel8, Type.Missing, Type.Missing, Type.Missing, Type.Missing, XlSaveAsAccessMode.xlNoChange, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
                // The first argument true tells Close to save changes.
                wb.Close(true, misValue, misValue);
            }
            catch (COMException)
            {
                _imr.SetInfoMessage(new InfoMsg("Bitte Excel installieren.", enumErrorIcons.Error));
                return false;
            }
            catch (Exception ex)
            {
                _imr.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Error));
                return false;
            }
            finally
            {
                // Alerts are switched off before Quit so that no prompt blocks the shutdown. Quit
                // runs before the COM references are released.
                if (excelApp != null)
                {
                    excelApp.DisplayAlerts = false;
                    excelApp.Quit();
                }
                // Release order is the reverse of acquisition: sheet, then workbook, then
                // application. A reference that is still null is passed as well, and releaseObject
                // absorbs the resulting exception.
                releaseObject(ws);
                releaseObject(wb);
                releaseObject(excelApp);
            }
            return true;
        }
        /// <summary>
        /// Saves an empty template, MusterImportSchuelerASV.xls, that has only a header row. Its
        /// price columns come in a different order from the price-list sample: PreisSchule in
        /// column 2 and PreisListe in column 4. There is no separate COMException branch, so every
        /// failure is reported with the exception text and returns false.
        /// </summary>
        public bool CreateExcelFileSampleImportSchuelerASV(string FilePath)
        {
            Application excelApp = null;
            Workbook wb = null;
            Worksheet ws = null;
            try
            {
                excelApp = new Application();

                if (excelApp == null)
                {
                    _imr.SetInfoMessage(new InfoMsg("Excel ist nicht installiert", enumErrorIcons.Error));
                }
                object misValue = System.Reflection.Missing.Value;
                wb = excelApp.Workbooks.Add(misValue);
                ws = wb.Sheets["Tabelle1"];
                ws.Cells[1, 1] = "ISBN";
                ws.Cells[1, 2] = "PreisSchule";
                ws.Cells[1, 3] = "PreisSchueler";
                ws.Cells[1, 4] = "PreisListe";
                ws.Cells[1, 5] = "Anzahl neuer Elemente";
                ws.Cells[1, 6] = "Titel";

                wb.SaveAs(FilePath + @"\MusterImportSchuelerASV.xls", XlFileFormat.xlExcel8, Type.Missing, Type.Missing, Type.Missing, Type.Missing, XlSaveAsAccessMode.xlNoChange, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing);
                wb.Close(true, misValue, misValue);
            }
            catch (Exception ex)
            {
                _imr.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Error));
                return false;
            }
            finally
            {
                if (excelApp != null)
                {
                    excelApp.DisplayAlerts = false;
                    excelApp.Quit();
                }
                releaseObject(ws);
                releaseObject(wb);
                releaseObject(excelApp);
            }
            return true;

        }

        /// <summary>
        /// Marshal.ReleaseComObject lowers the reference count of the runtime callable wrapper. Any
        /// exception, for example for a null argument, is swallowed. GC.Collect runs after every
        /// call, so each workbook method forces three collections.
        /// </summary>
        private void releaseObject(object obj)
        {
            try
            {
                System.Runtime.InteropServices.Marshal.ReleaseComObject(obj);
                obj = null;
            }
            catch (Exception )
            {
                obj = null;
            }
            finally
            {
                GC.Collect();
            }
        }
        /// <summary>
        /// Adds a string column LehrerKZ to the first table when it is missing; existing rows get
        /// DBNull in it. ds must contain at least one table.
        /// </summary>
        private void AddMissingColumnsLehrer(ref DataSet ds)
        {
            if (!ds.Tables[0].Columns.Contains("LehrerKZ"))
            {
                ds.Tables[0].Columns.Add("LehrerKZ");
            }
        }


        private bool CheckSchulname(string Schulname, string Version)
        {
            return true;
        }
        /// <summary>
        /// Removes a fixed list of columns from the first table. DataColumnCollection.Remove throws
        /// ArgumentException for a name that is not present. The outer try wraps the whole list, so
        /// the first missing column ends the method with a message, and the columns removed before
        /// it stay removed.
        /// </summary>
        private void DELETESCHUELERPARAMETERS(ref DataSet dstemp)
        {
            try
            {
                dstemp.Tables[0].Columns.Remove("GeschlBezPers2");
                dstemp.Tables[0].Columns.Remove("AnredeBezPers2");
                dstemp.Tables[0].Columns.Remove("StatusBezPers2");
                dstemp.Tables[0].Columns.Remove("NameBezPers2");
                dstemp.Tables[0].Columns.Remove("VNameBezPers2");
                dstemp.Tables[0].Columns.Remove("StrasseBezPers2");
                dstemp.Tables[0].Columns.Remove("PlzBezPers2");
                dstemp.Tables[0].Columns.Remove("OrtBezPers2");
                dstemp.Tables[0].Columns.Remove("TelefonBezPers2");
                dstemp.Tables[0].Columns.Remove("TeilnAmEthikUnt");
                dstemp.Tables[0].Columns.Remove("ZugKZ");
                dstemp.Tables[0].Columns.Remove("Sprachenfolge");
                dstemp.Tables[0].Columns.Remove("WeitBezPersJN");
                dstemp.Tables[0].Columns.Remove("SpeicherDatum");
                dstemp.Tables[0].Columns.Remove("SpeicherZeit");
                dstemp.Tables[0].Columns.Remove("SpeicherNutzer");
                dstemp.Tables[0].Columns.Remove("NoteDeutsch");
                dstemp.Tables[0].Columns.Remove("NoteMath");
                dstemp.Tables[0].Columns.Remove("DurchHauptfach");
                dstemp.Tables[0].Columns.Remove("NoteEnglisch");
                dstemp.Tables[0].Columns.Remove("GesamtDurchschn");
                dstemp.Tables[0].Columns.Remove("NoteFranz");
                dstemp.Tables[0].Columns.Remove("Sortiername");
                dstemp.Tables[0].Columns.Remove("ElternVt1BP2JN");
                dstemp.Tables[0].Columns.Remove("ElternVt2BP2JN");
                dstemp.Tables[0].Columns.Remove("MitglSchulkJN2");
                dstemp.Tables[0].Columns.Remove("JGNr");
                dstemp.Tables[0].Columns.Remove("SchVJ");
                dstemp.Tables[0].Columns.Remove("VollJahrJN");
                dstemp.Tables[0].Columns.Remove("AnfJahrgang");
                dstemp.Tables[0].Columns.Remove("BetreuungsUmf");
                dstemp.Tables[0].Columns.Remove("PraktikumTage");
                dstemp.Tables[0].Columns.Remove("PraktikumWochen");
                // BenoetigtSonPU and HatSonderPU each sit in their own empty catch, so a table
                // without them still passes on to the remaining removals.
                try
                {
                    dstemp.Tables[0].Columns.Remove("BenoetigtSonPU");
                    
                }
                catch (Exception)
                { 
                
                }

                try
                {
                    dstemp.Tables[0].Columns.Remove("HatSonderPU");
                }
                catch (Exception)
                {

                }
            
                // From here on a missing column again ends the method through the outer catch.
                dstemp.Tables[0].Columns.Remove("Muttersprache");
                dstemp.Tables[0].Columns.Remove("NationKZ");
                dstemp.Tables[0].Columns.Remove("ABZeitVerkuerzg");
                dstemp.Tables[0].Columns.Remove("AsylbewerberJN");
                dstemp.Tables[0].Columns.Remove("AussiedlerJN");
                dstemp.Tables[0].Columns.Remove("BafoegJN");
                dstemp.Tables[0].Columns.Remove("BehinderungJN");
                dstemp.Tables[0].Columns.Remove("GastschuelerJN");
                dstemp.Tables[0].Columns.Remove("PflichtFreiwill");
                dstemp.Tables[0].Columns.Remove("UmschuelerJN");
                dstemp.Tables[0].Columns.Remove("GeschlBezPers");
                dstemp.Tables[0].Columns.Remove("AnredeBezPers");
                dstemp.Tables[0].Columns.Remove("TitelBezPers");
                dstemp.Tables[0].Columns.Remove("StatusBezPers");
                dstemp.Tables[0].Columns.Remove("NameBezPers");
                dstemp.Tables[0].Columns.Remove("VNameBezPers");
                dstemp.Tables[0].Columns.Remove("StrasseBezPers");
                dstemp.Tables[0].Columns.Remove("PlzBezPers");
                dstemp.Tables[0].Columns.Remove("OrtBezPers");
                dstemp.Tables[0].Columns.Remove("TelefonBezPers");
                dstemp.Tables[0].Columns.Remove("TelefaxBezPers");
                dstemp.Tables[0].Columns.Remove("EintrittKlasse");
                dstemp.Tables[0].Columns.Remove("SchulArtKZ");
                dstemp.Tables[0].Columns.Remove("VzTzBlock");
                dstemp.Tables[0].Columns.Remove("Jahrgang");
                dstemp.Tables[0].Columns.Remove("AnzahlVersStd");
                dstemp.Tables[0].Columns.Remove("VersStdkrank");
                dstemp.Tables[0].Columns.Remove("VersStduentsch");
                dstemp.Tables[0].Columns.Remove("VersStdSonst");
                dstemp.Tables[0].Columns.Remove("AnlageDatum");
                dstemp.Tables[0].Columns.Remove("DatumEinschul");
                dstemp.Tables[0].Columns.Remove("PruefungsNote");
                dstemp.Tables[0].Columns.Remove("PruefungsPunkte");
                dstemp.Tables[0].Columns.Remove("VorVertragJN");
                dstemp.Tables[0].Columns.Remove("SetMark");
                dstemp.Tables[0].Columns.Remove("AngelegtVon");
                dstemp.Tables[0].Columns.Remove("EinzelBetragFK");
                dstemp.Tables[0].Columns.Remove("ZahlMonateHJ1");
                dstemp.Tables[0].Columns.Remove("GesKostFahrHJ1");
                dstemp.Tables[0].Columns.Remove("ZahlMonateHJ2");
                dstemp.Tables[0].Columns.Remove("GesKostFahrHJ2");
                dstemp.Tables[0].Columns.Remove("GesKostFahrkart");
                dstemp.Tables[0].Columns.Remove("IdxKlasseSName");
                dstemp.Tables[0].Columns.Remove("TeilnAmReligUnt");
                dstemp.Tables[0].Columns.Remove("FahrgutscheinJN");
                dstemp.Tables[0].Columns.Remove("BarCodeID");
                dstemp.Tables[0].Columns.Remove("SchM");
                dstemp.Tables[0].Columns.Remove("SchD");
            }
            catch (Exception ex)
            {
                // The message holds a fixed tag plus the exception text, which names the column
                // that was not found.
                _imr.SetInfoMessage(new InfoMsg("DeleteSchuelerParameters #3456895" + ex.Message, enumErrorIcons.Error));
            }
        }

        /// <summary>
        /// Removes a fixed list of teacher columns from the first table, in the same way as the
        /// student helper. There is no tolerated column here: every listed name must exist. The
        /// first missing one stops the rest and sets a message.
        /// </summary>
        private void DELETELEHRERPARAMETERS(ref DataSet dstemp)
        {
            try
            {
                dstemp.Tables[0].Columns.Remove("ErmassStd1");
                dstemp.Tables[0].Columns.Remove("ErmassStd2");
                dstemp.Tables[0].Columns.Remove("ErmassStd3");
                dstemp.Tables[0].Columns.Remove("ErmassStd4");
                dstemp.Tables[0].Columns.Remove("ErmassStd5");
                dstemp.Tables[0].Columns.Remove("MauPlusLJ");
                dstemp.Tables[0].Columns.Remove("MauMinusLJ");
                dstemp.Tables[0].Columns.Remove("MauPlusVJ");
                dstemp.Tables[0].Columns.Remove("MauMinusVJ");
                dstemp.Tables[0].Columns.Remove("MauAbzurech");
                dstemp.Tables[0].Columns.Remove("DepMinusStd");
                dstemp.Tables[0].Columns.Remove("ZuHaltendStund");
                dstemp.Tables[0].Columns.Remove("PlusMinusStd");
                dstemp.Tables[0].Columns.Remove("Samstag");
                dstemp.Tables[0].Columns.Remove("Freitag");
                dstemp.Tables[0].Columns.Remove("Donnerstag");
                dstemp.Tables[0].Columns.Remove("Mittwoch");
                dstemp.Tables[0].Columns.Remove("Dienstag");
                dstemp.Tables[0].Columns.Remove("Montag");
                dstemp.Tables[0].Columns.Remove("DienstlTatAs");
                dstemp.Tables[0].Columns.Remove("Schulart1");
                dstemp.Tables[0].Columns.Remove("Schulart2");
                dstemp.Tables[0].Columns.Remove("Schulart3");
                dstemp.Tables[0].Columns.Remove("Schulart4");
                dstemp.Tables[0].Columns.Remove("Schulart5");
                dstemp.Tables[0].Columns.Remove("Schulart6");
                dstemp.Tables[0].Columns.Remove("Schulart7");
                dstemp.Tables[0].Columns.Remove("Schulart8");
                dstemp.Tables[0].Columns.Remove("Schulart9");
                dstemp.Tables[0].Columns.Remove("Schulart10");
                dstemp.Tables[0].Columns.Remove("Schulart11");
                dstemp.Tables[0].Columns.Remove("Schulart12");
                dstemp.Tables[0].Columns.Remove("Schulart13");
                dstemp.Tables[0].Columns.Remove("Schulart14");
                dstemp.Tables[0].Columns.Remove("Funktionsstelle");
                dstemp.Tables[0].Columns.Remove("GMauMinusVJ");
                dstemp.Tables[0].Columns.Remove("GDeputatSoll");
                dstemp.Tables[0].Columns.Remove("GMauPlusVJ");
                dstemp.Tables[0].Columns.Remove("GMauPlusLJ");
                dstemp.Tables[0].Columns.Remove("GMauMinusLJ");
                dstemp.Tables[0].Columns.Remove("GMauAbzurech");
                dstemp.Tables[0].Columns.Remove("GGesStdWoche");
                dstemp.Tables[0].Columns.Remove("GErmassStd1");
                dstemp.Tables[0].Columns.Remove("GErmassStd2");
                dstemp.Tables[0].Columns.Remove("GErmassStd3");
                dstemp.Tables[0].Columns.Remove("GErmassStd4");
                dstemp.Tables[0].Columns.Remove("GErmassStd5");
                dstemp.Tables[0].Columns.Remove("GSumAnrech");
                dstemp.Tables[0].Columns.Remove("GDienstlTatAs");
                dstemp.Tables[0].Columns.Remove("GUanFremdSchu");
                dstemp.Tables[0].Columns.Remove("GDeputatIst");
                dstemp.Tables[0].Columns.Remove("KDeputatSoll");
                dstemp.Tables[0].Columns.Remove("KMauMinusVJ");
                dstemp.Tables[0].Columns.Remove("KMauPlusVJ");
                dstemp.Tables[0].Columns.Remove("KMauPlusLJ");
                dstemp.Tables[0].Columns.Remove("KMauMinusLJ");
                dstemp.Tables[0].Columns.Remove("KMauAbzurech");
                dstemp.Tables[0].Columns.Remove("KGesStdWoche");
                dstemp.Tables[0].Columns.Remove("KErmassStd1");
                dstemp.Tables[0].Columns.Remove("KErmassStd2");
                dstemp.Tables[0].Columns.Remove("KErmassStd3");
                dstemp.Tables[0].Columns.Remove("KErmassStd4");
                dstemp.Tables[0].Columns.Remove("KErmassStd5");
                dstemp.Tables[0].Columns.Remove("KSumAnrech");
                dstemp.Tables[0].Columns.Remove("KDienstlTatAs");
                dstemp.Tables[0].Columns.Remove("KUanFremdSchu");

            }
            catch (Exception ex)
            {
                _imr.SetInfoMessage(new InfoMsg("DeleteLehrerParameters #45907" + ex.Message, enumErrorIcons.Error));
            }
        }

        /// <summary>
        /// Returns the converted DataSet, or null after a message when conversion throws. The
        /// null-conditional call lets this method work without a message repository.
        /// </summary>
        public DataSet ConvertExcelBlattToDataSet(string FilePath)
        {
            DataSet ds = null;
            try
            {
                ds = ConvertExcelToDataset.ConvertExcelFileToDataset(FilePath);

            }
            catch (Exception ex)
            {
                _imr?.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.Error));
            }
            return ds;
        }
    }
}
