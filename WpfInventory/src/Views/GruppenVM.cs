/*
 * View model for a screen that lists groups and the persons in the selected group, working through
 * IGruppenService for all reads and writes. The host calls AnmeldenAnCommands to bind the shared
 * toolbar buttons to the group and person actions, and InitGruppenWithValues to load the groups.
 * Selecting a group through aktuelleGruppe refills the person list. Persons are added only by
 * dropping a PersonVM onto the list. Editing, creating and opening a person are handed to other
 * views through events.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Business;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Helpers;
using WpfInventory.Views.Navig;

namespace WpfInventory.Views
{
    public class GruppenVM : ObservableObject
    {
        /// <summary>
        /// Set once in the constructor. Every load, insert and delete goes through this service.
        /// </summary>
        private IGruppenService _gruppenService;
        private CommandsVM _commands;
        /// <summary>
        /// Shows failure texts when the service reports that a delete did not succeed.
        /// </summary>
        private IInfoMsgRepository _InfoMsgRepo = null;

        private Person _aktuellePerson;
        private Gruppe _aktuelleGruppe = null;

        private ObservableCollection<Gruppe> _GridListGruppe;
        private ObservableCollection<Person> _GridListPerson;

        public event EventHandler ShowNeueGruppeAnlegen;
        internal event EventHandler eveEditGruppe;
        internal event EventHandler evePersonOfGroupSelected;
        internal event EventHandler<GruppePersonEventArgs> eveAddNewPersonToGroup;

        /// <summary>
        /// Both lists start empty, so bindings and the drop handler never see a null collection
        /// before InitGruppenWithValues runs.
        /// </summary>
        public GruppenVM(CommandsVM u_commands, IGruppenService gruppenService, IInfoMsgRepository u_InfoMsgRepo) 
        {
            this._gruppenService = gruppenService;
            this._commands = u_commands;
            this._InfoMsgRepo = u_InfoMsgRepo;
            this.GridListPerson = new ObservableCollection<Person>();
            this.GridListGruppe = new ObservableCollection<Gruppe>();

        }
#pragma warning disable CS0693
        /// <summary>
        /// Clears the context menu, then binds buttons 1 to 5 to the group and person actions.
        /// Buttons 6 to 9 get null actions, so nothing bound by the previous view stays on them.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
            this._commands.CleanupContextMenue();

            this._commands.InitButton1(new Action(ExecNewGruppen),
                                      new Func<bool>(canExecNewGruppen),
                                        Resource1.newGroup,
                                        "", false);

            this._commands.InitButton2(new Action(ExecDeleteGruppe),
                                       new Func<bool>(canExecDeleteGruppe),
                                        Resource1.delGroup,
                                        "", false);

            this._commands.InitButton3(new Action(ExecModifyGruppe),
                                      new Func<bool>(canExecModifyGruppe),
                                        Resource1.modGroup,
                                        "", false);

            this._commands.InitButton4(new Action(ExecAddPerson),
                                       new Func<bool>(canExecAddPerson),
                                       Resource1.addPerson,
                                       "", false);

            this._commands.InitButton5(new Action(ExecDeletePerson),
                                      new Func<bool>(canExecDeletePerson),
                                      Resource1.delPerson,
                                      "", false);

            this._commands.InitButton6(null, null,  null, "", false);
            this._commands.InitButton7(null, null,  null, "", false);
            this._commands.InitButton8(null, null,  null, "", false);
            this._commands.InitButton9(null, null, null, "", false);
        }

        #region Init-Block

        /// <summary>
        /// Swaps in a new, empty person list and loads every group. Assigning through the
        /// properties raises PropertyChanged, so bound grids rebind to the new instances.
        /// </summary>
        public void InitGruppenWithValues()
        {
            this.GridListPerson = new ObservableCollection<Person>();
            this.GridListGruppe = new ObservableCollection<Gruppe>(_gruppenService.GetGruppeAlle());
        }

        public ICommand SelectedItemChangedCommand
        {
            get
            {
                return new RelayCommand(execGruppenPersonSelected, canexecGruppenPersonSelected);
            }
        }

        private bool canexecGruppenPersonSelected(object obj)
        {
            return true;
        }

        private void execGruppenPersonSelected(object obj)
        {
        }
        #endregion

        #region DragDrop
        public void leftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }
        /// <summary>
        /// Accepts the drag only when it carries a PersonVM and shows the Move cursor. Any other
        /// data is refused with None. Exceptions are logged and not rethrown.
        /// </summary>
        public void listboxdragover(object sender, DragEventArgs e)
        {
            try
            {
                Type f = typeof(PersonVM);
                if (e.Data.GetDataPresent(f) == false)
                {
                    e.Effects = DragDropEffects.None;
                }
                else
                {
                    e.Effects = DragDropEffects.Move;
                }
                e.Handled = true;
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
        }
        public void listboxdrop(object sender, DragEventArgs e)
        {
            try
            {
                // None stays the result unless the drop completes below.
                e.Effects = DragDropEffects.None; //Standard
                e.Handled = true;
                IDataObject data = e.Data;
                Type f = typeof(PersonVM);

                // Nothing happens unless a PersonVM was dropped and a group is selected.
                if (data.GetDataPresent(f) == true && this.aktuelleGruppe != null)
                {
                    var daten = data.GetData(f);
                    PersonVM objPerson = (PersonVM)daten;
                    // Duplicates are found by Bezeichnung, not by reference. A second person with
                    // the same Bezeichnung is ignored even if it is a different object.
                    if (GridListPerson.Where(s => s.Bezeichnung == objPerson.objPerson.Bezeichnung).FirstOrDefault() == null)
                    {
                        // The person goes into the visible list before the service stores the
                        // link, and the event is raised only after both steps.
                        this.GridListPerson.Add(objPerson.objPerson);
                        _gruppenService.InsertPersonInGruppe(this.aktuelleGruppe, objPerson.objPerson);

                        GruppePersonEventArgs args = new GruppePersonEventArgs(this.aktuelleGruppe, objPerson.objPerson);
                        if (eveAddNewPersonToGroup != null)
                        {
                            eveAddNewPersonToGroup(this, args);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

        }
        public ICommand cmdLeftDoubleClickPerson
        {
            get
            {
                return new RelayCommand(LeftDoubleClickPerson);
            }
        }
        /// <summary>
        /// The current person is passed as the sender instead of this, so handlers read the person
        /// from sender. It can be null if no person is selected.
        /// </summary>
        private void LeftDoubleClickPerson(object obj)
        {
            if (evePersonOfGroupSelected != null)
            {
                evePersonOfGroupSelected(this._aktuellePerson, System.EventArgs.Empty);
            }
        }
        #endregion

        #region block Change Person-in-Group
        /// <summary>
        /// Removing a person needs both a selected group and a selected person.
        /// </summary>
        private bool canExecDeletePerson()
        {
            return ((this.aktuelleGruppe != null) && (this.aktuellePerson != null));
        }
        private void ExecDeletePerson()
        {
            // The person leaves the list only if the service reports success. Otherwise the list
            // stays as it was and an info message is shown.
            if (_gruppenService.DeletePersonFromGruppe(this.aktuelleGruppe, this.aktuellePerson))
            {
                this.GridListPerson.Remove(this.aktuellePerson);
            }
            else
            {
                _InfoMsgRepo.SetInfoMessage(new InfoMsg("Person konnte nicht gelöscht werden.", enumErrorIcons.TEXT_INFORMATION));
            }
        }
        private bool canExecAddPerson()
        {
            return (this.aktuelleGruppe != null);
        }
        /// <summary>
        /// Adding is done only by drag and drop, so this button just tells the user how to do it.
        /// </summary>
        private void ExecAddPerson()
        {
            MessageBox.Show("Bitte per Drag&Drop vom Navigator aus in die Liste ziehen.");
        }
        #endregion

        #region block Change Gruppe
        //bearbeiten
        private bool canExecModifyGruppe() 
        {
            return (this.aktuelleGruppe != null);
        }
        /// <summary>
        /// Only raises eveEditGruppe. The edit itself is left to whoever handles the event.
        /// </summary>
        private void ExecModifyGruppe()
        {
            if (this.aktuelleGruppe != null)
            {
                if (eveEditGruppe != null)
                {
                    eveEditGruppe(this, new EventArgs());
                }
            }
        }
        //delete
        private bool canExecDeleteGruppe()
        {
            return (this.aktuelleGruppe != null);
        }
        /// <summary>
        /// Public, so it can run without going through canExecDeleteGruppe. That is why it checks
        /// for a null group again.
        /// </summary>
        public void ExecDeleteGruppe()
        {
            if (this.aktuelleGruppe != null)
            {
                // As with persons, the group is removed from the list only after the service
                // confirms the delete.
                if (_gruppenService.DeleteGruppe(this.aktuelleGruppe))
                {
                    bool isDeleted = _GridListGruppe.Remove(this.aktuelleGruppe);
                }
                else
                {
                    _InfoMsgRepo.SetInfoMessage(new InfoMsg("Gruppe konnte nicht gelöscht werden.", enumErrorIcons.TEXT_INFORMATION));
                }


            }
        }
        //new Gruppen anlegen
        private bool canExecNewGruppen() 
        {
            return true;
        }
        /// <summary>
        /// Nothing happens without a subscriber. Setting aktuelleGruppe to null first runs the
        /// setter, which empties the person list before the new-group view opens.
        /// </summary>
        private void ExecNewGruppen()
        {
            if (ShowNeueGruppeAnlegen != null)
            {
                this.aktuelleGruppe = null;
                ShowNeueGruppeAnlegen(this, new EventArgs());
            }
        }
        #endregion
#pragma warning restore CS0693
        #region Getter/Setter
        /// <summary>
        /// Raises no PropertyChanged, so the UI is not notified when code sets this value.
        /// </summary>
        public Person aktuellePerson
        {
            get
            {
                return _aktuellePerson;
            }
            set
            {
                this._aktuellePerson = value;
            }
        }
        public Gruppe aktuelleGruppe
        {
            get
            {
                return _aktuelleGruppe;
            }
            set
            {
                // Setting the same group again does nothing, so the person list is not reloaded
                // needlessly.
                if (value != _aktuelleGruppe)
                {
                    _aktuelleGruppe = value;
                    RaisePropertyChanged("aktuelleGruppe");
                    // Runs after the change notification, so bindings see the new group before its
                    // persons arrive.
                    GetPersonenForGruppe();
                }
            }
        }
        public ObservableCollection<Gruppe> GridListGruppe
        {
            get
            {
                return _GridListGruppe;
            }
            set
            {
                _GridListGruppe = value;
                RaisePropertyChanged("GridListGruppe");
            }
        }
        public ObservableCollection<Person> GridListPerson
        {
            get { return _GridListPerson; }
            set { _GridListPerson = value; RaisePropertyChanged("GridListPerson"); }
        }
        /// <summary>
        /// Clears and refills the existing collection instead of replacing it, so bindings stay
        /// attached. When no group is selected the list stays empty. Persons are requested by the
        /// group's Id.
        /// </summary>
        private void GetPersonenForGruppe()
        {
            this.GridListPerson.Clear();
            if (aktuelleGruppe != null)
            {
                foreach (Person itm in _gruppenService.GetPersonenDerGruppe(this.aktuelleGruppe.Id))
                {
                    this.GridListPerson.Add(itm);
                }
            }
        }
        #endregion

    }
}
