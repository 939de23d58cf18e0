/*
 * Connects Excel files with the stock price data. It writes an update file from a Lernmittel list
 * via ImportExcel, reads such a file back into a DataSet, and applies price changes through b.db.
 * The list-based update can also insert missing records and create dummy copies. The DataSet-based
 * update only changes prices by ISBN from the first table. A failing record is reported to b.EM
 * and the loop goes on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Entities;
using InventoryBibliothek;

using InterfacesService;
using InvClient;
using System.Windows.Forms;
using InventoryDBLib;

namespace WpfInventory.Common.Services
{
    public class ExcelService : IExcelService
    {
        private BaseDBData b;


        public ExcelService(BaseDBData u_base)
        {
            b = u_base;

        }

        public void CreateBestandsDatenUpdateFile(string PathToSave, List<Lernmittel> u_ListLernmittel)
        {
            ImportExcel im = new ImportExcel(true);
            im.CreateExcelFile(PathToSave, u_ListLernmittel);
        }


        /// <summary>
        /// Returns null when the conversion throws, after handing the exception to
        /// b.EM.ErrorHandling, so callers must check for null.
        /// </summary>
        public DataSet ImportBestandsDatenUpdateFile(string PathToRead)
        {
            DataSet ds = null;

            try
            {
                ds = ConvertExcelToDataset.ConvertExcelFileToDataset(PathToRead);
            }
            catch (Exception e)
            {
                b.EM.ErrorHandling(e, "Die Importdatei ist unbrauchbar!");
            }

            return ds;

        }

        /// <summary>
        /// Handles only entries that are non-null and have hasChanges set. Each price is converted
        /// separately, so one bad value does not affect the other two.
        /// </summary>
        public void StartPreisUpdateDataBase(List<Lernmittel> ds, bool neueAnlegen)
        {
            foreach (Lernmittel l in ds)
            {
                if (l != null && l.hasChanges)
                {
                    try
                    {

                        double preislist = 0;
                        double preisschule = 0;
                        double Preisschueler = 0;
                        try
                        {
                            preislist = Convert.ToDouble(l.PreisSchueler);
                        }
                        catch (Exception)
                        {
                            preislist = 0;
                        }
                        try
                        {
                            preisschule = Convert.ToDouble(l.PreisSchule);
                        }
                        catch (Exception)
                        {
                            preisschule = 0;
                        }
                        try
                        {
                            Preisschueler = Convert.ToDouble(l.PreisListe);
                        }
                        catch (Exception)
                        {
                            Preisschueler = 0;
                        }



                        // A known ISBN gets its prices updated in place. An unknown ISBN is
                        // inserted only when neueAnlegen is true, and the returned id goes into
                        // l.Id. Otherwise the item is skipped, including its copies.
                        if (b.db.CheckIfISBNExists(l.ISBN))
                        {
                            b.db.updateDB_BU_BESTA_PreisUpdate(preislist, preisschule, Preisschueler, l.ISBN);
                        }
                        else if (neueAnlegen == true)
                        {
                            // The ISBN is passed through helper.ClearISBN before the positional
                            // insert.
                            l.Id = b.db.insertDB_BU_BESTA(helper.ClearISBN(l.ISBN), "", "",
                                "", "", "", "", "", Preisschueler.ToString(), preisschule.ToString(), preislist.ToString(), "", "", "", "",
                                "", "", "", "", "", "", "N", "", "", "0", "", "", "", "", "N", DateTime.Now.ToShortDateString(), "", "", "0");
                        }
                        else
                        {
                            continue;
                        }
                        if (!string.IsNullOrEmpty(l.BestellNr))
                        {
                            try
                            {
                                // BestellNr is read as a number of copies: "3" makes three calls
                                // to CreateNewBU_IndiDummy with l.Id. A non-numeric value is
                                // silently ignored, so no copies are made, but the price change
                                // already written stays.
                                int anzahlErstell = Convert.ToInt32(l.BestellNr);
                                for (int i = 0; i < anzahlErstell; i++)
                                {
                                    // Only reached for an existing ISBN or a newly inserted record;
                                    // unknown ISBNs with neueAnlegen false are skipped above.
                                    b.db.CreateNewBU_IndiDummy(l.Id);
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }

                    }
                    catch (Exception e)
                    {

                        // Any exception from the database calls also ends up here under this
                        // message; the loop then continues with the next item.
                        b.EM.ErrorHandlingSilent(e, "Preislistenupdate: Keine Konvertierung von Preis nach double möglich!.");
                    }
                }
            }
        }

        /// <summary>
        /// Reads table 0 by position: column 0 is the ISBN, columns 1 to 3 are prices. Rows with an
        /// empty first column are skipped. A null ds throws before the check.
        /// </summary>
        public void StartPreisUpdateDataBase(DataSet ds)
        {
            int errorsCount = 0;
            if (ds.Tables.Count > 0)
                foreach (DataRow r in ds.Tables[0].Rows)
                {
                    try
                    {
                        if (!string.IsNullOrEmpty(r[0].ToString()))
                        {
                            double pl = 0;
                            // TryParse sets the out value to 0 on failure, so a bad cell writes a
                            // price of 0 and does not skip the row.
                            double.TryParse(r[1].ToString(), out pl);
                            double ps;
                            double.TryParse(r[2].ToString(), out ps);
                            double pc;
                            double.TryParse(r[3].ToString(), out pc);
                            b.db.updateDB_BU_BESTA_PreisUpdate(pl, ps, pc, r[0].ToString());
                        }
                    }
                    catch (Exception e)
                    {
                        b.EM.ErrorHandlingSilent(e, "Datensatzfehler");
                        errorsCount++;
                    }
                }
            else
            {
                // Reached only when the DataSet has no tables at all; a table with no rows gives
                // no message.
                b.EM.InfoHandlingSilent("Preislistenupdate: Keine Daten gefunden.");
            }
        }
    }
}
