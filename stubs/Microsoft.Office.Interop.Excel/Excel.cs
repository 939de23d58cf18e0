// Stand-in for Microsoft.Office.Interop.Excel (the Office Excel COM interop assembly).
// There is no Excel and no COM here: workbooks are real .xlsx files read and written through
// EPPlus 4.5.3.3 (LGPL). Only the members the callers use are present. Differences from Excel:
// SaveAs always writes the .xlsx (OpenXML) format, also for xlExcel8 / a ".xls" name; Open reads
// .xlsx only; a whole-row range reads its columns up to the last used one, at least 256 (the .xls
// width), not all 16384.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using OfficeOpenXml;

namespace Microsoft.Office.Interop.Excel
{
    public enum XlFileFormat { xlExcel8 = 56 }

    public enum XlSaveAsAccessMode { xlNoChange = 1 }

    // Mono's Interaction.CreateObject("Excel.Application") finds this class through the ProgId when
    // this dll lies in the application folder.
    [ProgId("Excel.Application")]
    public class Application
    {
        public Workbooks Workbooks { get; } = new Workbooks();

        /// <summary>No dialog is ever shown here; the flag is only kept.</summary>
        public bool DisplayAlerts { get; set; } = true;

        /// <summary>Closes every open workbook without saving.</summary>
        public void Quit()
        {
            foreach (var wb in Workbooks.OpenBooks.ToList())
                wb.Close(false, Missing.Value, Missing.Value);
        }
    }

    public class Workbooks
    {
        internal readonly List<Workbook> OpenBooks = new List<Workbook>();

        /// <summary>New workbook with one empty sheet under the German default name.</summary>
        public Workbook Add(object Template)
        {
            var p = new ExcelPackage();
            p.Workbook.Worksheets.Add("Tabelle1");
            return Keep(new Workbook(this, p, null));
        }

        public Workbook Open(string Filename)
        {
            if (!File.Exists(Filename))
                throw new COMException("'" + Filename + "' could not be found.");
            return Keep(new Workbook(this, new ExcelPackage(new FileInfo(Filename)), Filename));
        }

        /// <summary>1-based, in the order the workbooks were added or opened.</summary>
        public Workbook this[int Index] => OpenBooks[Index - 1];

        private Workbook Keep(Workbook wb)
        {
            OpenBooks.Add(wb);
            return wb;
        }
    }

    public class Workbook
    {
        private readonly Workbooks _owner;
        private readonly ExcelPackage _package;
        private string _fullName;

        internal Workbook(Workbooks owner, ExcelPackage package, string fullName)
        {
            _owner = owner;
            _package = package;
            _fullName = fullName;
            Sheets = new Sheets(package.Workbook.Worksheets);
        }

        public Sheets Sheets { get; }
        public Sheets Worksheets => Sheets;

        public void SaveAs(object Filename, object FileFormat, object Password, object WriteResPassword,
            object ReadOnlyRecommended, object CreateBackup, XlSaveAsAccessMode AccessMode,
            object ConflictResolution, object AddToMru, object TextCodepage, object TextVisualLayout, object Local)
        {
            _fullName = (string)Filename;
            _package.SaveAs(new FileInfo(_fullName));
        }

        public void Close(object SaveChanges, object Filename, object RouteWorkbook)
        {
            if (SaveChanges is bool save && save)
            {
                if (Filename is string name) _fullName = name;
                if (_fullName != null) _package.SaveAs(new FileInfo(_fullName));
            }
            _package.Dispose();
            _owner.OpenBooks.Remove(this);
        }
    }

    public class Sheets
    {
        private readonly ExcelWorksheets _sheets;

        internal Sheets(ExcelWorksheets sheets) { _sheets = sheets; }

        /// <summary>By 1-based position or by name; an unknown one fails as in Excel.</summary>
        public Worksheet this[object Index]
        {
            get
            {
                var ws = Index is string name
                    ? _sheets.FirstOrDefault(s => s.Name == name)
                    : _sheets.ElementAtOrDefault(Convert.ToInt32(Index) - 1);
                if (ws == null)
                    throw new COMException("Invalid index.", unchecked((int)0x8002000B));
                return new Worksheet(ws);
            }
        }
    }

    public class Worksheet
    {
        private readonly ExcelWorksheet _ws;

        internal Worksheet(ExcelWorksheet ws) { _ws = ws; }

        /// <summary>All cells of the sheet; index with [row, column] or ["A1:B2"].</summary>
        public Range Cells => new Range(_ws, 1, 1, ExcelPackage.MaxRows, ExcelPackage.MaxColumns);
        public Range Range => Cells;
    }

    public class Range
    {
        private readonly ExcelWorksheet _ws;
        private readonly int _row, _col, _toRow, _toCol;

        internal Range(ExcelWorksheet ws, int row, int col, int toRow, int toCol)
        {
            _ws = ws; _row = row; _col = col; _toRow = toRow; _toCol = toCol;
        }

        /// <summary>An address such as "A1", "D2:D1000" or "1:5000", taken on the sheet.</summary>
        public Range this[object Cell1]
        {
            get
            {
                var a = new ExcelAddress((string)Cell1);
                return new Range(_ws, a.Start.Row, a.Start.Column, a.End.Row, a.End.Column);
            }
        }

        /// <summary>The cell at 1-based row and column inside this range; setting stores a value.</summary>
        public object this[object RowIndex, object ColumnIndex]
        {
            get
            {
                int r = _row + Convert.ToInt32(RowIndex) - 1, c = _col + Convert.ToInt32(ColumnIndex) - 1;
                return new Range(_ws, r, c, r, c);
            }
            set
            {
                _ws.Cells[_row + Convert.ToInt32(RowIndex) - 1, _col + Convert.ToInt32(ColumnIndex) - 1].Value =
                    value is Range cell ? cell.Value : value;
            }
        }

        public Range EntireColumn => new Range(_ws, 1, _col, ExcelPackage.MaxRows, _toCol);

        public object NumberFormat
        {
            set { _ws.Cells[_row, _col, _toRow, _toCol].Style.Numberformat.Format = (string)value; }
        }

        /// <summary>One cell gives its value; more give a 1-based object[rows, columns].</summary>
        public object Value
        {
            get
            {
                if (_row == _toRow && _col == _toCol) return _ws.GetValue(_row, _col);
                var used = _ws.Dimension;
                int toRow = Math.Min(_toRow, Math.Max(used?.End.Row ?? 0, 65536));
                int toCol = Math.Min(_toCol, Math.Max(used?.End.Column ?? 0, 256));
                var data = Array.CreateInstance(typeof(object), new[] { toRow - _row + 1, toCol - _col + 1 }, new[] { 1, 1 });
                for (int r = _row; r <= toRow; r++)
                    for (int c = _col; c <= toCol; c++)
                        data.SetValue(_ws.GetValue(r, c), r - _row + 1, c - _col + 1);
                return data;
            }
        }
    }
}
