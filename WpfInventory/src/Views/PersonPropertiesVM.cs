/*
 * View model for the detail panel of whatever is selected in a person tree: a Schueler, Lehrer or
 * Praktikant, or a class. SetSelectedPerson and SetSelectedKlasse are the entry points. Choosing a
 * person loads the Exemplar items it has borrowed, updates the count and raises SendListOfLending,
 * then applies type-specific setup: picture, Konfession and visibility flags that depend on the
 * configured host program. Commands create, save and delete Praktikant entries. A new, unsaved
 * entry is marked by Id "-1" and by ModusNewPersonCreated. The lookup lists are loaded once, in
 * the constructor.
 */
using Entities;
using EFEntities;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Helpers;
using System.Windows;

namespace WpfInventory.Views
{       
    public class PersonPropertiesVM : ObservableObject
    {
        private ILernmittelService _lernmittelService;
        private readonly IDataService _ds;
        private readonly IPraktikantenService _PraktikantenService;
        private readonly IPictureProvider PictureService;
        private readonly IDialogService _DialogService;
        private readonly CommandsVM _commands;
        private readonly ConfigurationDatabase _configurationDatabase;

        /// <summary>
        /// Assigned only in SetOptionen.
        /// </summary>
        private OptionenObj _optionen;
        /// <summary>
        /// Set to true by ExecNew and back to false by ExecSave. The PersonProperties page reads it
        /// to suppress its focus event.
        /// </summary>
        public bool ModusNewPersonCreated = false;
        /// <summary>
        /// Set only by ExecNew and kept after saving. allowNoEdit reads it.
        /// </summary>
        private Schueler _tmpSchueler;
        private Exemplar _aktuellesExemplar;
        private bool _HidePersonalInfo;
        private Person _aktuellesObjekt;
        private MetaKlasse _aktuellesObjektKlasse;
        private ObservableCollection<Exemplar> _ListLernmittelAusgeliehen;
        private ObservableCollection<ListeMapKeyValue> _ListKonfess;
        public event EventHandler<LernmittelExemplareEventArgs> ExemplarSelected;
        public event EventHandler SendListOfLending;
        public event EventHandler NewPraktikantChoosen;
        public event EventHandler NewPraktikantCreated;
        public event EventHandler PraktikantDeleted;
        private List<ListeMapKeyValue> _ListReliUnterricht;
        private List<ListeMapKeyValue> _ListSprache;
        private string _AnzahlExemplare;
        private string _Id;
        private string _Konfession;
        private int _widthForm;
        private Visibility _allowVisibility;
        private Visibility _visKonfess;
        private DateTime localDBMinVal = new DateTime(1900, 1, 1);
        public PersonPropertiesVM(IDataService ds, CommandsVM u_commands, IDialogService u_dialog, IPraktikantenService _dbPraktikant, ILernmittelService u_ls, IPictureProvider pp, ConfigurationDatabase cd)
        {
            _configurationDatabase = cd;
            _commands = u_commands;
            PictureService = pp;
            _PraktikantenService = _dbPraktikant;
            _ds = ds;
            _lernmittelService = u_ls;
            _DialogService = u_dialog;

            // The lookup lists are read once here. ListKonfess is also what the Konfession setter
            // searches to resolve an Id.
            ListKonfess = new ObservableCollection<ListeMapKeyValue>(_ds.GetKonfessionen());
            ListReliUnterricht = _ds.GetRegligionsunterricht();
            ListSprache = _ds.GetSprachfolge();
            ListLernmittelAusgeliehen = new ObservableCollection<Exemplar>();
            _widthForm = 0;
        }
        /// <summary>
        /// Registers no toolbar commands for this view.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
        }
        public void SetOptionen(OptionenObj opt)
        {
            _optionen = opt;
            // HidePersonalInfo is false only if the current user has a role whose roleident equals
            // viewPersonalInfo. A null user or null role list propagates null through the chain
            // and therefore yields true.
            HidePersonalInfo = _optionen.aktuellerUser?.rollen?.Where(r => r.roleident == (int)enuRoles.viewPersonalInfo)?.FirstOrDefault() == null ? true : false;
        }
        /// <summary>
        /// Expects AktuellesPersObjekt to be set already, as SetSelectedPerson does. Unlike
        /// SetNewSchueler, both branches make visKonfess visible.
        /// </summary>
        public void SetNewPraktikant()
        {
            if (AktuellesPersObjekt != null)
            {
                visKonfess = Visibility.Visible;
                AktuellesPersObjekt.Picture = PictureService.GetImageSchuler(AktuellesPersObjekt);
                // For Untis or Moodle the editable fields are collapsed. For every other host they
                // are shown.
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.Untis || ConfigurationDatabase.GetSVPrg() == HostProgramm.Moodle)
                {
                    allowVisibility = System.Windows.Visibility.Collapsed;
                    visKonfess = Visibility.Visible;
                }
                else
                {
                    allowVisibility = System.Windows.Visibility.Visible;
                    visKonfess = Visibility.Visible;
                }
                // The Konfession setter looks the Id up in ListKonfess again and reassigns
                // KonfessKnz. hasChanges is cleared after that, so loading alone does not leave
                // the object marked as changed.
                if (AktuellesPersObjekt.KonfessKnz != null)
                {
                    Konfession = AktuellesPersObjekt.KonfessKnz.Id;
                }
                AktuellesPersObjekt.hasChanges = false;
                RaisePropertyChanged("AktuellesPersObjekt");
            }
            else
            {
                allowVisibility = System.Windows.Visibility.Collapsed;
                log.Info("personPropertiesVM AktuellesObjekt is null");
            }

        }
        public void SetNewSchueler()
        {
            if (AktuellesPersObjekt != null)
            {
                AktuellesPersObjekt.Picture = PictureService.GetImageSchuler(AktuellesPersObjekt);
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.Untis || ConfigurationDatabase.GetSVPrg() == HostProgramm.Moodle)
                {
                    allowVisibility = System.Windows.Visibility.Collapsed;
                    visKonfess = Visibility.Collapsed;
                }
                else
                {
                    allowVisibility = System.Windows.Visibility.Visible;
                    visKonfess = Visibility.Visible;
                }
                if (AktuellesPersObjekt.KonfessKnz != null)
                {
                    Konfession = AktuellesPersObjekt.KonfessKnz.Id;
                }
                AktuellesPersObjekt.hasChanges = false;
                RaisePropertyChanged("AktuellesPersObjekt");
            }
            else
            {
                allowVisibility = System.Windows.Visibility.Collapsed;
            }
        }
        /// <summary>
        /// Assigns the person and Id itself, so it works even when it is called directly. It sets
        /// no picture and no Konfession.
        /// </summary>
        public void SetNewLehrer(Entities.Lehrer obj)
        {
            AktuellesPersObjekt = obj;
            Id = obj.Id;
            RaisePropertyChanged("AktuellesPersObjekt");
            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.Untis || ConfigurationDatabase.GetSVPrg() == HostProgramm.Moodle)
            {
                allowVisibility = System.Windows.Visibility.Collapsed;
                visKonfess = Visibility.Collapsed;
            }
            else
            {
                allowVisibility = System.Windows.Visibility.Visible;
                visKonfess = Visibility.Visible;
            }
        }
        /// <summary>
        /// Event handler that reacts only when the sender's runtime type name exactly matches one
        /// of the three full names. Null, subclasses and other types are ignored. It reloads only
        /// the borrowed list and skips the type-specific setup.
        /// </summary>
        public void SetNewBuchung(object sender, EventArgs e)
        {
            if (sender?.GetType().ToString() == "Entities.Schueler" || sender?.GetType().ToString() == "Entities.Lehrer" || sender?.GetType().ToString() == "Entities.Praktikant")
            {
                AktuellesPersObjekt = (Entities.Person)sender;
                if (AktuellesPersObjekt != null)
                {
                    LoadLernmittelNewPerson();
                }
            }
        }
        public void SetSelectedKlasse(MetaKlasse mk)
        {
            // The person is cleared first, so KlassenDarstellung falls back to the class.
            SetSelectedPersonToNothing();
            AktuellesObjektKlasse = mk;
        }
        public void SetSelectedPerson(Person bg)
        {
            // The class is cleared first so that KlassenDarstellung shows the person.
            AktuellesObjektKlasse = null;
            if (bg == null)
            {
                SetSelectedPersonToNothing();
                return;
            }
            // The borrowed list is loaded before type dispatch. A Person subtype not named below
            // gets only that list.
            SetNewPersonMapToTypeVM(bg);
            if (bg.GetType().ToString() == "Entities.Schueler")
            {
                SetNewSchueler();
            }
            else if (bg.GetType().ToString() == "Entities.Praktikant")
            {
                SetNewPraktikant();
            }
            else if (bg.GetType().ToString() == "Entities.Lehrer")
            {
                SetNewLehrer((Entities.Lehrer)bg);
            }
        }
        public void SetSelectedPersonToNothing()
        {

            AktuellesPersObjekt = null;
            // Clears the current collection in place and resets the displayed count to an empty
            // string, not "0".
            ListLernmittelAusgeliehen.Clear();
            AnzahlExemplare = "";
        }
        private void SetNewPersonMapToTypeVM(Person bg)
        {
            AktuellesPersObjekt = bg;
            LoadLernmittelNewPerson();
        }
        private void LoadLernmittelNewPerson()
        {
            // The old collection is emptied before it is replaced, so anything still holding the
            // previous instance sees no stale entries.
            ListLernmittelAusgeliehen.Clear();
            if (AktuellesPersObjekt != null)
            {
                if (AktuellesPersObjekt.personArt == PersonArt.Schueler)
                {
                    // The name comparison ignores case through ToUpper. For a Schueler with
                    // isAbgaenger set, SetExemplarRueckDatToNow runs before GetExemplarePerson, so
                    // the list fetched next already reflects it.
                    if ((ConfigurationDatabase.Schulverwaltung.ToUpper() == "ASV") || (ConfigurationDatabase.Schulverwaltung.ToUpper() == "ASVDUAL"))
                    {
                        if (((Schueler)AktuellesPersObjekt).isAbgaenger)
                        {
                            _lernmittelService.SetExemplarRueckDatToNow(AktuellesPersObjekt.Id, AktuellesPersObjekt.personArt);
                        }
                    }
                }
                var _exemplareDerPerson = new List<Exemplar>();
                _exemplareDerPerson = _lernmittelService.GetExemplarePerson(AktuellesPersObjekt.Id, AktuellesPersObjekt.personArt);
                // Orders the borrowed items by verkauft, descending.
                ListLernmittelAusgeliehen = new ObservableCollection<Exemplar>(_exemplareDerPerson.OrderByDescending(s => s.verkauft).ToList());
                // The event args receive a separate List copy of the collection.
                var _eventArgs = new ExemplareListEventArgs(ListLernmittelAusgeliehen.ToList());
                if (SendListOfLending != null)
                {
                    SendListOfLending(AktuellesPersObjekt, _eventArgs);
                }
            } else
            {
                System.Console.WriteLine("personPropertiesVM AktuellesObjekt is null");
            }
            // When there is no person, the list was just cleared, so the count becomes "0".
            AnzahlExemplare = _ListLernmittelAusgeliehen.Count.ToString();
        }
        
        public ICommand cmdLeftDoubleClickCommand
        {
            get
            {
                // Has no canExecute predicate, so it is always enabled.
                return new RelayCommand(execLMSelected);
            }
        }
        public Schueler tmpSchueler
        {
            get { return _tmpSchueler; }
            set
            {
                _tmpSchueler = value;
            }
        }
        public ICommand cmdSavePraktikantCommand
        {
            get
            {
                return new RelayCommand(ExecSave, canExecSave);
            }
        }
        public ICommand cmdDeletePraktikantCommand
        {
            get
            {
                return new RelayCommand(ExecDelete, canExecDelete);
            }
        }
        public ICommand cmdNewPraktikantCommand
        {
            get
            {
                return new RelayCommand(ExecNew, canExecNew);
            }
        }
        private bool canExecCancel()
        {
            return true;
        }
        private void ExecCancel()
        {
            
        }
        /// <summary>
        /// Only for Praktikant objects, because of the cast below. Subscribers to
        /// NewPraktikantCreated are notified before saving, while Id is still "-1". The service
        /// then returns the stored Id, and SetSelectedPerson reloads the panel with it.
        /// </summary>
        private void ExecSave(object o)
        {
            if (AktuellesPersObjekt.Id == "-1")
            {
                NewPraktikantCreated(AktuellesPersObjekt, System.EventArgs.Empty);
            }
            AktuellesPersObjekt.Id = _PraktikantenService.SaveUpdatePraktikant((Praktikant) AktuellesPersObjekt);
            SetSelectedPerson(AktuellesPersObjekt);
            ModusNewPersonCreated = false;
        }
        /// <summary>
        /// Returns true when a Praktikant has unsaved changes, or whenever a person is selected and
        /// the host is Webuntis or MoodleStammdatenPlugin. For example, a Schueler under Webuntis
        /// is saveable, but under Untis it is not.
        /// </summary>
        private bool canExecSave(object o)
        {
            if (AktuellesPersObjekt == null)
            {
                return false;
            }
            Person tmpSchueler = AktuellesPersObjekt;
            if (tmpSchueler.personArt == PersonArt.Praktikant)
            {
                if (tmpSchueler.hasChanges)
                {
                    return true;
                }
            }
            if (ConfigurationDatabase.GetSVPrg() == HostProgramm.Webuntis || ConfigurationDatabase.GetSVPrg() == HostProgramm.MoodleStammdatenPlugin)
            {
                return true;
            }
            return false;
        }
        private void ExecDelete(object o)
        {
            // Deletes only when the person has no borrowed items; otherwise it shows a message
            // instead.
            if (ListLernmittelAusgeliehen.Count == 0)
            {
                _PraktikantenService.DeletePraktikant((Praktikant)AktuellesPersObjekt);
                if (PraktikantDeleted != null)
                {
                    // Raised before the selection is cleared, so subscribers receive the deleted
                    // object as the sender.
                    PraktikantDeleted(AktuellesPersObjekt, System.EventArgs.Empty);
                }
                AktuellesPersObjekt = null;
                ListLernmittelAusgeliehen.Clear();
            } else
            {
                _DialogService.ShowMessage("Gast kann nicht gelöscht werden, da er Lernmittel ausgeliehen hat.", "Fehler!", DialogButton.OK, DialogImage.Information);
            }
        }
        private bool canExecDelete(object o)
        {
            if (AktuellesPersObjekt == null)
            {
                return false;
            }
            // Only Praktikant entries can be deleted.
            if (AktuellesPersObjekt.personArt == PersonArt.Praktikant)
            {
                return true;
            }
            return false;
        }
        private void ExecNew(object o)
        {
            // The flag tells the page to stop raising its focus event until ExecSave clears it.
            ModusNewPersonCreated = true;
            tmpSchueler = new Praktikant();
            // Id "-1" is the marker ExecSave checks to recognise an unsaved new entry.
            tmpSchueler.Id = "-1";
            // Sets the birth date to ten years before now and the creation date to now.
            tmpSchueler.GebDat = DateTime.Now.AddYears(-10);
            tmpSchueler.Datum_Anlage = DateTime.Now;
            AktuellesPersObjekt = tmpSchueler;
            // allowNoEdit and allowEdit depend on tmpSchueler and have no setters, so their change
            // is announced by hand.
            RaisePropertyChanged("allowNoEdit");
            RaisePropertyChanged("allowEdit");
            NewPraktikantChoosen(AktuellesPersObjekt, System.EventArgs.Empty);
        }
        private bool canExecNew(object o)
        {
            return true;
        }
        private void execLMSelected(object obj)
        {
            if (ExemplarSelected != null)
            {
                var _eventArgs = new LernmittelExemplareEventArgs();
                // Sends the Exemplar selected at that moment. The command parameter obj is
                // ignored.
                _eventArgs.aktuellesExemplar = _aktuellesExemplar;  
                ExemplarSelected(this, _eventArgs);
            }
        }
        public Exemplar aktuellesExemplar
        {
            get { return _aktuellesExemplar; }
            set
            {
                _aktuellesExemplar = value;
                RaisePropertyChanged("aktuellesExemplar");
            }
        }
        public bool HidePersonalInfo
        {
            get { return _HidePersonalInfo; }
            set
            {
                _HidePersonalInfo = value;
                RaisePropertyChanged("HidePersonalInfo");
            }
        }
        /// <summary>
        /// Person (Lehrer,Schüler,Praktikant) aus "PersonenTree"
        /// </summary>
        public Person AktuellesPersObjekt
        {
            get { return _aktuellesObjekt; }
            set
            {
                // There is no equality check, so every assignment notifies. KlassenDarstellung is
                // raised too because it depends on the person.
                _aktuellesObjekt = value;
                RaisePropertyChanged("KlassenDarstellung");
                RaisePropertyChanged("AktuellesPersObjekt");
            }
        }
        /// <summary>
        /// Person (Klasse) aus "PersonenTree")
        /// </summary>
        public MetaKlasse AktuellesObjektKlasse
        {
            get { return _aktuellesObjektKlasse; }
            set
            {
                _aktuellesObjektKlasse = value;
                RaisePropertyChanged("AktuellesObjektKlasse");
                RaisePropertyChanged("KlassenDarstellung");
            }
        }
        /// <summary>
        /// Liste der Lernmittel die der Person ausgeliehen wurden
        /// </summary>
        public ObservableCollection<Exemplar> ListLernmittelAusgeliehen
        {
            get { return _ListLernmittelAusgeliehen; }
            set
            {
                _ListLernmittelAusgeliehen = value;
                RaisePropertyChanged("ListLernmittelAusgeliehen");
            }
        }
        /// <summary>
        /// Liste der Konfessionen
        /// </summary>
        public ObservableCollection<ListeMapKeyValue> ListKonfess
        {
            get { return _ListKonfess; }
            set
            {
                // This setter, like those of ListReliUnterricht and ListSprache, raises no change
                // notification, so a binding does not see a list replaced after construction.
                _ListKonfess = value;
            }
        }
        /// <summary>
        /// Liste der Religionsunterrichte für die Schüler
        /// </summary>
        public List<ListeMapKeyValue> ListReliUnterricht
        {
            get { return _ListReliUnterricht; }
            set
            {
                _ListReliUnterricht = value;
            }
        }
        /// <summary>
        /// Liste der Sprachfolgen für die Schüler
        /// </summary>
        public List<ListeMapKeyValue> ListSprache
        {
            get { return _ListSprache; }
            set
            {
                _ListSprache = value;
            }
        }
        /// <summary>
        /// gibt die Anzahl der Ausleihen der Person wieder
        /// </summary>
        public string AnzahlExemplare
        {
            get { return _AnzahlExemplare; }
            set
            {
                _AnzahlExemplare = value;
                RaisePropertyChanged("AnzahlExemplare");
            }
        }
        /// <summary>
        /// Klassensetzung
        /// </summary>
        public string KlassenDarstellung
        {
            get
            {
                // A selected class wins over the person. An exact Klasse shows its Bezeichnung, a
                // space and the Klassenlehrer's Bezeichnung; with no teacher, for example "5a ",
                // the trailing space remains. Otherwise a Schueler shows KlassenKZ and a
                // Praktikant shows "Praktikanten". Any other case, and any exception, gives "".
                try
                {
                    if (_aktuellesObjektKlasse != null)
                    {
                        // The exact type comparison means subclasses of Klasse do not take this
                        // branch.
                        if (_aktuellesObjektKlasse.GetType() == typeof(Klasse))
                        {
                            var _lehrer = ((Klasse)_aktuellesObjektKlasse).Klassenlehrer?.Bezeichnung;
                            return _aktuellesObjektKlasse.Bezeichnung + " " + _lehrer;
                        }
                    }
                    if (AktuellesPersObjekt?.personArt == PersonArt.Schueler)
                    {
                        return ((Schueler)AktuellesPersObjekt).KlassenKZ;
                    }
                    else if (AktuellesPersObjekt?.personArt == PersonArt.Praktikant)
                    {
                        return "Praktikanten";
                    }
                }
                catch (Exception)
                {
                }
                return "";
            }
        }
        public string Id
        {
            get { return _Id; }
            set
            {
                _Id = value;
                RaisePropertyChanged("Id");
            }
        }
        public string Konfession
        {
            get { return _Konfession; }
            set
            {
                _Konfession = value;
                if (AktuellesPersObjekt != null)
                {
                    // Sets KonfessKnz to the matching list entry, or to null when no entry has
                    // that Id.
                    AktuellesPersObjekt.KonfessKnz = (_ListKonfess.Where(s => s.Id == value)).FirstOrDefault();
                }
                RaisePropertyChanged("Konfession");
            }
        }
        public int widthForm
        {
            get { return _widthForm; }
            set
            {
                _widthForm = value;
                RaisePropertyChanged("widthForm");
            }
        }
        public Visibility allowVisibility
        {
            get { return _allowVisibility; }
            set { _allowVisibility = value; 
                RaisePropertyChanged("allowVisibility"); }
        }
        public Visibility visKonfess
        {
            get { return _visKonfess; }
            set
            {
                _visKonfess = value;
                RaisePropertyChanged("visKonfess");
            }
        }
        public bool allowNoEdit
        {
            get
            {
                // True only when the entry created by ExecNew is a Praktikant. Because tmpSchueler
                // is never reset, the value stays true after the first ExecNew.
                if (tmpSchueler != null)
                {
                    if (tmpSchueler.personArt == PersonArt.Praktikant)
                    {
                        return true;
                    }
                    return false;
                }
                return false;
            }
        }
        public bool allowEdit
        {
            get { return !allowNoEdit; }
        }
    } // Ende class personPropertyVM
}
