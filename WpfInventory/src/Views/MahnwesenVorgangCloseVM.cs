/*
 * Collects the choice for closing a set of dunning procedures. The caller hands over the list with
 * SetListVorgangToClose, and the user picks a closing status in cbx, whose setter rewrites
 * Infotext. Ok passes the list and the status to the dunning service. Ok and Cancel both raise
 * eveVorgangMahnwesenFinished; Cancel does so without calling the service.
 */
#region

using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using WpfInventory.Common.Infrastructure;


#endregion

namespace WpfInventory.Views;

public class MahnwesenVorgangCloseVM : ObservableObject
{
    private readonly CommandsVM _commands;
    private IMahnService _MahnService;

    public event EventHandler eveVorgangMahnwesenFinished;

    public MahnwesenVorgangCloseVM(CommandsVM u_commands, IMahnService ms)
    {
        _commands = u_commands;
        _MahnService = ms;
        // Set directly rather than through cbx, so the switch below does not run until cbx is
        // first assigned.
        Infotext = "Mahnvorgang löschen.\nLernmittel zurück ins Lager.";
    }


    /// <summary>
    /// Clears the context menu and disables buttons 3 to 6 with empty captions and no handlers.
    /// </summary>
    public override void AnmeldenAnCommands()
    {
        _commands.CleanupContextMenue();
        _commands.InitButton3(null, null, null, "", false);
        _commands.InitButton4(null, null, null, "", false);
        _commands.InitButton5(null, null, null, "", false);
        _commands.InitButton6(null, null, null, "", false);
    }

    private List<MahnwesenObj> _listMahnObjs;

    public void SetListVorgangToClose(List<MahnwesenObj> listMahnObjs)
    {
        _listMahnObjs = listMahnObjs;
    }


    public ICommand cmdOk
    {
        get { return new RelayCommand(Ok, canOk); }
    }

    private bool canOk(object obj)
    {
        return true;
    }

    /// <summary>
    /// SetListVorgangToClose must be called first; with a null list ForEach throws.
    /// </summary>
    private void Ok(object obj)
    {
        // The flags are cleared on the passed objects themselves before CloseVorgang receives
        // them.
        _listMahnObjs.ForEach(s => { s.Bearbeiten = false; }); // Löschen zum schliessen erlaubt
        _MahnService.CloseVorgang(_listMahnObjs, cbx);
        if (eveVorgangMahnwesenFinished != null)
            eveVorgangMahnwesenFinished(this, EventArgs.Empty);
    }


    public ICommand cmdCancel
    {
        get { return new RelayCommand(Cancel, canCancel); }
    }

    private bool canCancel(object obj)
    {
        return true;
    }

    private void Cancel(object obj)
    {
        if (eveVorgangMahnwesenFinished != null)
            eveVorgangMahnwesenFinished(this, EventArgs.Empty);
    }


    private string _text;

    public string Infotext
    {
        get
        {
            return _text;
        }
        set
        {
            _text = value;
            RaisePropertyChanged("Infotext");
        }
    }

    /// <summary>
    /// Holds the enum's default until assigned, and CloseVorgang receives it unchanged if the user
    /// never picks a status.
    /// </summary>
    private enumMahnwesenStatusFinishVorgang _cbx;
    public enumMahnwesenStatusFinishVorgang cbx
    {
        get
        {
            return _cbx;
        }
        set
        {
            _cbx = value;
            RaisePropertyChanged("cbx");
            // Each of the four listed statuses sets its own text; any other value leaves Infotext
            // as it was.
            switch (value)
            {
                case enumMahnwesenStatusFinishVorgang.ZurückInsLager:
                    Infotext = "Mahnvorgang löschen, \nLernmittel kommt zurück ins Lager.";
                    break;
                case enumMahnwesenStatusFinishVorgang.Umgebucht:
                    Infotext = "Mahnvorgang löschen, \nLernmittel wird als verkauft verbucht.";
                    break;
                case enumMahnwesenStatusFinishVorgang.SonstigenGrund:
                    Infotext = "Mahnvorgang löschen, \nLernmittel wird im Bestand als verschwunden gebucht.";
                    break;
                case enumMahnwesenStatusFinishVorgang.vernichtet:
                    Infotext = "Mahnvorgang löschen, \nLernmittel wird ausgemustert.";
                    break;

            }
        }
    }
}
