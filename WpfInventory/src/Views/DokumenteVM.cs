/*
 * Lists stored documents either for one person or general ones, and lets the user open, delete,
 * export or export-and-delete them. SetSelectedPerson and ExecAllgemeineDoks replace ListDokumente
 * from the document service and set or clear AktuellePerson, which later decides whether archiving
 * deletes anything. The toolbar commands registered in AnmeldenAnCommands act on AktuellesObjekt
 * or on the whole list. Exporting asks for a folder first, and a double-click writes the selected
 * document's bytes to a file and starts it.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using Entities;
using InterfacesService;
using System.Windows;
using System.Collections.ObjectModel;
using System.IO;
using InventoryBibliothek;
using System.Collections.Concurrent;
using WpfInventory.Common.Infrastructure;
using Business;
using System.Diagnostics;
using System.Windows.Forms;

namespace WpfInventory.Views
{
    public class DokumenteVM : ObservableObject
    {
        private readonly IDokumentenService serviceDokumente;
        private readonly CommandsVM _commands;
        private readonly IInfoMsgRepository serviceInfoMsg;
        private readonly IDialogService serviceDialog;

        private bool printWithDesigner = false;
        private ObservableCollection<Dokument> listDokumente;
        private Dokument aktuellesObjekt;

        private Person aktuellePerson;

        public DokumenteVM(IDokumentenService ds, CommandsVM commands, IInfoMsgRepository imr, IDialogService ids)
        {
            serviceDialog = ids;
            serviceDokumente = ds;
            serviceInfoMsg = imr;
            listDokumente = new ObservableCollection<Dokument>();
            // Placeholder row until a person or the general documents are loaded. It counts toward
            // ListDokumente.Count, so the export buttons are enabled before any real document
            // exists.
            listDokumente.Add(new Dokument { beschreibung = "Bitte Person auswählen" });
            _commands = commands;
           
        }

        public override void AnmeldenAnCommands()
        {
            _commands.CleanupContextMenue();
            _commands.InitButton1(ExecBelegDelete, canExecBelegDelete,"Dokument löschen", "Das ausgewählten Dokument löschen", false);
            _commands.InitButton2(ExecBelegExport, canExecBelegExport, "Dokumente exportieren", "Geben Sie einen Ordner an, um die Dateien zu exportieren.", false);
            // Shares canExecBelegExport, so it is enabled whenever the list is non-empty.
            _commands.InitButton3(ExecBelegArchiv, canExecBelegExport, "Dokumente exportieren und löschen", "Geben Sie einen Ordner an, um die Dateien der Person zu exportieren und die Elemente zu löschen.", false);
            _commands.InitButton4(ExecAllgemeineDoks, canExecAllgemeineDoks, "Allgemeine Dokumente laden.", "Allgemeine Dokumente die nicht an Personen gebunden sind laden", false);
        }   

        private bool canExecAllgemeineDoks()
        {
            return true;
        }

        private void ExecAllgemeineDoks()
        {
            // Clearing the person makes ExecBelegArchiv export without deleting while general
            // documents are shown.
            AktuellePerson = null;
           List<Dokument> li = this.serviceDokumente.GetAllgemeineDokumente("Lernmittel Liste");
            if (li != null)
            {
                // A null result becomes an empty collection rather than null, so
                // ListDokumente.Count stays usable in canExecBelegExport.
                this.ListDokumente = new ObservableCollection<Dokument>(li);
            }
            else
            {
                this.ListDokumente = new ObservableCollection<Dokument>();
            }
        }   
        private bool canExecBelegDelete()
        {
            return AktuellesObjekt != null ? true : false;
        }

        private void ExecBelegDelete()
        {
            if (AktuellesObjekt != null)
            {
                // The row leaves the list only when the service reports success.
                if (this.serviceDokumente.DeleteSingleDokuments(this.AktuellesObjekt))
                {
                    this.ListDokumente.Remove(AktuellesObjekt);
                }
            }
        }

        public ICommand cmdLeftDoubleClickCommand
        {
            get
            {
                return new RelayCommand(DoubleClickOnPrintVorschau);
            }
        }
        void DoubleClickOnPrintVorschau(object obj)
        {

            try
            {
                if (AktuellesObjekt != null && AktuellesObjekt.dokument != null)
                {
                    Process p = new Process();
                    // Every open writes to the same fixed file in a subfolder of the roaming
                    // application data folder, overwriting the previous one. CreateDirectory does
                    // nothing if the folder already exists.
                    string ords = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Briririo" ;
                    Directory.CreateDirectory(ords);
                    string path = Path.Combine(ords, "InventoryExport.pdf");

                    File.WriteAllBytes(path, AktuellesObjekt.dokument);

                    p.StartInfo.FileName = path;
                    p.Start();
                }
            }
            catch (Exception ex)
            {
                // Any failure, from writing the file to starting the process, is shown as an error
                // info message instead of propagating.
                serviceInfoMsg.SetInfoMessage(new InfoMsg(ex.Message, enumErrorIcons.ERROR));
            }
        }

        public ObservableCollection<Dokument> ListDokumente
        {
            get { return this.listDokumente; }
            set
            {
                this.listDokumente = value;
                RaisePropertyChanged("ListDokumente");
            }
        }

        public Dokument AktuellesObjekt
        {
            get { return this.aktuellesObjekt; }
            set
            {
                this.aktuellesObjekt = value;
                RaisePropertyChanged("AktuellesObjekt");
            }
        }


        /// <summary>
        /// Replaces the list with the person's documents and remembers the person for archiving; a
        /// null service result gives an empty list.
        /// </summary>
        internal void SetSelectedPerson(Person e)
        {
            AktuellePerson = e;
            List<Dokument> li = this.serviceDokumente.GetDokumentePerson(e);
            if(li != null)
            {
                this.ListDokumente = new ObservableCollection<Dokument>(li);
            }
            else
            {
                this.ListDokumente = new ObservableCollection<Dokument>();
            }
        }
        private void ExecBelegArchiv()
        {
            // Steps: confirm, export to a chosen folder, then delete. Deletion runs only if the
            // export returned true and a person is set, so general documents are not deleted here.
            DialogResponse vRes = serviceDialog.ShowMessage("Die Dokumente werden in einen Ordner kopiert und \n sind innerhalb des Programms nicht mehr verfügbar.\nDies kann sinnvoll sein, um die Datenbank zu beschleunigen.\n", "PDF´s exportieren und löschen ?", DialogButton.YesNo, DialogImage.Question);
            if (vRes == DialogResponse.No)
            {
                return;
            }
            if (this.ExecBelegeExportDo())
            {
                if (AktuellePerson != null)
                {
                    // Deletion goes by document type "pdf", person id and person kind, not by the
                    // rows in ListDokumente.
                    this.serviceDokumente.DeleteAllDokuments("pdf", AktuellePerson?.Id, AktuellePerson.personArt);
                    serviceInfoMsg.SetInfoMessage(new InfoMsg("Belege wurden exportiert und gelöscht.", enumErrorIcons.INFORMATION));
                }
            }
        }
        private bool canExecBelegExport()
        {
            // Every assignment in this class passes a new collection, so ListDokumente is not null
            // here.
            if (ListDokumente.Count > 0)
            {
                return true;
            }
            return false;
        }
        private void ExecBelegExport()
        {
           
            DialogResponse vRes =  serviceDialog.ShowMessage("Alle vorhandenen Dokumente werden ín einen Ordner kopiert.\n", "PDF Dokumente exportieren ?", DialogButton.YesNo, DialogImage.Question);
            if (vRes == DialogResponse.No)
            {
                return;
            }
            if (ExecBelegeExportDo())
            {
                serviceInfoMsg.SetInfoMessage(new InfoMsg("Belege wurden exportiert.", enumErrorIcons.INFORMATION));
            }
        }
        /// <summary>
        /// Returns false when the folder dialog is cancelled or anything throws, in which case the
        /// exception is logged. Otherwise the export service's result decides, and that result
        /// gates the deletion in ExecBelegArchiv.
        /// </summary>
        bool ExecBelegeExportDo()
        {
            try
            {
               FolderBrowserDialog browserDialog = new FolderBrowserDialog();
                browserDialog.ShowNewFolderButton = true;
                if (browserDialog.ShowDialog() == DialogResult.OK)
                {
                   // Only the chosen path and the "pdf" type are passed, not ListDokumente or
                   // AktuellePerson.
                   return this.serviceDokumente.ExportAllDokuments(browserDialog.SelectedPath, "pdf");
                }
            }
            catch(Exception ex)
            {
                log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// Plain property without change notification; SetSelectedPerson and ExecAllgemeineDoks set
        /// it.
        /// </summary>
        public Person AktuellePerson { get => aktuellePerson; set => aktuellePerson = value; }
    }
}
