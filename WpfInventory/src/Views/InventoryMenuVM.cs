/*
 * Backs the main menu of a WPF inventory program by exposing one ICommand per menu entry, most of
 * them enabled only when the current user (resolved from the Unity container under the name
 * "optio") holds a given role. Many commands only raise an event and leave the real work, such as
 * backups, restores, option dialogs or shutting down, to whoever subscribes. The import commands
 * do their own work: they obtain an Excel or XML source, check its header names, rename columns to
 * the names IPersonenService is given, and pass the data on. Each successful import then shows a
 * restart message and raises eveCloseInventory, or eveRestartInventory in ASVBasis. The host
 * program from ConfigurationDatabase.GetSVPrg fixes the backup and standalone visibilities in the
 * constructor, and most import methods branch on that same value again each time they run.
 */
using Business;
using EFDBConnection;
using EFDBConnection.GetData;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using InventoryDBLib;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using System.Xml;
using Unity;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Common.Services;
using WpfInventory.Views.Import;

namespace WpfInventory.Views
{
    public class InventoryMenuVM : ObservableObject
    {
        #region Delegates
        /// <summary>
        /// Public field rather than an event, so any holder of the view model can replace or clear
        /// it; StartHilfe invokes it after eveStartHilfe and skips it while it is null.
        /// </summary>
        public Action execHilfe;

        #endregion

        #region Felder

        /// <summary>
        /// Declared with ConfigurationDatabase as the event-args type, so a handler reads the
        /// freshly set LizenzValide straight from its second argument instead of resolving the
        /// configuration again.
        /// </summary>
        public event EventHandler<ConfigurationDatabase> eveLizenzValidierung;
        /// <summary>
        /// Raised by StartHilfe with this view model as sender and a new EventArgs instance.
        /// </summary>
        public event EventHandler eveStartHilfe;
        /// <summary>
        /// Raised by ExecDrucklisteExport with a fixed string as sender, so handlers that inspect
        /// the sender get a string, not this view model.
        /// </summary>
        public event EventHandler eveStartDrucklistenManager;
        /// <summary>
        /// Raised by SicherungASV with the chosen folder path as sender; handlers must cast sender
        /// to string to find the backup folder.
        /// </summary>
        public event EventHandler eveRestoreFullDBASV;
        /// <summary>
        /// Raised by Optionen with the command parameter as sender and null event args, so a
        /// handler must not dereference its second argument.
        /// </summary>
        public event EventHandler eveShowOptionen;
        /// <summary>
        /// Raised by Datenbank in the same way as eveShowOptionen: command parameter as sender,
        /// null args.
        /// </summary>
        public event EventHandler eveShowDBConfig;
        /// <summary>
        /// Raised by ExecISBNSuchlauf with this view model as sender and EventArgs.Empty.
        /// </summary>
        public event EventHandler eveIsbnSuchlauf;
        /// <summary>
        /// Raised by StartInventurView with this view model as sender; the command is enabled only
        /// for users holding users.ebenen.allowInventur.
        /// </summary>
        public event EventHandler eveShowInventur;
        /// <summary>
        /// Raised by ExecUpdateLMPreise with this view model as sender; canExecUpdateLMPreise gates
        /// the command.
        /// </summary>
        public event EventHandler eveShowBestandUpdate;

        /// <summary>
        /// Raised by CloseApp, by both folder restores and at the end of most imports. The args are
        /// null in every call in this class, and the sender is the command parameter everywhere
        /// except SicherungASV, which passes this view model.
        /// </summary>
        public event EventHandler eveCloseInventory;
        /// <summary>
        /// Raised only by ASVBasis, with the command parameter as sender and null args, after its
        /// restart message.
        /// </summary>
        public event EventHandler eveRestartInventory;

        /// <summary>
        /// These four events (both mobile-phone events, the Sax list import and the person dialog)
        /// are raised with a null sender and EventArgs.Empty, so handlers get no reference to this
        /// view model.
        /// </summary>
        public event EventHandler eveMobilPhoneExport;
        public event EventHandler eveMobilPhoneImport;

        public event EventHandler eveSVPLernmittelImportieren;
        public event EventHandler evePersonAufPerson;

        private ConfigurationDatabase _configurationDatabase;

        /// <summary>
        /// Service locator for everything the commands use: dialog, data and person services, the
        /// "optio" options object and other views and view models. Apart from serviceMessages,
        /// services are resolved at the moment of use, so a command works with whatever the
        /// container hands back then.
        /// </summary>
        private IUnityContainer _container;

        /// <summary>
        /// Resolved once in the constructor; Sicherung writes its "backup not created" info message
        /// through it.
        /// </summary>
        private readonly IInfoMsgRepository serviceMessages;
        /// <summary>
        /// Backing fields of visiSicherung and visStandalone, filled by the constructor from the
        /// host program.
        /// </summary>
        private Visibility _visiSicherung;
        private Visibility _visStandalone;

        #endregion

        #region Konstruktoren

        /// <summary>
        /// The container must be able to resolve IInfoMsgRepository at this point, because that
        /// happens during construction and Unity throws for an interface it cannot build.
        /// </summary>
        public InventoryMenuVM(IUnityContainer _cont)
        {
            _container = _cont;
            serviceMessages =
                _container.Resolve<IInfoMsgRepository>();

            // Menu visibility depends on the host program. Only LokalASV shows both the backup and
            // the standalone entries; unknown hosts show neither. GetSVPrg is read once here, so a
            // host change needs a restart.
            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SAXDB)
            {
                // The branches pair up: SAXDB, LocalSAXDBASVInventar and ASV show only the backup
                // entry, while LocalSAXDBASV and standaloneASV show only the standalone entry. For
                // example a SAXDB host gives visiSicherung Visible and visStandalone Collapsed.
                visiSicherung = Visibility.Visible;
                visStandalone = Visibility.Collapsed;
            }
            else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LocalSAXDBASV)
            {
                visiSicherung = Visibility.Collapsed;
                visStandalone = Visibility.Visible;
            }
            else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LocalSAXDBASVInventar)
            {
                visiSicherung = Visibility.Visible;
                visStandalone = Visibility.Collapsed;
            }
            else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.standaloneASV)
            {
                visiSicherung = Visibility.Collapsed;
                visStandalone = Visibility.Visible;
            }
            else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV)
            {
                visiSicherung = Visibility.Visible;
                visStandalone = Visibility.Visible;
            }
            else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASV)
            {
                visiSicherung = Visibility.Visible;
                visStandalone = Visibility.Collapsed;
            }
            else
            {
                visiSicherung = Visibility.Collapsed;
                visStandalone = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Overrides the ObservableObject hook with an empty body; the commands of this class are
        /// built on demand by the property getters below, so nothing has to be registered here.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
        }

        public void SetDataBaseconfig(ConfigurationDatabase configurationDatabase)
        {
            _configurationDatabase = configurationDatabase;
        }

        #endregion

        #region RelayCommand

        /// <summary>
        /// Each getter builds a new RelayCommand. Bindings therefore hold their own instance, and
        /// can-execute is re-evaluated by the command, not cached here.
        /// </summary>
        public ICommand cmdStartLizenz
        {
            get
            {
                // StartLizenz ignores the command parameter; canStartLizenz compares the user's
                // roles against the literal ident 3.
                return new RelayCommand((m) => this.StartLizenz(m),
                    (m) => this.canStartLizenz(m));
            }
        }

        public ICommand cmdStartHilfe
        {
            get
            {
                // canStartHilfe always returns true, so help is available even with no user logged
                // in.
                return new RelayCommand((m) => this.StartHilfe(m),
                    (m) => this.canStartHilfe(m));
            }
        }

        public ICommand cmdStartHilfeOnline
        {
            get
            {
                // The online help entry is likewise always enabled through canStartHilfeOL.
                return new RelayCommand((m) => this.StartHilfeOL(m),
                    (m) => this.canStartHilfeOL(m));
            }
        }

        public ICommand PersonAufPersonCommand
        {
            get
            {
                // canStartDialogPersonPerson returns true unconditionally, so the person-to-person
                // dialog is offered to every user, logged in or not.
                return new RelayCommand((m) => this.StartDialogPersonPerson(m),
                    (m) => this.canStartDialogPersonPerson(m));
            }
        }

        public ICommand cmdRestoreFull
        {
            get
            {
                // Folder restore that appends to existing data; cmdRestoreFull2 below raises the
                // database-based restore instead. Both require the ADMIN role.
                return new RelayCommand((m) => this.RestoreFull(m), (m) => this.canRestoreFull(m));
            }
        }

        public ICommand cmdRestoreFull2
        {
            get
            {
                // Needs no folder choice: RestoreFull2 raises its event immediately with an empty
                // string as sender.
                return new RelayCommand((m) => this.RestoreFull2(m), (m) => this.canRestoreFull2(m));
            }
        }


        public ICommand cmdSicherung
        {
            get
            {
                // cmdSicherung and cmdSicherungASV share canSicherung (ADMIN), yet the second one
                // runs SicherungASV, which restores from a folder and replaces existing data
                // rather than writing a backup.
                return new RelayCommand((m) => this.Sicherung(m), (m) => this.canSicherung(m));
            }
        }

        public ICommand cmdSicherungASV
        {
            get
            {
                return new RelayCommand((m) => this.SicherungASV(m), (m) => this.canSicherung(m));
            }
        }

        /// <summary>
        /// Restore that replaces existing data, as the dialog text says. The folder is passed as
        /// the event sender. The application is closed even when the user cancels or picks no
        /// existing folder.
        /// </summary>
        private void SicherungASV(object obj)
        {
            FolderBrowserDialog folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            folderBrowserDialog1.Description = "Bitte den Ordner Ihrer Datensicherung auswählen!\n Bestehende Daten werden gelöscht.";
            // With ShowNewFolderButton off, the user can only pick a folder that already exists,
            // which fits a restore source.
            folderBrowserDialog1.ShowNewFolderButton = false;

            // The return value of ShowDialog is not read; the branch below decides only from
            // SelectedPath.
            folderBrowserDialog1.ShowDialog();
            // SelectedPath is empty after a cancel, so Directory.Exists is false and no restore is
            // raised.
            if (Directory.Exists(folderBrowserDialog1.SelectedPath))
            {
                if (eveRestoreFullDBASV != null)
                {
                    eveRestoreFullDBASV(folderBrowserDialog1.SelectedPath, new EventArgs());
                }
            }
            // Runs after the restore handlers have returned, because events are invoked
            // synchronously. Unlike the other close calls it passes this view model as sender
            // instead of the command parameter.
            if (eveCloseInventory != null)
            {
                eveCloseInventory(this, null);
            }
        }

        public ICommand cmdRestoreBestand
        {
            get
            {
                return new RelayCommand((m) => this.RestoreBestand(m), (m) => this.canRestoreBestand(m));
            }
        }

        public ICommand cmdASVSync
        {
            get
            {
                // Needs only ADMIN; the host program is checked later inside ASVSync, so on an
                // unsupported host the entry is enabled but merely shows a message.
                return new RelayCommand((m) => this.ASVSync(m), (m) => this.canASVSync(m));
            }
        }

        public ICommand cmdASVBasis
        {
            get
            {
                // Same ADMIN gate as cmdASVSync; ASVBasis itself rejects hosts other than
                // LocalSAXDBASVInventar, LokalASV and standaloneASV.
                return new RelayCommand((m) => this.ASVBasis(m), (m) => this.canASVBasis(m));
            }
        }

        public ICommand cmdAtlantisBasis
        {
            get
            {
                // Both Atlantis commands reuse canASVBasis and so share its ADMIN check. Unlike
                // ASVBasis, the Atlantis methods do not look at the host program at all.
                return new RelayCommand((m) => this.AtlantisBasis(m), (m) => this.canASVBasis(m));
            }
        }
        public ICommand cmdAtlantisSchueler
        {
            get
            {
                return new RelayCommand((m) => this.AtlantisSchueler(m), (m) => this.canASVBasis(m));
            }
        }


        public ICommand cmdSKBasis
        {
            get
            {
                // All school-register and ASV sync commands below use canAssBasis (ADMIN); each
                // method then checks the host program itself and shows a message or does nothing
                // on others.
                return new RelayCommand((m) => this.SKBasis(m), (m) => this.canAssBasis(m));
            }
        }

        public ICommand cmdAssSync
        {
            get
            {
                return new RelayCommand((m) => this.AssSync(m), (m) => this.canAssBasis(m));
            }
        }

        public ICommand cmdAssSyncSaxSVS
        {
            get
            {
                return new RelayCommand((m) => this.AssSyncSaxSVS(m), (m) => this.canAssBasis(m));
            }
        }

        public ICommand cmdAssSyncSaxSVSmini
        {
            get
            {
                return new RelayCommand((m) => this.AssSyncSaxSVSmini(m), (m) => this.canAssBasis(m));
            }
        }


        public ICommand cmdAssBasis
        {
            get
            {
                return new RelayCommand((m) => this.AssBasis(m), (m) => this.canAssBasis(m));
            }
        }

        public ICommand cmdImpExcel
        {
            get
            {
                return new RelayCommand((m) => this.ImpExcel(m), (m) => this.canImpExcel(m));
            }
        }

        public ICommand cmdDatenbank
        {
            get
            {
                // Gated by enuRoles.allowDatenbank, a different enum from the users.ebenen values
                // several other checks use.
                return new RelayCommand((m) => this.Datenbank(m), (m) => this.canDatenbank(m));
            }
        }

        public ICommand cmdOptionen
        {
            get
            {
                return new RelayCommand((m) => this.Optionen(m), (m) => this.canOptionen(m));
            }
        }

        public ICommand cmdCloseApp
        {
            get
            {
                // Always enabled; CloseApp only raises eveCloseInventory, and the subscriber
                // decides how the program ends.
                return new RelayCommand((m) => this.CloseApp(m), (m) => this.canCloseApp(m));
            }
        }




        public ICommand InventurCommand
        {
            get
            {
                return new RelayCommand((m) => this.StartInventurView(m), (m) => this.canStartInventurView(m));
            }
        }




        public ICommand ShowInfoCommand
        {
            get
            {
                // Given no can-execute delegate, so whether the entry is enabled is left to
                // RelayCommand's single-argument constructor.
                return new RelayCommand((m) => this.ShowInfoDlg(m));
            }
        }

        public ICommand ReloadLMCommand
        {
            get
            {
                // Also created without a can-execute delegate; ReloadLernmittel needs no role.
                return new RelayCommand((m) => this.ReloadLernmittel(m));
            }
        }

        /// <summary>
        /// Resolves BestandVM from the container and tells it to reload its list of learning
        /// materials.
        /// </summary>
        private void ReloadLernmittel(object obj)
        {
            // The refresh reaches the list on screen only if the container returns the same
            // BestandVM instance the view is bound to, which depends on how BestandVM is
            // registered.
            var b = _container.Resolve<BestandVM>();
            b.RefreshListLernmittel();
        }



        public ICommand UpdateLernmittelPreiseCommand
        {
            get
            {
                // Enabled through canExecUpdateLMPreise, which requires
                // users.ebenen.allowPreisUpdate among the user's roles.
                return new RelayCommand((m) => this.ExecUpdateLMPreise(m), (m) => this.canExecUpdateLMPreise(m));
            }
        }

        public ICommand MobilPhoneCommand
        {
            get
            {
                // Export and import of the mobile-phone data are plain event raisers without
                // can-execute delegates.
                return new RelayCommand((m) => this.ExecMobilPhoneExport(m));
            }
        }

        public ICommand MobilPhoneImportCommand
        {
            get
            {
                return new RelayCommand((m) => this.ExecMobilPhoneImport(m));
            }
        }

        public ICommand SVPLernmittelImportierenCommand
        {
            get
            {
                // Built like the other commands, but canSVPLernmittelImportieren keeps it
                // disabled.
                return new RelayCommand((m) => this.SVPLernmittelImportieren(m), (m) => this.canSVPLernmittelImportieren(m));
            }
        }


        /// <summary>
        /// Always false, so the Sax list import stays disabled in the menu whatever roles the user
        /// has.
        /// </summary>
        private bool canSVPLernmittelImportieren(object obj)
        {
            return false;
        }

        private void SVPLernmittelImportieren(object obj)
        {
            if (eveSVPLernmittelImportieren != null)
            {
                eveSVPLernmittelImportieren(null, EventArgs.Empty);
            }
        }

        private bool canStartDialogPersonPerson(object obj)
        {
            // Returns true unconditionally, without consulting the user's roles.
            return true;
        }

        private void StartDialogPersonPerson(object obj)
        {
            if (evePersonAufPerson != null)
            {
                evePersonAufPerson(null, EventArgs.Empty);
            }
        }

        private void ExecMobilPhoneImport(object obj)
        {
            if (eveMobilPhoneImport != null)
            {
                eveMobilPhoneImport(null, EventArgs.Empty);
            }
        }

        private void ExecMobilPhoneExport(object obj)
        {
            if (eveMobilPhoneExport != null)
            {
                eveMobilPhoneExport(null, EventArgs.Empty);
            }
        }
        private void ExecUpdateLMPreise(object obj)
        {
            if (eveShowBestandUpdate != null)
            {
                // Unlike the mobile-phone events, this one passes this view model as sender.
                eveShowBestandUpdate(this, EventArgs.Empty);
            }
        }
        private bool canExecUpdateLMPreise(object obj)
        {
            // Enabled only if the current user has a role with roleident 20. With no logged-in
            // user the ?. yields null, the comparison is false and the command stays disabled. The
            // other can-methods follow the same pattern with their own roleident.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowPreisUpdate).FirstOrDefault() != null;
        }

        private void ShowInfoDlg(object obj)
        {
            // Shown modally with ShowDialog, so the menu stays blocked until the info window is
            // closed; a new window is created on every click.
            var d = new SplashView2();
            d.ShowDialog();
        }

        private bool canStartInventurView(object obj)
        {
            // Where followed by FirstOrDefault succeeds as soon as any one of the user's roles has
            // the allowInventur ident, so extra roles do not matter.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowInventur).FirstOrDefault() != null;
        }

        private void StartInventurView(object obj)
        {
            if (eveShowInventur != null)
            {
                eveShowInventur(this, EventArgs.Empty);
            }
        }
        public ICommand cmdISBNSuchlauf
        {
            get
            {
                // Requires users.ebenen.allowISBN; ExecISBNSuchlauf only raises eveIsbnSuchlauf.
                return new RelayCommand((m) => this.ExecISBNSuchlauf(m), (m) => this.canExecISBNSuchlauf(m));
            }
        }

        private void Optionen(object o)
        {
            // A null sender argument is passed through unchanged, together with null event args.
            eveShowOptionen?.Invoke(o, null);
        }

        private bool canOptionen(object o)
        {
            // Uses enuRoles.allowOptionen rather than the users.ebenen enum, cast to int for the
            // comparison with roleident.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == (int)enuRoles.allowOptionen).FirstOrDefault() != null;
        }

        private void CloseApp(object o)
        {
            if (eveCloseInventory != null)
            {
                // The sender is whatever CommandParameter the menu binds, and null when none is
                // set.
                eveCloseInventory(o, null);
            }
        }

        private bool canCloseApp(object o)
        {
            return true;
        }

        private void Datenbank(object o)
        {
            if (eveShowDBConfig != null)
            {
                // Sender is the command parameter and the args are null, matching Optionen.
                eveShowDBConfig(o, null);
            }
        }

        private bool canDatenbank(object o)
        {
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == (int)enuRoles.allowDatenbank).FirstOrDefault() != null;
        }

        private void ImpExcel(object o)
        {

        }

        private bool canImpExcel(object o)
        {
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }




        /// <summary>
        /// Register import for LokalASV only. Pupils come first, then optionally books. Other hosts
        /// do nothing and show no message.
        /// </summary>
        private void SKBasis(object o)
        {
            // Resolved before the try so that the catch block can report failures through it.
            IDialogService dService = _container.Resolve<IDialogService>();
            try
            {

                DataServiceSax dbDriver = (DataServiceSax)_container.Resolve<IDataService>();
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV)
                {
                    // GetDatasetOutofExcel returns null after a cancel, which leads to the "no
                    // data" message in the else branch below.
                    DataSet datas = GetDatasetOutofExcel("Schulkartei - SKBuch.xls angeben!");
                    if (datas != null)
                    {
                        helpers.ReplaceColumnFirstRowProblem(ref datas);
                        // On a failed check the validator has already shown its single message;
                        // nothing further happens and the program stays open.
                        if (CheckValidExcelSchuelerSKBuch(datas))
                        {
                            IPersonenService dbIP = _container.Resolve<IPersonenService>();
                            // For a register sheet with ZUNAME_S, VORNAME_S, Klasse and Barcode
                            // this yields Name, Vorname, Klassenid and Id before the table goes to
                            // SchuelerImportToDBBasis.
                            RenameDataColumns(datas);
                            dbIP.SchuelerImportToDBBasis(datas.Tables[0]);

                            IDialogService service = _container.Resolve<IDialogService>();
                            // Only a Yes answer leads to the book file; No skips straight to the
                            // restart message.
                            if (service.ShowMessage("Mit Lernmitteln fortfahren?", "Personen Import abgeschlossen!", DialogButton.YesNo, DialogImage.Information) == DialogResponse.Yes)
                            {
                                try
                                {
                                    // A cancel here yields null, the header step then throws, and
                                    // the catch only logs it. The pupils already imported stay.
                                    DataSet datas1 = GetDatasetOutofExcel("Schulkartei BUECHER.xls angeben!");
                                    helpers.ReplaceColumnFirstRowProblem(ref datas1);
                                    if (CheckValidExcelBestandSchulkartei(datas1))
                                    {
                                        // On the register book sheet only few renames apply;
                                        // "Titel" matches "titel" case-insensitively and so
                                        // becomes "titel1", while Barcode and BBARCODE are handled
                                        // right below.
                                        RenameDataColumnsAtlantisBestand(datas1);
                                        // The register's book barcode becomes the pupil key
                                        // "schid" and BBARCODE the copy key "EXID". This runs
                                        // after the Atlantis renames, which never touch these two
                                        // columns.
                                        if (datas1.Tables[0].Columns.Contains("Barcode"))
                                        {
                                            datas1.Tables[0].Columns["Barcode"].ColumnName = "schid";
                                        }
                                        if (datas1.Tables[0].Columns.Contains("BBARCODE"))
                                        {
                                            datas1.Tables[0].Columns["BBARCODE"].ColumnName = "EXID";
                                        }
                                        // Uses the SK variant of the stock import, which gets the
                                        // schid and EXID columns produced just above.
                                        dbIP.BestandImportToDBBasisSK(datas1.Tables[0]);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log.Error(ex);
                                }
                            }
                            // Reached whether or not the book step succeeded, so the user is
                            // always told to restart after the pupils went in.
                            service.ShowMessage("Programm wird beendet, bitte neu starten.", "Schulkartei-Import Basis abgeschlossen!", DialogButton.OK, DialogImage.Information);

                            // The close is raised even when the book step failed, so the user must
                            // restart after any pupil import from the register.
                            if (eveCloseInventory != null)
                            {
                                eveCloseInventory(o, null);
                            }
                        }
                    }
                    else
                    {
                        // Reached only for a cancelled or empty pupil file on LokalASV; other
                        // hosts see nothing.
                        dService.ShowMessage("Es wurden keine Daten gefunden.", "Keine Daten gefunden.", DialogButton.OK, DialogImage.Information);
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged first; the user then sees a fixed text rather than ex.Message, whatever
                // the cause.
                log.Error(ex);
                dService.ShowException("Das Excel-Tabellenblatt Tabelle1 konnte nicht gefunden werden.", DialogImage.Error);
            }
        }


        /// <summary>
        /// ASV import through the ImpAssWin dialog. With LocalSAXDBASV the dialog itself writes to
        /// the existing database. With LokalASV the dialog only produces XML files under
        /// m_USERAppPath\Tabellen, which are read here.
        /// </summary>
        private void AssBasis(object o)
        {
            try
            {
                var dbDriver = _container.Resolve<IDataService>();
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LocalSAXDBASV)
                {

                    ErrorManager err = new ErrorManager(false, "", "");
                    Plausibilitaet pl = new Plausibilitaet(null, err, null, null, null, "",
                        false, null, null, null);
                    // This cast requires the container's IDataService to be a DataService; any
                    // other type throws and ends in the catch below with the exception shown.
                    DataService dbService = (DataService)_container.Resolve<IDataService>();
                    global::InventoryDBLib.ImpAssWin imAs = new global::InventoryDBLib.ImpAssWin(helper.enumImpAssWin.importASVSax, dbService.b.db);
                    imAs.ShowDialog();
                    // Only an OK result closes the program; a cancelled dialog returns to the
                    // menu.
                    if (imAs.DialogResult == System.Windows.Forms.DialogResult.OK)
                    {
                        if (eveCloseInventory != null)
                        {
                            eveCloseInventory(o, null);
                        }
                    }
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV)
                {
                    IPersonenService dbIP = _container.Resolve<IPersonenService>();
                    DataService dbService = new DataService(new BaseDBData(null, null), null);
                    global::InventoryDBLib.ImpAssWin imAs = new global::InventoryDBLib.ImpAssWin(helper.enumImpAssWin.importASVSax, null);
                    imAs.ShowDialog();
                    if (imAs.DialogResult == System.Windows.Forms.DialogResult.OK)
                    {
                        DataSet dataSetSR = new DataSet();
                        // Each flag is set by the dialog. Pupils, stock and teachers are imported
                        // independently, and a fresh DataSet per file keeps the tables from
                        // mixing.
                        if (imAs.m_impSchueler)
                        {
                            // The path is built by plain concatenation, so m_USERAppPath must end
                            // with a directory separator for the file to be found in its Tabellen
                            // subfolder.
                            dataSetSR.ReadXml(imAs.m_USERAppPath + "Tabellen\\Schueler.xml");
                            // Tables[0] assumes the XML file holds at least one table. An empty
                            // file leaves no table and throws, which the outer catch reports.
                            dbIP.SchuelerImportToDBBasis(dataSetSR.Tables[0]);
                        }
                        if (imAs.m_impBestand)
                        {
                            dataSetSR = new DataSet();
                            dataSetSR.ReadXml(imAs.m_USERAppPath + "Tabellen\\BU_BESTA.xml");
                            // Each step writes on its own. If the teacher file fails after pupils
                            // and stock, the first two imports stay in place and the catch reports
                            // the error without the restart message.
                            dbIP.BestandImportToDBBasis(dataSetSR.Tables[0]);
                        }
                        if (imAs.m_impLehrer)
                        {
                            dataSetSR = new DataSet();
                            dataSetSR.ReadXml(imAs.m_USERAppPath + "Tabellen\\lehrer.xml");
                            dbIP.LehrerImportToDBBasis(dataSetSR.Tables[0]);
                        }

                        // Resolved fresh here; the restart message follows only when every
                        // selected step ran without an exception.
                        IDialogService dServiceOk = _container.Resolve<IDialogService>();
                        dServiceOk.ShowMessage("Programm wird beendet, bitte neu starten.", "Import abgeschlossen!", DialogButton.OK, DialogImage.Information);

                        if (eveCloseInventory != null)
                        {
                            eveCloseInventory(o, null);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                IDialogService dService = _container.Resolve<IDialogService>();
                // Unlike SKBasis and ASVBasis, the actual exception is passed to ShowException, so
                // the user sees its details.
                dService.ShowException(ex, DialogImage.Error);
            }
        }

        private bool canAssBasis(object o)
        {
            // Same check as canASVBasis and the other ADMIN gates; UserRole.ADMIN is compared
            // directly, without the enum cast used by the role checks above.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }

        /// <summary>
        /// Sax SVS XML sync. The year groups offered are collected from the file before the user
        /// picks one.
        /// </summary>
        private void AssSyncSaxSVS(object o)
        {

            try
            {
                IDialogService dServiceM = _container.Resolve<IDialogService>();
                // Only LokalASV proceeds; every other host gets the database-version message in
                // the outer else.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV)
                {
                    IPersonenService dbIP = _container.Resolve<IPersonenService>();
                    DataSet datas;
                    DataSet datas1;
                    string fileName = string.Empty;

                    // The using block disposes the WinForms dialog however the branch is left,
                    // including the early return from the inner catch.
                    using (OpenFileDialog openFile = new OpenFileDialog())
                    {
                        // FilterIndex is one-based, so 2 preselects "All files" and non-XML files
                        // are listed as well.
                        openFile.InitialDirectory = "c:\\";
                        openFile.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*";
                        openFile.FilterIndex = 2;
                        openFile.CheckPathExists = true;

                        if (openFile.ShowDialog() == DialogResult.OK)
                        {
                            // Collects the ids offered to the user as year groups in the
                            // SaxSVSImport dialog.
                            List<string> Jahrgaenge = new List<string>();
                            XmlDocument doc = new XmlDocument();
                            // With no resolver, external DTDs and entities in the chosen file are
                            // never fetched.
                            doc.XmlResolver = null;
                            // Load sits outside the inner try, so malformed XML throws to the
                            // outer catch and shows the exception dialog instead of the "file does
                            // not fit" message.
                            doc.Load(openFile.FileName);
                            try
                            {
                                // A file without "schuelerindex" makes SelectSingleNode return
                                // null. The foreach then throws, the catch turns that into the
                                // "file does not fit" message, and the method returns before any
                                // data changes.
                                foreach (XmlElement item in doc.DocumentElement.SelectSingleNode("schuelerindex"))
                                {
                                    // Each foreach casts every child node to XmlElement, so a
                                    // comment or other non-element node at any of these levels
                                    // throws and also ends in the "does not fit" message.
                                    foreach (XmlElement ele in item)
                                    {
                                        var att = ele.GetAttribute("name");
                                        if (!string.IsNullOrEmpty(att))
                                        {
                                            // The name is compared with ==, so only this exact
                                            // spelling counts; a file without such an element
                                            // yields an empty year-group list.
                                            if (att == "Schülerfunktionen")
                                            {
                                                foreach (XmlElement ele1 in ele)
                                                {
                                                    string att3 = ele1.GetAttribute("id");
                                                    // Ids are collected without duplicates. An element
                                                    // without "id" contributes an empty string, which is
                                                    // then listed as an entry.
                                                    if (!Jahrgaenge.Contains(att3))
                                                    {
                                                        Jahrgaenge.Add(att3);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception)
                            {
                                dServiceM.ShowMessage("Die xml-Datei passt nicht zum gewählten Import.", "Kein Importmodul verfügbar!", DialogButton.OK, DialogImage.Information);
                                return;
                            }


                            // Dialog and view model are created directly rather than resolved from
                            // the container, and the view model is assigned as DataContext before
                            // showing.
                            SaxSVSImport dlgimport = new SaxSVSImport();
                            SaxSVSImportVM vm = new SaxSVSImportVM();
                            // Sorted as strings, so for example "10" sorts before "5".
                            vm.Jahrgange = Jahrgaenge.OrderBy(q => q).ToList();
                            dlgimport.DataContext = vm;
                            dlgimport.ShowDialog();
                            // A WPF window closed without an answer reports false after
                            // ShowDialog, so the cast succeeds and a plain close skips the sync.
                            if ((bool)dlgimport.DialogResult)
                            {
                                // The whole file name and the chosen year group go to the service;
                                // the file is read again there, not reused from doc.
                                dbIP.SchuelerUpdateToDBSyncSaxSVS(openFile.FileName, vm.SelectedJahrgang);
                                dServiceM.ShowMessage("Programm wird beendet, bitte neu starten.", "Import abgeschlossen!", DialogButton.OK, DialogImage.Information);

                                if (eveCloseInventory != null)
                                {
                                    eveCloseInventory(o, null);
                                }
                            }

                        }
                        else
                        {
                            // Shown when the file dialog is cancelled, although the text speaks of
                            // the database version.
                            dServiceM.ShowMessage("Die Datenbankversion passt nicht zum gewählten Import.", "Kein Importmodul verfügbar!", DialogButton.OK, DialogImage.Information);
                        }

                    }

                }
                else
                {
                    dServiceM.ShowMessage("Die Datenbankversion passt nicht zum gewählten Import.", "Kein Importmodul verfügbar!", DialogButton.OK, DialogImage.Information);
                }

            }
            catch (Exception e)
            {
                log.Error(e);
                IDialogService dService = _container.Resolve<IDialogService>();
                dService.ShowException(e, DialogImage.Error);
            }
        }


        /// <summary>
        /// Same as AssSyncSaxSVS but without the year-group choice. The whole file goes to
        /// SchuelerUpdateToDBSyncSaxSVSmini.
        /// </summary>
        private void AssSyncSaxSVSmini(object o)
        {
            try
            {
                IDialogService dServiceM = _container.Resolve<IDialogService>();

                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV)
                {
                    IPersonenService dbIP = _container.Resolve<IPersonenService>();
                    DataSet datas;
                    DataSet datas1;
                    string fileName = string.Empty;

                    // Same dialog setup as AssSyncSaxSVS. The file is not opened here at all, so
                    // any structure check is up to SchuelerUpdateToDBSyncSaxSVSmini.
                    using (OpenFileDialog openFile = new OpenFileDialog())
                    {
                        openFile.InitialDirectory = "c:\\";
                        openFile.Filter = "xml files (*.xml)|*.xml|All files (*.*)|*.*";
                        openFile.FilterIndex = 2;
                        openFile.CheckPathExists = true;

                        if (openFile.ShowDialog() == DialogResult.OK)
                        {

                            // An exception from the service skips the restart message and the
                            // close, and is reported by the catch below.
                            dbIP.SchuelerUpdateToDBSyncSaxSVSmini(openFile.FileName);
                            dServiceM.ShowMessage("Programm wird beendet, bitte neu starten.", "Import abgeschlossen!", DialogButton.OK, DialogImage.Information);

                            if (eveCloseInventory != null)
                            {
                                eveCloseInventory(o, null);
                            }
                        }
                        else
                        {
                            // A cancelled file dialog gets the database-version text, the same one
                            // used for unsupported hosts.
                            dServiceM.ShowMessage("Die Datenbankversion passt nicht zum gewählten Import.", "Kein Importmodul verfügbar!", DialogButton.OK, DialogImage.Information);
                        }

                    }

                }
                else
                {
                    dServiceM.ShowMessage("Die Datenbankversion passt nicht zum gewählten Import.", "Kein Importmodul verfügbar!", DialogButton.OK, DialogImage.Information);
                }

            }
            catch (Exception e)
            {
                log.Error(e);
                IDialogService dService = _container.Resolve<IDialogService>();
                dService.ShowException(e, DialogImage.Error);
            }

        }




        /// <summary>
        /// Pupil sync through ImpAssWin. On LokalASV the XSD is read before the XML so the columns
        /// get the schema's types instead of plain strings.
        /// </summary>
        private void AssSync(object o)
        {
            try
            {
                IDialogService dServiceM = _container.Resolve<IDialogService>();
                // In this branch ImpAssWin gets the open database and does the sync itself;
                // nothing is read from XML files here.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LocalSAXDBASV)
                {
                    DataService dbService = (DataService)_container.Resolve<IDataService>();
                    global::InventoryDBLib.ImpAssWin imAs = new global::InventoryDBLib.ImpAssWin(helper.enumImpAssWin.importASV, dbService.b.db);
                    imAs.ShowDialog();
                    // Unlike the LokalASV branch, this closes without checking the dialog result,
                    // so a cancel also closes.
                    if (eveCloseInventory != null)
                    {
                        eveCloseInventory(o, null);
                    }
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV)
                {
                    IPersonenService dbIP = _container.Resolve<IPersonenService>();
                    DataService dbService = new DataService(new BaseDBData(null, null), null);
                    global::InventoryDBLib.ImpAssWin imAs = new global::InventoryDBLib.ImpAssWin(helper.enumImpAssWin.importASV, null);
                    imAs.ShowDialog();
                    if (imAs.DialogResult == System.Windows.Forms.DialogResult.OK)
                    {
                        DataSet dataSetSR = new DataSet();
                        // Both files must exist; a missing XSD or XML throws, and the catch below
                        // reports it without closing the program.
                        dataSetSR.ReadXmlSchema(imAs.m_USERAppPath + "Tabellen\\Schueler.xsd");
                        dataSetSR.ReadXml(imAs.m_USERAppPath + "Tabellen\\Schueler.xml");
                        // With the schema loaded first, the table layout, including which table is
                        // Tables[0], comes from the XSD rather than from the XML content.
                        dbIP.SchuelerUpdateToDBSync(dataSetSR.Tables[0]);
                        dServiceM.ShowMessage("Programm wird beendet, bitte neu starten.", "Import abgeschlossen!", DialogButton.OK, DialogImage.Information);
                        if (eveCloseInventory != null)
                        {
                            eveCloseInventory(o, null);
                        }
                    }
                }
                else
                {
                    // Hosts other than LocalSAXDBASV and LokalASV reach this message.
                    dServiceM.ShowMessage("Die Datenbankversion passt nicht zum gewählten Import.", "Kein Importmodul verfügbar!", DialogButton.OK, DialogImage.Information);
                }

            }
            catch (Exception e)
            {
                log.Error(e);
                IDialogService dService = _container.Resolve<IDialogService>();
                dService.ShowException(e, DialogImage.Error);
            }
        }

        private bool canAssSync(object o)
        {
            // Evaluates the role check together with LokalASV only. This method is not used by any
            // command in this class; cmdAssSync uses canAssBasis.
            return ConfigurationDatabase.GetSVPrg() == HostProgramm.LocalSAXDBASVInventar
                                    || ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV 
                                        && _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }

        private void ASVBasisLehrer(object o)
        {
            DataServiceSax dbDriver = (DataServiceSax)_container.Resolve<IDataService>();
            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV)
            {
                DataSet datas = GetDatasetOutofExcel("Lehrerdaten angeben");


            }
        }

        /// <summary>
        /// Initial pupil import, then an optional teacher import. Allowed only for the three local
        /// or standalone hosts. It ends with eveRestartInventory, while the other imports raise
        /// eveCloseInventory.
        /// </summary>
        private void ASVBasis(object o)
        {
            // Resolved before the try so the catch can use it.
            IDialogService dService = _container.Resolve<IDialogService>();
            try
            {

                // Three hosts are accepted; any other gets the wrong-database message in the else
                // branch.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.LocalSAXDBASVInventar
                    || ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV
                    || ConfigurationDatabase.GetSVPrg() == HostProgramm.standaloneASV)
                {

                    // The cast requires the registered IDataService to be a DataServiceSax; any
                    // other type throws InvalidCastException, which ends in the catch below.
                    DataServiceSax dbDriver = (DataServiceSax)_container.Resolve<IDataService>();
                    DataSet datas = GetDatasetOutofExcel("Schülerdaten angeben!");
                    if (datas != null)
                    {
                        // Fixes the header row before CheckValidExcelSchueler looks at column
                        // names. A null dataset was already excluded.
                        InventoryBibliothek.helpers.ReplaceColumnFirstRowProblem(ref datas);
                        if (CheckValidExcelSchueler(datas))
                        {
                            IPersonenService dbIP = _container.Resolve<IPersonenService>();
                            // For example a sheet with Vornamen, Familienname and Klasse ends up
                            // with Vorname, Name and Klassenid.
                            RenameDataColumns(datas);
                            dbIP.SchuelerImportToDBBasis(datas.Tables[0]);

                            IDialogService service = _container.Resolve<IDialogService>();
                            if (service.ShowMessage("Mit Lehrern fortfahren?", "Schüler Import abgeschlossen!", DialogButton.YesNo, DialogImage.Information) == DialogResponse.Yes)
                            {
                                try
                                {
                                    // A cancel returns null here, and at the latest
                                    // CheckValidExcelLehrer's Tables access throws; the inner
                                    // catch only logs it and the restart message still follows.
                                    DataSet datas1 = GetDatasetOutofExcel("Lehrerdaten angeben!");
                                    helpers.ReplaceColumnFirstRowProblem(ref datas1);
                                    if (CheckValidExcelLehrer(datas1))
                                    {
                                        // Teachers are imported without any column renaming, so
                                        // LehrerImportToDBBasis gets the sheet's own header names.
                                        dbIP.LehrerImportToDBBasis(datas1.Tables[0]);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log.Error(ex);

                                }
                            }
                            service.ShowMessage("Programm wird beendet, bitte neu starten.", "ASV-Import Basis abgeschlossen!", DialogButton.OK, DialogImage.Information);


                            if (eveRestartInventory != null)
                            {
                                eveRestartInventory(o, null);
                            }
                        }
                    }
                    else
                    {
                        // Shown when the pupil file dialog was cancelled; nothing has been changed
                        // at this point.
                        dService.ShowMessage("Es wurden keine Daten gefunden.", "Keine Daten gefunden.", DialogButton.OK, DialogImage.Information);
                    }
                }
                else
                {
                    dService.ShowMessage("Die können keine Schüler in die aktuelle Datenbank importieren.\nNutzen Sie localDB oder Standalone.", "Falsche Datenbank ausgewählt", DialogButton.OK, DialogImage.Information);
                }

            }
            catch (Exception ex)
            {
                log.Error(ex);
                // Every exception lands here, so this sheet-name text is shown for any failure,
                // not only a missing sheet.
                dService.ShowException("Das Excel-Tabellenblatt Tabelle1 konnte nicht gefunden werden.", DialogImage.Error);
            }
        }

        /// <summary>
        /// Atlantis stock import. Its success path closes the application, and the user must
        /// restart.
        /// </summary>
        private void AtlantisBasis(object o)
        {
            IDialogService dService = _container.Resolve<IDialogService>();
            try
            {

                // No host check and no role check beyond the command's ADMIN gate; the file choice
                // is the first step.
                DataSet datas = GetDatasetOutofExcel("Bestandsdaten angeben!");
                if (datas != null)
                {
                    helpers.ReplaceColumnFirstRowProblem(ref datas);
                    // Because each level also accepts a pupil-sheet column, a sheet with pupil
                    // headers passes here as well and reaches the stock import.
                    if (CheckValidExcelBestandAtlantis(datas))
                    {
                        IPersonenService dbIP = _container.Resolve<IPersonenService>();
                        // Renames to titel1, titel2, ISBN, Preis, datausg, Verlag, id, Bemerkungen
                        // and fach, as far as the source columns exist.
                        RenameDataColumnsAtlantisBestand(datas);
                        dbIP.BestandImportToDBBasis(datas.Tables[0]);


                        IDialogService service = _container.Resolve<IDialogService>();

                        service.ShowMessage("Programm wird beendet, bitte neu starten.", "Atlantis-Import Basis abgeschlossen!", DialogButton.OK, DialogImage.Information);



                        if (eveCloseInventory != null)
                        {
                            eveCloseInventory(o, null);
                        }
                    }
                }
                else
                {
                    dService.ShowMessage("Es wurden keine Daten gefunden.", "Keine Daten gefunden.", DialogButton.OK, DialogImage.Information);

                }

            }
            catch (Exception ex)
            {
                log.Error(ex);
                // Shows only ex.Message, so the user sees the text of the exception but not its
                // type.
                dService.ShowException(ex.Message, DialogImage.Error);
            }
        }



        /// <summary>
        /// Atlantis copy/loan import. Errors in the inner block are shown and swallowed, so the
        /// restart message and the close follow even after a failed import or a cancel.
        /// </summary>
        private void AtlantisSchueler(object o)
        {
            IDialogService dService = _container.Resolve<IDialogService>();
            try
            {
                IPersonenService dbIP = _container.Resolve<IPersonenService>();
                // A second resolve of IDialogService; the inner catch reports through dService and
                // the restart message goes through service.
                IDialogService service = _container.Resolve<IDialogService>();

                try
                {
                    DataSet datas1 = GetDatasetOutofExcel("Schülerdaten angeben!");
                    if (datas1 != null)
                    {
                        helpers.ReplaceColumnFirstRowProblem(ref datas1);
                        // On a failed check the validator shows its message, the import is skipped
                        // and the restart message still follows.
                        if (CheckValidExcelAtlantisKlasseSchueler(datas1))
                        {
                            // Renaming happens only after validation, because the checks look for
                            // the raw Atlantis names.
                            RenameDataColumnsAtlantisExemplar(datas1);


                            dbIP.KlasseSchImportToDBBasis(datas1.Tables[0]);
                        }
                    }

                }
                catch (Exception ex)
                {
                    log.Error(ex);
                    // Shown as a message box with the exception text; execution then continues to
                    // the restart message.
                    dService.ShowMessage(ex.Message, "Fehler aufgetreten", DialogButton.OK, DialogImage.Error);
                }

                service.ShowMessage("Programm wird beendet, bitte neu starten.", "Atlantis-Import Basis abgeschlossen!", DialogButton.OK, DialogImage.Information);



                if (eveCloseInventory != null)
                {
                    eveCloseInventory(o, null);
                }

            }
            catch (Exception ex)
            {
                log.Error(ex);
                dService.ShowException(ex.Message, DialogImage.Error);
            }
        }






        /// <summary>
        /// Each level accepts either an Atlantis stock column or the matching pupil-sheet column.
        /// For example "titel" or "Vorname" passes the first check. The error texts name the pupil
        /// columns, so a stock sheet lacking "ar_id" reports a missing "Name". Returns false after
        /// showing exactly one message.
        /// </summary>
        private bool CheckValidExcelBestandAtlantis(DataSet datas)
        {
            IDialogService dialogService = _container.Resolve<IDialogService>();
            // All checks read Tables[0] directly; a null DataSet or one without any table throws
            // here instead of showing a message.
            if (datas.Tables[0].Columns.Contains("titel") || datas.Tables[0].Columns.Contains("Vorname"))
            {
                if (datas.Tables[0].Columns.Contains("ar_id") || datas.Tables[0].Columns.Contains("Name"))
                {
                    if (datas.Tables[0].Columns.Contains("isbn_nummer") || datas.Tables[0].Columns.Contains("Geschlecht (männlich/weiblich)"))
                    {
                        if (datas.Tables[0].Columns.Contains("ek_schueler") || datas.Tables[0].Columns.Contains("Klassenid"))
                        {
                            if (datas.Tables[0].Columns.Contains("anz_verfuegbar") || datas.Tables[0].Columns.Contains("Schuelerid"))
                            {
                                return true;
                            }
                            else
                            {
                                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: id ->(Schüler)", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                            }
                        }
                        else
                        {
                            dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Klasse", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                        }
                    }
                    else
                    {
                        dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Geschlecht", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                    }
                }
                else
                {
                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Name", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                }
            }
            else
            {
                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Vornamen", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
            }
            return false;
        }

        /// <summary>
        /// Maps the spellings used by the different exports onto the column names that
        /// IPersonenService expects. Several source names share one target ("Vorname", "Name"). If
        /// a sheet has two columns of the same group, the second rename throws
        /// DuplicateNameException, so each group may appear at most once.
        /// </summary>
        private static void RenameDataColumns(DataSet datas)
        {
            // Worked example: a sheet with VORNAME_S, ZUNAME_S, Klasse and Barcode comes out with
            // Vorname, Name, Klassenid and Id.
            if (datas.Tables[0].Columns.Contains("VORNAME_S"))
            {
                datas.Tables[0].Columns["VORNAME_S"].ColumnName = "Vorname";
            }
            if (datas.Tables[0].Columns.Contains("Vornamen"))
            {
                datas.Tables[0].Columns["Vornamen"].ColumnName = "Vorname";
            }
            if (datas.Tables[0].Columns.Contains("Rufname"))
            {
                datas.Tables[0].Columns["Rufname"].ColumnName = "Vorname";
            }
            if (datas.Tables[0].Columns.Contains("Familienname"))
            {
                datas.Tables[0].Columns["Familienname"].ColumnName = "Name";
            }
            if (datas.Tables[0].Columns.Contains("Nachname"))
            {
                datas.Tables[0].Columns["Nachname"].ColumnName = "Name";
            }
            if (datas.Tables[0].Columns.Contains("ZUNAME_S"))
            {
                datas.Tables[0].Columns["ZUNAME_S"].ColumnName = "Name";
            }

            // Only the long gender header is shortened; a column already called "Geschlecht" keeps
            // its name.
            if (datas.Tables[0].Columns.Contains("Geschlecht (männlich/weiblich)"))
            {
                datas.Tables[0].Columns["Geschlecht (männlich/weiblich)"].ColumnName = "Geschlecht";
            }


            // The "Klasse" and "Barcode" renames come last because CheckValidExcelSchueler and
            // CheckValidExcelSchuelerSKBuch look for the original names before this method runs.
            // Renaming first would make them reject the sheet.
            if (datas.Tables[0].Columns.Contains("Klasse"))
            {
                datas.Tables[0].Columns["Klasse"].ColumnName = "Klassenid";
            }
            if (datas.Tables[0].Columns.Contains("Barcode"))
            {
                // Contains and the indexer fall back to a case-insensitive match, so a header
                // "barcode" also becomes "Id".
                datas.Tables[0].Columns["Barcode"].ColumnName = "Id";
            }
        }
        /// <summary>
        /// The checks must run in this order: the first missing column decides which single message
        /// the user sees. "BBarcode" matches "BBARCODE" case-insensitively, and that is the
        /// spelling SKBasis renames afterwards.
        /// </summary>
        private bool CheckValidExcelBestandSchulkartei(DataSet datas)
        {
            IDialogService dialogService = _container.Resolve<IDialogService>();
            if (datas.Tables[0].Columns.Contains("Titel"))
            {
                if (datas.Tables[0].Columns.Contains("Barcode"))
                {
                    if (datas.Tables[0].Columns.Contains("BBarcode"))
                    {
                        if (datas.Tables[0].Columns.Contains("ISBN"))
                        {
                            // ENTLIEHEN and ZUSTAND are required but not renamed by SKBasis, so
                            // BestandImportToDBBasisSK receives them under these names.
                            if (datas.Tables[0].Columns.Contains("ENTLIEHEN"))
                            {
                                if (datas.Tables[0].Columns.Contains("ZUSTAND"))
                                {
                                    return true;
                                }
                                else
                                {
                                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: ZUSTAND", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                                }
                            }
                            else
                            {
                                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: ENTLIEHEN", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                            }
                        }
                        else
                        {
                            dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: ISBN", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                        }
                    }
                    else
                    {
                        dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: BBARCODE", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                    }
                }
                else
                {
                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Barcode", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                }
            }
            else
            {
                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Titel", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
            }
            return false;
        }
        /// <summary>
        /// Translates Atlantis stock columns to the inventory names. The same method also prepares
        /// the school-register book sheet in SKBasis, where most of these columns are absent and
        /// nothing happens for them.
        /// </summary>
        private static void RenameDataColumnsAtlantisBestand(DataSet datas)
        {
            // Worked example: an Atlantis sheet with titel, unter_titel, isbn_nummer and ar_id
            // comes out with titel1, titel2, ISBN and id.
            if (datas.Tables[0].Columns.Contains("titel"))
            {
                datas.Tables[0].Columns["titel"].ColumnName = "titel1";
            }
            if (datas.Tables[0].Columns.Contains("unter_titel"))
            {
                datas.Tables[0].Columns["unter_titel"].ColumnName = "titel2";
            }
            if (datas.Tables[0].Columns.Contains("isbn_nummer"))
            {
                datas.Tables[0].Columns["isbn_nummer"].ColumnName = "ISBN";
            }

            try
            {
                if (datas.Tables[0].Columns.Contains("PREIS_EURO"))
                {
                    // PREIS has to be renamed away before PREIS_EURO becomes "Preis".
                    // DataColumnCollection compares names case-insensitively, so "Preis" would
                    // clash with "PREIS" and throw DuplicateNameException. Any exception from
                    // either rename is swallowed, and the columns then keep whatever names they
                    // had reached.
                    datas.Tables[0].Columns["PREIS"].ColumnName = "Preis2";
                    datas.Tables[0].Columns["PREIS_EURO"].ColumnName = "Preis";
                }
            }
            catch (Exception)
            {
            }
            // ek_schueler also becomes "Preis". If PREIS_EURO was already renamed to "Preis"
            // above, this exact duplicate throws DuplicateNameException outside the try, and the
            // caller's catch reports it.
            if (datas.Tables[0].Columns.Contains("ek_schueler"))
            {
                datas.Tables[0].Columns["ek_schueler"].ColumnName = "Preis";
            }
            if (datas.Tables[0].Columns.Contains("RAUS0"))
            {
                datas.Tables[0].Columns["RAUS0"].ColumnName = "datausg";
            }
            if (datas.Tables[0].Columns.Contains("id_verlag"))
            {
                datas.Tables[0].Columns["id_verlag"].ColumnName = "Verlag";
            }
            if (datas.Tables[0].Columns.Contains("ar_id"))
            {
                // If the sheet passed validation through "Name" instead of ar_id, no "id" column
                // is produced here.
                datas.Tables[0].Columns["ar_id"].ColumnName = "id";
            }
            if (datas.Tables[0].Columns.Contains("zusatztext"))
            {
                datas.Tables[0].Columns["zusatztext"].ColumnName = "Bemerkungen";
            }
            if (datas.Tables[0].Columns.Contains("s_artikel_typ"))
            {
                datas.Tables[0].Columns["s_artikel_typ"].ColumnName = "fach";
            }
        }
        /// <summary>
        /// Translates the Atlantis copy/loan export to the names KlasseSchImportToDBBasis reads.
        /// Each rename only happens if the source column exists, so missing optional columns such
        /// as "autor_string" are tolerated.
        /// </summary>
        private static void RenameDataColumnsAtlantisExemplar(DataSet datas)
        {

            // Worked example: the validated headers stamm_ar_id, pu_id, barcode and le_id become
            // lmid, schid, exid and lehid.
            if (datas.Tables[0].Columns.Contains("stamm_ar_id"))
            {
                datas.Tables[0].Columns["stamm_ar_id"].ColumnName = "lmid";
            }
            if (datas.Tables[0].Columns.Contains("pu_id"))
            {
                datas.Tables[0].Columns["pu_id"].ColumnName = "schid";
            }
            if (datas.Tables[0].Columns.Contains("barcode"))
            {
                datas.Tables[0].Columns["barcode"].ColumnName = "exid";
            }
            if (datas.Tables[0].Columns.Contains("dat_ausleih_von"))
            {
                datas.Tables[0].Columns["dat_ausleih_von"].ColumnName = "datausleih";
            }
            if (datas.Tables[0].Columns.Contains("dat_ausleih_bis"))
            {
                datas.Tables[0].Columns["dat_ausleih_bis"].ColumnName = "datrueck";
            }
            // name_2 becomes schname, while name_1, which the validator requires, keeps its
            // original name.
            if (datas.Tables[0].Columns.Contains("name_2"))
            {
                datas.Tables[0].Columns["name_2"].ColumnName = "schname";
            }
            if (datas.Tables[0].Columns.Contains("ausleiher_lehrer_name"))
            {
                datas.Tables[0].Columns["ausleiher_lehrer_name"].ColumnName = "lehname";
            }
            if (datas.Tables[0].Columns.Contains("le_id"))
            {
                datas.Tables[0].Columns["le_id"].ColumnName = "lehid";
            }
            if (datas.Tables[0].Columns.Contains("schueler_klasse"))
            {
                datas.Tables[0].Columns["schueler_klasse"].ColumnName = "klasse";
            }
            if (datas.Tables[0].Columns.Contains("titel"))
            {
                datas.Tables[0].Columns["titel"].ColumnName = "titel1";
            }
            if (datas.Tables[0].Columns.Contains("unter_titel"))
            {
                datas.Tables[0].Columns["unter_titel"].ColumnName = "titel2";
            }
            if (datas.Tables[0].Columns.Contains("isbn_nummer"))
            {
                datas.Tables[0].Columns["isbn_nummer"].ColumnName = "ISBN";
            }
            // Unlike the stock variant, PREIS and PREIS_EURO are not touched here; ek_schueler is
            // the only source of "Preis".
            if (datas.Tables[0].Columns.Contains("ek_schueler"))
            {
                datas.Tables[0].Columns["ek_schueler"].ColumnName = "Preis";
            }
            if (datas.Tables[0].Columns.Contains("id_verlag"))
            {
                datas.Tables[0].Columns["id_verlag"].ColumnName = "Verlag";
            }
            if (datas.Tables[0].Columns.Contains("autor_string"))
            {
                datas.Tables[0].Columns["autor_string"].ColumnName = "Autor";
            }
            if (datas.Tables[0].Columns.Contains("zusatztext"))
            {
                datas.Tables[0].Columns["zusatztext"].ColumnName = "Bemerkungen";
            }
            if (datas.Tables[0].Columns.Contains("s_artikel_typ"))
            {
                datas.Tables[0].Columns["s_artikel_typ"].ColumnName = "fach";
            }
        }
        /// <summary>
        /// Register pupil-sheet check: ZUNAME_S, VORNAME_S, Barcode and Klasse must all be present.
        /// The first one missing decides the single message shown, and false is returned after it;
        /// a null DataSet throws.
        /// </summary>
        private bool CheckValidExcelSchuelerSKBuch(DataSet datas)
        {
            IDialogService dialogService = _container.Resolve<IDialogService>();
            // DataColumnCollection.Contains ignores case here, so "ZUNAME_s" also matches an
            // export header "ZUNAME_S". RenameDataColumns later maps "ZUNAME_S" to "Name".
            if (datas.Tables[0].Columns.Contains("ZUNAME_s"))
            {
                if (datas.Tables[0].Columns.Contains("Vorname_s"))
                {
                    if (datas.Tables[0].Columns.Contains("Barcode"))
                    {
                        if (datas.Tables[0].Columns.Contains("Klasse"))
                        {
                            return true;
                        }
                        else
                        {
                            dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Klasse", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                        }
                    }
                    else
                    {
                        dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Barcode", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                    }
                }
                else
                {
                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: VORNAME_S", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                }
            }
            else
            {
                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: ZUNAME_s", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
            }
            return false;
        }

        /// <summary>
        /// Null-safe, unlike the other validators. ASVBasis and ASVSync may pass a cancelled dialog
        /// result here. Each level accepts any of its spellings, and RenameDataColumns unifies them
        /// afterwards.
        /// </summary>
        private bool CheckValidExcelSchueler(DataSet datas)
        {
            IDialogService dialogService = _container.Resolve<IDialogService>();
            if (datas == null)
            {
                dialogService.ShowMessage("Keine Daten gefunden/erzeugt.", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                return false;
            }

            if (datas.Tables[0].Columns.Contains("Vornamen") || datas.Tables[0].Columns.Contains("Vorname"))
            {
                if (datas.Tables[0].Columns.Contains("Familienname") || datas.Tables[0].Columns.Contains("Name") || datas.Tables[0].Columns.Contains("Nachname"))
                {
                    if (datas.Tables[0].Columns.Contains("Klasse") || datas.Tables[0].Columns.Contains("Klassenid"))
                    {
                        // Example: Vornamen, Nachname, Klasse and Schuelerid passes; Vorname, Name
                        // and Klasse without any id column gets the "id ->(Schüler)" message.
                        if (datas.Tables[0].Columns.Contains("id") || datas.Tables[0].Columns.Contains("Schuelerid"))
                        {
                            return true;
                        }
                        else
                        {
                            dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: id ->(Schüler)", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                        }
                    }
                    else
                    {
                        dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Klasse", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                    }
                }
                else
                {
                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Name", "Fehler in Excel-Datei",DialogButton.OK, DialogImage.Information);
                }
            }
            else
            {
                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Vornamen","Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
            }
            return false;
        }

        /// <summary>
        /// Accepts lower- and mixed-case spellings. Because Contains ignores case, the extra
        /// variants match the same headers.
        /// </summary>
        private bool CheckValidExcelLehrer(DataSet datas)
        {
            // There is no null check here; a cancelled teacher dialog reaches Tables[0] and
            // throws, which the callers' inner catch only logs.
            IDialogService dialogService = _container.Resolve<IDialogService>();
            if (datas.Tables[0].Columns.Contains("Vornamen") || datas.Tables[0].Columns.Contains("Vorname")
                || datas.Tables[0].Columns.Contains("vorname"))
            {
                if (datas.Tables[0].Columns.Contains("Familienname") || datas.Tables[0].Columns.Contains("name")
                    || datas.Tables[0].Columns.Contains("Name") || datas.Tables[0].Columns.Contains("Nachname"))
                {
                    // The long gender header is accepted too, though no teacher import renames it
                    // before LehrerImportToDBBasis or LehrerImportToDBBasisSync.
                    if (datas.Tables[0].Columns.Contains("Geschlecht") || datas.Tables[0].Columns.Contains("Geschlecht (männlich/weiblich)"))
                    {
                        if (datas.Tables[0].Columns.Contains("id") || datas.Tables[0].Columns.Contains("Id")
                           || datas.Tables[0].Columns.Contains("ID") || datas.Tables[0].Columns.Contains("Lehrerid"))
                        {
                            return true;
                        }
                        else
                        {
                            dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: id ->(Lehrer)", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                        }
                    }
                    else
                    {
                        dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Geschlecht", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                    }
                }
                else
                {
                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Name", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
                }
            }
            else
            {
                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: Vornamen", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);
            }
            return false;
        }




        /// <summary>
        /// Validates the raw Atlantis copy/loan export before RenameDataColumnsAtlantisExemplar
        /// renames it. The column names here are therefore the pre-rename ones, for example "pu_id"
        /// rather than "schid".
        /// </summary>
        private bool CheckValidExcelAtlantisKlasseSchueler(DataSet datas)
        {
            // Nine nested checks; the first absent column produces the only message, and false is
            // returned afterwards.
            IDialogService dialogService = _container.Resolve<IDialogService>();


            if (datas.Tables[0].Columns.Contains("stamm_ar_id"))
            {
                if (datas.Tables[0].Columns.Contains("titel"))
                {
                    if (datas.Tables[0].Columns.Contains("unter_titel"))
                    {
                        if (datas.Tables[0].Columns.Contains("barcode"))
                        {
                            if (datas.Tables[0].Columns.Contains("le_id"))
                            {
                                if (datas.Tables[0].Columns.Contains("pu_id"))
                                {
                                    // anz_ausgeliehen, name_1 and medium_art_aufloesung are
                                    // required but never renamed, so KlasseSchImportToDBBasis
                                    // receives them under these names.
                                    if (datas.Tables[0].Columns.Contains("anz_ausgeliehen"))
                                    {
                                        if (datas.Tables[0].Columns.Contains("name_1"))
                                        {
                                            if (datas.Tables[0].Columns.Contains("medium_art_aufloesung"))
                                            {
                                                return true;
                                            }
                                            else
                                            {
                                                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: medium_art_aufloesung", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                                            }
                                        }
                                        else
                                        {
                                            dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: name_1", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                                        }
                                    }
                                    else
                                    {
                                        dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: anz_ausgeliehen", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                                    }
                                }
                                else
                                {
                                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: pu_id", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                                }
                            }
                            else
                            {
                                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: le_id", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                            }
                        }
                        else
                        {
                            dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: barcode", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                        }
                    }
                    else
                    {
                        dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: unter_titel", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                    }
                }
                else
                {
                    dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: titel", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

                }
            }
            else
            {
                dialogService.ShowMessage("Die Excel-Datei enthält keine Spalte: barcode_serie", "Fehler in Excel-Datei", DialogButton.OK, DialogImage.Information);

            }
            return false;

        }

        /// <summary>
        /// Returns null when the user cancels. Otherwise it returns whatever
        /// ConvertExcelFileToDataset produces, and callers use Tables[0] as the sheet.
        /// </summary>
        private DataSet GetDatasetOutofExcel(string dialogTitel)
        {
            // No initial directory is set, so the dialog's own default decides the start folder;
            // the title tells the user which file is expected.
            OpenFileDialog openFD = new OpenFileDialog();
            openFD.Title = dialogTitel;
            // With CheckFileExists the dialog refuses a typed name that does not exist, so OK
            // comes back only with an existing file.
            openFD.CheckFileExists = true;
            // "*.xls*" matches both .xls and .xlsx; the "All files" entry lets other files
            // through, and how they convert is left to ConvertExcelFileToDataset.
            openFD.Filter = "Excel Dateien (*.xlsx, *.xls)|*.xls*|All files (*.*)|*.*";
            System.Windows.Forms.DialogResult result = openFD.ShowDialog();
            if (result != System.Windows.Forms.DialogResult.OK)
                return null;
            else
            {
                IInfoMsgRepository inforep = _container.Resolve<IInfoMsgRepository>();
                // Exceptions from the conversion are not caught here; they reach the catch of the
                // calling import method.
                return ConvertExcelToDataset.ConvertExcelFileToDataset(openFD.FileName);
            }
        }

        private bool canASVBasis(object o)
        {
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }

        private bool canExecISBNSuchlauf(object obj)
        {
            // Requires users.ebenen.allowISBN among the user's roles.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowISBN).FirstOrDefault() != null;
        }
        private void ExecISBNSuchlauf(object obj)
        {
            if (eveIsbnSuchlauf != null)
            {
                eveIsbnSuchlauf(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Offers a backup first. Sicherung raises eveSaveFullDB synchronously, so the backup is
        /// done before the sync reads any sheet.
        /// </summary>
        private void ASVSync(object o)
        {
            try
            {
                IDialogService dServiceM = _container.Resolve<IDialogService>();
                // The backup question comes before the host check, so on an unsupported host a
                // backup can still run before the "not available" message.
                if (dServiceM.ShowMessage("Wollen Sie zunächste eine Datensicherung erstellen?", "Datensicherung erstellen?", DialogButton.YesNo, DialogImage.Exclamation) == DialogResponse.Yes)
                {
                    // Passing null is harmless because Sicherung does not use its parameter.
                    Sicherung(null);
                }

                if(ConfigurationDatabase.GetSVPrg() == HostProgramm.LocalSAXDBASVInventar
                    || ConfigurationDatabase.GetSVPrg() == HostProgramm.LokalASV
                    || ConfigurationDatabase.GetSVPrg() == HostProgramm.standaloneASV)
                {
                    IPersonenService dbIP = _container.Resolve<IPersonenService>();

                    // Same cast as in ASVBasis: a registered IDataService that is not a
                    // DataServiceSax throws and is reported by the outer catch.
                    DataServiceSax dbDriver = (DataServiceSax)_container.Resolve<IDataService>();
                    DataSet datas = GetDatasetOutofExcel("Schülerdaten angeben!");

                    // A cancelled file dialog ends the sync silently, without the "no data"
                    // message the other imports show.
                    if (datas == null) return;
                    // ReplaceColumnFirstRowProblem must run before validation, because the column
                    // checks read the header names it produces.
                    InventoryBibliothek.helpers.ReplaceColumnFirstRowProblem(ref datas);
                    if (CheckValidExcelSchueler(datas))
                    {
                        RenameDataColumns(datas);
                        // Pupils are synced, not re-imported. The teacher step then uses the Sync
                        // variant as well, unlike ASVBasis.
                        dbIP.SchuelerUpdateToDBSync(datas.Tables[0]);

                        if (dServiceM.ShowMessage("Mit Lehrern fortfahren?", "Schüler Import abgeschlossen!", DialogButton.YesNo, DialogImage.Information) == DialogResponse.Yes)
                        {
                            // A failure in the optional teacher step is only logged. The pupil
                            // sync already done stays, and the restart message still follows.
                            try
                            {
                                DataSet datas1 = GetDatasetOutofExcel("Lehrerdaten angeben!");
                                helpers.ReplaceColumnFirstRowProblem(ref datas1);
                                // As in ASVBasis, teacher columns are not renamed before the sync
                                // call.
                                if (CheckValidExcelLehrer(datas1))
                                {
                                    dbIP.LehrerImportToDBBasisSync(datas1.Tables[0]);
                                }
                            }
                            catch (Exception ex)
                            {
                                log.Error(ex);

                            }
                        }

                        // Shown whether or not the teacher step ran or failed, as long as the
                        // pupil sync succeeded.
                        dServiceM.ShowMessage("Programm wird beendet, bitte neu starten.", "ASV-Import Sync abgeschlossen!", DialogButton.OK, DialogImage.Information);

                        if (eveCloseInventory != null)
                        {
                            eveCloseInventory(o, null);
                        }
                    }
                }
                else
                {
                    // The text names the accepted hosts; nothing has been read or changed at this
                    // point apart from an optional backup.
                    dServiceM.ShowMessage("Bitte localDB oder Standalone verwenden.", "Funktion für diese Datenbank nicht verfügbar!", DialogButton.OK, DialogImage.Information);
                }
                
            }
            catch (Exception e)
            {
                log.Error(e);
                IDialogService dService = _container.Resolve<IDialogService>();
                dService.ShowException(e, DialogImage.Error);
            }
        }
        private bool canASVSync(object o)
        {
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }
        /// <summary>
        /// Raised only by Sicherung, with the chosen folder path string as sender.
        /// </summary>
        public event EventHandler eveSaveFullDB;

        /// <summary>
        /// Backup folder chosen by the user. The event is raised with the path as sender and
        /// returns at once. The info message only appears when a valid folder was chosen but nobody
        /// subscribes. A cancel does nothing at all.
        /// </summary>
        private void Sicherung(object o)
        {

            FolderBrowserDialog folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            // New folders may be created here, while both restore dialogs allow only existing
            // ones.
            folderBrowserDialog1.ShowNewFolderButton = true;

            folderBrowserDialog1.ShowDialog();
            string path = folderBrowserDialog1.SelectedPath;
            if (Directory.Exists(path))
            {
                if (eveSaveFullDB != null)
                {
                    eveSaveFullDB(path, new EventArgs());
                    return;
                }
                // Goes through serviceMessages, so it appears as an info message rather than a
                // modal dialog.
                serviceMessages.SetInfoMessage(new InfoMsg("Sicherung wurde nicht erzeugt!", enumErrorIcons.Information));
            }


        }

        private bool canSicherung(object o)
        {
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }

        private void RestoreBestand(object o)
        {


        }

        private bool canRestoreBestand(object o)
        {
            // Same ADMIN check as the other backup and restore entries.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }



        /// <summary>
        /// eveRestoreFullDB gets the folder path from RestoreFull as sender; eveRestoreFullDBfromDB
        /// gets an empty string from RestoreFull2.
        /// </summary>
        public event EventHandler eveRestoreFullDB;
        public event EventHandler eveRestoreFullDBfromDB;

        /// <summary>
        /// Restore that appends to existing data, with the same sender convention and the same
        /// unconditional close as SicherungASV.
        /// </summary>
        private void RestoreFull(object o)
        {
            FolderBrowserDialog folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            // The description warns that data is appended; the flow is otherwise the same as
            // SicherungASV.
            folderBrowserDialog1.Description = "Bitte den Ordner Ihrer Datensicherung auswählen!\n Die Daten werden an bestehende Daten angefügt.";
            folderBrowserDialog1.ShowNewFolderButton = false;

            folderBrowserDialog1.ShowDialog();
            if (Directory.Exists(folderBrowserDialog1.SelectedPath))
            {
                if (eveRestoreFullDB != null)
                {
                    eveRestoreFullDB(folderBrowserDialog1.SelectedPath, new EventArgs());
                }
            }
            // Raised whether or not a folder was chosen or the restore ran, with the command
            // parameter as sender.
            if (eveCloseInventory != null)
            {
                eveCloseInventory(o, null);
            }
        }

        private bool canRestoreFull(object o)
        {
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;
        }

        /// <summary>
        /// Passes an empty string as the sender. Subscribers take it as "no folder" and restore
        /// from the database instead.
        /// </summary>
        private void RestoreFull2(object o)
        {
            if (eveRestoreFullDBfromDB != null)
            {
                eveRestoreFullDBfromDB("", new EventArgs());
            }
        }

        private bool canRestoreFull2(object o)
        {
            // Same ADMIN check as canRestoreFull, so both restore entries enable together.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == UserRole.ADMIN).FirstOrDefault() != null;

        }

        /// <summary>
        /// Only offered while the licence is not valid. DialogResul 0 means the dialog was left
        /// without confirming, and nothing happens then. A confirmed dialog with an empty pin code
        /// only shows a warning.
        /// </summary>
        private void StartLizenz(object o)
        {
            // Reads LizenzValide from the ConfigurationDatabase the container returns at this
            // moment.
            var cdb = _container.Resolve<ConfigurationDatabase>();
            if (cdb.LizenzValide == false)
            {
                // Window and view model both come from the container; the view model gets the
                // window through MyWin, the window gets the view model as DataContext.
                var dlgFrei = _container.Resolve<WpfInventory.Views.Lizenz.Freischalten>();
                var lvmF = _container.Resolve<WpfInventory.Views.Lizenz.FreischaltenVM>();
                lvmF.MyWin = dlgFrei;
                dlgFrei.DataContext = lvmF;
                // A fixed size is set before ShowDialog so the activation window opens at this
                // size.
                dlgFrei.Height = 235;
                dlgFrei.Width = 520;

                dlgFrei.ShowDialog();
                // Worked cases: an empty pin with a non-zero DialogResul shows the warning, a
                // non-empty pin with a non-zero value runs the pin check, and any pin with 0 does
                // nothing.
                int DialogResul = lvmF.DialogResul;
                if (string.IsNullOrEmpty(lvmF.txtPinCode) && DialogResul != 0)
                {
                    System.Windows.MessageBox.Show("Das Pin-Code Feld ist leer!");
                    return;
                }
                else if (!string.IsNullOrEmpty(lvmF.txtPinCode) && DialogResul != 0)
                {
                    this.callWCFVariante(cdb, lvmF);
                }
            }
            else
            {
                System.Windows.MessageBox.Show("Das Programm ist bereits freigeschaltet!");
            }
        }

        /// <summary>
        /// The pin is checked first. Activation is started only if that check passes, and
        /// LizenzValide follows the result. Subscribers always get the outcome, with today's short
        /// date as the sender.
        /// </summary>
        private void callWCFVariante(ConfigurationDatabase cdb, WpfInventory.Views.Lizenz.FreischaltenVM vm)
        {
            IConfigurationService proxyVer =
                   _container.Resolve<IConfigurationService>();
            // LizenzValide becomes true as soon as the pin check returns true; the outcome of
            // StarteFreischaltung is not read.
            if (proxyVer.GetLizenzWCFPincode(vm.txtPinCode))
            {
                proxyVer.StarteFreischaltung(vm.txtPinCode);
                cdb.LizenzValide = true;
            }
            else
            {
                cdb.LizenzValide = false;
            }
            // The sender is a string in the current culture's short date pattern, and the args
            // carry the updated configuration.
            this.eveLizenzValidierung?.Invoke(DateTime.Now.ToShortDateString(), cdb);
        }

        private bool canStartLizenz(object o)
        {
            // Compares roleident against the literal 3 rather than a named enum member.
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == 3).FirstOrDefault() != null;
        }

        /// <summary>
        /// Raises the event and also runs the optional delegate, so both the window logic and any
        /// direct handler react to one click.
        /// </summary>
        private void StartHilfe(object o)
        {
            if (eveStartHilfe != null)
            {
                // Sender is this view model; handlers run before execHilfe is invoked.
                eveStartHilfe(this, new EventArgs());
            }
            if (execHilfe != null)
            {
                execHilfe();
            }
        }
        
        private bool canStartHilfe(object o)
        {
            return true;
        }
        private void CloseAllOpenHelpFiles()
        {
            Process[] myprocess = Process.GetProcessesByName("hh"); // hh ist der Prozess von Windows der die chm Dateien öffnet
            foreach (Process proc in myprocess)
            {
                proc.Kill();
            }

        }
        private void StartHelpChm()
        {
            //Datei Inventory.chm muss im Programmordner liegen
            string a = AppDomain.CurrentDomain.BaseDirectory;
            Process.Start("hh.exe mk:@MSITStore:" + a + "Inventory.chm::/");
        }
        private void StartHilfeOL(object obj)
        {
            Process.Start("http://dratania.example/doku.php?id=allgemein");
        }

        private bool canStartHilfeOL(object obj)
        {
            return true;
        }

        public ICommand DrucklistenExportierenCommand
        {
            get
            {
                // Neither print-list command passes a can-execute delegate to RelayCommand.
                return new RelayCommand((m) => this.ExecDrucklisteExport(m));
            }
        }



        public ICommand DrucklisteAufnehmenCommand
        {
            get
            {
                return new RelayCommand((m) => this.ExecDrucklisteAufnehmen(m));
            }
        }

        private void ExecDrucklisteAufnehmen(object obj)
        {
        }

        /// <summary>
        /// The sender is a fixed string naming this view model; InitMenu's join opens the list
        /// manager with every template.
        /// </summary>
        private void ExecDrucklisteExport(object obj)
        {
            if (eveStartDrucklistenManager != null)
            {
                eveStartDrucklistenManager("InventoryMenueVM", new EventArgs());
            }
        }
        public Visibility visDrucklisten
        {
            get
            {
                // Computed on every read. The menu shows role 21 changes only when the binding
                // re-reads this property.
                var usrRolle = _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowDrucklistenDB).FirstOrDefault();
                // Any one matching role is enough; with no logged-in user usrRolle is null and the
                // entry is collapsed.
                if (usrRolle != null)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }
        /// <summary>
        /// Set only in the constructor. Without change notification, later assignments would not
        /// reach an existing binding.
        /// </summary>
        public Visibility visiSicherung { get => _visiSicherung; set => _visiSicherung = value; }
        /// <summary>
        /// Backed by _visStandalone and set in the constructor; like visiSicherung, its setter
        /// raises no change notification.
        /// </summary>
        public Visibility visStandalone
        {
            get
            {
                return _visStandalone;
            }

            set => _visStandalone = value;
        }

        #endregion
    }
}
