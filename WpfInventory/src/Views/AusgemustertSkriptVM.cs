/*
 * View model for retiring copies by scanned ids: ScanResults holds the scanner text, one id per
 * line, and AusmusternCommand soft-deletes each id through the Lernmittel service. One line per
 * id, plus a closing line, is appended to ExecuteResults. ScanResults is then cleared, so a second
 * run finds no data.
 */
using System;
using InterfacesService;
using Business;
using WpfInventory.Common.Infrastructure;
using System.Windows.Input;
using Entities;

namespace WpfInventory.Views
{
    public class AusgemustertSkriptVM : ObservableObject
    {
        private readonly ILernmittelService serviceLM;
        private readonly CommandsVM _commands;
        private string scanResults;
        private string executeResults;
        public AusgemustertSkriptVM( CommandsVM commands, ILernmittelService serLM)
        {
            serviceLM = serLM;
            //
            //  Commands die aus der ViewModel heraus aufgerufen werden können
            //
            _commands = commands;
        }
        public override void AnmeldenAnCommands()
        {
        }
        public ICommand AusmusternCommand
        {
            get
            {
                return new RelayCommand(ExecAusmustern, canExecAusmustern);
            }
        }


        private bool canExecAusmustern(object obj)
        {
            return true;
        }
        private void ExecAusmustern(object obj)
        {
            try
            {
                ExecuteResults = "";
                if (ScanResults != null)
                {
                    // Splitting on '\n' and stripping '\r' accepts both Unix and Windows line
                    // endings.
                    foreach (string record in ScanResults.Split('\n'))
                    {
                        string aktId = record.Replace("\n","").Replace("\r","");
                        // An 11-character id starting with B loses that prefix: "B0123456789"
                        // becomes "0123456789"; ids of other lengths pass through unchanged.
                        if(aktId.StartsWith("B") && aktId.Length == 11)
                        {
                            aktId = aktId.Substring(1, 10);
                        }
                        // Only IdExemplar and the remark are set; a false result from
                        // DeleteExemplarSoft is reported as not found.
                        Entities.Exemplar emEx = new Exemplar {Bemerkung = "Ausgemustert via Scanner", IdExemplar = aktId };
                        if(serviceLM.DeleteExemplarSoft(emEx))
                        {
                            ExecuteResults += aktId + " in DB gebucht!" + "\r";
                        }
                        else
                        {
                            ExecuteResults += aktId + " wurde nicht gefunden." + "\r";
                        }
                    }
                    ExecuteResults += "Verarbeitung abgeschlossen." + "\r";
                }
                else
                {
                    ExecuteResults += "Keine Daten für die Verarbeitung gefunden." + "\r";
                }
                // Also reached for null input, so the input is cleared on every run that does not
                // throw.
                ScanResults = null;
            }
            catch (Exception ex)
            {
                // log is the static logger of ObservableObject; ExecuteResults keeps the lines
                // written before the exception.
                log.Error(ex);
            }
        }
        public void HilfeRequestCalled(string cmd)
        {
            _commands.HilfeRequestCalled("AusgemustertSkript");
        }
        public string ScanResults
        {
            get { return scanResults; }
            set
            {
                scanResults = value;
                RaisePropertyChanged("ScanResults");
            }
        }
        public string ExecuteResults
        {
            get { return executeResults; }
            set
            {
                executeResults = value;
                RaisePropertyChanged("ExecuteResults");
            }
        }
    }
}
