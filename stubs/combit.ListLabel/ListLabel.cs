// Stand-in for combit List & Label (assembly combit.ListLabel28, namespace combit.Reporting), the
// commercial report renderer. It opens no designer and no printer. A layout (project file) here is
// plain text, one line per table: "Table: Field Field ..."; a print or export renders, for each line,
// every row of that table of the bound DataSet as the listed fields' values (tab-separated). A table
// the data lacks prints nothing; a field the table lacks is an error, as in a real layout. Print sends
// the text to standard output (the printer here); Export writes it to the requested file (a text
// file, also when a .pdf name is asked for; the picture export Png draws the text into a PNG page
// through System.Drawing). Only the members the callers use are present.
using System;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;

namespace combit.Reporting
{
    public enum LlProject { List = 1, Label = 2 }
    public enum LlPrintMode { UseDefaultPrinter = 1 }
    public enum LlDebug { Enabled = 1 }
    public enum LlExportTarget { Pdf = 1, Png = 2 }
    public enum LlAutoMasterMode { AsFields = 1 }
    public enum LlBoxType { BridgeMeter = 1 }

    public class ListLabelException : Exception
    {
        public ListLabelException(string message) : base(message) { }
    }

    public class ExportConfiguration
    {
        public ExportConfiguration(LlExportTarget target, string exportFile, string projectFile)
        {
            Target = target;
            ExportFile = exportFile;
            ProjectFile = projectFile;
        }

        public LlExportTarget Target { get; }
        public string ExportFile { get; }
        public string ProjectFile { get; }
    }

    public class ListLabel
    {
        public string LicensingInfo { get; set; }
        public bool CompressStorage { get; set; }
        public string DebugLogFilePath { get; set; }
        public object PreviewControl { get; set; }
        public bool HelpAvailable { get; set; }
        public bool AutoFileAlsoNew { get; set; }
        public bool AutoShowPrintOptions { get; set; }
        public LlDebug Debug { get; set; }
        public LlAutoMasterMode AutoMasterMode { get; set; }

        private DataSet _data;

        public void SetDataBinding(object dataSource, string dataMember)
        {
            _data = dataSource as DataSet;
        }

        /// <summary>No designer here: the layout file is left as it is. A missing one is an error
        /// unless AutoFileAlsoNew allows a new project.</summary>
        public void Design(LlProject project, string file)
        {
            if (!AutoFileAlsoNew && !File.Exists(file))
                throw new ListLabelException("Project file not found: " + file);
        }

        public void Print(LlProject project, string file, bool showFileSelect)
        {
            Console.Out.Write(Render(file));
        }

        public void Print(LlProject project, string file, bool showFileSelect, LlPrintMode printMode)
        {
            Print(project, file, showFileSelect);
        }

        public void Print(LlProject project, string file, bool showFileSelect, LlPrintMode printMode,
            LlBoxType boxType, string title, bool showPrintOptions, string tempPath)
        {
            Print(project, file, showFileSelect);
        }

        public void Export(ExportConfiguration config)
        {
            if (config.Target != LlExportTarget.Png)
            {
                File.WriteAllText(config.ExportFile, Render(config.ProjectFile), Encoding.UTF8);
                return;
            }
            // one A4-shaped page of 210 x 297 pixels; text beyond it is cut off
            using (var page = new Bitmap(210, 297))
            using (var g = Graphics.FromImage(page))
            using (var font = new Font(FontFamily.GenericMonospace, 7))
            {
                g.Clear(Color.White);
                g.DrawString(Render(config.ProjectFile), font, Brushes.Black, 4, 4);
                page.Save(config.ExportFile, ImageFormat.Png);
            }
        }

        /// <summary>The layout's lines in turn: each row of the named table as its listed fields.</summary>
        private string Render(string file)
        {
            if (!File.Exists(file))
                throw new ListLabelException("Project file not found: " + file);
            var sb = new StringBuilder();
            foreach (var line in File.ReadAllLines(file).Where(l => l.Trim() != ""))
            {
                int colon = line.IndexOf(':');
                if (colon < 0)
                    throw new ListLabelException("Layout line without a table: " + line);
                var table = _data?.Tables[line.Substring(0, colon).Trim()];
                if (table == null) continue;
                var fields = line.Substring(colon + 1).Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var f in fields.Where(f => !table.Columns.Contains(f)))
                    throw new ListLabelException("Unknown field " + table.TableName + "." + f);
                foreach (DataRow r in table.Rows)
                    sb.AppendLine(string.Join("\t", fields.Select(f => Convert.ToString(r[f]))));
            }
            return sb.ToString();
        }
    }
}
