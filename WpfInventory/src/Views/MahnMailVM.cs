/*
 * Builds a mailing list from the members of a class and mails each selected member a reminder
 * about the learning materials lent to them. SetAktuelleKlasse copies the members into MahnPerson
 * rows, and EMailStatusSetzen preselects only the rows whose address passes checkEmailIsValid. The
 * select-all command toggles that selection. The send command finds each selected row's Person by
 * Id, loads that person's exemplars through the Lernmittel service, hands them to the Mahn service
 * and writes the outcome into the row's Status. After status changes the grid is rebound through
 * Refreshgrid. SetOptionen must run before the configuration dialog is opened, because the dialog
 * edits and saves that options object.
 */
using Business;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using log4net;

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using System.Windows.Input;
using WpfInventory.Common.Infrastructure;
using WpfInventory.Common.Services;

namespace WpfInventory.Views
{
    internal class MahnMailVM : ObservableObject
    {
        #region variable
        CommandsVM _commands;

        private IMahnService _MahnService;

        private ILernmittelService _lernmittelService;

        /// <summary>
        /// Options passed to the configuration dialog; null until SetOptionen is called, and
        /// replaced by the dialog view model's options after a confirmed edit.
        /// </summary>
        private OptionenObj optionen;
        
        private IInfoMsgRepository _infoMsgService;

        private IOptionenService _optionenService;

        private IDialogService _dialog;

        /// <summary>
        /// Backing list of grid rows; SetAktuelleKlasse replaces it for each class, and rows are
        /// linked back to the class members only through Id.
        /// </summary>
        private ObservableCollection<MahnPerson> listpersonen;

        private int gridSelectedIndex;

        private Person aktuellePerson;


        private MetaKlasse _aktuellesObjektKlasse;

        private string _btnTextMarkierung;
        private string _btnTextKonfiguration;

        /// <summary>
        /// Select-all toggle state: true means rows were last selected, so the next click
        /// deselects; it starts true to match the initial caption "Alles abwählen".
        /// </summary>
        private bool merkerSelectedPersonen = true;
        #endregion
        #region Constructor
        public MahnMailVM(CommandsVM u_commands, IMahnService u_MahnService,
            ILernmittelService ils,
            IDialogService u_dialog,
            IOptionenService u_optionen,
            IInfoMsgRepository sim)
        {
            _infoMsgService = sim;

            _dialog = u_dialog;
            _lernmittelService = ils;
            _MahnService = u_MahnService;
            _optionenService = u_optionen;
            _commands = u_commands;

            btnTextMarkierung = "Alles abwählen";
            CheckConfigurationValide();
        }

        private void CheckConfigurationValide()
        {
            btnTextKonfiguration = "Konfiguration ungültig";
        }
        public void SetOptionen(OptionenObj u_optionen)
        {
            optionen = u_optionen;
        }
        #endregion
        #region Commands
        public override void AnmeldenAnCommands()
        {
        }
        #endregion

        public void SetAktuelleKlasse(MetaKlasse metaKlasse)
        {
            // The new collection is assigned through the property before the loop, so the view is
            // notified and the listpersonen field used below is not null; a null class leaves this
            // empty list in place.
            ListPersonen = new ObservableCollection<MahnPerson>();
            AktuellesObjektKlasse = metaKlasse;
            if (metaKlasse != null)
            {
                foreach (Person s in metaKlasse.Personen)
                {
                    MahnPerson mp = new MahnPerson() { Name = s.Name, Vorname = s.Vorname, EMail=s.eMail, 
                                                        Status ="bereit", Id = s.Id };

                    // May change the preselection and the "bereit" status, e.g. a member with no
                    // address ends up unselected with "eMail-Adresse nicht vorhanden".
                    EMailStatusSetzen(mp);
                    
                    listpersonen.Add(mp);
                }
            }
        }

        /// <summary>
        /// An empty address means unselected with a missing-address status, a regex match means
        /// selected with the status untouched, and anything else means unselected with an
        /// invalid-address status.
        /// </summary>
        private void EMailStatusSetzen(MahnPerson pers)
        {
            if (String.IsNullOrEmpty(pers.EMail))
            {
                pers.IsSelected = false;
                pers.Status = "eMail-Adresse nicht vorhanden";
                return;
            }

            if (checkEmailIsValid(pers.EMail))
            {
                pers.IsSelected = true;
                return;
            }

            pers.IsSelected = false;
            pers.Status = "eMail-Adresse ungültig";
            return;
        }

        /// <summary>
        /// Sends one mail per selected row that has an address, and only when that person's list of
        /// exemplars is not empty; the send result or an exception message becomes the row's
        /// status. Rows that are unselected or have no address get "Keine valide EMail-Adresse",
        /// which replaces any earlier status.
        /// </summary>
        private void ExecMailSend(object obj)
        {
            try
            {
                foreach (MahnPerson pers in ListPersonen)
                {
                    if (pers.IsSelected && !String.IsNullOrEmpty(pers.EMail))
                    {
                        foreach (Person p in AktuellesObjektKlasse.Personen)
                        {
                            if (p.Id == pers.Id)
                            {

                                pers.Status = "in bearbeitung ";

                                // This lookup lies outside the inner try, so an exception here
                                // reaches the outer catch and ends processing of all remaining
                                // rows, while an exception from SendMail only sets this row's
                                // status.
                                List<Exemplar> exemplares = this._lernmittelService.GetExemplarePerson(p.Id, p.personArt);
                                try
                                {
                                    // A count of 0 sends nothing and sets "Keine Lernmittel
                                    // ausgeliehen.".
                                    if (exemplares.Count > 0)
                                    {
                                        if (_MahnService.SendMail(exemplares, p))
                                        {
                                            pers.Status = "gesendet";
                                        }
                                        else
                                        {
                                            pers.Status = "Fehler";
                                        }
                                    }
                                    else
                                    {
                                        pers.Status = "Keine Lernmittel ausgeliehen.";
                                    }
                                }
                                catch (Exception ex)
                                {
                                    pers.Status = ex.Message;
                                }

                                // Key in the DataGrid is not the probably value, so an update is not working
                                // an thats why the DataSource has to refreshed
                                Refreshgrid();
                            }
                        }

                        // Posted after the Id scan for every selected row with an address,
                        // whatever status that scan left.
                        _infoMsgService.SetInfoMessage(new InfoMsg("eMail gesendet für " + pers.Name + "," + pers.Vorname,
                                                            enumErrorIcons.Info));
                        // Key in the DataGrid is not the probably value, so an update is not working
                        // an thats why the DataSource has to refreshed
                        Refreshgrid();
                    }
                    else
                    {
                        pers.Status = "Keine valide EMail-Adresse";
                    }
                }
            }
            catch (Exception err)
            {
                log.Error(err);
            }
        }

        /// <summary>
        /// Accepts a local part of word characters, hyphens and dots, an at sign, then either three
        /// bracketed numeric groups or one or more dot-terminated word labels, and a final part of
        /// 2 to 4 letters or 1 to 3 digits with an optional closing bracket. A five-letter final
        /// part therefore fails. Null and empty input return false before the regex is built.
        /// </summary>
        public bool checkEmailIsValid(string mail)
        {
            if (String.IsNullOrEmpty(mail)) return false;
            System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex(@"^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$");
            return regex.IsMatch(mail);
        }


        #region properties
        /// <summary>
        /// Setting this property, even to null and then back to the same list, raises the
        /// notification that Refreshgrid uses to make the grid reread its rows.
        /// </summary>
        public ObservableCollection<MahnPerson> ListPersonen
        {
            get
            {
                return listpersonen;
            }
            set
            {
                listpersonen = value;
                RaisePropertyChanged("ListPersonen");
            }
        }

        public int GridSelectedIndex 
        {
            get
            {
                return gridSelectedIndex;
            }
            set
            {
                gridSelectedIndex = value;
                RaisePropertyChanged("GridSelectedIndex");
            }
        }

        public Person AktuellePerson
        {
            get
            {
                return aktuellePerson;
            }
            set
            {
                aktuellePerson = value;
                RaisePropertyChanged("AktuellePerson");
            }
        }

        public MetaKlasse AktuellesObjektKlasse
        {
            get
            {
                return _aktuellesObjektKlasse;
            }
            set
            {
                _aktuellesObjektKlasse = value;
                RaisePropertyChanged("AktuellesObjektKlasse");
            }
        }
        #endregion
        #region commands
        public ICommand ExecMailTextCommand
        {
            get
            {
                return new RelayCommand(ExecConfigText, canExecConfigText);
            }
        }

        private bool canExecConfigText(object obj)
        {
                return true;
        }

        
        /// <summary>
        /// Opens the mail-text configuration modally, with the current options given to both the
        /// window and its view model. Only a dialog result of true takes the view model's options
        /// and saves them; cancel or close keeps the previous options object.
        /// </summary>
        private void ExecConfigText(object obj)
        {
            MahnConfig mc = new MahnConfig();
            MahnConfigVM mcvm = new MahnConfigVM();
            mcvm.SetOptionen(optionen);
            mc.SetOptionen(optionen);
            mc.DataContext = mcvm;

            mc.ShowDialog();
            if (mc.DialogResult == true)
            {
                optionen = mcvm.optionen;
                _optionenService.SaveOptionen(optionen);
            }
        }


        public ICommand ExecSelectAllCommand
        {
            get
            {
                return new RelayCommand(ExecSelectAll, canExecSelectAll);
            }
        }

        /// <summary>
        /// Requires a current class and at least one row; sending uses the same test.
        /// </summary>
        private bool canExecSelectAll(object obj)
        {
            if (AktuellesObjektKlasse==null) return false;

            return (ListPersonen.Count>0);
        }

        
        /// <summary>
        /// Flips the toggle first and then applies it. Selecting re-runs EMailStatusSetzen only for
        /// rows that have an address, so invalid addresses stay unselected and rows without an
        /// address keep their state. Deselecting clears every row. Example: starting from true, the
        /// first click sets false, shows the caption "Alles auswählen" and unselects all rows.
        /// </summary>
        private void ExecSelectAll(object obj)
        {
            
                merkerSelectedPersonen = !merkerSelectedPersonen;

                if (!merkerSelectedPersonen)
                {
                    btnTextMarkierung = "Alles auswählen";
                }
                else
                {
                    btnTextMarkierung = "Alles abwählen";
                }

                foreach (MahnPerson pers in ListPersonen)
                {
                    if (!String.IsNullOrEmpty(pers.EMail) && merkerSelectedPersonen)
                    {
                        EMailStatusSetzen(pers);
                    }
                    else if (!merkerSelectedPersonen)
                    {
                        pers.IsSelected = false;
                    }
                }

            Refreshgrid();

            // Key in the DataGrid is not the probably value, so an update is not working
            // an thats why the DataSource has to refreshed
            
        }

        public ICommand ExecCloseWindowCommand
        {
            get
            {
                return new RelayCommand(ExecCloseWindow, canExecCloseWindow);
            }
        }

        private bool canExecCloseWindow(object obj)
        {
            return true;
        }

        private void ExecCloseWindow(object obj)
        {
            
        }


        public ICommand ExecMailSendCommand
        {
            get
            {
                return new RelayCommand(ExecMailSend, canExecMailSend);
            }
        }

        private bool canExecMailSend(object obj)
        {
            if (AktuellesObjektKlasse == null) return false;
            return (ListPersonen.Count > 0);
        }


        public string btnTextMarkierung
        {
            get
            {
                return _btnTextMarkierung;
            }
            set
            {
                _btnTextMarkierung = value;
                RaisePropertyChanged("btnTextMarkierung");
            }
        }

        public string btnTextKonfiguration
        {
            get
            {
                return _btnTextKonfiguration;
            }
            set
            {
                _btnTextKonfiguration = value;
                RaisePropertyChanged("btnTextKonfiguration");
            }
        }
        #endregion
        #region helper

            /// <summary>
            /// The swap is queued with BeginInvoke, so it runs after the current handler returns;
            /// T1 holds the collection so that the same rows are assigned again.
            /// </summary>
            private void Refreshgrid()
            {
                Dispatcher.BeginInvoke(new Action(() =>
                {
                    var T1 = listpersonen;
                    ListPersonen = null;
                    ListPersonen = T1;
                }));
            }

            #endregion
    }
}
