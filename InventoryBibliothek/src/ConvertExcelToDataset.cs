using System;
using System.Data;
using System.IO;
using ExcelDataReader;

namespace InventoryBibliothek
{
    /// <summary>
    /// Reads an .xls or .xlsx workbook into a DataSet: one table per sheet, columns F1..Fn, every used
    /// row including the header line (see helpers.ReplaceColumnFirstRowProblem), cells as text.
    /// </summary>
    public static class ConvertExcelToDataset
    {
        public static DataSet ConvertExcelFileToDataset(string filePath)
        {
            return Read(filePath, null);
        }

        /// <summary>
        /// Only the sheet with the given name.
        /// </summary>
        public static DataSet ConvertExcelFileToDataset2(string filePath, string sheetName)
        {
            return Read(filePath, sheetName);
        }

        private static DataSet Read(string filePath, string sheetName)
        {
            var ds = new DataSet();
            using (var stream = File.Open(filePath, FileMode.Open, FileAccess.Read))
            using (var reader = ExcelReaderFactory.CreateReader(stream))
            {
                do
                {
                    if (sheetName != null && reader.Name != sheetName) continue;
                    var table = ds.Tables.Add(reader.Name);
                    for (int c = 1; c <= reader.FieldCount; c++)
                        table.Columns.Add("F" + c, typeof(string));
                    while (reader.Read())
                    {
                        var row = table.NewRow();
                        for (int c = 0; c < reader.FieldCount; c++)
                            row[c] = Convert.ToString(reader.GetValue(c));
                        table.Rows.Add(row);
                    }
                } while (reader.NextResult());
            }
            return ds;
        }
    }
}
