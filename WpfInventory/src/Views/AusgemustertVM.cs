/*
 * Lists soft-deleted inventory copies and runs the actions on them: reload, text filter, final
 * deletion, restore, printing and several retirement dialogs. RefreshView is the shared reload
 * step. Each dialog-based action opens its window modally and calls RefreshView after it closes,
 * so the list shows what the dialog changed. AnmeldenAnCommands wires the toolbar buttons held by
 * CommandsVM to the Exec and can-execute pairs. The grid selection reaches this class through
 * ListExemplareSelected and aktuellesExemplar, which are set from outside it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

using WpfInventory.Common.Infrastructure;
using InterfacesService;
using Entities;
using InventoryBibliothek;

using System.Data.SqlClient;

using WpfInventory.Views.Navig;

using Unity;
using Unity.Resolution;
using Business;
using EFDBConnection;
using System.Windows.Forms;

namespace WpfInventory.Views
{
    public class AusgemustertVM : ObservableObject
    {
        #region InitialisierungFelder

        private readonly CommandsVM _commands;
        private readonly ILernmittelService serviceLM;
        private readonly IInfoMsgRepository serviceInfo;
        private readonly IPrintService servicePrint;
        private readonly IImportService serviceImport;
        public ConfigurationDatabase _configurationDatabase;
        #endregion
        /// <summary>
        /// Only stores the injected services and loads nothing, so ListExemplare stays null until
        /// RefreshView or the search runs.
        /// </summary>
        public AusgemustertVM(CommandsVM u_commands, ILernmittelService lms, IInfoMsgRepository u_InfoMsgRepo, IPrintService u_servicePrint, IImportService u_serviceImport, ConfigurationDatabase cdb)
        {
            _configurationDatabase = cdb;
            _commands = u_commands;
            serviceLM = lms;
            serviceInfo = u_InfoMsgRepo;
            servicePrint = u_servicePrint;
            serviceImport = u_serviceImport;
        }

        //die Anzahl der letzten zu ladenenden Löschvorgänge
        private int AnzahlZuLadenderExemplare = 1000;


        /// <summary>
        /// When true, RefreshView passes AnzahlZuLadenderExemplare (1000) to
        /// GetExemplareSoftDelete; when false it passes 1000000. Changing the flag does not reload;
        /// only the next RefreshView reads it.
        /// </summary>
        private bool _Max1000Exempl = true;
        public bool Max1000Exempl
        {
            get
            {
                return _Max1000Exempl;
            }
            set
            {
                _Max1000Exempl = value;
                RaisePropertyChanged("Max1000Exempl");
            }
        }

        //fürs aktualisieren nach löschvorgängen
        public void RefreshView()
        {
            // The splash is shown before the try, so the finally block has a window to close. A
            // service exception is not caught here and reaches the caller after the splash closes.
            ShowSplash();
            try
            {

            List<ExemplarDeleted> exemplare = new List<ExemplarDeleted>();
            if (Max1000Exempl)
            {
                exemplare = serviceLM.GetExemplareSoftDelete(AnzahlZuLadenderExemplare);
            }
            else
            {
                exemplare = serviceLM.GetExemplareSoftDelete(1000000);
            }
            // A null result becomes an empty collection, so the count line and the search loop
            // never work on a null list.
            if (exemplare == null)
            {
                ListExemplare = new ObservableCollection<ExemplarDeleted>();
            }
            else
            {
                ListExemplare = new ObservableCollection<ExemplarDeleted>(exemplare);
            }

            // After a search, StarteSuche overwrites this with the filtered count.
            ExemplareAnzahl = ListExemplare.Count.ToString();
            }
            finally
            {
                waitview.Close();
            }
        }

        /// <summary>
        /// Shared between ShowSplash and RefreshView. Each ShowSplash replaces it with a new
        /// window, so RefreshView closes only the most recent splash.
        /// </summary>
        SplashView waitview;
        public void ShowSplash()
        {
            waitview = new SplashView();
            waitview.Show();
        }
        #region COMMANDS
        /// <summary>
        /// Clears the shared context menu first, then binds buttons 1 to 6 and 9 on every call,
        /// each with action, enable check, caption and tooltip. Buttons 7 and 8 are bound only when
        /// the Schulverwaltung setting is none of the four names below.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
            _commands.CleanupContextMenue();
            _commands.InitButton1(new Action(ExecFullDelete), new Func<bool>(canExecFullDelete), "Endgültig löschen", "Die markierten Exemplare endgültig löschen!", false);
            _commands.InitButton2(new Action(ExecWiederherstellen), new Func<bool>(canExecWiederherstellen), "Wiederherstellen", "Die markierten Exemplare wieder in den Bestand aufnehmen!", false);
            _commands.InitButton3(new Action(ExecPrintSelection), new Func<bool>(canExecPrintSelection), "Auswahl drucken", "", true);
            _commands.InitButton4(new Action(ExecStartAusmusterAction), new Func<bool>(canExecStartAusmusterAction), "Klassenweise ausmusten", "Den Bestand einer Klasse nach Lernmitteln getrennt ausmustern.", false);
            // Shares canExecStartAusmusterAction with button 4. Buttons 6, 9, 7 and 8 all use
            // canExecStartAusmusterSkript, which always returns true.
            _commands.InitButton5(new Action(ExecStartAusmusterActionSchueler), new Func<bool>(canExecStartAusmusterAction), "Schülerweise ausmusten", "Die Leihname eines Schülers ausmustern.", false);
            _commands.InitButton6(new Action(ExecStartAusmusterSkript), new Func<bool>(canExecStartAusmusterSkript), "Mit Scanner ausmusten", "Lernmittel abscannen und ausmustern.", false);
            _commands.InitButton9(new Action(ExecStartAlteSchueler3), new Func<bool>(canExecStartAusmusterSkript), "Nach Jahrgängen", "Lernmittel jahrgangsbezogen nach Kaufdatum ausmustern.", false);
            // The setting is upper-cased before comparing, so the match ignores case. For any of
            // these four values the two lost-copy buttons stay unregistered.
            if (!(InventoryBibliothek.ConfigurationDatabase.Schulverwaltung.ToUpper() == "SCHILD"
                 || InventoryBibliothek.ConfigurationDatabase.Schulverwaltung.ToUpper() == "SCHILDSQL"
                 || InventoryBibliothek.ConfigurationDatabase.Schulverwaltung.ToUpper() == "STANDALONE"
                 || InventoryBibliothek.ConfigurationDatabase.Schulverwaltung.ToUpper() == "SPLAN"
                 ))
            {
                _commands.InitButton7(new Action(ExecStartAlteSchueler), new Func<bool>(canExecStartAusmusterSkript), "Verlorene Exemplare", "Lernmittel von Schülern ausmustern, die bereits die Schule verlassen haben, ohne ihre Lernmittel zurückzubringen.", false);
                _commands.InitButton8(new Action(ExecStartAlteSchueler2), new Func<bool>(canExecStartAusmusterSkript), "Exempl. anderes Schuljahr", "Lernmittel von Schülern ausmustern, die nicht in dem aktuell ausgewählten Schuljahr sind.", false);
            }
        }

        #endregion

        #region MemberVariablen
        private Ausgemustert _myHoster;

        #region Getter/Setter

        public Ausgemustert myHoster
        {
            get
            {
                return _myHoster;
            }
            set
            {
                _myHoster = value;
            }
        }
        #endregion
        #endregion

        #region ViewBindings

        private string exemplareAnzahl;

        public string ExemplareAnzahl
        {
            get
            {
                return exemplareAnzahl;
            }
            set
            {
                exemplareAnzahl = value;
                RaisePropertyChanged("ExemplareAnzahl");
            }
        }

        private string textSuche;
        public string TextSuche
        {
            get
            {
                return textSuche;
            }
            set
            {
                textSuche = value;
                RaisePropertyChanged("TextSuche");
            }
        }

        public ICommand cmdRefresh
        {
            // Each access builds a new RelayCommand. The refresh runs without a filter, so an
            // earlier search result is replaced by the full list.
            get { return new RelayCommand(RefreshViewCmd, canStarteSuche); }
        }
        void RefreshViewCmd(object obj)
        {
            RefreshView();
        }

        public ICommand cmdExecSuche
        {
            get { return new RelayCommand(StarteSuche, canStarteSuche); }
        }
        private bool canStarteSuche(object obj)
        {
            return true;
        }

        //suchbutton
        private void StarteSuche(object obj)
        {
            // Every search starts from a fresh reload, so filters never stack: searching for A and
            // then B yields the rows matching B, not those matching both.
            try
            {
                RefreshView();
                //filtern

                if (String.IsNullOrEmpty(TextSuche))
                {
                    // With empty text the full reloaded list stays visible, and the prompt is
                    // written into the search box through the bound property.
                    TextSuche = "Bitte Suchtext eingeben.";
                    return;
                }

                string Suchtext = TextSuche;

                ObservableCollection<ExemplarDeleted> filterList = new ObservableCollection<ExemplarDeleted>();
                // A row is kept when any field contains the text. ISBN, the ids and DeleteDatum
                // are compared case-sensitively, while Titel and Bemerkung are also checked in
                // lower case, so "mathe" finds the title "Mathematik".
                foreach (ExemplarDeleted ex in ListExemplare)
                {
                    if (ex.ISBN.Contains(Suchtext))
                    {
                        filterList.Add(ex);
                        // continue keeps a row from being added twice when several of its fields
                        // match.
                        continue;
                    }
                    if (ex.IdExemplar.Contains(Suchtext))
                    {
                        filterList.Add(ex);
                        continue;
                    }
                    if (ex.IdLernmittel.Contains(Suchtext))
                    {
                        filterList.Add(ex);
                        continue;
                    }
                    if (ex.Titel.Contains(Suchtext))
                    {
                        filterList.Add(ex);
                        continue;
                    }
                    if (ex.Titel.ToLower().Contains(Suchtext.ToLower()))
                    {
                        filterList.Add(ex);
                        continue;
                    }
                    if (ex.Bemerkung.Contains(Suchtext))
                    {
                        filterList.Add(ex);
                        continue;
                    }
                    if (ex.Bemerkung.ToLower().Contains(Suchtext.ToLower()))
                    {
                        filterList.Add(ex);
                        continue;
                    }
                    if (ex.DeleteDatum.Contains(Suchtext))
                    {
                        filterList.Add(ex);
                        continue;
                    }
                }
                // Replacing the collection raises ListExemplare's change notification, so the grid
                // switches to the filtered rows.
                ListExemplare = filterList;
                ExemplareAnzahl = ListExemplare.Count.ToString();
            }
            catch (Exception ex)
            {
                // Exceptions from the reload or the filtering are only logged. If one occurs
                // inside the loop, ListExemplare still holds the full reloaded list.
                log.Error(ex);
            }
        }




        private bool canExecStartAusmusterSkript()
        {
            return true;
        }
        /// <summary>
        /// The scanner dialog gets its own view model that shares CommandsVM and the lernmittel
        /// service. ShowDialog blocks until it closes, and only then is the list reloaded.
        /// </summary>
        private void ExecStartAusmusterSkript()
        {
            try
            {
                AusgemustertSkript ausgemstertSkript = new AusgemustertSkript();
                AusgemustertSkriptVM ausgemustertView = new AusgemustertSkriptVM(_commands, serviceLM);
                ausgemstertSkript.DataContext = ausgemustertView;
                ausgemstertSkript.ShowDialog();
                RefreshView();

            }
            catch (Exception ex)
            {
                ObservableObject.log.Error(ex);
            }
        }

        /// <summary>
        /// Loads the copies from GetLernmittelLostPerson up front and hands them to the
        /// AusgemustertExemplar dialog, which ExecStartAlteSchueler2 and ExecStartAlteSchueler3
        /// also use; only the source query differs.
        /// </summary>
        private void ExecStartAlteSchueler()
        {
            try
            {
                List<Exemplar> lernmittelEx = new List<Exemplar>();
                lernmittelEx = serviceLM.GetLernmittelLostPerson();

                AusgemustertExemplar vw = new AusgemustertExemplar();
                AusgemustertExemplarVM vm = new AusgemustertExemplarVM(serviceLM, _commands, serviceInfo, serviceImport, _configurationDatabase);
                vm.ListLernmittel = new ObservableCollection<Exemplar>(lernmittelEx);
                vw.DataContext = vm;
                vw.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
                vw.ShowDialog();
                RefreshView();
            }
            catch (Exception ex)
            {
                ObservableObject.log.Error(ex);
            }
        }

        /// <summary>
        /// Same flow as ExecStartAlteSchueler, with the list taken from
        /// GetLernmittelLostPersonNurImSchuljahr.
        /// </summary>
        private void ExecStartAlteSchueler2()
        {
            try
            {
                List<Exemplar> lernmittelEx = new List<Exemplar>();
                lernmittelEx = serviceLM.GetLernmittelLostPersonNurImSchuljahr();
                AusgemustertExemplar vw = new AusgemustertExemplar();
                AusgemustertExemplarVM vm = new AusgemustertExemplarVM(serviceLM, _commands, serviceInfo, serviceImport, _configurationDatabase);
                vm.ListLernmittel = new ObservableCollection<Exemplar>(lernmittelEx);
                vw.DataContext = vm;
                vw.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
                vw.ShowDialog();
                RefreshView();
            }
            catch (Exception ex)
            {
                ObservableObject.log.Error(ex);
            }
        }
        /// <summary>
        /// Two-step flow: the procurement years from the service are offered as strings, and after
        /// confirmation the chosen year is parsed back to int and its copies are shown for
        /// retirement.
        /// </summary>
        private void ExecStartAlteSchueler3()
        {
            try
            {
                List<int> jahrgänge = serviceLM.GetLernmittelAlleJahrgaengeBeschaffung();

                AusgemusterJG vw = new AusgemusterJG();
                AusgemustertJGVM vm = new AusgemustertJGVM();
                foreach (int jg in jahrgänge)
                {
                    vm.AktuelleJahrgang.Add(jg.ToString());
                }

                vw.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
                vw.DataContext = vm;
                vw.ShowDialog();

                // Cancelling skips the second dialog, but the list is still reloaded below.
                // int.Parse throws when SelectedVal is null or not a number; the catch then logs
                // it, and RefreshView is skipped.
                if (vw.DialogResult == true)
                {
                    AusgemustertExemplar vw2 = new AusgemustertExemplar();
                    AusgemustertExemplarVM vm2 = new AusgemustertExemplarVM(serviceLM, _commands, serviceInfo, serviceImport, _configurationDatabase);
                    int jgAuswahl = int.Parse(vm.SelectedVal);

                    List<Exemplar> lernmittelEx = new List<Exemplar>();
                    lernmittelEx = serviceLM.GetLernmittelDesJahrgangs(jgAuswahl);

                    vm2.ListLernmittel = new ObservableCollection<Exemplar>(lernmittelEx);
                    vw2.DataContext = vm2;
                    vw2.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen;
                    vw2.ShowDialog();
                }

                RefreshView();
            }
            catch (Exception ex)
            {
                ObservableObject.log.Error(ex);
            }
        }

        private void ExecStartAusmusterActionSchueler()
        {
            // Takes the navigator's current item from the container. Earlier info messages are
            // cleared before the check. The check compares exact types with GetType, so subclasses
            // of Schueler, Praktikant or Lehrer are rejected. Unlike the lost-copy and year
            // actions, this method has no catch.
            var aktuellesItem = _commands.GetContainer().Resolve<trvNavigatorVM>().aktuellesItem;
            serviceInfo.ClearInfoList();
            if (aktuellesItem == null || !(aktuellesItem.GetType() == typeof(Schueler) || aktuellesItem.GetType() == typeof(Praktikant) || aktuellesItem.GetType() == typeof(Lehrer)))
            {
                serviceInfo.SetInfoMessage(new InfoMsg("Bitte eine Person im Navigator auswählen.", enumErrorIcons.Warn));
                return;
            }
            AusgemustertPerson ausgemstertPerson = new AusgemustertPerson();
            AusgemustertPersonVM ausmstPersonView = new AusgemustertPersonVM(aktuellesItem, serviceLM, _commands, serviceInfo, serviceImport);
            ausgemstertPerson.DataContext = ausmstPersonView;
            ausgemstertPerson.ShowDialog();
            RefreshView();
        }


        private bool canExecStartAusmusterAction()
        {
            return true;
        }
        private void ExecStartAusmusterAction()
        {
            // Same pattern as the person variant. It accepts only exact MetaKlasse, Klasse or
            // Gruppe items and opens the class dialog.
            var aktuellesItem = _commands.GetContainer().Resolve<trvNavigatorVM>().aktuellesItem;
            serviceInfo.ClearInfoList();
            if (aktuellesItem == null || !(aktuellesItem.GetType() == typeof(MetaKlasse) || aktuellesItem.GetType() == typeof(Klasse) || aktuellesItem.GetType() == typeof(Gruppe)))
            {
                serviceInfo.SetInfoMessage(new InfoMsg("Bitte eine Klasse im Navigator auswählen.", enumErrorIcons.Warn));
                return;
            }
            AusgemustertKlassen ausgemstertKlassen = new AusgemustertKlassen();
            AusgemustertKlassenVM ausmstKlassenView = new AusgemustertKlassenVM(aktuellesItem, serviceLM, _commands, serviceInfo, serviceImport);
            ausgemstertKlassen.DataContext = ausmstKlassenView;
            ausgemstertKlassen.ShowDialog();
            RefreshView();
        }
        private bool canExecPrintSelection()
        {
            // Enabled only when the selection is non-null and non-empty.
            return ListExemplareSelected != null && ListExemplareSelected.Count > 0 ? true : false;
        }
        private void ExecPrintSelection()
        {
            ExecPrintSelectionexec();
        }
        /// <summary>
        /// designer defaults to false, and ExecPrintSelection never passes true. The flag is
        /// forwarded unchanged to PrintAusmusterSelection.
        /// </summary>
        private void ExecPrintSelectionexec(bool designer = false)
        {
            //die selektierten ausdrucken
            servicePrint.PrintAusmusterSelection(this.ListExemplareSelected, designer);

        }

        /// <summary>
        /// Enabling depends on aktuellesExemplar, while ExecWiederherstellen acts on
        /// ListExemplareSelected; these are separate properties.
        /// </summary>
        private bool canExecWiederherstellen()
        {
            return aktuellesExemplar == null ? false : true;
        }
        private void ExecWiederherstellen()
        {
            if (ListExemplareSelected != null)
            {
                // Nothing changes unless the user confirms with OK in the Windows Forms message
                // box.
                if (System.Windows.Forms.MessageBox.Show("Wollen Sie die markierten Exemplare wieder in den Bestand aufnehmen?", "Exemplare wiederherstellen?", MessageBoxButtons.OKCancel) == System.Windows.Forms.DialogResult.OK)
                {
                    // Called once before any copy is changed, so it runs ahead of the whole batch
                    // rather than per item.
                    serviceImport.BestandsdatenSicherung();

                    // zaehler counts every attempted copy, including failed ones. For example, 3
                    // selected with 1 failure gives one warning and then "3 Exemplar(e) wurden
                    // wiederhergestellt."
                    int zaehler = 0;
                    foreach (ExemplarDeleted exemplar in ListExemplareSelected)
                    {
                        zaehler += 1;
                        if (!serviceLM.DeleteUndoExemplarSoft(exemplar.IdExemplar))
                        {
                            serviceInfo.SetInfoMessage(new InfoMsg("Fehler beim wiederherstellen für Id:" + exemplar.IdExemplar, enumErrorIcons.Warn));
                        }
                    }
                    // The reload comes after the loop, so the selection is fully processed before
                    // ListExemplare is replaced. It also comes before the summary message.
                    RefreshView();
                    serviceInfo.SetInfoMessage(new InfoMsg(zaehler.ToString() + " Exemplar(e) wurden wiederhergestellt.", enumErrorIcons.Info));
                }
            }
            else
            {
                serviceInfo.SetInfoMessage(new InfoMsg("Sie sollten eine Auswahl treffen!", enumErrorIcons.Warn));
            }
        }
        /// <summary>
        /// Mirrors ExecWiederherstellen step for step but calls DeleteExemplar for each selected
        /// copy. The count likewise includes failed deletions.
        /// </summary>
        private void ExecFullDelete()
        {
            if (ListExemplareSelected != null)
            {
                if (System.Windows.Forms.MessageBox.Show("Wollen Sie die markierten Exemplare endgültig löschen?", "Exemplare endgültig löschen?", MessageBoxButtons.OKCancel) == System.Windows.Forms.DialogResult.OK)
                {

                    serviceImport.BestandsdatenSicherung();

                    int zaehler = 0;
                    foreach (ExemplarDeleted exemplar in ListExemplareSelected)
                    {
                        zaehler += 1;
                        if (!serviceLM.DeleteExemplar(exemplar.IdExemplar))
                        {
                            serviceInfo.SetInfoMessage(new InfoMsg("Fehler beim löschen für Id:" + exemplar.IdExemplar, enumErrorIcons.Warn));
                        }
                    }
                    RefreshView();
                    serviceInfo.SetInfoMessage(new InfoMsg(zaehler.ToString() + " Exemplar(e) wurden gelöscht.", enumErrorIcons.Info));
                }
            }
            else
            {
                serviceInfo.SetInfoMessage(new InfoMsg("Sie sollten eine Auswahl treffen!", enumErrorIcons.Warn));
            }
        }
        private bool canExecFullDelete()
        {
            return aktuellesExemplar == null ? false : true;
        }

        #endregion

        #region MemberVariablenViewBindings

        private ObservableCollection<ExemplarDeleted> _listExemplare;
        private ExemplarDeleted _aktuellesExemplar;
        private int _GridSelectedIndex;

        #region Getter/Setter
        /// <summary>
        /// The setter raises change notification. RefreshView and StarteSuche replace the whole
        /// collection instead of editing it.
        /// </summary>
        public ObservableCollection<ExemplarDeleted> ListExemplare
        {
            get
            {
                return _listExemplare;
            }
            set
            {
                _listExemplare = value;
                RaisePropertyChanged("ListExemplare");
            }
        }
        /// <summary>
        /// Unlike ListExemplare, this property and the two that follow raise no change
        /// notification, so assigning them from code does not update bound controls.
        /// </summary>
        public ExemplarDeleted aktuellesExemplar
        {
            get
            {
                return _aktuellesExemplar;
            }
            set
            {
                _aktuellesExemplar = value;
            }
        }
        public int GridSelectedIndex
        {
            get
            {
                return _GridSelectedIndex;
            }
            set
            {
                _GridSelectedIndex = value;
            }
        }
        private IList _ListExemplareSelected;
        /// <summary>
        /// An untyped IList. The restore and delete loops cast each element to ExemplarDeleted
        /// while iterating.
        /// </summary>
        public IList ListExemplareSelected
        {
            get
            {
                return _ListExemplareSelected;
            }
            set
            {
                _ListExemplareSelected = value;
            }
        }
        #endregion
        #endregion

    }
}
