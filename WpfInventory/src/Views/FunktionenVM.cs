/*
 * Backs a panel of function buttons. Each button has a command, a highlight brush and, for most, a
 * visibility that depends on the current user's roles and on the configured school administration
 * mode. Executing a command resets every highlight to the passive brush, marks its own button
 * active, then invokes the matching callback, which the owner assigns to the public act fields
 * beforehand. Visibility getters recompute from Optionen.aktuellerUser and
 * ConfigurationDatabase.Schulverwaltung on every read, so Optionen must be assigned before
 * bindings reach a role test. SetColorToButton lets outside code move the highlight without
 * running a command.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

using InventoryBibliothek;

using WpfInventory.Common.Infrastructure;
using Business;
using Entities;
using EFEntities;



namespace WpfInventory.Views
{
    /// <summary>
    /// After construction all thirteen highlight brushes are passive. As long as changes go through
    /// the Show methods or SetColorToButton, at most one brush is active at a time, because each of
    /// those paths resets all thirteen before activating one.
    /// </summary>
    public class FunktionenVM : ObservableObject
    {
        #region private Attribute

        /// <summary>
        /// Shared command bar that AnmeldenAnCommands cleans up and re-initializes.
        /// </summary>
        CommandsVM _commands;
        /// <summary>
        /// Receives the missing-rights notice that ShowAusgemustert posts when its callback returns
        /// null.
        /// </summary>
        IInfoMsgRepository _serviceInfo;

        #endregion

        #region Actionen

        /// <summary>
        /// Callbacks wired by the owner of this view model. Each Show method checks its callback
        /// for null before invoking it, so an unassigned callback only moves the highlight.
        /// </summary>
        public Action actShowAusgabe;
        public Action actShowSuchen;
        public Action actShowLogbuch;
        /// <summary>
        /// Returns a BestandVM, but ShowBestand ignores the returned value.
        /// </summary>
        public Func<BestandVM> actShowBestand;
        public Action actShowGruppen;
        public Action actShowPakete;
        public Action actShowGaeste;
        public Action actShowDrucklisten;
        public Action actShowMahnwesen;
        public Action actShowDokumente;
        public Action actShowBestandExempVerk;
        /// <summary>
        /// Unlike the other callbacks, its result is inspected: ShowAusgemustert treats null as
        /// missing rights.
        /// </summary>
        public Func<AusgemustertVM> actShowAusgemustert;
        public Action actShowOrte;

        #endregion

        #region Sichtbarkeiten der Buttons

        private Visibility _visAusgemustert;


        #endregion

        #region Farben der Gruppen-Box
        /// <summary>
        /// Backing fields for the thirteen highlight brushes, numbered as in the region headers (10
        /// Orte, 11 Ausgemustert, 12 BestandExempVerk, 13 Dokumente). They are written through the
        /// ButtonNColor properties so bindings are notified.
        /// </summary>
        private LinearGradientBrush _Button1Color;
        private LinearGradientBrush _Button2Color;
        private LinearGradientBrush _Button3Color;
        private LinearGradientBrush _Button4Color;
        private LinearGradientBrush _Button5Color;
        private LinearGradientBrush _Button6Color;
        private LinearGradientBrush _Button7Color;
        private LinearGradientBrush _Button8Color;
        private LinearGradientBrush _Button9Color;
        private LinearGradientBrush _Button10Color;
        private LinearGradientBrush _Button11Color;
        private LinearGradientBrush _Button12Color;
        private LinearGradientBrush _Button13Color;


        #endregion 

        #region Constructor
        /// <summary>
        /// Stores both dependencies, paints every button passive and then assigns visAusgemustert
        /// according to the administration mode, whose setter raises a change notification for that
        /// property.
        /// </summary>
        public FunktionenVM(CommandsVM u_commands, IInfoMsgRepository imr)
        {
            _serviceInfo = imr;
            _commands = u_commands;
            
            // Without this call every highlight field would stay null until the first command
            // runs.
            SetButtonColorToPassiv();

            // The mode name is upper-cased before matching, so for example "Schild" becomes
            // "SCHILD" and takes the third branch.
            switch (ConfigurationDatabase.Schulverwaltung.ToUpper())
            {
                case "STANDALONE":
                    visAusgemustert = Visibility.Collapsed;
                    break;
                case "SPLAN":
                    visAusgemustert = Visibility.Collapsed;
                    break;
                case "SCHILD":
                    visAusgemustert = Visibility.Collapsed;
                    break;
                default:
                    // Any mode not listed above, including unexpected values, takes this branch.
                    visAusgemustert = Visibility.Visible;
                    break;
            }
        }

        #endregion

        #region XAML Bindings

        /// <summary>
        /// Overrides the base hook for registering with the shared command bar. It cleans up the
        /// context menu first, then calls InitButton1 through InitButton9 with only null,
        /// empty-text and false arguments. Shared buttons beyond the ninth are not touched here.
        /// </summary>
        public override void AnmeldenAnCommands()
        {
            _commands.CleanupContextMenue();
            _commands.InitButton1(null, null, null, "", false);
            _commands.InitButton2(null, null, null, "", false);
            _commands.InitButton3(null, null, null, "", false);
            _commands.InitButton4(null, null, null, "", false);
            _commands.InitButton5(null, null, null, "", false);
            _commands.InitButton6(null, null, null, "", false);
            _commands.InitButton7(null, null, null, "", false);
            _commands.InitButton8(null, null, null, "", false);
            _commands.InitButton9(null, null, null, "", false);
        }

        #region Button 1 - Ausgabe

        /// <summary>
        /// A new RelayCommand is built on every read of this property. Execution is always allowed
        /// because canStartAusgabe returns true, so only visAusgabe restricts access to the
        /// function.
        /// </summary>
        public ICommand cmdAusgabe
        {
            get { return new RelayCommand(StartAusgabe, canStartAusgabe); }
        }
        /// <summary>
        /// Follows the same three steps as every Show method: reset all thirteen brushes, activate
        /// brush 1, then invoke the callback if it is assigned.
        /// </summary>
        private void StartAusgabe(object o)
        {
            SetButtonColorToPassiv();
            Button1Color = activeColor;
            if (actShowAusgabe != null) actShowAusgabe();
        }
        private bool canStartAusgabe(object o)
        {
            return true;
        }

        /// <summary>
        /// Visible when at least one role of the current user has the allowAusgabe identifier. A
        /// null user makes the ?. chain yield null, so the button collapses. The result is computed
        /// on each read, with no cached value.
        /// </summary>
        public Visibility visAusgabe
        {
            get
            {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowAusgabe).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        #endregion

        #region Button 2 - Suchen

        /// <summary>
        /// Same role test as visAusgabe, using the allowSuche identifier.
        /// </summary>
        public Visibility visSuchen
        {
            get {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowSuche).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdSuchen
        {
            get { return new RelayCommand(ShowSuchen, canShowSuchen); }
        }
        /// <summary>
        /// Activates brush 2. SetColorToButton(2) produces the same highlight without invoking
        /// actShowSuchen.
        /// </summary>
        private void ShowSuchen(object o)
        {
            SetButtonColorToPassiv();
            Button2Color = activeColor;
            if (actShowSuchen != null) actShowSuchen();
        }
        private bool canShowSuchen(object o)
        {
            return true;
        }

        #endregion

        #region Button 3 - Logbuch

        /// <summary>
        /// Same role test as visAusgabe, using the allowLogbuch identifier.
        /// </summary>
        public Visibility visLogbuch
        {
            get
            {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowLogbuch).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdLogbuch
        {
            get { return new RelayCommand(ShowLogbuch, canShowLogbuch); }
        }
        private void ShowLogbuch(object o)
        {
            SetButtonColorToPassiv();
            Button3Color = activeColor;
            if (actShowLogbuch != null) actShowLogbuch();
        }
        private bool canShowLogbuch(object o)
        {
            return true;
        }

        #endregion

        #region Button 4 - Bestand

        /// <summary>
        /// Same role test as visAusgabe, using the allowBestand identifier.
        /// </summary>
        public Visibility visBestand
        {
            get
            {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowBestand).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdBestand
        {
            get { return new RelayCommand(ShowBestand, canShowBestand); }
        }
        /// <summary>
        /// Calls the BestandVM-returning callback only for its effect. The returned view model is
        /// ignored, so a null result changes nothing here.
        /// </summary>
        private void ShowBestand(object o)
        {
            SetButtonColorToPassiv();
            Button4Color = activeColor;
            if (actShowBestand != null) actShowBestand();
        }
        private bool canShowBestand(object o)
        {
            return true;
        }

        #endregion

        #region Button 5 - Gruppen

        /// <summary>
        /// Same role test as visAusgabe, using the allowGruppen identifier.
        /// </summary>
        public Visibility visGruppen
        {
            get
            {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowGruppen).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdGruppen
        {
            get { return new RelayCommand(ShowGruppen, canShowGruppen); }
        }

        private void ShowGruppen(object o)
        {
            SetButtonColorToPassiv();
            Button5Color = activeColor;
            if (actShowGruppen != null) actShowGruppen();
        }
        private bool canShowGruppen(object o)
        {
            return true;
        }

        #endregion

        #region Button 6 - Pakete

        /// <summary>
        /// Same role test as visAusgabe, using the allowPakete identifier.
        /// </summary>
        public Visibility visPakete
        {
            get
            {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowPakete).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdPakete
        {
            get { return new RelayCommand(ShowPakete, canShowPakete); }
        }
        private void ShowPakete(object o)
        {
            SetButtonColorToPassiv();
            Button6Color = activeColor;
            if (actShowPakete != null) actShowPakete();
        }
        private bool canShowPakete(object o)
        {
            return true;
        }

        #endregion

        #region Button 7 - Gäste

        /// <summary>
        /// Button 7 follows the same pattern: brush 7 goes active and canShowGaeste always allows
        /// execution.
        /// </summary>
        public ICommand cmdGaeste
        {
            get { return new RelayCommand(ShowGaeste, canShowGaeste); }
        }
        private void ShowGaeste(object o)
        {
            SetButtonColorToPassiv();
            Button7Color = activeColor;
            if (actShowGaeste != null) actShowGaeste();
        }
        private bool canShowGaeste(object o)
        {
            return true;
        }

        #endregion

        #region Button 8 - Drucklisten

        /// <summary>
        /// Same role test as visAusgabe, using the allowDrucklisten identifier.
        /// </summary>
        public Visibility visDrucklisten
        {
            get
            {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowDrucklisten).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdDrucklisten
        {
            get { return new RelayCommand(ShowDrucklisten, canShowDrucklisten); }
        }
        private void ShowDrucklisten(object o)
        {
            SetButtonColorToPassiv();
            Button8Color = activeColor;
            if (actShowDrucklisten != null) actShowDrucklisten();
        }
        private bool canShowDrucklisten(object o)
        {
            return true;
        }

        #endregion

        #region Button 9 - Mahnwesen

        /// <summary>
        /// Uses enuRoles.allowMahnwesen rather than a users.ebenen value. The same identifier also
        /// gates visDokumente and visBestandExempVerk, so one role shows or hides all three
        /// buttons.
        /// </summary>
        public Visibility visMahnwesen
        {
            get
            {
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)enuRoles.allowMahnwesen).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdMahnwesen
        {
            get { return new RelayCommand(ShowMahnwesen, canShowMahnwesen); }
        }
        private void ShowMahnwesen(object o)
        {
            SetButtonColorToPassiv();
            Button9Color = activeColor;
            if (actShowMahnwesen != null) actShowMahnwesen();
        }
        private bool canShowMahnwesen(object o)
        {
            return true;
        }

        #endregion Mahnwesen
            
        #region Button 13 - Dokumente

        /// <summary>
        /// Checks the mode first: STANDALONE and SPLAN always collapse the button regardless of
        /// roles. SCHILD and every other mode fall through to the allowMahnwesen role test. For
        /// example, mode "schild" with a user holding that role gives Visible.
        /// </summary>
        public Visibility visDokumente
        {
            get
            {
                if (ConfigurationDatabase.Schulverwaltung.ToUpper() == "STANDALONE" ||
                    ConfigurationDatabase.Schulverwaltung.ToUpper() == "SPLAN")
                {
                    return Visibility.Collapsed;
                }
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)enuRoles.allowMahnwesen).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdDokumente
        {
            get { return new RelayCommand(ShowDokumente, canShowDokumente); }
        }
        /// <summary>
        /// Activates brush 13, matching the region number rather than the button's position in the
        /// file.
        /// </summary>
        private void ShowDokumente(object o)
        {
            SetButtonColorToPassiv();
            Button13Color = activeColor;
            if (actShowDokumente != null) actShowDokumente();
        }
        private bool canShowDokumente(object o)
        {
            return true;
        }

        #endregion Dokumente
            
        #region Button 12 - BestandExempVerk

        /// <summary>
        /// Same two-stage test as visDokumente: STANDALONE or SPLAN collapse the button, and any
        /// other mode needs the allowMahnwesen role.
        /// </summary>
        public Visibility visBestandExempVerk
        {
            get
            {
                if (ConfigurationDatabase.Schulverwaltung.ToUpper() == "STANDALONE" ||
                    ConfigurationDatabase.Schulverwaltung.ToUpper() == "SPLAN")
                {
                    return Visibility.Collapsed;
                }
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)enuRoles.allowMahnwesen).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdBestandExempVerk
        {
            get { return new RelayCommand(ShowBestandExempVerk, canShowBestandExempVerk); }
        }
        /// <summary>
        /// Activates brush 12, then invokes the callback if it is assigned.
        /// </summary>
        private void ShowBestandExempVerk(object o)
        {
            SetButtonColorToPassiv();
            Button12Color = activeColor;
            if (actShowBestandExempVerk != null) actShowBestandExempVerk();
        }
        private bool canShowBestandExempVerk(object o)
        {
            return true;
        }

        #endregion


        #region Button 11 - Ausgemustert

        public ICommand cmdAusgemustert
        {
            get { return new RelayCommand(ShowAusgemustert, canShowAusgemustert); }
        }
        /// <summary>
        /// Highlights button 11 before calling the callback. If the callback returns null, it posts
        /// a yellow-icon info message saying the user lacks the rights and returns, leaving the
        /// highlight in place. An unassigned callback only changes the highlight.
        /// </summary>
        private void ShowAusgemustert(object o)
        {
            SetButtonColorToPassiv();
            Button11Color = activeColor;
            if (actShowAusgemustert != null)
            {
                // The returned view model is used only for the null test below.
                AusgemustertVM ausgemustertVM = actShowAusgemustert();
                if (ausgemustertVM == null)
                {
                    _serviceInfo.SetInfoMessage(new InfoMsg("Sie besitzen nicht die notwendigen Rechte für diese Funktion.", enumErrorIcons.gelb));
                    return;
                }
            }
        }
        private bool canShowAusgemustert(object o)
        {
            return true;
        }

        /// <summary>
        /// The getter hides the button for three modes, then requires the allowAusgemustert role.
        /// The setter stores the value and raises a change notification for visAusgemustert, which
        /// makes bindings read the getter again.
        /// </summary>
        public Visibility visAusgemustert
        {
            get
            {
                // SCHILD is excluded here as in the constructor and in visOrte, so the button
                // stays hidden under SCHILD even with role 11.
                if (ConfigurationDatabase.Schulverwaltung.ToUpper() == "STANDALONE" ||
                    ConfigurationDatabase.Schulverwaltung.ToUpper() == "SPLAN" ||
                    ConfigurationDatabase.Schulverwaltung.ToUpper() == "SCHILD")
                {
                    return Visibility.Collapsed;
                }
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowAusgemustert).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
            set
            {
                _visAusgemustert = value;
                RaisePropertyChanged("visAusgemustert");
            }
        }


        #endregion        
        

        
        #region Button 10 - Orte

        /// <summary>
        /// Same three-mode exclusion as visAusgemustert, followed by the allowOrte role test.
        /// </summary>
        public Visibility visOrte
        {
            get
            {
                if (ConfigurationDatabase.Schulverwaltung.ToUpper() == "STANDALONE" ||
                    ConfigurationDatabase.Schulverwaltung.ToUpper() == "SPLAN" ||
                    ConfigurationDatabase.Schulverwaltung.ToUpper() == "SCHILD")
                {
                    // Side effect of reading: under the three excluded modes, each read of visOrte
                    // also assigns visAusgemustert and so raises its change notification.
                    visAusgemustert = Visibility.Collapsed;
                    return Visibility.Collapsed;
                }
                if (Optionen.aktuellerUser?.rollen.Where(r => r.roleident == (int)users.ebenen.allowOrte).FirstOrDefault() != null)
                {
                    return Visibility.Visible;
                }
                return Visibility.Collapsed;
            }
        }

        public ICommand cmdOrte
        {
            get { return new RelayCommand(ShowOrte, canShowOrte); }
        }
        private bool canShowOrte(object obj)
        {
            return true;
        }
        /// <summary>
        /// Activates brush 10, then invokes the callback if it is assigned.
        /// </summary>
        private void ShowOrte(object obj)
        {
            SetButtonColorToPassiv();
            Button10Color = activeColor;
            if (actShowOrte != null) actShowOrte();
        }

        #endregion

        #endregion
        #region Hilfsmethoden für die Farben der Buttons

        /// <summary>
        /// Assigns a fresh passive brush to all thirteen properties, raising thirteen change
        /// notifications. Every activation path calls this first, which keeps at most one button
        /// highlighted.
        /// </summary>
        private void SetButtonColorToPassiv()
        {
            Button1Color = passiveColor;
            Button2Color = passiveColor;
            Button3Color = passiveColor;
            Button4Color = passiveColor;
            Button5Color = passiveColor;
            Button6Color = passiveColor;
            Button7Color = passiveColor;
            Button8Color = passiveColor;
            Button9Color = passiveColor;
            Button10Color = passiveColor;
            Button11Color = passiveColor;
            Button12Color = passiveColor;
            Button13Color = passiveColor;
        }

        /// <summary>
        /// Each ButtonNColor setter stores the brush and raises PropertyChanged under its own
        /// property name, without comparing against the previous value.
        /// </summary>
        public LinearGradientBrush Button1Color
        {
            get { return _Button1Color; }
            set
            {
                _Button1Color = value;
                RaisePropertyChanged("Button1Color");
            }
        }

        public LinearGradientBrush Button2Color
        {
            get { return _Button2Color; }
            set
            {
                _Button2Color = value;
                RaisePropertyChanged("Button2Color");
            }
        }

        public LinearGradientBrush Button3Color
        {
            get { return _Button3Color; }
            set
            {
                _Button3Color = value;
                RaisePropertyChanged("Button3Color");
            }
        }
       
        public LinearGradientBrush Button4Color
        {
            get { return _Button4Color; }
            set
            {
                _Button4Color = value;
                RaisePropertyChanged("Button4Color");
            }
        }
        
        public LinearGradientBrush Button5Color
        {
            get { return _Button5Color; }
            set
            {
                _Button5Color = value;
                RaisePropertyChanged("Button5Color");
            }
        }
        
        public LinearGradientBrush Button6Color
        {
            get { return _Button6Color; }
            set
            {
                _Button6Color = value;
                RaisePropertyChanged("Button6Color");
            }
        }
        
        public LinearGradientBrush Button7Color
        {
            get { return _Button7Color; }
            set
            {
                _Button7Color = value;
                RaisePropertyChanged("Button7Color");
            }
        }
        
        public LinearGradientBrush Button8Color
        {
            get { return _Button8Color; }
            set
            {
                _Button8Color = value;
                RaisePropertyChanged("Button8Color");
            }
        }
        
        public LinearGradientBrush Button9Color
        {
            get { return _Button9Color; }
            set
            {
                _Button9Color = value;
                RaisePropertyChanged("Button9Color");
            }
        }
        
        public LinearGradientBrush Button10Color
        {
            get { return _Button10Color; }
            set
            {
                _Button10Color = value;
                RaisePropertyChanged("Button10Color");
            }
        }
        public LinearGradientBrush Button11Color
        {
            get { return _Button11Color; }
            set
            {
                _Button11Color = value;
                RaisePropertyChanged("Button11Color");
            }
        }
        public LinearGradientBrush Button12Color
        {
            get { return _Button12Color; }
            set
            {
                _Button12Color = value;
                RaisePropertyChanged("Button12Color");
            }
        }
        public LinearGradientBrush Button13Color
        {
            get { return _Button13Color; }
            set
            {
                _Button13Color = value;
                RaisePropertyChanged("Button13Color");
            }
        }
        /// <summary>
        /// Builds a new brush on every read, so each assignment gets its own instance. It is a
        /// vertical gradient from top centre (0.5, 0) to bottom centre (0.5, 1) with stops at
        /// offsets 0, 0.3, 0.7 and 1.
        /// </summary>
        public LinearGradientBrush activeColor
        {
            get
            {
                return new LinearGradientBrush()
                {
                    StartPoint = new Point(0.5, 0),
                    EndPoint = new Point(0.5, 1),
                    GradientStops =
                    {
                        new GradientStop(Color.FromArgb(255, 200, 200, 220), 0),
                        new GradientStop(Color.FromArgb(255, 106, 138, 176), 1),
                        new GradientStop(Color.FromArgb(255, 168, 210, 245), 0.3),
                        new GradientStop(Color.FromArgb(255, 168, 231, 245), 0.7)
                    }
                };
            }
            
        }
        /// <summary>
        /// Also builds a new brush per read, on the same top-to-bottom axis, with three stops at
        /// offsets 0, 0.5 (white) and 1.
        /// </summary>
        public LinearGradientBrush passiveColor
        {
            get
            {
                return new LinearGradientBrush()
                {
                    StartPoint = new Point(0.5, 0),
                    EndPoint = new Point(0.5, 1),
                    GradientStops =
                   {
                        new GradientStop(Color.FromArgb(255, 192, 192, 192), 0),
                        new GradientStop(Color.FromArgb(255, 182, 171, 171), 1),
                        new GradientStop(Colors.White, 0.5),
                    }
                };
            }
            
        }
        /// <summary>
        /// Read by every role-based visibility getter and settable only inside the assembly. A null
        /// value makes those getters throw when they reach the role test.
        /// </summary>
        public InventoryBibliothek.OptionenObj Optionen { get; internal set; }

        #endregion

        /// <summary>
        /// Moves the highlight from outside without invoking any callback: all brushes go passive,
        /// then only ids 2, 4 and 11 receive the active brush. For example, SetColorToButton(4)
        /// highlights Bestand, while SetColorToButton(5) leaves every button passive because no
        /// case matches.
        /// </summary>
        public void SetColorToButton(int buttonId)
        {
            SetButtonColorToPassiv();
            switch (buttonId)
            {
                case 2:
                    Button2Color = activeColor;
                    break;
                case 4:
                    Button4Color = activeColor;
                    RaisePropertyChanged("Button4Color");
                    break;
                case 11:
                    Button11Color = activeColor;
                    RaisePropertyChanged("Button11Color");
                    break;
            }
        }
    }
}
