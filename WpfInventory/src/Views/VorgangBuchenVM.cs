using Business;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using Unity;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    /// <summary>
    /// View model of the lending desk: scanned copies and titles are collected as booking rows
    /// (VorgangBuchenObj) for the current borrower and booked with each row's transaction
    /// (lend, return, sale, lost) through the lending service.
    /// </summary>
    public class VorgangBuchenVM : ObservableObject
    {
        #region Felder
        public IUnityContainer _container;
        private readonly ILendingService _lendingService;
        private readonly IInfoMsgRepository _InfoMsgRepo;
        // Resolved on use: the shared toolbar is registered as an instance at start-up.
        private CommandsVM _commands => _container.Resolve<CommandsVM>();
        private ObservableCollection<VorgangBuchenObj> _GridListVorgang = new ObservableCollection<VorgangBuchenObj>();
        private InvBase _AktuellePerson;
        private bool _ScanErfolgreich;
        #endregion

        #region events
        /// <summary>
        /// Raised with the scanned text as sender; the main window interprets and books it
        /// (vm_eveScannerInput).
        /// </summary>
        public event EventHandler eveScannerInput;
        #endregion

        #region Konstruktor
        public VorgangBuchenVM(IUnityContainer cont)
        {
            _container = cont;
            _lmService = _container.Resolve<ILernmittelService>();
            _ConfigurationService = _container.Resolve<IConfigurationService>();
            _lendingService = _container.Resolve<ILendingService>();
            _InfoMsgRepo = _container.Resolve<IInfoMsgRepository>();
        }
        #endregion

        /// <summary>
        /// Button 1 books all rows for the current borrower, button 2 discards the rows.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
            _commands.CleanupContextMenue();
            _commands.InitButton1(ExecBuchen, canExecBuchen, "Buchen", "Die Vorgänge für den Leihnehmer buchen", false);
            _commands.InitButton2(ExecVerwerfen, canExecVerwerfen, "Verwerfen", "Die erfassten Vorgänge verwerfen", false);
            _commands.InitButton3(null, null, null, "", false);
            _commands.InitButton4(null, null, null, "", false);
            _commands.InitButton5(null, null, null, "", false);
            _commands.InitButton6(null, null, null, "", false);
            _commands.InitButton7(null, null, null, "", false);
            _commands.InitButton8(null, null, null, "", false);
            _commands.InitButton9(null, null, null, "", false);
        }

        #region Properties
        public ILernmittelService _lmService { get; }
        public IConfigurationService _ConfigurationService { get; }

        public ObservableCollection<VorgangBuchenObj> GridListVorgang
        {
            get => _GridListVorgang;
            set
            {
                _GridListVorgang = value;
                RaisePropertyChanged("GridListVorgang");
            }
        }

        /// <summary>
        /// The borrower the rows are booked for; null while a class or nothing is selected.
        /// </summary>
        public InvBase AktuellePerson
        {
            get => _AktuellePerson;
            set
            {
                _AktuellePerson = value;
                RaisePropertyChanged("AktuellePerson");
            }
        }

        /// <summary>
        /// Result of the last scan, for the indicator of the view.
        /// </summary>
        public bool ScanErfolgreich
        {
            get => _ScanErfolgreich;
            set
            {
                _ScanErfolgreich = value;
                RaisePropertyChanged("ScanErfolgreich");
            }
        }

        /// <summary>
        /// Option: the view pulls the focus back to the scan field.
        /// </summary>
        public bool OptLogikFocusCatcher => _container.Resolve<OptionenObj>("optio").optLogikFocusCatcher;
        #endregion

        #region Scanner
        public void ScannerInputReturnKeyPressed(string scannerInput)
        {
            eveScannerInput?.Invoke(scannerInput, EventArgs.Empty);
        }

        public void SetScanresultToSuccess() => ScanErfolgreich = true;

        public void SetScanresultToError() => ScanErfolgreich = false;

        /// <summary>
        /// A person becomes the borrower; any other selection (class, group) clears it.
        /// </summary>
        public void SetSelectedInvBaseObj(InvBase obj)
        {
            AktuellePerson = obj as Person;
        }

        /// <summary>
        /// A copy that is held by someone comes in as a return, anything else as a loan due in
        /// one year; the transaction can be changed in the row.
        /// </summary>
        public void SetItemToGridListVorgang(VorgangBuchenObj obj)
        {
            if (!string.IsNullOrEmpty(obj.IdExemplar) && !string.IsNullOrEmpty(obj.IdLeihnehmer))
                obj.Vorgang = VorgangAusgabeScanner.Retoure;
            else
                obj.Vorgang = VorgangAusgabeScanner.Verleih;
            if (obj.RueckgabeAm == DateTime.MinValue)
                obj.RueckgabeAm = DateTime.Now.AddYears(1);
            GridListVorgang.Add(obj);
        }
        #endregion

        #region Commands
        private bool canExecBuchen() => AktuellePerson is Person && GridListVorgang.Any();

        private void ExecBuchen()
        {
            try
            {
                Person person = (Person)AktuellePerson;
                var rows = GridListVorgang.ToList();
                if (_lendingService.AutoBuchenMultiplePerson(rows, person))
                {
                    _InfoMsgRepo.SetInfoMessage(new InfoMsg($"{rows.Count(s => s.Auswahl)} Vorgänge für {person.Bezeichnung} gebucht.", enumErrorIcons.OK));
                    GridListVorgang = new ObservableCollection<VorgangBuchenObj>();
                    // The person panel shows the new loans.
                    PersonPropertiesVM propVm = _container.Resolve<PersonPropertiesVM>();
                    propVm.SetOptionen(_container.Resolve<OptionenObj>("optio"));
                    propVm.SetSelectedPerson(person);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _InfoMsgRepo.SetInfoMessage(new InfoMsg("Fehler beim Buchen: " + ex.Message, enumErrorIcons.Error));
            }
        }

        private bool canExecVerwerfen() => GridListVorgang.Any();

        private void ExecVerwerfen()
        {
            GridListVorgang = new ObservableCollection<VorgangBuchenObj>();
        }
        #endregion
    }
}
