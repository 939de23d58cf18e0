using Business;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Input;
using Unity;
using WpfInventory.Common.Infrastructure;

namespace WpfInventory.Views
{
    /// <summary>
    /// The shared toolbar: every view fills the buttons 1 to 10 and the context menu of its print
    /// buttons through InitButtonN/InitContextMenue. It also drives the status bar's progress bar
    /// (view "SBCommands") and runs the data exchange with the phone app.
    /// </summary>
    public class CommandsVM : ObservableObject
    {
        #region Felder
        private readonly IUnityContainer _container;
        private readonly IInfoMsgRepository _InfoMsgRepo;
        private Schuljahr _aktuellesSchuljahr;
        private DateTime _dp1SelectedDate = DateTime.Now;
        private ObservableCollection<string> _ContextMenueItems = new ObservableCollection<string>();
        private double _progressValue;
        #endregion

        #region Konstruktor
        public CommandsVM(IUnityContainer cont)
        {
            _container = cont;
            _InfoMsgRepo = _container.Resolve<IInfoMsgRepository>();
            Buttons = Enumerable.Range(1, 10).Select(i => new ToolbarButton()).ToArray();
        }
        #endregion

        public override void AnmeldenAnCommands()
        {
        }

        public IUnityContainer GetContainer() => _container;

        #region Properties
        /// <summary>
        /// Buttons[0] is button 1. A button without text is not in use by the current view.
        /// </summary>
        public ToolbarButton[] Buttons { get; }

        /// <summary>
        /// Entries of the context menu that the buttons opened with contextMenue = true share.
        /// </summary>
        public ObservableCollection<string> ContextMenueItems
        {
            get => _ContextMenueItems;
            set
            {
                _ContextMenueItems = value;
                RaisePropertyChanged("ContextMenueItems");
            }
        }

        public Schuljahr aktuellesSchuljahr
        {
            get => _aktuellesSchuljahr;
            set
            {
                _aktuellesSchuljahr = value;
                RaisePropertyChanged("aktuellesSchuljahr");
            }
        }

        /// <summary>
        /// Date picker of the toolbar; the reminder views take it as the new deadline.
        /// </summary>
        public DateTime dp1SelectedDate
        {
            get => _dp1SelectedDate;
            set
            {
                _dp1SelectedDate = value;
                RaisePropertyChanged("dp1SelectedDate");
            }
        }

        public bool IsFlashing2 { get => Buttons[1].IsFlashing; set => Buttons[1].IsFlashing = value; }
        public bool IsFlashing3 { get => Buttons[2].IsFlashing; set => Buttons[2].IsFlashing = value; }
        #endregion

        #region Buttons
        /// <summary>
        /// A null action clears the button. The button stays enabled while canExec answers true
        /// (or when no canExec is given). Every view that takes the toolbar sets button 1 first,
        /// so button 1 clears the buttons 2 to 10 of the view before.
        /// </summary>
        private void InitButton(int nr, Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue)
        {
            if (nr == 1)
                for (int i = 2; i <= 10; i++) InitButton(i, null, null, null, "", false);
            ToolbarButton button = Buttons[nr - 1];
            button.Command = exec == null ? null : new RelayCommand(o => exec(), o => canExec == null || canExec());
            button.Text = text;
            button.ToolTip = toolTip;
            button.HasContextMenue = contextMenue;
            button.IsFlashing = false;
        }

        public void InitButton1(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(1, exec, canExec, text, toolTip, contextMenue);
        public void InitButton2(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(2, exec, canExec, text, toolTip, contextMenue);
        public void InitButton3(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(3, exec, canExec, text, toolTip, contextMenue);
        public void InitButton4(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(4, exec, canExec, text, toolTip, contextMenue);
        public void InitButton5(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(5, exec, canExec, text, toolTip, contextMenue);
        public void InitButton6(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(6, exec, canExec, text, toolTip, contextMenue);
        public void InitButton7(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(7, exec, canExec, text, toolTip, contextMenue);
        public void InitButton8(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(8, exec, canExec, text, toolTip, contextMenue);
        public void InitButton9(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(9, exec, canExec, text, toolTip, contextMenue);
        public void InitButton10(Action exec, Func<bool> canExec, string text, string toolTip, bool contextMenue) => InitButton(10, exec, canExec, text, toolTip, contextMenue);

        public void StopFlashingAllButtons()
        {
            foreach (ToolbarButton button in Buttons)
                button.IsFlashing = false;
        }

        /// <summary>
        /// The package view gets two extra buttons that move the selected Lernmittel within the
        /// package ("Nach oben" lowers its sort number, "Nach unten" raises it).
        /// </summary>
        public void InitPaketSortierung(PaketeVM vm)
        {
            InitButton6(() => vm.SortOrderLernmittel(false), null, "Nach oben", "Das Lernmittel im Paket nach oben schieben", false);
            InitButton7(() => vm.SortOrderLernmittel(true), null, "Nach unten", "Das Lernmittel im Paket nach unten schieben", false);
        }
        #endregion

        #region Contextmenü
        /// <summary>
        /// Clears the entries and the handlers of all context menus.
        /// </summary>
        public void CleanupContextMenue()
        {
            ContextMenueItems = new ObservableCollection<string>();
            foreach (ToolbarButton button in Buttons)
                button.ContextMenueCommand = null;
        }

        public void InitContextMenue(List<string> items)
        {
            ContextMenueItems = new ObservableCollection<string>(items);
        }

        /// <summary>
        /// The handler of button N's context menu gets the chosen entry as its argument.
        /// </summary>
        private void InitContextMenue(int nr, Action<string> handler)
        {
            Buttons[nr - 1].ContextMenueCommand = new RelayCommand(o => handler(o as string));
        }

        public void InitContextMenue1(Action<string> handler) => InitContextMenue(1, handler);
        public void InitContextMenue2(Action<string> handler) => InitContextMenue(2, handler);
        public void InitContextMenue3(Action<string> handler) => InitContextMenue(3, handler);
        public void InitContextMenue5(Action<string> handler) => InitContextMenue(5, handler);
        public void InitContextMenue6(Action<string> handler) => InitContextMenue(6, handler);
        public void InitContextMenue7(Action<string> handler) => InitContextMenue(7, handler);
        #endregion

        #region Progressbar
        /// <summary>
        /// The bar itself belongs to the status bar view "SBCommands"; its minimum is always 0.
        /// </summary>
        public void ProgressbarSetMin(int min)
        {
            _progressValue = min;
        }

        public void ProgressbarSetMax(int max)
        {
            _progressValue = 0;
            _container.Resolve<Commands>("SBCommands").ProgressBarSetStartValues(max);
        }

        public void ProgressbarPerformNextStep()
        {
            _progressValue++;
            _container.Resolve<Commands>("SBCommands").ProgressBarMakeOneStep(_progressValue);
        }
        #endregion

        #region Hilfe
        public void HilfeRequestCalled(string bezug)
        {
            _container.Resolve<MainWindowViewModel>().HilfeRequestCalled(bezug);
        }
        #endregion

        #region Handy-App
        /// <summary>
        /// Writes the export for the phone app (people, stock, loans, pictures) into
        /// &lt;folder&gt;\InventoryMobil under the next version number, and logs that version as
        /// outgoing (Eingecheckt 0), so the bookings the phone sends back can be matched to it.
        /// </summary>
        public void EDExportCommand(object o)
        {
            try
            {
                if (aktuellesSchuljahr == null)
                {
                    _InfoMsgRepo.SetInfoMessage(new InfoMsg("Bitte zuerst ein Schuljahr wählen.", enumErrorIcons.Warn));
                    return;
                }
                using (FolderBrowserDialog dlg = new FolderBrowserDialog())
                {
                    dlg.Description = "Ordner für den Export zur Handy-App wählen";
                    if (dlg.ShowDialog() != DialogResult.OK)
                        return;

                    IImportService importService = _container.Resolve<IImportService>();
                    int version = importService.ReadAllMobilExportData().Select(s => s.Version).DefaultIfEmpty(0).Max() + 1;
                    ProgressbarSetMin(0);
                    if (importService.MobilPhoneDataExport(dlg.SelectedPath, aktuellesSchuljahr.Id, ProgressbarPerformNextStep,
                            max => ProgressbarSetMax(Convert.ToInt32(max)), version))
                    {
                        string benutzer = _container.Resolve<OptionenObj>("optio").aktuellerUser?.username ?? Environment.UserName;
                        importService.insertMobilExportData(new BU_MOBIL
                        {
                            Benutzer = benutzer,
                            Version = version,
                            Eingecheckt = 0,
                            Datum = DateTime.Now,
                            Beschreibung = "Export: " + DateTime.Now.ToString()
                        });
                        _InfoMsgRepo.SetInfoMessage(new InfoMsg($"Export für die Handy-App (Version {version}) erstellt.", enumErrorIcons.OK));
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _InfoMsgRepo.SetInfoMessage(new InfoMsg("Export für die Handy-App fehlgeschlagen: " + ex.Message, enumErrorIcons.Error));
            }
        }

        /// <summary>
        /// Reads scanvorgaenge.inv from the folder the phone app wrote and books each borrower's
        /// transactions (lend, return, sale as scanned on the phone) to that borrower.
        /// </summary>
        public void ReadExterneDatenFile(object o)
        {
            try
            {
                using (FolderBrowserDialog dlg = new FolderBrowserDialog())
                {
                    dlg.Description = "Ordner mit den Daten der Handy-App wählen";
                    if (dlg.ShowDialog() != DialogResult.OK)
                        return;

                    List<List<VorgangBuchenObj>> buchungen = _container.Resolve<IImportService>().ReadExterneDatenBuchungen(dlg.SelectedPath);
                    if (buchungen == null)
                        return;

                    IInterpretScannerValue scanner = _container.Resolve<IInterpretScannerValue>();
                    ILendingService lendingService = _container.Resolve<ILendingService>();
                    int anzahl = 0;
                    foreach (List<VorgangBuchenObj> liste in buchungen)
                    {
                        // One list per borrower; the borrower id is the code the phone scanned.
                        Person person = scanner.execInterpretScannerValue(liste[0].IdLeihnehmer) as Person;
                        if (person == null)
                        {
                            _InfoMsgRepo.SetInfoMessage(new InfoMsg($"Leihnehmer {liste[0].IdLeihnehmer} nicht gefunden, {liste.Count} Buchungen übersprungen.", enumErrorIcons.Warn));
                            continue;
                        }
                        if (lendingService.AutoBuchenMultiplePerson(liste, person))
                            anzahl += liste.Count;
                    }
                    _InfoMsgRepo.SetInfoMessage(new InfoMsg($"{anzahl} Buchungen der Handy-App übernommen.", enumErrorIcons.Information));
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _InfoMsgRepo.SetInfoMessage(new InfoMsg("Import der Handy-App fehlgeschlagen: " + ex.Message, enumErrorIcons.Error));
            }
        }
        #endregion
    }

    /// <summary>
    /// One toolbar button: command, caption, tooltip, flashing state and the handler of its
    /// context menu.
    /// </summary>
    public class ToolbarButton : ObservableObject
    {
        private ICommand _Command;
        private string _Text;
        private string _ToolTip;
        private bool _HasContextMenue;
        private bool _IsFlashing;
        private ICommand _ContextMenueCommand;

        public override void AnmeldenAnCommands()
        {
        }

        public ICommand Command { get => _Command; set { _Command = value; RaisePropertyChanged("Command"); } }
        public string Text { get => _Text; set { _Text = value; RaisePropertyChanged("Text"); } }
        public string ToolTip { get => _ToolTip; set { _ToolTip = value; RaisePropertyChanged("ToolTip"); } }
        public bool HasContextMenue { get => _HasContextMenue; set { _HasContextMenue = value; RaisePropertyChanged("HasContextMenue"); } }
        public bool IsFlashing { get => _IsFlashing; set { _IsFlashing = value; RaisePropertyChanged("IsFlashing"); } }
        public ICommand ContextMenueCommand { get => _ContextMenueCommand; set { _ContextMenueCommand = value; RaisePropertyChanged("ContextMenueCommand"); } }
    }
}
