/*
 * Connects the Excel price-list workflow to the services. It writes a sample price-list workbook,
 * reads a filled workbook into a DataSet, and sends the changed Lernmittel prices to the database
 * item by item. The message repository given to the constructor receives every user-facing error,
 * and the Lernmittel service performs each ISBN-based update. Problems reach the user as messages,
 * not as exceptions.
 */
using Entities;
using InterfacesService;
using System;
using System.Data;
using Business;
using System.Collections.Generic;
using InventoryBibliothek;

namespace EFDBConnection.GetData
{
    
    public class ExcelServiceEF : IExcelService
    {
        private readonly IInfoMsgRepository _serviceMessage;
        private readonly ILernmittelService _serviceLernmittel;
        public ExcelServiceEF(IInfoMsgRepository imr, ILernmittelService ils)
        {
            _serviceMessage = imr;
            _serviceLernmittel = ils;
        }
        /// <summary>
        /// A new ImportExcel sharing the same message repository is made per call. The sample is
        /// saved as MusterPreislistenImport.xls inside PathToSave. Its bool result is discarded, so
        /// failures show only through the messages ImportExcel sets.
        /// </summary>
        public void CreateBestandsDatenUpdateFile(string PathToSave, List<Lernmittel> listLernmittel)
        {
           var     _importexcel = new ImportExcel(_serviceMessage);
            _importexcel.CreateExcelFileSamplePreisliste(PathToSave, listLernmittel);
        }

        /// <summary>
        /// Returns null when the conversion throws, after setting an error message that includes
        /// the exception text, so callers must check for null.
        /// </summary>
        public DataSet ImportBestandsDatenUpdateFile(string PathToRead)
        {
            DataSet ds = null;
            try
            {
                ds = ConvertExcelToDataset.ConvertExcelFileToDataset(PathToRead);
            }
            catch (Exception ex)
            {
                _serviceMessage.SetInfoMessage(new InfoMsg("Die Importdatei ist unbrauchbar!" + ex.Message, enumErrorIcons.Error));
            }
            return ds;
        }

        /// <summary>
        /// Only items with hasChanges are sent, and neueAnlegen is passed through to the update.
        /// Each item has its own try, so one failing item produces a message and the loop continues
        /// with the next.
        /// </summary>
        public void StartPreisUpdateDataBase(List<Lernmittel> ds, bool neueAnlegen)
        {
            foreach (Lernmittel lm in ds)
            {
                try
                {
                    if (lm.hasChanges)
                    {
                        if (!_serviceLernmittel.UpdateLernmittelPreiseViaISBN(lm, neueAnlegen))
                        {
                            _serviceMessage.SetInfoMessage(new InfoMsg("Fehler bei Update! " + lm.Titel1, enumErrorIcons.Error));
                        }
                    }
                }
                catch (Exception ex)
                {
                    _serviceMessage.SetInfoMessage(new InfoMsg("Preislistenupdate: Keine Konvertierung von Preis nach double möglich!." + ex.Message, enumErrorIcons.Error));
                }
            }
        }
    }
}
