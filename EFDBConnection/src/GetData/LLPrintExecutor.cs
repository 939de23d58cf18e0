// LLPrintExecutor of the in-house library (not in the repository), written from its callers in
// PrintServiceEF and the VB sibling APT_LLPrintExec: it hands a List & Label template kept in the
// database (byte[]) and the print data to List & Label, for printing or for the designer. With the
// option "PDF on print" a print for a person is also exported and saved as that person's document.
// A thumbnail run (printThumbnail) exports the layout as a picture and stores it with the template.
// It lives here because it needs the service interfaces (InterfacesService), which sit above InventoryBibliothek.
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
        public OptionenObj _optionen;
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
                else if (dl.printThumbnail)
                {
                    string png = Path.ChangeExtension(file, ".png");
                    _listLabel.Export(new ExportConfiguration(LlExportTarget.Png, png, file));
                    _serviceConfig.CreateDrucklistenThumbnail(dl, File.ReadAllBytes(png));
                    File.Delete(png);
                }
                else
                {
                    if (_optionen?.optCreatePrintPDF == true && _aktuellePerson != null)
                        SavePrintAsDokument(file, dl);
                    _listLabel.Print(project, file, false);
                }
            }
            catch (ListLabelException ex)
            {
                _serviceMSGRepo.SetInfoMessage(new InfoMsg("Druckliste " + dl.FileName + ": " + ex.Message, DateTime.Now, enumErrorIcons.Warning));
            }
        }

        /// <summary>The PDF copy is exported with the same layout before printing and stored with the person.</summary>
        private void SavePrintAsDokument(string file, DrucklistenVorschau dl)
        {
            string pdf = Path.ChangeExtension(file, ".pdf");
            _listLabel.Export(new ExportConfiguration(LlExportTarget.Pdf, pdf, file));
            _serviceDokumente.SaveDokumentPerson(new Dokument
            {
                dokument = File.ReadAllBytes(pdf),
                personid = _aktuellePerson.Id,
                personart = _aktuellePerson.personArt,
                beschreibung = dl.Description ?? dl.FileName,
                dokart = "Ausdruck",
                filename = Path.GetFileName(pdf),
                fileending = "pdf",
                datumanlage = DateTime.Now
            });
            File.Delete(pdf);
        }
    }
}
