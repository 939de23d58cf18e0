/*
 * View model for retiring selected copies: the view binds ListLernmittel to its grid and
 * AusmusternCommand to a button. Running the command shows a splash window and backs up inventory
 * data through the import service. It then books out each copy whose isSelected flag is set and
 * reports the counts as an info message. counterElements mirrors the list size for display, and
 * ListExemplareSelected is filled by the view's layout handler.
 */
using Business;
using Entities;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections;
using WpfInventory.Common.Infrastructure;
using System.Windows.Input;
using InventoryBibliothek;
using WpfInventory.Views;

namespace WpfInventory.Views
{
    public class AusgemustertExemplarVM : ObservableObject
    {
        private readonly ILernmittelService serviceLM;
        private readonly CommandsVM _commands;
        private readonly IInfoMsgRepository serviceInfo;
        public ConfigurationDatabase _configurationDatabase;
        private readonly IImportService serviceImport;
        /// <summary>
        /// Holds the splash window opened by ShowSplash until ExecAusmustern closes it.
        /// </summary>
        private SplashView waitview;
        private ObservableCollection<Exemplar> alleLernmittel;
        private string _counterElements="0";
        private System.Collections.IList _ListExemplareSelected;
        public AusgemustertExemplarVM(ILernmittelService serLM, CommandsVM commands, IInfoMsgRepository userviceInfo, IImportService serviceImport, ConfigurationDatabase cdb)
        {
            this.serviceImport = serviceImport;
            _configurationDatabase=cdb;
            serviceInfo = userviceInfo;
            serviceLM = serLM;
            //
            //  Commands die aus der ViewModel heraus aufgerufen werden können
            //
            _commands = commands;
        }
        public override void AnmeldenAnCommands()
        {
        }
        public void HilfeRequestCalled(string cmd)
        {
            // Always passes the fixed topic, whatever cmd holds.
            _commands.HilfeRequestCalled("AusgemustertExemplar");
        }
        public ICommand AusmusternCommand
        {
            get
            {
                // A new RelayCommand is built on each read; canExecAusmustern returns true, so the
                // command is always enabled.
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
                ShowSplash();
                //
                //  Erst das ganze Backup durchführen
                //
                serviceImport.BestandsdatenSicherung(null, null);

                int anzAusgemustert = 0;
                int anzFehler = 0;
                int errorOccured = 0;
                foreach (Entities.Exemplar element in ListLernmittel)
                {
                    if (element.isSelected)
                    {
                        //
                        //  Exemplar ausbuchen
                        //
                        int err = serviceLM.LernmittelLostPersonAusbuchen("Schüler nicht länger an Schule", element.IdExemplar);
                        // Counting follows the return value: nonzero adds to anzAusgemustert, zero
                        // to anzFehler; for example, three selected copies returning 1, 0, 1
                        // report 2 retired and 1 error.
                        errorOccured += err;
                        if (err != 0)
                            anzAusgemustert++;
                        else
                            anzFehler++;
                    }
                }
                serviceInfo.SetInfoMessage(new InfoMsg($"{anzAusgemustert} Lernmittel wurde(n) ausgemustert, bei {anzFehler} ist ein Fehler aufgetreten.", enumErrorIcons.Information));
            }
            catch (Exception ex)
            {
                log.Error(ex);
                serviceInfo.SetInfoMessage(new InfoMsg($"Beim Sichern oder Ausmustern ist ein Fehler aufgetreten: {ex.Message}", enumErrorIcons.Error));
            }
            finally
            {
                // Closes the splash whether booking succeeded or failed.
                waitview.Close();
            }
        }
        public void ShowSplash()
        {
            waitview = new SplashView();
            waitview.Show();
        }
        public string counterElements
        {
            get { return _counterElements; }
            set
            {
                _counterElements = value;
                RaisePropertyChanged("counterElements");
            }
        }
        public ObservableCollection<Entities.Exemplar> ListLernmittel
        {
            get { return alleLernmittel; }
            set
            {
                alleLernmittel = value;
                // The new list must be non-null because its Count is read; a list of 12 items sets
                // counterElements to "12".
                counterElements = value.Count.ToString();
                RaisePropertyChanged("ListLernmittel");
            }
        }
        /// <summary>
        /// Raises no change notification; the view rewrites it on each layout pass.
        /// </summary>
        public System.Collections.IList ListExemplareSelected
        {
            get { return _ListExemplareSelected; }
            set { _ListExemplareSelected = value; }
        }
    }
}
