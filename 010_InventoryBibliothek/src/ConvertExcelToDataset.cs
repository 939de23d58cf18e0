using System.Data;
using System.IO;
using System.Linq;
using OfficeOpenXml;

namespace InventoryBibliothek
{
    /// <summary>
    /// Reads an .xlsx workbook into a DataSet: one table per sheet, columns F1..Fn, every used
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
            using (var package = new ExcelPackage(new FileInfo(filePath)))
            {
                foreach (ExcelWorksheet ws in package.Workbook.Worksheets.Where(w => sheetName == null || w.Name == sheetName))
                {
                    var table = ds.Tables.Add(ws.Name);
                    if (ws.Dimension == null) continue;
                    for (int c = 1; c <= ws.Dimension.End.Column; c++)
                        table.Columns.Add("F" + c, typeof(string));
                    for (int r = 1; r <= ws.Dimension.End.Row; r++)
                    {
                        var row = table.NewRow();
                        for (int c = 1; c <= ws.Dimension.End.Column; c++)
                            row[c - 1] = ws.Cells[r, c].Text;
                        table.Rows.Add(row);
                    }
                }
            }
            return ds;
        }
    }
}
