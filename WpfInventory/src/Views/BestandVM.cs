using Business;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using Unity;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Helpers;

namespace WpfInventory.Views
{
    /// <summary>
    /// View model of the stock view: the textbook titles (upper grid) and the copies of the
    /// selected title (lower grid), with the toolbar jobs to create, save and delete titles, add
    /// and delete copies, print labels and the stock list, load a cover picture and look up book
    /// data by ISBN.
    /// </summary>
    public class BestandVM : ObservableObject
    {
        #region Felder
        private readonly IUnityContainer _container;
        private readonly ILernmittelService _lmService;
        private readonly IOrteService _orteService;
        private readonly IPictureProvider _pictureProvider;
        private readonly IPrintService _printService;
        private readonly IDialogService _dialogService;
        private readonly IInfoMsgRepository _InfoMsgRepo;
        private ObservableCollection<Lernmittel> _ListLernmittel;
        private Lernmittel _AktuellesLernmittel;
        private ObservableCollection<Exemplar> _ListExemplare = new ObservableCollection<Exemplar>();
        private Exemplar _AktuellesExemplar;
        private ObservableCollection<Ort> _ListOrte;
        private IList _ListExemplareSelected;

        /// <summary>
        /// Role "allowSaveLernmittel" (users.ebenen): only its holders may save titles.
        /// </summary>
        private const int roleSaveLernmittel = 16;

        public IConfigurationService _configservice;
        public Bestand _myHoster;
        #endregion

        #region events
        /// <summary>
        /// Status bar of the main window: the sender of eveSetMaxValStatusBar is the maximum as a
        /// boxed int, eveTriggerStatusBarValue advances the bar by one.
        /// </summary>
        public event EventHandler eveSetMaxValStatusBar;
        public event EventHandler eveTriggerStatusBarValue;
        /// <summary>
        /// Opens the dialog for new copies (ExemplareListEventArgs with the title and its copies).
        /// </summary>
        public event EventHandler eveNeueExemplare;
        /// <summary>
        /// Opens the sold copies for a date range (LernmittelListEventArgs).
        /// </summary>
        public event EventHandler eveExemplareVerkauft;
        #endregion

        #region Konstruktor
        public BestandVM(IUnityContainer cont)
        {
            _container = cont;
            _lmService = _container.Resolve<ILernmittelService>();
            _configservice = _container.Resolve<IConfigurationService>();
            _orteService = _container.Resolve<IOrteService>();
            _pictureProvider = _container.Resolve<IPictureProvider>();
            _printService = _container.Resolve<IPrintService>();
            _dialogService = _container.Resolve<IDialogService>();
            _InfoMsgRepo = _container.Resolve<IInfoMsgRepository>();
            RefreshListLernmittel();
        }
        #endregion

        // Resolved on use: the shared toolbar is registered as an instance at start-up.
        private CommandsVM _commands => _container.Resolve<CommandsVM>();

        public override void AnmeldenAnCommands()
        {
            _commands.CleanupContextMenue();
            _commands.InitButton1(ExecNeuesLernmittel, canExecNeuesLernmittel, "Neues Lernmittel", "Ein neues Lernmittel anlegen", false);
            _commands.InitButton2(ExecSpeichern, canExecSpeichern, "Speichern", "Die geänderten Lernmittel und Exemplare speichern", false);
            _commands.InitButton3(ExecLernmittelLoeschen, canExecLernmittelLoeschen, "Lernmittel löschen", "Das gewählte Lernmittel mit seinen freien Exemplaren löschen", false);
            _commands.InitButton4(ExecNeueExemplare, canExecNeueExemplare, "Neue Exemplare", "Exemplare zum gewählten Lernmittel hinzufügen", false);
            _commands.InitButton5(ExecExemplareLoeschen, canExecExemplarAuswahl, "Exemplare löschen", "Die markierten Exemplare löschen", false);
            _commands.InitButton6(ExecEtikettenDrucken, canExecExemplarAuswahl, "Etiketten drucken", "Etiketten der markierten Exemplare drucken", false);
            _commands.InitButton7(ExecBestandDrucken, canExecBestandDrucken, "Bestand drucken", "Die Lernmittel in der angezeigten Reihenfolge drucken", false);
            _commands.InitButton8(ExecInetLookup, canExecIsbn, "ISBN-Suche", "Die Buchdaten des Lernmittels über die ISBN suchen", false);
            _commands.InitButton9(ExecBuchcover, canExecIsbn, "Buchcover", "Falsches Cover oder falsche Buchdaten melden, eigenes Bild verwenden", false);
            _commands.InitButton10(ExecExemplareVerkauft, null, "Verkaufte Exemplare", "Die verkauften Exemplare eines Zeitraums anzeigen", false);
        }

        #region Properties
        public ObservableCollection<Lernmittel> ListLernmittel
        {
            get => _ListLernmittel;
            set
            {
                _ListLernmittel = value;
                RaisePropertyChanged("ListLernmittel");
            }
        }

        /// <summary>
        /// Selecting a title loads its copies.
        /// </summary>
        public Lernmittel AktuellesLernmittel
        {
            get => _AktuellesLernmittel;
            set
            {
                _AktuellesLernmittel = value;
                RaisePropertyChanged("AktuellesLernmittel");
                ExemplareGetAndMap();
            }
        }

        public ObservableCollection<Exemplar> ListExemplare
        {
            get => _ListExemplare;
            set
            {
                _ListExemplare = value;
                RaisePropertyChanged("ListExemplare");
            }
        }

        public Exemplar AktuellesExemplar
        {
            get => _AktuellesExemplar;
            set
            {
                _AktuellesExemplar = value;
                RaisePropertyChanged("AktuellesExemplar");
            }
        }

        public ObservableCollection<Ort> ListOrte
        {
            get => _ListOrte;
            set
            {
                _ListOrte = value;
                RaisePropertyChanged("ListOrte");
            }
        }

        /// <summary>
        /// Item views of the two grids, set by the view; they carry the sort order chosen there.
        /// </summary>
        public ItemCollection ListLernmittelSorted { get; set; }
        public ItemCollection ListExemplareSorted { get; set; }

        /// <summary>
        /// The copies marked in the lower grid; null when none is marked.
        /// </summary>
        public IList ListExemplareSelected
        {
            get => _ListExemplareSelected;
            set => _ListExemplareSelected = value;
        }
        #endregion

        #region Laden und Auswahl
        /// <summary>
        /// Reloads the titles and keeps the selected one.
        /// </summary>
        public void RefreshListLernmittel()
        {
            string id = AktuellesLernmittel?.Id;
            ListLernmittel = new ObservableCollection<Lernmittel>(_lmService.GetInitBestandLernmittel());
            AktuellesLernmittel = ListLernmittel.FirstOrDefault(s => s.Id == id);
            _myHoster?.UPDateGrids(false);
        }

        /// <summary>
        /// Loads the copies and the cover of the selected title (and the titles on first use).
        /// </summary>
        public void ExemplareGetAndMap()
        {
            if (ListLernmittel == null)
            {
                RefreshListLernmittel();
                return;
            }
            if (AktuellesLernmittel == null || string.IsNullOrEmpty(AktuellesLernmittel.Id))
            {
                ListExemplare = new ObservableCollection<Exemplar>();
                return;
            }
            List<Exemplar> exemplare = _lmService.GetExemplareDesLernmittels(AktuellesLernmittel.Id);
            AktuellesLernmittel.Exemplare = exemplare;
            AktuellesLernmittel.CoverLernmittel = _pictureProvider.GetImageLernmittel(AktuellesLernmittel.ISBN);
            ListExemplare = new ObservableCollection<Exemplar>(exemplare);
        }

        public void RefreshOrte()
        {
            ListOrte = new ObservableCollection<Ort>(_orteService.GetOrte());
        }

        /// <summary>
        /// Selects the title of the given title or copy; false when it is not in the stock.
        /// </summary>
        public bool SelectLernmittel(LernmittelExemplareEventArgs e)
        {
            if (ListLernmittel == null)
                RefreshListLernmittel();
            string id = e?.aktuellesLernmittel?.Id ?? e?.aktuellesExemplar?.Id;
            Lernmittel found = ListLernmittel.FirstOrDefault(s => s.Id == id);
            if (found == null)
                return false;
            AktuellesLernmittel = found;
            return true;
        }

        public bool SelectLernmittel(object sender, LernmittelExemplareEventArgs e) => SelectLernmittel(e);

        public void SelectExemplar(Exemplar ex)
        {
            AktuellesExemplar = ListExemplare.FirstOrDefault(s => s.IdExemplar == ex?.IdExemplar);
        }

        /// <summary>
        /// Search of the search view: titles whose title, ISBN or id contains the text.
        /// </summary>
        public List<InvBase> SearchLernmittel(string suchString)
        {
            if (ListLernmittel == null)
                RefreshListLernmittel();
            string such = (suchString ?? "").ToLower();
            return ListLernmittel.Where(s => (s.Titel1 ?? "").ToLower().Contains(such)
                                             || (s.ISBN ?? "").ToLower().Contains(such)
                                             || (s.Id ?? "").ToLower().Contains(such)).Cast<InvBase>().ToList();
        }
        #endregion

        #region Lernmittel
        private bool canExecNeuesLernmittel() => ListLernmittel != null;

        private void ExecNeuesLernmittel()
        {
            string id = _lmService.SaveUpdateLernmittel(new Lernmittel());
            RefreshListLernmittel();
            AktuellesLernmittel = ListLernmittel.FirstOrDefault(s => s.Id == id);
        }

        private bool canExecSpeichern()
        {
            return _container.Resolve<OptionenObj>("optio").aktuellerUser?.rollen.Where(r => r.roleident == roleSaveLernmittel).FirstOrDefault() != null;
        }

        /// <summary>
        /// Saves every edited title and every edited copy of the selected title.
        /// </summary>
        private void ExecSpeichern()
        {
            try
            {
                int anzahl = 0;
                foreach (Lernmittel lm in ListLernmittel.Where(s => s.hasChanges))
                {
                    _lmService.SaveUpdateLernmittel(lm);
                    lm.hasChanges = false;
                    anzahl++;
                }
                foreach (Exemplar ex in ListExemplare.Where(s => s.hasChanges))
                {
                    _lmService.UpdateExemplar(ex);
                    ex.hasChanges = false;
                    anzahl++;
                }
                _InfoMsgRepo.SetInfoMessage(new InfoMsg($"{anzahl} Änderungen gespeichert.", enumErrorIcons.OK));
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _InfoMsgRepo.SetInfoMessage(new InfoMsg("Fehler beim Speichern: " + ex.Message, enumErrorIcons.Error));
            }
        }

        private bool canExecLernmittelLoeschen() => AktuellesLernmittel != null;

        /// <summary>
        /// Lent copies keep their title: only the free copies are deleted then.
        /// </summary>
        private void ExecLernmittelLoeschen()
        {
            if (_dialogService.ShowMessage($"Soll das Lernmittel \"{AktuellesLernmittel.Titel1}\" gelöscht werden?", "Lernmittel löschen",
                    DialogButton.YesNo, DialogImage.Question) != DialogResponse.Yes)
                return;
            if (!_lmService.DeleteLernmittel(AktuellesLernmittel, false))
                _InfoMsgRepo.SetInfoMessage(new InfoMsg("Das Lernmittel konnte nicht gelöscht werden.", enumErrorIcons.Error));
            RefreshListLernmittel();
        }

        private bool canExecBestandDrucken() => ListLernmittel != null && ListLernmittel.Any();

        private void ExecBestandDrucken()
        {
            List<Lernmittel> liste = ListLernmittelSorted != null
                ? ListLernmittelSorted.OfType<Lernmittel>().ToList()
                : ListLernmittel.ToList();
            _printService.PrintLernmittel(liste);
        }

        private bool canExecIsbn() => AktuellesLernmittel != null && !string.IsNullOrEmpty(AktuellesLernmittel.ISBN);

        /// <summary>
        /// Looks up the selected title by its ISBN; the user confirms field by field which of the
        /// found data replace the title's data (the found cover is stored by the lookup itself).
        /// </summary>
        private void ExecInetLookup()
        {
            Lernmittel lm = AktuellesLernmittel;
            Lernmittel gefunden = new Lernmittel { ISBN = lm.ISBN, Titel1 = lm.Titel1 };
            string ergebnis = _lmService.InetLookup(ref gefunden);
            if (ergebnis != "Ok")
            {
                _InfoMsgRepo.SetInfoMessage(new InfoMsg($"Keine Buchdaten zur ISBN {lm.ISBN} gefunden ({ergebnis}).", enumErrorIcons.Warn));
                return;
            }
            lm.CoverLernmittel = gefunden.CoverLernmittel = _pictureProvider.GetImageLernmittel(lm.ISBN);
            INetLookupFinalize dlg = new INetLookupFinalize();
            INetLookupFinalizeVM vm = (INetLookupFinalizeVM)dlg.DataContext;
            if (!vm.SetInitValues(gefunden) || dlg.ShowDialog() != true)
                return;
            if (vm.Titel1cbx) lm.Titel1 = vm.Titel1;
            if (vm.Titel2cbx) lm.Titel2 = vm.Titel2;
            if (vm.Autorcbx) lm.Autor = vm.Autor;
            if (vm.Herausgebercbx) lm.Verlag = vm.Herausgeber;
            if (vm.Preiscbx) lm.PreisSchueler = gefunden.PreisSchueler;
            _lmService.SaveUpdateLernmittel(lm);
            lm.hasChanges = false;
        }

        /// <summary>
        /// Cover dialog: a wrong cover or wrong book data is reported to the book data service,
        /// an own picture replaces the cover (stored under the ISBN, as the lookup stores covers).
        /// </summary>
        private void ExecBuchcover()
        {
            Lernmittel lm = AktuellesLernmittel;
            PopUp.DeleteBookIcon dlg = new PopUp.DeleteBookIcon();
            PopUp.DeleteBookIconVM vm = new PopUp.DeleteBookIconVM();
            vm.AnmeldenAnCommands();
            vm.PutData(lm);
            dlg.DataContext = vm;
            if (dlg.ShowDialog() != true)
                return;
            if (vm.Bildfalsch || vm.Textfalsch)
                _lmService.LookupDeleteIcon(lm);
            if (!string.IsNullOrEmpty(vm.UseOwnPic))
            {
                BitmapImage img = new BitmapImage(new Uri(vm.UseOwnPic));
                if (_pictureProvider.SaveImageLernmittelToDB(img, lm.ISBN, "LM"))
                    lm.CoverLernmittel = img;
            }
        }

        public void ExecInetLookupAlle()
        {
            ISBNSuchlaufWCF(false);
        }

        /// <summary>
        /// Completes every title with an ISBN from the book data service (empty fields only, the
        /// cover goes to the picture store) and saves the titles that changed. Silent: no
        /// messages (the monthly run at start-up).
        /// </summary>
        public void ISBNSuchlaufWCF(bool isSilent)
        {
            try
            {
                List<Lernmittel> liste = ListLernmittel?.ToList() ?? _lmService.GetInitBestandLernmittel();
                eveSetMaxValStatusBar?.Invoke(liste.Count, EventArgs.Empty);
                int anzahl = 0;
                foreach (Lernmittel item in liste)
                {
                    eveTriggerStatusBarValue?.Invoke(this, EventArgs.Empty);
                    if (string.IsNullOrEmpty(item.ISBN))
                        continue;
                    Lernmittel lm = item;
                    string vorher = lm.Titel1 + lm.Titel2 + lm.Autor + lm.Verlag + lm.PreisSchueler;
                    _lmService.InetLookupBC(ref lm);
                    if (vorher != lm.Titel1 + lm.Titel2 + lm.Autor + lm.Verlag + lm.PreisSchueler)
                    {
                        _lmService.SaveUpdateLernmittel(lm);
                        anzahl++;
                    }
                }
                if (!isSilent)
                    _InfoMsgRepo.SetInfoMessage(new InfoMsg($"ISBN-Suchlauf beendet: {anzahl} Lernmittel ergänzt.", enumErrorIcons.Information));
                RefreshListLernmittel();
            }
            catch (Exception ex)
            {
                log.Error(ex);
                if (!isSilent)
                    _InfoMsgRepo.SetInfoMessage(new InfoMsg("ISBN-Suchlauf fehlgeschlagen: " + ex.Message, enumErrorIcons.Error));
            }
        }
        #endregion

        #region Exemplare
        private bool canExecNeueExemplare() => AktuellesLernmittel != null && !string.IsNullOrEmpty(AktuellesLernmittel.Id);

        private void ExecNeueExemplare()
        {
            eveNeueExemplare?.Invoke(this, new ExemplareListEventArgs(ListExemplare.ToList(), AktuellesLernmittel));
        }

        private bool canExecExemplarAuswahl() => ListExemplareSelected != null && ListExemplareSelected.Count > 0;

        /// <summary>
        /// Marks the copies as deleted (they stay in the write-off list).
        /// </summary>
        private void ExecExemplareLoeschen()
        {
            List<Exemplar> auswahl = ListExemplareSelected.OfType<Exemplar>().ToList();
            if (_dialogService.ShowMessage($"Sollen {auswahl.Count} Exemplare gelöscht werden?", "Exemplare löschen",
                    DialogButton.YesNo, DialogImage.Question) != DialogResponse.Yes)
                return;
            int anzahl = auswahl.Count(ex => _lmService.DeleteExemplarSoft(ex));
            _InfoMsgRepo.SetInfoMessage(new InfoMsg($"{anzahl} Exemplare gelöscht.", enumErrorIcons.Information));
            ExemplareGetAndMap();
        }

        private void ExecEtikettenDrucken()
        {
            _printService.PrintExmplarLabelList(ListExemplareSelected.OfType<Exemplar>().ToList());
        }

        private void ExecExemplareVerkauft()
        {
            eveExemplareVerkauft?.Invoke(this, new LernmittelListEventArgs(null));
        }
        #endregion
    }
}
