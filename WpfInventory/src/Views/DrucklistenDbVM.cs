/*
 * Drives a print-list manager view: it loads print-list versions from IPrintService into
 * ListDrucklisten and tracks the selected list, class and person. Selecting a list in
 * aktuelleListe shows its stored thumbnail or generates one for the current class and person. For
 * that reason SetNewPerson, SetSelectedKlasse or the SetTmp methods should run before a list is
 * selected. Commands open the designer, print, toggle a list active, raise import and export
 * events for the view, deactivate a list in the database and regenerate thumbnails. Most of them
 * reload the list afterwards through getDataDrucklisten. Errors are shown in Statustext and logged
 * instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Entity;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media.Imaging;
using Business;
using Entities;
using EFDBConnection;
using EFEntities;
using InterfacesService;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using System.ComponentModel;
using WpfInventory.Common.Infrastructure;
using ExtendedGrid;

namespace WpfInventory.Views
{
    //---neues System für DrucklistenDbVM 04.01.22
    public class DrucklistenDbVM : ObservableObject
    {
        readonly IPrintService servicePrint;
        readonly IPictureProvider servicePictureProvider;
        readonly IInfoMsgRepository serviceInfoMsg;
        readonly IConfigurationService serviceConfiguration;

        //---neues System für DrucklistenDbVM 04.01.22
        public event EventHandler eveCopyBu_Druckliste;
        public event EventHandler eveCopyBu_DrucklisteExport;

        public event EventHandler eveEndeDrucklistenManager;

        /// <summary>
        /// Backing field for visSchild, which is collapsed when the host program is
        /// Einwilligungsprozess and visible otherwise.
        /// </summary>
        private System.Windows.Visibility _visSchild;

        /// <summary>
        /// When not empty, parameterless reloads load only the versions of this one list; the
        /// single-list overload sets it.
        /// </summary>
        public string varianteNurEineDruckliste { get; set; } = string.Empty;

        public DrucklistenDbVM(IPrintService ips,
                                IPictureProvider ipp,
                                IInfoMsgRepository imr,
                                IConfigurationService ics)
        {
            //---neues System für DrucklistenDbVM 04.01.22

            servicePrint = ips;
            servicePictureProvider = ipp;
            serviceInfoMsg = imr;
            serviceConfiguration = ics;


            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.Einwilligungsprozess)
            {
                visSchild = System.Windows.Visibility.Collapsed;
            }
            else
            {
                visSchild = System.Windows.Visibility.Visible;
            }



        }






        internal void SetTmpKlasse(MetaKlasse tmpklasse)
        {

            // Sets the class without touching the person, unlike SetSelectedKlasse and
            // SetNewPerson.
            AktuelleKlasse = tmpklasse;

        }

        internal void SetTmpPerson(Person tmpPerson)
        {
            AktuellePerson = tmpPerson;
        }

        public System.Windows.Visibility visSchild
        {
            get
            {
                return _visSchild;
            }
            set
            {
                _visSchild = value;
                RaisePropertyChanged(nameof(visSchild));
            }
        }


        /// <summary>
        /// Takes the class and picks its first person only when no person is set yet, so an earlier
        /// chosen person is kept; a null class throws when Personen is read.
        /// </summary>
        public void SetSelectedKlasse(MetaKlasse e)
        {
            AktuelleKlasse = e;
            if (AktuelleKlasse.Personen.Count > 0)
            {
                if (AktuellePerson == null)
                {
                    AktuellePerson = AktuelleKlasse.Personen[0];
                }
            }
        }


        /// <summary>
        /// Sorts the picked item by its exact runtime type, so derived types not listed here are
        /// ignored. Schueler and Praktikant also set the class passed in. Lehrer and Person set
        /// only the person. Klasse, Gruppe and MetaKlasse become the class and always replace the
        /// person with its first member, if it has one.
        /// </summary>
        public void SetNewPerson(InvBase e, MetaKlasse klasse)
        {

            if (e is null)
            {
                return;
            }
            if (e.GetType() == typeof(Schueler) || e.GetType() == typeof(Praktikant) ||
                e.GetType() == typeof(Lehrer) || e.GetType() == typeof(Person))
            {
                if (e.GetType() == typeof(Schueler) || e.GetType() == typeof(Praktikant))
                {
                    AktuelleKlasse = klasse;
                }
                AktuellePerson = (Person)e;
                return;
            }
            if (e.GetType() == typeof(Klasse) || e.GetType() == typeof(Gruppe) || e.GetType() == typeof(MetaKlasse))
            {
                AktuelleKlasse = (MetaKlasse)e;
                if (AktuelleKlasse.Personen.Count > 0)
                {
                    AktuellePerson = AktuelleKlasse.Personen[0];
                }
            }
        }



        public void CloseDrucklistenManager()
        {

        }

        public void getDataDrucklisten()
        {
            Statustext = "Drucklisten werden geladen...";
            try
            {               

                // In single-list mode the refresh goes to the overload, so the list stays limited
                // to one print list.
                if (!string.IsNullOrEmpty(varianteNurEineDruckliste))
                {
                    getDataDrucklisten(varianteNurEineDruckliste);
                    return;
                }



                // Remembers the selection so it can be restored after the reload by file name and
                // version.
                est_Druckliste merker = aktuelleListe;
                // Setting null first raises a change, so bound views clear before the new
                // collection arrives.
                ListDrucklisten = null;
                ListDrucklisten = new ObservableCollection<est_Druckliste>(servicePrint?.GetDLVersionenAll());
                if (merker != null)
                {
                    var gleicheListe = ListDrucklisten.Where(s => s.filename == merker.filename && s.version == merker.version).FirstOrDefault();
                    // Reassigning runs the aktuelleListe setter again, which reloads the preview;
                    // if no entry matches, the selection becomes null.
                    aktuelleListe = gleicheListe;

                }

                Statustext = "Drucklisten aktualisiert";
            }
            catch (Exception ex)
            {
                Statustext = ex.Message;

                log.Error(ex);
            }
        }

        public void getDataDrucklisten(string drucklistenName)
        {
            try
            {

                // Stored so later parameterless refreshes, such as those after commands, stay in
                // single-list mode.
                varianteNurEineDruckliste = drucklistenName;
                var merker = aktuelleListe;
                ListDrucklisten = null;
                Statustext = "Druckliste wird geladen...";
                ListDrucklisten = new ObservableCollection<est_Druckliste>(servicePrint?.GetDLVersionenAll(drucklistenName));
                Statustext = "Drucklisten aktualisiert";


            }
            catch (Exception ex)
            {
                Statustext = ex.Message;

                log.Error(ex);
            }
        }



        private ObservableCollection<est_Druckliste> _listDrucklisten;
        public override void AnmeldenAnCommands()
        {

        }
        public ObservableCollection<est_Druckliste> ListDrucklisten
        {
            get { return _listDrucklisten; }
            set
            {
                _listDrucklisten = value;
                RaisePropertyChanged(nameof(ListDrucklisten));
            }
        }




        private bool _IsBusy = false;
        public bool IsBusy
        {
            get { return _IsBusy; }
            set
            {
                _IsBusy = value;
                RaisePropertyChanged("IsBusy");
            }
        }

        private est_Druckliste _aktuelleListe;

        /// <summary>
        /// Every assignment, including a reselection after a reload, updates the preview and
        /// Statustext while IsBusy is true.
        /// </summary>
        public est_Druckliste aktuelleListe
        {
            get { return _aktuelleListe; }
            set
            {
                _aktuelleListe = value;
                IsBusy = true;

                RaisePropertyChanged(nameof(aktuelleListe));
                
                try
                {

                    // Case 1: the entity already carries thumbnail bytes, which are shown
                    // directly.
                    if (aktuelleListe != null && aktuelleListe.fileobjthumbnail != null)
                    {
                        tmppicture = ConvertByteArrayToBitmapImage(aktuelleListe.fileobjthumbnail);
                        Statustext = "Vorschau dargestellt. ";
                    }
                    else if (aktuelleListe != null && aktuelleListe.fileobjthumbnail == null)
                    {
                        Statustext = "Vorschau wurde erstellt für Liste: " + aktuelleListe.filename;
                        if (AktuelleKlasse?.Personen.Count > 0)
                        {

                            Person tmpP;

                            if (AktuellePerson == null)
                            {
                                tmpP = AktuelleKlasse?.Personen[0];
                            }
                            else
                            {
                                tmpP = AktuellePerson;
                            }
                            // Under the Einwilligungsprozess host nothing is generated, so the
                            // thumbnail stays null and the preview is cleared.
                            if (ConfigurationDatabase.GetSVPrg() != HostProgramm.Einwilligungsprozess)
                            {
                                serviceConfiguration.GenerateDrucklistenThumbnail(aktuelleListe.filename, aktuelleListe.version, AktuelleKlasse, tmpP);
                                // The generated image is read back from the database and cached on
                                // the entity, so selecting it again takes case 1.
                                aktuelleListe.fileobjthumbnail = servicePrint.GetDrucklisteFromDBThumb(aktuelleListe.filename, aktuelleListe.version);
                            }
                            if (aktuelleListe.fileobjthumbnail != null)
                            {
                                tmppicture = ConvertByteArrayToBitmapImage(aktuelleListe.fileobjthumbnail);
                            }
                            else
                            {
                                tmppicture = null;
                            }

                        }
                        else
                        {
                            Statustext = "Keine Personendaten vorhanden. ";
                        }
                    }
                    else
                    {
                        Statustext = "Keine Daten vorhanden. ";
                        tmppicture = null;
                    }
                }
                catch (Exception ex)
                {

                    Statustext = ex.Message;
                    log.Error(ex);
                }

                // Reached after the catch as well, so the busy state always ends.
                IsBusy = false;

            }
        }

        private MetaKlasse _aktKlasse;

        public MetaKlasse AktuelleKlasse
        {
            get { return _aktKlasse; }
            set
            {
                _aktKlasse = value;
                RaisePropertyChanged(nameof(AktuelleKlasse));
            }
        }
        private Person _aktPerson;

        public Person AktuellePerson
        {
            get { return _aktPerson; }
            set
            {
                _aktPerson = value;
                RaisePropertyChanged(nameof(AktuellePerson));

            }
        }




        private BitmapImage _tmppicture;

        public BitmapImage tmppicture
        {
            get { return _tmppicture; }
            set
            {
                _tmppicture = value;
                RaisePropertyChanged("tmppicture");
            }
        }




        private string _Statustext;

        public string Statustext
        {
            get { return _Statustext; }
            set
            {
                _Statustext = value;
                RaisePropertyChanged("Statustext");
            }
        }


        private System.Windows.Visibility _aktivStandard;

        public System.Windows.Visibility aktivStandard
        {
            get
            {
                return _aktivStandard;
            }
            set
            {
                _aktivStandard = value;
                RaisePropertyChanged(nameof(aktivStandard));
            }
        }

        #region Designer Command

        public ICommand ExecDesignerCommand
        {
            get
            {
                // Each read builds a new RelayCommand over the same methods.
                return new RelayCommand(ExecDesigner, canDesigner);


            }
        }

        private bool canDesigner(object obj)
        {

            return _aktuelleListe != null;

        }

        private void ExecDesigner(object obj)
        {
            try
            {
                DesignerOrPrinter(true);
                //for files only
                serviceConfiguration.CreateDrucklistenData(null);
                getDataDrucklisten();

            }
            catch (Exception ex)
            {
                Statustext = ex.Message;
                log.Error(ex);

            }
        }



        /// <summary>
        /// Shared by designer and print. It finds the icon entry in the first group whose file name
        /// equals the selected list's name, ignoring case, or builds one via
        /// DrucklisteNichtGefunden. It copies the list's version and database id onto that entry
        /// and hands it to PrintDrucklistePre. Requires the icon provider to return at least one
        /// group.
        /// </summary>
        private void DesignerOrPrinter(bool isDesigner)
        {
            if (aktuelleListe == null)
            {
                Statustext = "Keine Auswahl getroffen";
                return;
            }


            List<List<DrucklistenVorschau>> listlDrucklistenIcons = servicePictureProvider.GetDrucklistenIcons();
            bool found = false;
            DrucklistenVorschau tmpDl = null;
            foreach (var entry in listlDrucklistenIcons[0])
            {
                if (aktuelleListe?.filename.ToLower() == entry.FileName?.ToLower())
                {
                    tmpDl = entry;
                    found = true;
                    break;
                }
            }

            if (!found)
            {

                //Fehlende Daten werden versucht von der Datenbank zu ziehen.
                tmpDl = DrucklisteNichtGefunden(listlDrucklistenIcons);

            }

            tmpDl.version = aktuelleListe.version;
            tmpDl.IdDB = aktuelleListe.id;
            //Designer
            tmpDl.printWithDesigner = isDesigner;
            //Die Voransicht von den Listen wird vor dem Druck selbst immer neu erzeugt!!!
            tmpDl.printThumbnail = false;

            // Lists without BedarfNav get the class as both data arguments; all others get the
            // current person and the class.
            if (tmpDl.BedarfNav == enumDrucklisteBedarfNav.Keine)
            {
                servicePrint.PrintDrucklistePre(tmpDl, AktuelleKlasse, AktuelleKlasse);
            }
            else
            {
                servicePrint.PrintDrucklistePre(tmpDl, AktuellePerson, AktuelleKlasse);
            }

        }

        /// <summary>
        /// Fehlende Daten werden versucht von der Datenbank zu ziehen
        /// </summary>
        private DrucklistenVorschau DrucklisteNichtGefunden(List<List<DrucklistenVorschau>> listlDrucklistenIcons)
        {

            // The fallback entry takes its file name from the selection and a relative path under
            // Listen.
            DrucklistenVorschau tmpDl = new DrucklistenVorschau(0);
            tmpDl.FileName = aktuelleListe.filename;
            tmpDl.RelativPath = @"Listen\" + aktuelleListe.filename;
            try
            {
                // Matches names without the .lst and .lbl endings in both directions. For example,
                // list Klassenliste_neu.lst gives Klassenliste_neu, which contains Klassenliste
                // from an icon named Klassenliste.lst, so that icon's Id is used. The first
                // direction wins over the second.
                var tmpDLVoransicht = listlDrucklistenIcons[0].Where(s => aktuelleListe.filename.Replace(".lst", "").Replace(".lbl", "").Contains(s.FileName.Replace(".lst", "").Replace(".lbl", ""))).FirstOrDefault();
                var tmpDLVoransicht2 = listlDrucklistenIcons[0].Where(s => s.FileName.Replace(".lst", "").Replace(".lbl", "").Contains(aktuelleListe.filename.Replace(".lst", "").Replace(".lbl", ""))).FirstOrDefault();
                if (tmpDLVoransicht != null)
                {
                    tmpDl.Id = tmpDLVoransicht.Id;
                }
                else if (tmpDLVoransicht2 != null)
                {
                    tmpDl.Id = tmpDLVoransicht2.Id;
                }
            }
            catch (Exception ex)
            {
                // On error the entry is still returned, without an Id taken from an icon.
                log.Error("DesignerOrPrinter:" + ex.Message);
            }
            return tmpDl;
        }
        #endregion


        #region Akiviere Druckliste Command
        public ICommand ExecStandardCommand
        {
            get
            {
                return new RelayCommand(ExecStandard, canStandard);
            }
        }


        /// <summary>
        /// Besides enabling, sets aktivStandard each time CanExecute is evaluated: visible for an
        /// inactive selected list, collapsed for an active list or no selection. Always returns
        /// true.
        /// </summary>
        private bool canStandard(object obj)
        {
            if (_aktuelleListe?.aktiv == false)
            {
                aktivStandard = System.Windows.Visibility.Visible;
            }
            else
            {
                aktivStandard = System.Windows.Visibility.Collapsed;
            }

            return true;
        }

        private void ExecStandard(object obj)
        {
            try
            {
                if (aktuelleListe == null)
                {
                    aktivStandard = System.Windows.Visibility.Collapsed;
                    return;
                }

                // The service toggles the list between active and inactive; the list is reloaded
                // only when it reports success.
                if (servicePrint.SetDrucklistenToAktivDeaktiv(aktuelleListe) == true)
                {
                    getDataDrucklisten();
                }
                aktivStandard = System.Windows.Visibility.Collapsed;

            }
            catch (Exception ex)
            {
                Statustext = ex.Message;
                log.Error(ex);

            }
        }

        #endregion


        #region Drucken Command
        public ICommand ExecDruckenCommand
        {
            get
            {

                return new RelayCommand(ExecDrucken, canDrucken);

            }

        }

        private bool canDrucken(object obj)
        {

            return _aktuelleListe != null;

        }

        private void ExecDrucken(object obj)
        {
            try
            {
                DesignerOrPrinter(false);
            }
            catch (Exception ex)
            {
                Statustext = ex.Message;
                log.Error(ex);

            }

        }
        #endregion




        #region Liste Importieren Command
        public ICommand ListImportierenCommand
        {
            get
            {

                return new RelayCommand(ExecListImportieren, canListImportieren);

            }

        }

        private bool canListImportieren(object obj)
        {

            return true;

        }

        private void ExecListImportieren(object obj)
        {
            try
            {

                // Raised with a null sender so the view can perform the import; handlers run
                // before the reload below.
                if (eveCopyBu_Druckliste != null)
                {
                    eveCopyBu_Druckliste(null, EventArgs.Empty);
                }

                getDataDrucklisten();
            }
            catch (Exception ex)
            {
                Statustext = ex.Message;
                log.Error(ex);

            }

        }
        #endregion

        #region Liste Exportieren Command
        public ICommand ListExportierenCommand
        {
            get
            {

                return new RelayCommand(ExecListExportieren, canListExportieren);

            }

        }

        private bool canListExportieren(object obj)
        {

            return true;

        }

        private void ExecListExportieren(object obj)
        {
            try
            {

                // Only raises the event for the view; there is no reload, since the list doesn't
                // change.
                if (eveCopyBu_DrucklisteExport != null)
                {
                    eveCopyBu_DrucklisteExport(null, EventArgs.Empty);
                }

            }
            catch (Exception ex)
            {
                Statustext = ex.Message;
                log.Error(ex);

            }

        }

        #endregion


        #region Liste Löschen Command

        public ICommand ListDeleteCommand
        {
            get
            {

                return new RelayCommand(ExecListDelete, canExecListDelete);

            }

        }

        private bool canExecListDelete(object obj)
        {
            return aktuelleListe != null;
        }

        private void ExecListDelete(object obj)
        {
            try
            {
                if (aktuelleListe != null)
                {
                    // Marks the database row with the selected id as inactive instead of removing
                    // it; a missing row is skipped.
                    using(ModelDBInventory db = new ModelDBInventory())
                    {
                        var g = db.BU_Druckliste.Where(s => s.id == aktuelleListe.id).FirstOrDefault();
                        if(g != null)
                        {
                            g.aktiv = false;
                            db.SaveChanges();
                        }
                    }
                   

                    tmppicture = null;
                    // Clearing the selection runs the setter's no-data case before the reload.
                    aktuelleListe = null;
                    getDataDrucklisten();
                }

            }
            catch (Exception ex)
            {
                Statustext = ex.Message;
                log.Error(ex);

            }

        }


        #endregion

        #region Liste Bereinigen | Standard

        public ICommand ListenBereinigenCommand
        {
            get
            {

                return new RelayCommand(ExecListeBereinigen, canListBereinigen);

            }

        }

        private bool canListBereinigen(object obj)
        {
            return _aktuelleListe != null;
        }

        private void ExecListeBereinigen(object obj)
        {
            try
            {
                if (aktuelleListe == null)
                {
                    return;
                }
                Statustext = "Generiere Thumbnail";
                // Uses the class's first person when none is chosen; a null class throws here and
                // ends in the catch.
                if (AktuelleKlasse.Personen.Count > 0 && AktuellePerson == null)
                {
                   serviceConfiguration.GenerateDrucklistenThumbnail(aktuelleListe.filename, aktuelleListe.version, AktuelleKlasse, AktuelleKlasse?.Personen[0]);

                }
                else
                {
                    serviceConfiguration.GenerateDrucklistenThumbnail(aktuelleListe.filename, aktuelleListe.version, AktuelleKlasse, AktuellePerson);
                }
                Statustext = "Aktualisiere Drucklisten";
                // The reload reselects the list, so the setter shows the newly generated
                // thumbnail.
                getDataDrucklisten();
            }
            catch (Exception ex)
            {
                Statustext = ex.Message;

                log.Error(ex);
            }
        }


        #endregion


        #region Alle Drucklisten Vorschaubilder erstellen

        public ICommand ListeVorschauCommand
        {
            get
            {

                return new RelayCommand(ExecListeVorschau, canListVorschau);

            }

        }

        private bool canListVorschau(object obj)
        {
            return _aktuelleListe != null;
        }

        private void ExecListeVorschau(object obj)
        {
            try
            {
                servicePictureProvider.GetDrucklistenIcons();
                // Generates a thumbnail for every loaded list with the current class and person,
                // which may be null; the list is not reloaded here.
                foreach (var item in ListDrucklisten)
                {
                    serviceConfiguration.GenerateDrucklistenThumbnail(item.filename, item.version, AktuelleKlasse, AktuellePerson);
                }
            }
            catch (Exception ex)
            {
                Statustext = ex.Message;

                log.Error(ex);
            }
        }


        #endregion

    }
}
