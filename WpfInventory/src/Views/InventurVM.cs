/*
 * Runs a stocktaking screen: each scanned barcode marks a copy as counted through the Lernmittel
 * service. The screen lists either the copies already counted or those not yet counted. The
 * private flag ShowSelectedItemsView records which of the two listExemplare holds.
 * ExecShowSelected and ExecShowUnSelected reload the list from GetExemplareInventur behind a
 * splash window, and each scan inserts into the list or removes from it to match. Print commands
 * hand the chosen set to the print service, and the reset command clears every copy's status after
 * a Yes. Each command property builds a new RelayCommand on every read.
 */
#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Entities;
using InterfacesService;
using WpfInventory.Common.Infrastructure;

#endregion


namespace WpfInventory.Views;

public class InventurVM : ObservableObject
{
    #region Constructors and Destructors

    private readonly IPrintService _printService;
    private readonly ILernmittelService _lernmittelService;
    private readonly IDialogService _dialogService;
    private readonly ISoundService _soundService;


    /// <summary>
    /// The screen starts in the counted view, loaded by ExecShowSelected.
    /// </summary>
    public InventurVM(IPrintService u_ps, ILernmittelService u_ls, IDialogService u_ds, ISoundService u_ss)
    {
        _soundService = u_ss;
        _dialogService = u_ds;
        _printService = u_ps;
        _lernmittelService = u_ls;
        listExemplare = new ObservableCollection<Exemplar>();

        ReturnCommand = new RelayCommand<object>(OnReturn);

        ExecShowSelected(null);
    }

    public ICommand ReturnCommand { get; }

    #endregion

    #region Public Methods and Operators

    public override void AnmeldenAnCommands()
    {
    }

    #endregion


    /// <summary>
    /// scannedId must not be null because Trim runs first; a leading B or b is then dropped, so "
    /// B10023 " is looked up as "10023".
    /// </summary>
    internal void ScannerInputReturnKeyPressed(string scannedId)
    {
        scannedId = scannedId.Trim();
        if (!string.IsNullOrEmpty(scannedId))
            if (scannedId[0] == 'B' || scannedId[0] == 'b')
                scannedId = scannedId.Substring(1);

        Exemplar ex = _lernmittelService.GetExemplarById(scannedId);
        if (ex != null)
        {
            Lernmittel lernmittel = _lernmittelService.GetLernmittelById(ex.IdLernmittel);
            if (lernmittel != null)
                lblTitel1 = lernmittel.Titel1;

            // Only an uncounted copy is marked; a repeat scan plays the error sound and leaves
            // status and list unchanged.
            if (!ex.InventurJN)
            {
                _soundService.PlaySuccessSound(); // Erfolgssound!
                // The service is updated first, then the local object; clearing hasChanges keeps
                // ExecSaveItems from sending this copy for the scan itself.
                _lernmittelService.SetExemplarInventurStatus(scannedId, true);
                ex.InventurJN = true;
                ex.hasChanges = false;
                // In the counted view the copy goes to the top; in the uncounted view it is
                // removed. Either way the count in StatusMessage follows.
                if (ShowSelectedItemsView)
                {
                    listExemplare.Insert(0, ex);
                    StatusMessage = "Anzahl Elemente markiert: " + listExemplare.Count;
                }
                else
                {
                    // If the copy is not in the list, lib is null and nothing is removed.
                    Exemplar lib = listExemplare.Where(x => x.IdExemplar == ex.IdExemplar).FirstOrDefault();
                    if (lib != null)
                        listExemplare.RemoveAt(listExemplare.IndexOf(lib));
                    StatusMessage = "Anzahl Elemente nicht markiert: " + listExemplare.Count;
                }
            }
            else
            {
                lblTitel1 = "Das Exemplar ist bereits inventarisiert....";
                _soundService.PlayErrorSound();
            }

            // Set for every recognised copy, counted before or not; this meets the first condition
            // of the save command.
            aktuellesExemplar = ex;
        }
        else
        {
            // An unknown barcode plays no sound and keeps the previous aktuellesExemplar.
            lblTitel1 = "Barcode nicht erkannt !";
        }
    }

    /// <summary>
    /// This command and PrintLendedCommand both call InventurShowAusgeliehenJN, with false here and
    /// true there.
    /// </summary>
    public ICommand PrintUnLendedCommand
    {
        get { return new RelayCommand(ExecPrintUnLended, canExecPrintUnLended); }
    }

    private bool canExecPrintUnLended(object obj)
    {
        return true;
    }

    private void ExecPrintUnLended(object obj)
    {
        ExecPrintUnLendedDo();
    }

    private void ExecPrintUnLendedDo()
    {
        _printService.InventurShowAusgeliehenJN(false);
    }

    public ICommand PrintLendedCommand
    {
        // Reuses canExecPrintUnLended, which always returns true.
        get { return new RelayCommand(ExecPrintLended, canExecPrintUnLended); }
    }

    private void ExecPrintLended(object obj)
    {
        _printService.InventurShowAusgeliehenJN(true);
    }


    public ICommand PrintUnSelectedCommand
    {
        get { return new RelayCommand(ExecPrintUnSelected, canExecPrintUnSelected); }
    }

    private bool canExecPrintUnSelected(object obj)
    {
        return true;
    }

    private void ExecPrintUnSelected(object obj)
    {
        _printService.InventurShowUnSelected();
    }


    public ICommand PrintSelectedCommand
    {
        get { return new RelayCommand(ExecPrintSelected, canExecPrintSelected); }
    }

    private bool canExecPrintSelected(object obj)
    {
        return true;
    }

    private void ExecPrintSelected(object obj)
    {
        _printService.InventurShowSelected();
    }


    public ICommand PrintManualSelectedCommand
    {
        get { return new RelayCommand(ExecPrintManualSelected, canExecPrintManualSelected); }
    }

    /// <summary>
    /// Enabled only with at least one selected row; ListExemplareSelected is not assigned in this
    /// class and raises no change notification.
    /// </summary>
    private bool canExecPrintManualSelected(object obj)
    {
        if (ListExemplareSelected == null)
            return false;
        if (ListExemplareSelected.Count == 0)
            return false;
        return true;
    }

    private void ExecPrintManualSelected(object obj)
    {
        if (ListExemplareSelected == null)
            return;
        if (ListExemplareSelected.Count == 0)
            return;

        List<Exemplar> listExeAusgew = new List<Exemplar>();
        // Every selected item is cast to Exemplar, so a selection holding any other type throws
        // InvalidCastException.
        foreach (object var in ListExemplareSelected) listExeAusgew.Add((Exemplar)var);

        // Copies of one Lernmittel print together, ordered by IdExemplar.
        IOrderedEnumerable<Exemplar> ListExempSort = listExeAusgew.OrderBy(s => s.IdLernmittel).ThenBy(s => s.IdExemplar);

        _printService.InventurShowManualSelected(ListExempSort.ToList());
    }

    private IList _ListExemplareSelected;

    public IList ListExemplareSelected
    {
        get { return _ListExemplareSelected; }
        set { _ListExemplareSelected = value; }
    }

    // Das Kontextmenü

    /// <summary>
    /// Liste der Einträge im Kontextmenü
    /// </summary>
    private List<string> cMItemsList = new()
    {
        "Designer für Druckvorlage starten"
    };

    public List<string> CMItemsList
    {
        get => cMItemsList;
        set { cMItemsList = value; }
    }

    /// <summary>
    /// Replaces the whole menu list instead of adding to it.
    /// </summary>
    public void InitContextMenue(List<string> itemsMenue)
    {
        CMItemsList = itemsMenue;
    }

    public ICommand contextMenuCommand
    {
        get { return new RelayCommand(execKontextmenue, canexecKontextmenue); }
    }

    private bool canexecKontextmenue(object obj)
    {
        return true;
    }

    private void execKontextmenue(object obj)
    {
        // Handlers receive the string "Exemplare.lst" as sender, not this view model.
        if (eveStartDrucklistenManager != null)
            eveStartDrucklistenManager.Invoke("Exemplare.lst", new EventArgs());
    }

    public event EventHandler eveStartDrucklistenManager;


    public ICommand ShowUnSelectedCommand
    {
        get { return new RelayCommand(ExecShowUnSelected, canExecShowUnSelected); }
    }

    /// <summary>
    /// This check and canExecShowSelected are opposites, so only the command that switches to the
    /// other view is enabled.
    /// </summary>
    private bool canExecShowUnSelected(object obj)
    {
        return ShowSelectedItemsView;
    }

    private void ExecShowUnSelected(object obj)
    {
        // ShowSplash assigns waitview, which the Close after the load depends on.
        ShowSplash();
        ShowSelectedItemsView = false;
        // A new collection replaces the old one, and the setter notifies bindings of the new
        // instance.
        listExemplare = new ObservableCollection<Exemplar>(_lernmittelService.GetExemplareInventur(false));
        waitview.Close();
        StatusMessage = "Anzahl Elemente nicht markiert: " + listExemplare.Count;
    }

    public ICommand ShowSelectedCommand
    {
        get { return new RelayCommand(ExecShowSelected, canExecShowSelected); }
    }

    private bool canExecShowSelected(object obj)
    {
        return !ShowSelectedItemsView;
    }

    private void ExecShowSelected(object obj)
    {
        ShowSplash();
        ShowSelectedItemsView = true;
        listExemplare = new ObservableCollection<Exemplar>(_lernmittelService.GetExemplareInventur(true));
        waitview.Close();
        StatusMessage = "Anzahl Elemente markiert: " + listExemplare.Count;
    }

    /// <summary>
    /// True while listExemplare holds counted copies; ScannerInputReturnKeyPressed uses it to
    /// choose between inserting and removing.
    /// </summary>
    private bool ShowSelectedItemsView = false;

    private SplashView waitview;

    /// <summary>
    /// Each call shows a new SplashView and overwrites waitview.
    /// </summary>
    public void ShowSplash()
    {
        waitview = new SplashView();
        waitview.Show();
    }

    public ICommand cmdExecSuche
    {
        get { return new RelayCommand(StarteSuche, canStarteSuche); }
    }

    private bool canStarteSuche(object obj)
    {
        return true;
    }

    private void StarteSuche(object obj)
    {
    }

    private void OnReturn(object param)
    {
        var keyEventArgs = param as KeyEventArgs;
        if (keyEventArgs != null)
        {
            Key Taste = keyEventArgs.Key;
        }
    }

    public ICommand SaveItemsCommand
    {
        get { return new RelayCommand(ExecSaveItems, canExecSaveItems); }
    }

    private bool canExecSaveItems(object obj)
    {
        // Needs a scanned copy and at least one listed copy with pending changes.
        if (aktuellesExemplar == null)
            return false;

        Exemplar ex = listExemplare.Where(x => x.hasChanges).FirstOrDefault();
        if (ex == null)
            return false;
        return true;
    }

    private void ExecSaveItems(object obj)
    {
        // Only changed copies are sent, each clearing its flag afterwards.
        foreach (Exemplar ex in listExemplare)
        {
            if (ex.hasChanges)
            {
                _lernmittelService.SetExemplarInventurSaveItem(ex);
                ex.hasChanges = false;
            }
        }
    }

    public ICommand ResetInventurCommand
    {
        get { return new RelayCommand(ExecResetInventur); }
    }

    private void ExecResetInventur(object obj)
    {
        // Nothing changes unless the answer is Yes; afterwards the counted view is reloaded.
        if (_dialogService.ShowMessage("Diese Funktion setzt alle Exemplare auf noch nicht erfasst\nDie Markierung für die Inventur wird bei allen Exemplaren entfernt!", "Inventur neu beginnen?", DialogButton.YesNo,DialogImage.Warning) == DialogResponse.Yes)
        {
            _lernmittelService.SetAllExemplarsInventurStatus(false);
            ExecShowSelected(null);
        }
    }


    public ICommand CloseCommand
    {
        get { return new RelayCommand(ExecClose, canExecClose); }
    }

    private bool canExecClose(object obj)
    {
        return true;
    }

    private void ExecClose(object obj)
    {
    }

    private Exemplar _aktuellesExemplar;

    /// <summary>
    /// This and the following properties raise PropertyChanged on every set, even for an unchanged
    /// value.
    /// </summary>
    public Exemplar aktuellesExemplar
    {
        get { return _aktuellesExemplar; }
        set
        {
            _aktuellesExemplar = value;
            RaisePropertyChanged("aktuellesExemplar");
        }
    }

    private ObservableCollection<Exemplar> _listExemplar;

    public ObservableCollection<Exemplar> listExemplare
    {
        get { return _listExemplar; }
        set
        {
            _listExemplar = value;
            RaisePropertyChanged("listExemplare");
        }
    }

    private string _lblTitel1;

    public string lblTitel1
    {
        get { return _lblTitel1; }
        set
        {
            _lblTitel1 = value;
            RaisePropertyChanged("lblTitel1");
        }
    }

    private string _StatusMessage;

    public string StatusMessage
    {
        get { return _StatusMessage; }
        set
        {
            _StatusMessage = value;
            RaisePropertyChanged("StatusMessage");
        }
    }



}
