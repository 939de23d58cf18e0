/*
 * Builds the single options object for the main window view model, registers it in the Unity
 * container under the name "optio", and uses it to set up the environment, schools, school years,
 * license checks and the window title. InitOptionen fills that object either from local
 * application settings or from the options service, and for the service path mirrors it back into
 * settings and saves them. Every later step resolves "optio" by name, so InitOptionen has to run
 * before SetOptionenToServiceObjects, WriteOptionenToProperties, InitEnvironment, InitLizenz and
 * SetMainWindowHeaderText. School selection runs as a chain: InitSchulen calls ReSelectSchule and
 * then InitSchuljahr, which calls ReSelectSchuljahr. Each choice is driven by the stored ReSelect
 * ids in the settings.
 */
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using InventoryDBLib;
using InterfacesService;
using System;
using System.Linq;
using System.Collections.ObjectModel;
using System.Windows;
using WpfInventory.BarcodeScanning;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Views;
using Entities;
using WpfInventory.Views.Navig;
using Business;
using WpfInventory.Views.PopUp;
using WpfInventory;
using Unity;

namespace WpfInventory
{
    public partial class MainWindowViewModel : ObservableObject
    {
        /// <summary>
        /// Initialize all options
        /// </summary>
        private void InitOptionen()
        {
            // The options service is resolved from the container at call time, so it must already
            // be registered when options are initialized.
            var optionenService = _container.Resolve<IOptionenService>();
            // A null result from the service is one of the conditions that sends control into the
            // settings-only branch below.
            var option = optionenService.GetOptionen();

            // Standalone ASV, MUSS and SchILD hosts, and any case where the service returned
            // nothing, build the options purely from local settings; every other host continues
            // with the service object and overlays a few settings on it.
            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASVStandalone || ConfigurationDatabase.GetSVPrg() == HostProgramm.MUSS || ConfigurationDatabase.GetSVPrg() == HostProgramm.SchILD || option == null)
            {
                // A fresh object is filled field by field from settings, so any option without a
                // matching assignment here keeps its default value in this branch.
                var optionFromSettings = new OptionenObj();
                optionFromSettings.Schulname = Properties.Settings.Default.owSchulname;
                optionFromSettings.Strasse = Properties.Settings.Default.owStrasse;
                optionFromSettings.Hausnr = Properties.Settings.Default.owHausnummer;
                optionFromSettings.PLZ = Properties.Settings.Default.owPLZ;
                optionFromSettings.Ort = Properties.Settings.Default.owOrt;
                optionFromSettings.Telefon = Properties.Settings.Default.owTelefon;
                optionFromSettings.Url = Properties.Settings.Default.owUrl;
                optionFromSettings.Email = Properties.Settings.Default.owEMail;
                optionFromSettings.Fax = Properties.Settings.Default.owFax;
                // The logon password is stored encrypted in the settings and is decrypted here;
                // WriteOptionenToProperties encrypts it again with the matching call before
                // saving.
                optionFromSettings.PasswortAnmeldung = InvEncryption.secDecryptString(Properties.Settings.Default.optLogOnPasswort);
                optionFromSettings.optLogOnPasswordAktiv = Properties.Settings.Default.optLogOnPasswordAktiv;
                // The debug flag is the inverse of the password setting: with password logon
                // switched off, debug mode is on.
                debugModus = !Properties.Settings.Default.optLogOnPasswordAktiv;
                optionFromSettings.optHandyAppActive = Properties.Settings.Default.optHandyAppActive;
                optionFromSettings.mwadPostausgangsserver = Properties.Settings.Default.mwadPostausgangsserver;
                optionFromSettings.mwAktivFeature = Properties.Settings.Default.mwAktivFeature;
                optionFromSettings.mwEMailtext1 = Properties.Settings.Default.mwEMailtext1;
                optionFromSettings.mwEMailtext2 = Properties.Settings.Default.mwEMailtext2;
                optionFromSettings.mwEMailtext3 = Properties.Settings.Default.mwEMailtext3;
                optionFromSettings.mwEMailtext4 = Properties.Settings.Default.mwEMailtext4;
                optionFromSettings.mwMailadresse = Properties.Settings.Default.mwMailadresse;
                optionFromSettings.mwPasswort = InvEncryption.secDecryptString(Properties.Settings.Default.mwPasswort);
                optionFromSettings.mwPort = Properties.Settings.Default.mwPort;
                optionFromSettings.mwPreisLManzeigen = Properties.Settings.Default.mwPreisLManzeigen;
                optionFromSettings.mwSendEMailBack = Properties.Settings.Default.mwSendEMailBack;
                optionFromSettings.mwIdLManzeigen = Properties.Settings.Default.mwIdLManzeigen;
                optionFromSettings.mwISBNanzeigen = Properties.Settings.Default.mwISBNanzeigen;
                optionFromSettings.mwZustandLManzeigen = Properties.Settings.Default.mwZustandLManzeigen;
                optionFromSettings.mwPreisMahnung = Properties.Settings.Default.mwPreisMahnung;
                optionFromSettings.mwTageMahnung = Properties.Settings.Default.mwTageMahnung;
                optionFromSettings.mwTageMail = Properties.Settings.Default.mwTageMail;
                optionFromSettings.mwTageRDatZukunft = Properties.Settings.Default.mwTageRDatZukunft;
                optionFromSettings.optARDeleteSoldExemplar = Properties.Settings.Default.optARDeleteSoldExemplar;
                optionFromSettings.optARZeigeMsgFalscherBesitzer = Properties.Settings.Default.optARZeigeMsgFalscherBesitzer;
                optionFromSettings.optARSetMarkierungInventur = Properties.Settings.Default.optARSetMarkierungInventur;
                optionFromSettings.optShowInfoProtokoll = Properties.Settings.Default.optWriteProtInfo;
                optionFromSettings.optARTakeLeiheVorgang = Properties.Settings.Default.optARTakeLeiheVorgang;
                optionFromSettings.optARJumpLeihnehmer = Properties.Settings.Default.optARJumpLeihnehmer;
                optionFromSettings.optARTBuchungVerwerfen = Properties.Settings.Default.optARTBuchungVerwerfen;
                optionFromSettings.optSpeicherpfadMapping = Properties.Settings.Default.optSpeicherpfadMapping;
                optionFromSettings.optARKeepVorgang = Properties.Settings.Default.optARKeepVorgang;
                optionFromSettings.optSearchForUpdates = Properties.Settings.Default.optSearchForUpdates;
                optionFromSettings.optShowPrivatePersonenData = Properties.Settings.Default.optShowPrivatePersonenData;
                optionFromSettings.optAddLeadingZeros = Properties.Settings.Default.optAddLeadingZeros;
                optionFromSettings.optLogikLMTausch = Properties.Settings.Default.optLogikLMTausch;
                optionFromSettings.optASVLoadWLFach = Properties.Settings.Default.optASVLoadWLFach;
                optionFromSettings.mwVerkauftLMFrist = Properties.Settings.Default.mwVerkauftLMFrist;
                optionFromSettings.mwAbschreibungVerwenden = Properties.Settings.Default.mwAbschreibungVerwenden;
                optionFromSettings.abschLaufzeitJahre = Properties.Settings.Default.optabschLaufzeitJahre;
                optionFromSettings.abschLinear = Properties.Settings.Default.optabschLinear;
                optionFromSettings.optCreatePrintPDF = Properties.Settings.Default.optCreatePrintPDF;
                optionFromSettings.optShowPrintDialog = Properties.Settings.Default.optDialogPrintOptions;
                // With a container-controlled lifetime, every later Resolve of OptionenObj by the
                // name "optio" returns this same object, replacing any earlier registration under
                // that name.
                _container.RegisterInstance<OptionenObj>("optio", optionFromSettings, lifetimeManager: new Unity.Lifetime.ContainerControlledLifetimeManager());
                // Only the configuration service receives the object in this branch; the other
                // services are handed it later through SetOptionenToServiceObjects.
                _container.Resolve<IConfigurationService>().SetConfigurationOptionen(optionFromSettings);
                // The early return skips the settings overlay and the write-back below, so options
                // built from settings are never saved back to settings here.
                return;
            }


            // Even when the service supplies the options, these fields are always taken from local
            // settings and overwrite the service values.
            option.mwVerkauftLMFrist = Properties.Settings.Default.mwVerkauftLMFrist;
            option.optASVLoadWLFach = Properties.Settings.Default.optASVLoadWLFach;
            option.optSchildLehrerFilter = Properties.Settings.Default.optSchildLehrerFilter;
            option.optSchildReadReg = Properties.Settings.Default.optSchildReadReg;
            option.optPraktikantenKnotenBezeichnung = Properties.Settings.Default.optPraktikantenKnotenBezeichnung;
            // An empty or null node label falls back to a fixed label. That label is set both in
            // the shared helper and in the settings, so the Save inside WriteOptionenToProperties
            // persists it.
            if (string.IsNullOrEmpty(option.optPraktikantenKnotenBezeichnung))
            {
                InventoryDBLib.helper.hlpNamePraktikantenKnoten = "Gäste";
                Properties.Settings.Default.optPraktikantenKnotenBezeichnung = "Gäste";
            }
            else
            {
                // A label that is present is only pushed to the shared helper; the settings
                // already hold that value because it was read from them above.
                InventoryDBLib.helper.hlpNamePraktikantenKnoten = option.optPraktikantenKnotenBezeichnung;
            }

            option.optCreatePrintPDF = Properties.Settings.Default.optCreatePrintPDF;
            option.optShowPrintDialog = Properties.Settings.Default.optDialogPrintOptions;
            // The service object, now overlaid with the local fields, becomes the single "optio"
            // instance.
            _container.RegisterInstance<OptionenObj>("optio", option, lifetimeManager: new Unity.Lifetime.ContainerControlledLifetimeManager());
            // Mirrors the service values into the local settings and saves them, so the settings
            // file tracks what the service returned.
            WriteOptionenToProperties();
        }

        /// <summary>
        /// setzt alle properties auch im service (object) initial
        /// </summary>
        private void SetOptionenToServiceObjects()
        {
            //Intital setzen im Object
            var options = _container.Resolve<OptionenObj>("optio");
            // Each service resolved here receives the same container-registered instance, so
            // "optio" must already be registered before this is called.
            _container.Resolve<IConfigurationService>().SetConfigurationOptionen(options);

            // Printing, learning material, lending, sound and reminder services each receive the
            // options through their own SetOptionen call; the order among them has no dependencies
            // in this code.
            _container.Resolve<IPrintService>().SetOptionen(options);
            _container.Resolve<ILernmittelService>().SetOptionen(options);
            _container.Resolve<ILendingService>().SetOptionen(options);
            _container.Resolve<ISoundService>().SetOptionen(options);
            _container.Resolve<IMahnService>().SetOptionen(options);
        }

        /// <summary>
        /// Schreibt alles Optionen in die assemblies zurück, sobald die geändert wurden
        /// in optionenWindow Schliessen.
        /// </summary>
        private void WriteOptionenToProperties()
        {
            // The object read here is whatever is currently registered as "optio", so any edits
            // made to that instance are what get written.
            var options = _container.Resolve<OptionenObj>("optio");
            Properties.Settings.Default.owSchulname = options.Schulname;
            Properties.Settings.Default.owStrasse = options.Strasse;
            Properties.Settings.Default.owHausnummer = options.Hausnr;
            Properties.Settings.Default.owPLZ = options.PLZ;
            Properties.Settings.Default.owOrt = options.Ort;
            Properties.Settings.Default.owTelefon = options.Telefon;
            Properties.Settings.Default.owUrl = options.Url;
            Properties.Settings.Default.owEMail = options.Email;
            Properties.Settings.Default.owFax = options.Fax;
            // The logon password and, further down, the mail password are encrypted before they
            // are stored, matching the decrypt calls in InitOptionen.
            Properties.Settings.Default.optLogOnPasswort = InvEncryption.secEncryptString(options.PasswortAnmeldung);
            Properties.Settings.Default.optLogOnPasswordAktiv = options.optLogOnPasswordAktiv;
            Properties.Settings.Default.mwadPostausgangsserver = options.mwadPostausgangsserver;
            Properties.Settings.Default.mwAktivFeature = options.mwAktivFeature;
            Properties.Settings.Default.mwEMailtext1 = options.mwEMailtext1;
            Properties.Settings.Default.mwEMailtext2 = options.mwEMailtext2;
            Properties.Settings.Default.mwEMailtext3 = options.mwEMailtext3;
            Properties.Settings.Default.mwEMailtext4 = options.mwEMailtext4;
            Properties.Settings.Default.mwMailadresse = options.mwMailadresse;
            Properties.Settings.Default.mwPasswort = InvEncryption.secEncryptString(options.mwPasswort);
            Properties.Settings.Default.mwPort = options.mwPort;
            Properties.Settings.Default.mwPreisLManzeigen = options.mwPreisLManzeigen;
            // The send-back flag is nullable on the options object; a null value is stored as
            // false.
            Properties.Settings.Default.mwSendEMailBack = options.mwSendEMailBack ?? false;
            Properties.Settings.Default.mwIdLManzeigen = options.mwIdLManzeigen;
            Properties.Settings.Default.mwISBNanzeigen = options.mwISBNanzeigen;
            Properties.Settings.Default.mwZustandLManzeigen = options.mwZustandLManzeigen;
            Properties.Settings.Default.mwPreisMahnung = options.mwPreisMahnung;
            Properties.Settings.Default.mwTageMahnung = options.mwTageMahnung;
            Properties.Settings.Default.mwTageMail = options.mwTageMail;
            Properties.Settings.Default.mwTageRDatZukunft = options.mwTageRDatZukunft;
            Properties.Settings.Default.mwAbschreibungVerwenden = options.mwAbschreibungVerwenden;
            Properties.Settings.Default.optARDeleteSoldExemplar = options.optARDeleteSoldExemplar;
            Properties.Settings.Default.optARZeigeMsgFalscherBesitzer = options.optARZeigeMsgFalscherBesitzer;
            Properties.Settings.Default.optARSetMarkierungInventur = options.optARSetMarkierungInventur;
            Properties.Settings.Default.optWriteProtInfo = options.optShowInfoProtokoll;
            Properties.Settings.Default.optARTakeLeiheVorgang = options.optARTakeLeiheVorgang;
            Properties.Settings.Default.optARTBuchungVerwerfen = options.optARTBuchungVerwerfen;
            Properties.Settings.Default.optSearchForUpdates = options.optSearchForUpdates;
            Properties.Settings.Default.optARKeepVorgang = options.optARKeepVorgang;
            Properties.Settings.Default.optShowPrivatePersonenData = options.optShowPrivatePersonenData;
            Properties.Settings.Default.optARJumpLeihnehmer = options.optARJumpLeihnehmer;
            Properties.Settings.Default.optAddLeadingZeros = options.optAddLeadingZeros;
            Properties.Settings.Default.optLogikLMTausch = options.optLogikLMTausch;

            Properties.Settings.Default.optabschLaufzeitJahre = options.abschLaufzeitJahre;
            Properties.Settings.Default.optabschLinear = options.abschLinear;
            // The startup database choice is not an option field; it is taken from the database
            // configuration and stored alongside the options.
            Properties.Settings.Default.startupDB = _configurationDatabase.startupDB;
            // Save persists all assignments above, and also any earlier direct changes to the
            // settings, such as the default node label written in InitOptionen.
            Properties.Settings.Default.Save();
        }

        private void InitEnvironment()
        {
            //set Schuljahr auf Visible
            try
            {

                // Each known host sets the visibility of the school-year and school selectors.
                // Only ASV shows both; standalone ASV and MUSS hide both; the rest show only the
                // school year.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SVP)
                {
                    SchuljahrVisible = Visibility.Visible;
                    SchuleVisible = Visibility.Collapsed;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASV)
                {
                    SchuljahrVisible = Visibility.Visible;
                    SchuleVisible = Visibility.Visible;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASVStandalone)
                {
                    SchuljahrVisible = Visibility.Collapsed;
                    SchuleVisible = Visibility.Collapsed;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.MUSS)
                {
                    SchuljahrVisible = Visibility.Collapsed;
                    SchuleVisible = Visibility.Collapsed;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SchILD)
                {
                    SchuljahrVisible = Visibility.Visible;
                    SchuleVisible = Visibility.Collapsed;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SchILDWindows)
                {
                    SchuljahrVisible = Visibility.Visible;
                    SchuleVisible = Visibility.Collapsed;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SONDERDB)
                {
                    SchuljahrVisible = Visibility.Visible;
                    SchuleVisible = Visibility.Collapsed;
                }
                else
                {
                    // An unrecognised host shows an error and closes the program through the close
                    // handler; the sound setup below still runs afterwards in the same call.
                    _dialogService.ShowMessage("Verwaltungsprogramm nicht gefunden\n Das Programm wird beendet.", "Schulverwaltung unbekannt", DialogButton.OK, DialogImage.Error);
                    eveCloseInventory(null, null);
                }

                var printservice = _container.Resolve<IPrintService>();
                var soundService = _container.Resolve<ISoundService>();
                var optionsServ = _container.Resolve<OptionenObj>("optio");
                // The sound service is given the current "optio" instance before it checks its
                // sound files, so that check works against the loaded options.
                soundService.SetOptionen(optionsServ);
                soundService.CheckSoundFilesExsits();
            }
            catch (Exception ex)
            {
                // Any failure, including a missing "optio" registration, is only logged and does
                // not stop startup.
                log.Error(ex);
            }
        }

        /// <summary>
        /// Initialisiert die Schulen:
        /// 
        /// </summary>
        private void InitSchulen()
        {
            // In mandant mode, listSchulen already holds entries that carry login connection
            // strings. These are matched against the schools the person service returns.
            if (_configurationDatabase.startupDB == constMandantFlag)
            {
                // This holds the full school records from the service; only those that match an
                // existing entry survive.
                var listAl = new ObservableCollection<Schule>(this._container.Resolve<IPersonenService>().InitSchulen());
                var newSchList = new ObservableCollection<Schule>();
                // The outer loop runs over the existing entries, so the new list keeps their order
                // and drops any entry without a match. For example, existing ids 7 and 9 against
                // service ids 9 and 3 leave only school 9.
                foreach (var itemSp in listSchulen)
                {
                    foreach (var itemAl in listAl)
                    {
                        // The first service school whose Id equals the entry's SchuleSchuljahrID
                        // takes over the entry's two login connection strings; the break ignores
                        // any later duplicate.
                        if (itemAl.Id == itemSp.SchuleSchuljahrID)
                        {
                            itemAl.ConnectionStrASVDBLogin = itemSp.ConnectionStrASVDBLogin;
                            itemAl.ConnectionStrInventoryDBLogin = itemSp.ConnectionStrInventoryDBLogin;
                            newSchList.Add(itemAl);
                            break;
                        }
                    }
                }
                // The rebuilt list replaces the old one, so entries that had no match are gone
                // from this point on.
                listSchulen = newSchList;
                // The display name of each kept school is copied from its description.
                foreach (var ss in listSchulen)
                {
                    ss.Dienststellenname = ss.Bezeichnung.ToString();
                }
            }
            else
            {
                //##Schulen bezogen auf Verwaltungsprogramm->dDB
                var psr = this._container.Resolve<IPersonenService>();
                // Outside mandant mode, the list is simply whatever the person service returns.
                listSchulen = new ObservableCollection<Schule>(psr.InitSchulen());
            }

            // A non-empty list restores the school saved in the settings. If none matches, the
            // first school is used instead.
            if (listSchulen.Count > 0)
            {
                ReSelectSchule();
                // ReSelectSchule leaves the school null when no Id equals the stored one, which is
                // the case handled here.
                if (aktuelleSchule == null)
                {
                    _aktuelleSchule = listSchulen[0];
                }
            }
            else
            {
                // With no schools at all, a placeholder school with Id "1" is used, so later steps
                // that need a current school still get one.
                _aktuelleSchule = new Schule() { Bezeichnung = "Schule 1", Id = "1" };
            }
            try
            {
                //bei Standalone gibt es kein Schuljahr
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASVStandalone || ConfigurationDatabase.GetSVPrg() == HostProgramm.MUSS)
                {
                    // Hosts without school years get a single synthetic year with Id "1", labelled
                    // with the program version.
                    var sch = new InventoryBibliothek.Schuljahr() { Id = "1", Bezeichnung = InventoryVersion };
                    aktuellesSchuljahr = sch;
                }
                else
                {
                    // All other hosts load the real school years for the current school selected
                    // above.
                    InitSchuljahr();
                }
            }
            catch (Exception ex)
            {
                // Errors while setting the school year are shown to the user rather than only
                // logged.
                _dialogService.ShowMessage(ex.Message, "CreateInitSchule #2348765");
            }
        }

        // die Schule die in den Settings gespeichert wurde soll ausgewählt werden
        private void ReSelectSchule()
        {
            //reselect
            try
            {
                // The saved id is compared exactly with each school Id; no match gives null, which
                // InitSchulen then replaces with the first school.
                _aktuelleSchule = listSchulen.Where(i => i.Id == Properties.Settings.Default.ReSelectSchule).FirstOrDefault();
                // The selection is also published to the static database configuration, so code
                // reading it from there sees the same school.
                ConfigurationDatabase.aktuelleSchule = _aktuelleSchule;
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _dialogService.ShowMessage(ex.Message, "Reselect Schule");
            }
        }
        /// <summary>
        /// sucht die Schuljahre zur aktuellen Schule
        /// Setzt listSchuljahr
        /// aktuellesSchuljahr
        /// </summary>
        private void InitSchuljahr()
        {
            // Without a current school, no school years are loaded; a warning is logged and the
            // existing list stays as it is.
            if (_aktuelleSchule != null)
            {
                var psrv = this._container.Resolve<IPersonenService>();
                var schl = new ObservableCollection<Schuljahr>(psrv.InitSchuljahr(_aktuelleSchule));

                // An empty result leaves listSchuljahr untouched and resets the navigator to an
                // empty state instead of selecting a year.
                if (schl.Count > 0)
                {
                    listSchuljahr = schl;
                    ReSelectSchuljahr();
                }
                else
                {
                    // The navigator view model is resolved from the container and told to show no
                    // data.
                    _container.Resolve<trvNavigatorVM>().InitNavigatorWithNull();
                }
            }
            else
            {
                log.Warn("Aktuelle Schule ist null!!!");
            }
        }
        /// <summary>
        ///Initialisiert die Liste der Schuljahre
        ///und sucht das aktuellSchuljahr
        ///wird aktuellSchuljahr ermittelt lädt das Hauptform alle Daten
        /// </summary>
        private void ReSelectSchuljahr()
        {
            //##Schuljahr
            try
            {
                //## aktuelles Schuljahr
                if (_listSchuljahr.Count > 0)
                {
                    // The year whose Id equals the saved setting is preferred; FirstOrDefault
                    // gives null when none matches.
                    var sch = listSchuljahr.Where(i => i.Id == Properties.Settings.Default.ReSelectSchuljahr).FirstOrDefault();
                    if (sch == null)
                    {
                        // Without a stored match, the first year in the list becomes current.
                        aktuellesSchuljahr = listSchuljahr[0];
                    }
                    else
                    {
                        aktuellesSchuljahr = sch;
                    }
                }

            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

        }

        public bool DownloadInventoryUpdate(Common.Lizenzierung liz, System.Collections.Generic.List<string> info)
        {
            try
            {
                // Closing the splash screen and the options dialog is best effort: failures are
                // logged and the update still continues.
                var sps = _container.Resolve<SplashView2>();
                sps?.Close();
                _dlgOptionen?.Close();
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            var imports = _container.Resolve<IImportService>();
            // A data backup is taken before the download dialog opens.
            imports.BestandsdatenSicherung();

            var dld = new DownloadDialog();
            // The view model receives the info lines to show and the database configuration.
            var dldVM = new DownloadDialogVM(info, _configurationDatabase);

            dld.DataContext = dldVM;
            dld.ShowDialog();
            // ShowDialog blocks until the dialog closes. Only when it reports that the download
            // action happened is the main window closed, and true is returned.
            if (dld.downloadactionDone)
            {
                _myBase.Close();
                return true;
            }
            else
            {
                return false;
            }

        }
        /// <summary>
        /// Lizenz checken oder ggf ein Update durchführen und dann das Programm beenden
        /// </summary>
        private void InitLizenz()
        {
            //hier wird auch die physische Lizenz:Verwaltung gecheckt
            try
            {
                var optionen = _container.Resolve<OptionenObj>("optio");
                var config = _container.Resolve<IConfigurationService>();
                IInventoryServerLookup serviceImpl = null;
                serviceImpl = _container.Resolve<IInventoryServerLookup>();

                var liz = new Common.Lizenzierung(config, serviceImpl, _configurationDatabase);
                // The update check only runs when the search-for-updates option is on.
                if (optionen.optSearchForUpdates)
                {
                    // A non-null result holds the info lines for the user and means an update is
                    // available; null means no update.
                    var userInformation_DllUpdate = liz.CheckDLLForUpdate();

                    if (userInformation_DllUpdate != null)
                    {
                        DownloadInventoryUpdate(liz, userInformation_DllUpdate);
                    }
                }

                // In demo mode, the program-age check decides validity: its result is assigned to
                // LizenzValide and tested in the same expression. A failed check offers an update,
                // shows a message and closes the main window.
                if (demoModus)
                {
                    //demoVersion überprüft aktuellste VorErscheinungsDatei sonst liegt die Lizenz immer im Zeitraum
                    if (!(_configurationDatabase.LizenzValide = liz.CheckProgrammAge()))
                    {
                        var userInformation_DllUpdate = new System.Collections.Generic.List<string>();
                        userInformation_DllUpdate.Add("Inventory benötigt ein Update um wieder zu funktionieren.");
                        DownloadInventoryUpdate(liz, userInformation_DllUpdate);
                        _dialogService.ShowMessage("Programm wird beendet.", "Programm wird beendet.\nBitte neu starten.", DialogButton.OK, DialogImage.Exclamation);
                        //Prog muss beendet werden
                        _myBase.Close();
                    }
                    else
                    {
                        // This assignment repeats the value already stored by the combined
                        // assign-and-test above.
                        _configurationDatabase.LizenzValide = true;
                    }
                }
                else
                {

                    // Outside demo mode, the license check alone sets the validity flag.
                    if (liz.CheckLizenz())
                    {
                        _configurationDatabase.LizenzValide = true;
                    }
                    else
                    {
                        _configurationDatabase.LizenzValide = false;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception during license or update handling marks the license invalid and
                // shows the error.
                _configurationDatabase.LizenzValide = false;
                _dialogService.ShowMessage(ex.Message, "Inventory Update Fehler #97563467");
            }
        }

        private void InitDrucklistenDB()
        {
            try
            {
                var ss = _container.Resolve<IConfigurationService>();
                // Print-list data is created with a null argument; failures are logged and do not
                // stop startup.
                ss.CreateDrucklistenData(null);
            }
            catch (Exception ex)
            {
                log.Error("InitDrucklistenDB:Fehler:", ex);
            }
        }

        private void SetMainWindowHeaderText()
        {
            try
            {
                var optionen = _container.Resolve<OptionenObj>("optio");
                var hilfsstring = "";
                // The title suffix is built only for a valid license; otherwise it is replaced
                // entirely by the demo notice, without a database or user part.
                if (_configurationDatabase.LizenzValide)
                {

                    // When connection strings come from App.config, the suffix names that source
                    // instead of the database names.
                    if (_configurationDatabase.getConstrFromAppConfig)
                    {
                        hilfsstring = " - DB:App.config";
                    }
                    else
                    {
                        // Database names are shown for ASV and for a host value that casts to 255.
                        // Mandant mode uses the login connection strings, the others the direct
                        // ones, formatted as "first/second".
                        if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASV || (int)ConfigurationDatabase.GetSVPrg() == 255)
                        {
                            if (_configurationDatabase.startupDB == constMandantFlag)
                            {
                                hilfsstring = $" - DB:{GetDatabaseNamesFromConnectionStr(_configurationDatabase?.ConnectionStrASVDBLogin)}/{GetDatabaseNamesFromConnectionStr(_configurationDatabase?.ConnectionStrInventoryDBLogin)}";
                            }
                            else
                            {
                                hilfsstring = $" - DB:{GetDatabaseNamesFromConnectionStr(_configurationDatabase?.ConnectionStrASV)}/{GetDatabaseNamesFromConnectionStr(_configurationDatabase?.ConnectionStrInventory)}";
                            }
                        }
                    }
                    // With password logon active, the user comes from the options object;
                    // otherwise a user is shown only in mandant mode and comes from this view
                    // model.
                    if (optionen.optLogOnPasswordAktiv)
                    {
                        hilfsstring += " - " + $"Benutzer: " + optionen.aktuellerUser?.username;
                    }
                    else
                    {
                        if (_configurationDatabase.startupDB == constMandantFlag)
                        {
                            hilfsstring += " - " + $"Benutzer: " + aktuellerUser?.username;
                        }
                    }
                }
                else
                {
                    // This notice text stands in for the whole suffix whenever the license is not
                    // valid.
                    hilfsstring = "  -  Demoversion. Maximal 5 Klassen sichtbar !";
                }

                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SVP)
                {
                    WindowTitle = "Inventory 2025 SVP " + hilfsstring;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASV)
                {
                    // For ASV, the API flag takes precedence over the dual flag. In each case
                    // mandant mode adds a "Mandant-" prefix, for example "Inventory <version>
                    // Mandant-ASV  - DB:a/b - Benutzer: x".
                    if (ConfigurationDatabase._isAPIASV)
                    {
                        WindowTitle = $"Inventory {InventoryVersion} ASV-Api" + hilfsstring;
                    }
                    else if (ConfigurationDatabase.pgASVDualflag)
                    {
                        if (_configurationDatabase.startupDB == constMandantFlag)
                        {
                            WindowTitle = $"Inventory {InventoryVersion} Mandant-ASV Dual" + hilfsstring;
                        }
                        else
                        {
                            WindowTitle = $"Inventory {InventoryVersion} ASV Dual" + hilfsstring;
                        }
                    }
                    else
                    {
                        if (_configurationDatabase.startupDB == constMandantFlag)
                        {
                            WindowTitle = $"Inventory {InventoryVersion} Mandant-ASV " + hilfsstring;
                        }
                        else
                        {
                            WindowTitle = $"Inventory {InventoryVersion} ASV " + hilfsstring;
                        }
                    }
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.ASVStandalone)
                {
                    WindowTitle = "Inventory 2025 Standalone " + hilfsstring;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.MUSS)
                {
                    WindowTitle = "Inventory 2025 dDB " + hilfsstring;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SchILD)
                {
                    WindowTitle = "Inventory 2025 SchILD " + hilfsstring;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SchILDWindows)
                {
                    // The LocalDB title also appends the folder the application started from,
                    // directly after the suffix.
                    WindowTitle = "Inventory 2025 LocalDB " + hilfsstring + _configurationDatabase.folderAppStart;
                }
                else if (ConfigurationDatabase.GetSVPrg() == HostProgramm.SONDERDB)
                {
                    WindowTitle = "Inventory 2025 SchILD-MSSQL " + hilfsstring;
                }
                else
                {
                    // An unknown host is logged and the program is closed, matching the handling
                    // in InitEnvironment.
                    log.Error(" Verwaltungsprogramm nicht gefunden...#w5srw5r");
                    eveCloseInventory(null, null);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }

        private string GetDatabaseNamesFromConnectionStr(string input)
        {
            // The input must not be null because Split is called on it directly; segments are
            // separated by semicolons.
            string[] words = input.Split(';');
            string database = "";
            foreach (string word in words)
            {
                // The first segment containing "Database" is used, case-sensitively. For
                // "Server=s;Database=inv;User Id=u" the result is "inv".
                if (word.Contains("Database"))
                {
                    // Only the literal "Database=" is removed, so any surrounding spaces in the
                    // segment stay in the result.
                    database = word.Replace("Database=", "");
                    break;
                }
            }
            // An empty string is returned when no segment contains "Database".
            return database;
        }
    }
}
