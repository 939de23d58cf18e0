/*
 * Declares a spreadsheet round trip of stock data: write a file of Lernmittel, read it back as a
 * DataSet, and update prices with a neueAnlegen flag.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace InterfacesService
{
    public interface IExcelService
    {
        void CreateBestandsDatenUpdateFile(string PathToSave, List<Entities.Lernmittel> listLernmittel);
        DataSet ImportBestandsDatenUpdateFile(string PathToRead);
        void StartPreisUpdateDataBase(List<Entities.Lernmittel> ds, bool neueAnlegen);
    }
}
