// LLPrintExecutor of the in-house library (not in the repository), written from its callers in
// PrintServiceEF and the VB sibling APT_LLPrintExec: it hands a List & Label template kept in the
// database (byte[]) and the print data to List & Label, for printing or for the designer.
// It lives here because it needs the service interfaces (011), which sit above InventoryBibliothek.
using combit.Reporting;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Data;
using System.IO;

namespace Business
{
    public class LLPrintExecutor
    {
        public ListLabel _listLabel;
        public Person _aktuellePerson;
        /// <summary>Raised after the designer ran: sender is the DrucklistenVorschau holding the edited template, e the file.</summary>
        public event EventHandler<string> SaveEditedPrintVorlage;

        private readonly IInfoMsgRepository _serviceMSGRepo;
        private readonly IConfigurationService _serviceConfig;
        private readonly IDokumentenService _serviceDokumente;

        public LLPrintExecutor(IInfoMsgRepository imr, IConfigurationService sc, IDokumentenService ds)
        {
            _serviceMSGRepo = imr;
            _serviceConfig = sc;
            _serviceDokumente = ds;
            _listLabel = new ListLabel { CompressStorage = true, HelpAvailable = true, AutoShowPrintOptions = true };
        }

        public void StartDataList(byte[] vorlage, DataSet ds, DrucklistenVorschau dl, string masterTable)
        {
            Start(LlProject.List, vorlage, ds, dl, masterTable);
        }

        public void StartDataLabel(byte[] vorlage, DataSet ds, DrucklistenVorschau dl, string masterTable)
        {
            Start(LlProject.Label, vorlage, ds, dl, masterTable);
        }

        public void StartNoDataLabel(DrucklistenVorschau dl)
        {
            Start(LlProject.Label, dl.Druckliste, new DataSet(), dl, null);
        }

        /// <summary>
        /// The template is written to a work file named like the list. Without a template only the
        /// designer may start (with a new layout); printing shows a warning instead.
        /// </summary>
        private void Start(LlProject project, byte[] vorlage, DataSet ds, DrucklistenVorschau dl, string masterTable)
        {
            string file = Path.Combine(Path.GetTempPath(), "Inventory", Path.GetFileName(dl.FileName ?? "Druckliste.lst"));
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            if (vorlage != null)
                File.WriteAllBytes(file, vorlage);
            else
                File.Delete(file);

            _listLabel.AutoFileAlsoNew = dl.printWithDesigner;
            _listLabel.SetDataBinding(ds, masterTable);
            try
            {
                if (dl.printWithDesigner)
                {
                    _listLabel.Design(project, file);
                    if (File.Exists(file))
                    {
                        dl.Druckliste = File.ReadAllBytes(file);
                        SaveEditedPrintVorlage?.Invoke(dl, file);
                    }
                }
                else
                    _listLabel.Print(project, file, false);
            }
            catch (ListLabelException ex)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Druckliste " + dl.FileName + ": " + ex.Message, DateTime.Now, enumErrorIcons.Warning));
            }
        }
    }
}
