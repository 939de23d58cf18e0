/*
 * View model that moves lending items from one person to another. Two navigators report their
 * selections into the source and destination handlers, which fill the current persons and the item
 * list. ExecuteLmTauschCommand is enabled once both persons are set and the list has items.
 * Running it books a return batch for the source and then an issue batch for the destination
 * through the lending service, then clears the selection. statusText carries progress and error
 * messages to the view.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using InventoryBibliothek;
using Entities;
using WpfInventory.Common.Infrastructure;
using System.Windows.Input;
using WpfInventory.Views.Navig;
using WpfInventory.Helpers;
using System.Diagnostics.CodeAnalysis;
using InterfacesService;
using Business;

namespace WpfInventory.Views
{
    public class VorgangPersonToPersonVM: ObservableObject
    {
        private readonly InterfacesService.IDialogService _dialogs;
        private readonly InterfacesService.ILernmittelService _lernmittelService;
        private readonly InterfacesService.IPersonenService _personenService;
        private readonly InterfacesService.IDataService _dataService;
        private readonly InterfacesService.ILendingService _lendingService;
        private readonly Unity.IUnityContainer _Container;
        private readonly IInfoMsgRepository _InfoMsgRepo;

        /// <summary>
        /// Navigator view models set by SetNavigatorData and searched by FindPendantReload.
        /// </summary>
        private trvNavigatorVM _vmSource;
        private trvNavigatorVM _vmDesti;
        private ObservableCollection<LernmittelVM> _listLernmittel;
        private Person _aktuellePersonSource;
        private Person _aktuellePersonDestination;
        private PersonVM _aktuellePersonVMSourcePendant;
        private PersonVM _aktuellePersonVMSource;
        private PersonVM _aktuellePersonVMDestinationPendant;
        private PersonVM _aktuellePersonVMDestination;
        private string _statusText;

        public event EventHandler<InvBase> NavigatorNewItemSelected;
        public event EventHandler<LernmittelExemplareEventArgs> ExemplarSelected;

        /// <summary>
        /// A new RelayCommand is built on every read of this property, with canExecuteLmTausch as
        /// its guard.
        /// </summary>
        public ICommand ExecuteLmTauschCommand
            => new RelayCommand(ExecuteLmTausch, canExecuteLmTausch);

        /// <summary>
        /// Enabled only when both persons are set and ListLernmittel holds at least one item;
        /// ListLernmittel is read without a null check.
        /// </summary>
        private bool canExecuteLmTausch(object obj)
        {
            if ((_aktuellePersonDestination is null) || (_aktuellePersonSource is null) || !ListLernmittel.Any())
                return false;
            return true;
        }

        public VorgangPersonToPersonVM(
                IPersonenService personenService
                , ILernmittelService u_ls
                , IDataService u_ds, IDialogService u_dialogs
                , ILendingService u_ils, Unity.IUnityContainer u_cont, IInfoMsgRepository u_InfoMsgRepo)
        {
            _InfoMsgRepo = u_InfoMsgRepo;
            _lendingService = u_ils;
            _personenService = personenService;
            _lernmittelService = u_ls;
            _Container = u_cont;
            _dialogs = u_dialogs;
            _dataService = u_ds;
        }

        public override void AnmeldenAnCommands() { }

        public ObservableCollection<LernmittelVM> ListLernmittel
        {
            get { return _listLernmittel; }
            set
            {
                _listLernmittel = value;
                RaisePropertyChanged(nameof(ListLernmittel));
            }
        }
        public Person aktuellePersonSource
        {
            get { return _aktuellePersonSource; }
            set
            {
                _aktuellePersonSource = value;
                RaisePropertyChanged(nameof(aktuellePersonSource));
            }
        }
        public Person aktuellePersonDestination
        {
            get { return _aktuellePersonDestination; }
            set
            {
                _aktuellePersonDestination = value;
                RaisePropertyChanged(nameof(aktuellePersonDestination));
            }
        }

        /// <summary>
        /// This setter raises no PropertyChanged, unlike the Person properties, so bindings do not
        /// see changes here.
        /// </summary>
        public PersonVM aktuellePersonVMSource 
        { 
            get => _aktuellePersonVMSource;
            set => _aktuellePersonVMSource = value;
        }
        public PersonVM aktuellePersonVMDestination 
        { 
            get => _aktuellePersonVMDestination; 
            set => _aktuellePersonVMDestination = value; 
        }

        public string statusText
        {
            get => _statusText;
            set
            {
                _statusText = value;
                RaisePropertyChanged(nameof(statusText));
            }
        }

        /// <summary>
        /// Only a class or group node (KlaGrupVM) clears the source person and empties the item
        /// list; other senders are ignored.
        /// </summary>
        internal void SourceItemSelected(object sender, InvBase e)
        {
            if (sender is KlaGrupVM)
            {
                aktuellePersonVMSource = null;
                aktuellePersonSource = null;
                ListLernmittel = new ObservableCollection<LernmittelVM>();
            }
        }

        /// <summary>
        /// Clears the destination person only; the item list belongs to the source side and stays
        /// as it is.
        /// </summary>
        internal void DestinationItemSelected(object sender, InvBase e)
        {
            if (sender is KlaGrupVM)
            {
                aktuellePersonDestination = null;
                aktuellePersonVMDestination = null;
            }
        }

        /// <summary>
        /// Every child of the chosen person is marked selected, so by default all of their items
        /// are transferred. For example, 4 children give the text "4 Exemplar(e) stehen zur
        /// Auswahl."
        /// </summary>
        internal void SourcePersonSelected(object sender, PersonVM e)
        {
            aktuellePersonVMSource = e;
            aktuellePersonSource = e.objPerson;

            ListLernmittel = new ObservableCollection<LernmittelVM>();
            foreach (LernmittelVM ex in e.Children)
            {
                ex.IsSelected = true;
                ListLernmittel.Add(ex);
            }
            statusText = ListLernmittel.Count.ToString() + " Exemplar(e) stehen zur Auswahl.";
        }

        internal void DestinationPersonSelected(object sender, PersonVM e)
        {
            aktuellePersonDestination = e.objPerson;
            aktuellePersonVMDestination = e;
        }

        /// <summary>
        /// Books the returns for the source person first and the issues for the destination second,
        /// each as one batch; any exception is logged and reported in the status text, which then
        /// shows how far it got.
        /// </summary>
        private void ExecuteLmTausch(object obj)
        {
            try
            {
                // Only Id is compared; personArt plays no part in the same-person check.
                if (aktuellePersonSource.Id == aktuellePersonDestination.Id)
                {
                    statusText = "Fehler: Quelle und Ziel sind gleich!";
                    return;
                }
                if (!ListLernmittel.Any())
                {
                    statusText = "Fehler: Keine Lernmittel zur Übertragung ausgewählt!";
                    return;
                }

                // Only items still marked IsSelected are booked, and the same filter is used for
                // both batches, so both batches hold the same items.
                List<VorgangBuchenObj> lBPSource = new List<VorgangBuchenObj>();
                foreach (LernmittelVM lm in ListLernmittel)
                {
                    if (lm.IsSelected)
                    {
                        VorgangBuchenObj lbPS = new VorgangBuchenObj();
                            lbPS.IdLeihnehmer = aktuellePersonSource.Id;
                            lbPS.personArt = aktuellePersonSource.personArt;
                            lbPS.IdExemplar = lm.Lernmittel.IdExemplar;
                            lbPS.IdLernmittel = lm.Lernmittel.IdLernmittel;
                            lbPS.Vorgang = VorgangAusgabeScanner.Rückgabe;
                            // Return records carry this fixed date in RueckgabeAm.
                            lbPS.RueckgabeAm = new DateTime(1900, 1, 1);
                            lBPSource.Add(lbPS);
                    }
                }

                // The return batch is booked first; the issue batch only runs if this call does
                // not throw.
                _lendingService.AutoBuchenMultiplePerson(lBPSource, aktuellePersonSource);
                // For example, 3 selected items for a person named A give "3 für A zurückgegeben."
                statusText = lBPSource.Count.ToString() + " für " + aktuellePersonSource.Name + " zurückgegeben.";
                
                List<VorgangBuchenObj> lBPDestination = new List<VorgangBuchenObj>();
                foreach (LernmittelVM lm in ListLernmittel)
                {
                    if (lm.IsSelected)
                    {
                        VorgangBuchenObj lbPS = new VorgangBuchenObj();
                        lbPS.IdLeihnehmer = aktuellePersonDestination.Id;
                        lbPS.personArt = aktuellePersonDestination.personArt;
                        lbPS.IdExemplar = lm.Lernmittel.IdExemplar;
                        lbPS.IdLernmittel = lm.Lernmittel.IdLernmittel;
                        lbPS.Vorgang = VorgangAusgabeScanner.Ausgabe;
                        // Issued items are due one year after the moment of booking.
                        lbPS.RueckgabeAm = DateTime.Now.AddYears(1);
                        lBPDestination.Add(lbPS);
                    }
                }

                _lendingService.AutoBuchenMultiplePerson(lBPDestination, aktuellePersonDestination);
                // Appended to the return message, so a full run reads like "3 für A zurückgegeben.
                // 3 für B ausgegeben."
                statusText += " " + lBPDestination.Count.ToString() + " für " + aktuellePersonDestination.Name + " ausgegeben.";

                // Clearing the list and both persons makes canExecuteLmTausch false until new
                // selections arrive.
                ListLernmittel = new ObservableCollection<LernmittelVM>();
                aktuellePersonSource = null;
                aktuellePersonDestination = null;
                aktuellePersonVMSource = null;
                aktuellePersonVMDestination = null;
            }
            catch (Exception ex)
            {
                log.Error(ex);
                // The error is appended, not assigned. If the issue batch fails, the return
                // message stays visible. If the return batch fails, the error follows the earlier
                // text, such as the availability count.
                statusText += " Fehler: " + ex.Message;
            }
        }

        /// <summary>
        /// Looks up each current person in the opposite navigator. It needs SetNavigatorData to
        /// have run and both persons to be set.
        /// </summary>
        private void FindPendantReload()
        {
            _aktuellePersonVMSourcePendant = _vmDesti.FindPerson(aktuellePersonSource.Id, aktuellePersonSource.personArt);
            _aktuellePersonVMDestinationPendant = _vmSource.FindPerson(aktuellePersonDestination.Id, aktuellePersonDestination.personArt);
        }

        internal void SetNavigatorData(trvNavigatorVM vmSource, trvNavigatorVM vmDesti)
        {
            _vmSource = vmSource;
            _vmDesti = vmDesti;
        }
    }
}
