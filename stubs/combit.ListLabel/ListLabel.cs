// Stand-in for combit List & Label (assembly combit.ListLabel28, namespace combit.Reporting), the
// commercial report renderer. It renders nothing and opens no designer and no printer: it keeps what
// it is given (data source, project file, export file) and turns a print or export into a plain text
// listing of the bound data (Output); Export writes that listing to the requested file (a text file,
// also when a .pdf name is asked for). The last job is kept in ListLabel.LastJob for tests.
// Only the members the callers use are present.
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;

namespace combit.Reporting
{
    public enum LlProject { List = 1, Label = 2 }
    public enum LlPrintMode { UseDefaultPrinter = 1 }
    public enum LlDebug { Enabled = 1 }
    public enum LlExportTarget { Pdf = 1 }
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
        /// <summary>The instance that ran the latest Design, Print or Export.</summary>
        public static ListLabel LastJob { get; private set; }

        public string LicensingInfo { get; set; }
        public bool CompressStorage { get; set; }
        public string DebugLogFilePath { get; set; }
        public object PreviewControl { get; set; }
        public bool HelpAvailable { get; set; }
        public bool AutoFileAlsoNew { get; set; }
        public bool AutoShowPrintOptions { get; set; }
        public LlDebug Debug { get; set; }
        public LlAutoMasterMode AutoMasterMode { get; set; }

        public object DataSource { get; private set; }
        public string DataMember { get; private set; }
        public LlProject Project { get; private set; }
        public string ProjectFile { get; private set; }
        public string ExportFile { get; private set; }
        /// <summary>Text listing of the bound data made by the latest Print or Export.</summary>
        public string Output { get; private set; }

        public void SetDataBinding(object dataSource, string dataMember)
        {
            DataSource = dataSource;
            DataMember = dataMember;
        }

        /// <summary>No designer here: the layout file is left as it is. A missing one is an error
        /// unless AutoFileAlsoNew allows a new project.</summary>
        public void Design(LlProject project, string file)
        {
            Start(project, file, AutoFileAlsoNew);
        }

        public void Print(LlProject project, string file, bool showFileSelect)
        {
            Start(project, file, false);
            Output = Listing();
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
            Start(LlProject.List, config.ProjectFile, false);
            ExportFile = config.ExportFile;
            Output = Listing();
            File.WriteAllText(ExportFile, Output, Encoding.UTF8);
        }

        private void Start(LlProject project, string file, bool mayBeNew)
        {
            Project = project;
            ProjectFile = file;
            LastJob = this;
            if (!mayBeNew && !File.Exists(file))
                throw new ListLabelException("Project file not found: " + file);
        }

        /// <summary>The data member's table first, then the other tables: name, column names and
        /// one tab-separated line per row.</summary>
        private string Listing()
        {
            var sb = new StringBuilder();
            sb.AppendLine(Project + " " + ProjectFile);
            if (DataSource is DataSet ds)
            {
                foreach (DataTable t in ds.Tables.Cast<DataTable>().OrderBy(t => t.TableName == DataMember ? 0 : 1))
                    AppendTable(sb, t);
            }
            else if (DataSource is DataTable dt)
                AppendTable(sb, dt);
            else if (DataSource is IEnumerable items)
                foreach (var item in items) sb.AppendLine(Convert.ToString(item));
            return sb.ToString();
        }

        private static void AppendTable(StringBuilder sb, DataTable t)
        {
            sb.AppendLine("[" + t.TableName + "] " + t.Rows.Count);
            sb.AppendLine(string.Join("\t", t.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
            foreach (DataRow r in t.Rows)
                sb.AppendLine(string.Join("\t", r.ItemArray.Select(v => Convert.ToString(v))));
        }
    }
}
