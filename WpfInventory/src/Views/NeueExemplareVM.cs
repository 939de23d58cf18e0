/*
 * Drives the dialog that adds copies (Exemplar) to the current Lernmittel in one of three ways: a
 * count of new copies (Auswahl1), a numeric id range von–bis zero-padded by FNullen (Auswahl2), or
 * ids read from an Excel file. Property setters validate input by throwing exceptions and record
 * the outcome in four pass flags, which canExecOk combines to enable the OK command. Changing
 * either radio button resets the first three flags. SetAnzahlExemplare must supply the Lernmittel
 * before OK or import, since both use AktuellesLernmittel.Id.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows;
using System.Windows.Input;
using WpfInventory.Common.Infrastructure;

using Entities;
using InterfacesService;
using Business;

using EFDBConnection.GetData;

using InventoryBibliothek;


namespace WpfInventory.Views
{
    public class NeueExemplareVM : ObservableObject
    {
        private ILernmittelService _serviceLernmittel { get; set; }
        private IDialogService _ds { get; set; }        
        private readonly IInfoMsgRepository _infoMsgRepository;
        public CommandsVM _commands { get; set; }


        public NeueExemplareVM(CommandsVM commands, ILernmittelService ls, IDialogService ds,
            IInfoMsgRepository imr)
        {
            _infoMsgRepository = imr;
            _serviceLernmittel = ls;
            _ds = ds;
            _commands = commands;

            AnmeldenAnCommands();
            // Matches the enum default of CurrentOption, Auswahl1, whose branch shows GenerateId
            // and hides GenerateIdself.
            GenerateId = Visibility.Visible;
            GenerateIdself = Visibility.Collapsed;
            // For the Kitar and Edubase host programs the FNullen field is shown and rule 4 starts
            // failed, so a range first needs a valid FNullen entry; for any other host the field
            // is hidden and rule 4 passes outright.
            if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.Kitar)
            {
                visFNullen = Visibility.Visible;
                PassValidationRule4 = false;
            }
            else if (ConfigurationDatabase.GetSVPrg() == helpers.HostProgramm.Edubase)
            {
                visFNullen = Visibility.Visible;
                PassValidationRule4 = false;
            }
            else
            {
                visFNullen = Visibility.Collapsed;
                PassValidationRule4 = true;
            }            

            // Displays the service's current maximum copy id as text.
            this.ExemplarMaxId = _serviceLernmittel.GetExemplarMaxId().ToString();

            // rbtAlphaNumericCode stays false here; that flag, not this one, is what ExecOk passes
            // to the service for Auswahl1.
            rbtNumericCode = true;
        }

        string exemplarMaxId; public string ExemplarMaxId
        {
            get { return exemplarMaxId; }
            set { exemplarMaxId = value; RaisePropertyChanged(nameof(ExemplarMaxId)); }
        }

        Visibility _visFNullen;
        public Visibility visFNullen
        {
            get { return _visFNullen; }
            set { _visFNullen = value; RaisePropertyChanged(nameof(visFNullen)); }
        }

        Lernmittel _AktuellesLernmittel;
        public Lernmittel AktuellesLernmittel
        {
            get { return _AktuellesLernmittel; }
            set { _AktuellesLernmittel = value;
                RaisePropertyChanged(nameof(AktuellesLernmittel)); }
        }

        /// <summary>
        /// Set by SetAnzahlExemplare; only its count is used in this class, for bisherigeAnzahl.
        /// </summary>
        public List<Exemplar> listExemplare;

        /// <summary>
        /// Rule 1 covers AnzahlNeu (Auswahl1), rules 2 and 3 cover AnzahlVon and AnzahlBis, and
        /// rule 4 covers FNullen; all start false.
        /// </summary>
        bool PassValidationRule1;
        bool PassValidationRule2;
        bool PassValidationRule3;
        bool PassValidationRule4;

        string _bisherigeAnzahl;
        public string bisherigeAnzahl
        {
            get { return _bisherigeAnzahl; }
            set { _bisherigeAnzahl = value; RaisePropertyChanged(nameof(bisherigeAnzahl)); }
        }
        string _AnzahlVon = string.Empty;
        public string AnzahlVon
        {
            get { return _AnzahlVon; }
            // The value is stored and announced before validation, so an invalid entry stays in
            // the property while rule 2 is false and the exception leaves the setter.
            set { _AnzahlVon = value;
                RaisePropertyChanged(nameof(AnzahlVon));
                
                    CheckValidation(value, ref PassValidationRule2);
                }
        }

        string _AnzahlBis = string.Empty;
        public string AnzahlBis
        {
            get { return _AnzahlBis; }
            // Both checks write rule 3; the range check reads the stored AnzahlVon and AnzahlBis,
            // so it sees this new value only because it is assigned first.
            set { _AnzahlBis = value; RaisePropertyChanged(nameof(AnzahlBis));
                CheckValidation(value, ref PassValidationRule3);
                CheckValidationVB(value, ref PassValidationRule3);
            }
        }
        /// <summary>
        /// The default of 10 digits is never validated by itself; rule 4 changes only when the
        /// setter runs.
        /// </summary>
        string _fNullen = "10";   
        public string FNullen
        {
            get { return _fNullen; }
            set { _fNullen = value; RaisePropertyChanged(nameof(FNullen));
                CheckValidation4(value, ref PassValidationRule4);
            }
        }
        string _AnzahlNeu = string.Empty;
        public string AnzahlNeu
        {
            get { return _AnzahlNeu; }
            set
            {
                // Unlike the other fields, validation runs before the assignment, so a rejected
                // value is never stored; for example, "600" passes CheckValidation, but
                // CheckValidation2 then sets rule 1 false and throws.
                CheckValidation(value, ref PassValidationRule1);
                CheckValidation2(value, ref PassValidationRule1);
                _AnzahlNeu = value;
                RaisePropertyChanged(nameof(AnzahlNeu));
            }
        }

        public enum enumCurrentOption
        {
            /// <summary>
            /// With nichts both id areas are hidden and ExecOk only resets the progress minimum.
            /// </summary>
            Auswahl1, Auswahl2 , nichts
        }
        enumCurrentOption _CurrentOption;
        public enumCurrentOption CurrentOption
        {
            get { return _CurrentOption; }
            set
            {
                _CurrentOption = value;
                RaisePropertyChanged(nameof(CurrentOption));
                // Each branch assigns both radio flags, and each radio setter calls SetToFalse, so
                // any option change clears rules 1 to 3.
                switch (CurrentOption)
                {
                    case enumCurrentOption.Auswahl1:
                        RadioButtonAuswahl1 = true;
                        RadioButtonAuswahl2 = false;
                        GenerateId = Visibility.Visible;
                        GenerateIdself = Visibility.Collapsed;
                        break;
                    case enumCurrentOption.Auswahl2:
                        RadioButtonAuswahl1 = false;
                        RadioButtonAuswahl2 = true;
                        GenerateId = Visibility.Collapsed;
                        GenerateIdself = Visibility.Visible;
                        break;
                    case enumCurrentOption.nichts:
                    default:
                        RadioButtonAuswahl1 = false;
                        RadioButtonAuswahl2 = false;
                        GenerateId = Visibility.Collapsed;
                        GenerateIdself = Visibility.Collapsed;
                        break;
                }
            }
        }
        bool _RadioButtonAuswahl1 = true;
        public bool RadioButtonAuswahl1
        {
            get { return _RadioButtonAuswahl1; }
            set
            {
                // Clearing before storing means the numeric fields must be entered again after an
                // option switch before OK is enabled.
                SetToFalse();
                _RadioButtonAuswahl1 = value;
                RaisePropertyChanged(nameof(RadioButtonAuswahl1));
            }
        }
        bool _RadioButtonAuswahl2 = false;
        public bool RadioButtonAuswahl2
        {
            get { return _RadioButtonAuswahl2; }
            set
            {
                SetToFalse();
                _RadioButtonAuswahl2 = value;
                RaisePropertyChanged(nameof(RadioButtonAuswahl2));
            }
        }        
        /// <summary>
        /// Rule 4 is not reset, so a validated FNullen survives option switches.
        /// </summary>
        private void SetToFalse()        
        {
            PassValidationRule1 = false;
            PassValidationRule2 = false;
            PassValidationRule3 = false;            
        }               

        public ICommand OkCommand
        {
            get { return new RelayCommand(ExecOk, canExecOk); }
        }

        public override void AnmeldenAnCommands()
        {
            
        }

        #region Infrastructure



        bool canExecOk(object o)
        {
            // Passes when the count field is valid or when all range fields are valid; for
            // example, after a valid AnzahlNeu of 20, OK is enabled even with empty range fields.
            return  PassValidationRule1 || (PassValidationRule2 && PassValidationRule3 && PassValidationRule4);
        }

        /// <summary>
        /// The current option, not which flags passed, decides what is created; int.Parse and
        /// double.Parse throw if the chosen fields hold no number.
        /// </summary>
        void ExecOk(object o)
        {
            _commands.ProgressbarSetMin(0);
            switch (CurrentOption)
            {
                case enumCurrentOption.Auswahl1:
                    _serviceLernmittel.CreateNewExemplar(AktuellesLernmittel.Id, int.Parse(AnzahlNeu), rbtAlphaNumericCode);
                    break;
                case enumCurrentOption.Auswahl2:
                    double von = double.Parse(AnzahlVon);
                    double bis = double.Parse(AnzahlBis);
                    int fnullen = int.Parse(FNullen);
                    // Builds a custom numeric format of fnullen zeros; with FNullen 10, i = 42
                    // formats as 0000000042.
                    string FNullenString = "";
                    for (int i = 0; i < fnullen; i++)
                    { FNullenString += "0"; }
                    double counter1 = 0;
                    _commands.ProgressbarSetMax(Convert.ToInt32(bis - von));
                    // The range is inclusive: von 5 and bis 7 yield ids 5, 6 and 7.
                    for (double i = von; i < bis + 1; i++)
                    {
                        _commands.ProgressbarPerformNextStep();
                        // Only ids the service accepts are counted in counter1.
                        if (!_serviceLernmittel.CreateNewExemplar(AktuellesLernmittel.Id, i.ToString(FNullenString)))
                        {
                            _ds.ShowException("Die Id:" + i.ToString(FNullenString) + " war nicht verfügbar!\n Vorgang wurde abgebrochen.",
                                DialogImage.Exclamation);
                            
                        }
                        else { counter1++; }
                    }
                    // Reports how many copies were created, for example 2 when one of three ids
                    // was already taken.
                    _ds.ShowMessage(counter1.ToString() + " Exemplare wurden erstellt."
                        , "Vorgang abgeschlossen."
                        , DialogButton.OK, DialogImage.Information);
                    break;
            }
        }

        /// <summary>
        /// Must run before OK or import, because it supplies AktuellesLernmittel, whose Id both of
        /// them use; it also shows the current copy count.
        /// </summary>
        public void SetAnzahlExemplare(List<Exemplar> liex, Lernmittel lm)
        {
            listExemplare = liex;
            bisherigeAnzahl = liex.Count.ToString();
            AktuellesLernmittel = lm;
        }

        /// <summary>
        /// Sets the flag true first, then fails it on empty text, a non-integer, or a value of 0 or
        /// less, each time throwing with a German message; for example, "abc" fails int.TryParse
        /// and "-3" fails the sign test.
        /// </summary>
        private void CheckValidation(string value, ref bool PassValidationRule)
        {
            PassValidationRule = true;
            if (String.IsNullOrEmpty(value))
            { PassValidationRule = false; throw new ArgumentNullException("Feld darf nicht leer sein!"); }
            int number = 0;

            if (!int.TryParse(value, out number))
            { PassValidationRule = false; throw new ArgumentOutOfRangeException("Bitte nur Zahlen eingeben!"); }

            if (int.TryParse(value, out number))
            {
                if (number <= 0) { PassValidationRule = false;throw new ArgumentOutOfRangeException("Bitte Wert größer 0 eingeben!"); }
            }
        }
        /// <summary>
        /// Ignores value and reads AnzahlVon and AnzahlBis, treating unparsable text as 0. It fails
        /// when von is above a positive bis, or when bis minus von exceeds 500. For example, von 1
        /// with bis 502 gives 501 and is rejected, while von 3 with bis still empty (0) passes. It
        /// never sets the flag true, relying on CheckValidation just before it.
        /// </summary>
        private void CheckValidationVB(string value, ref bool PassValidationRule)
        {
            int number = 0;
            int bis = 0;
            int.TryParse(AnzahlBis, out bis);
            int.TryParse(AnzahlVon, out number);
            if (number > bis && bis > 0) { PassValidationRule = false; throw new ArgumentOutOfRangeException("Von-Wert ist größer als der bis-Wert"); }
            if (bis - number > 500) { PassValidationRule = false; throw new ArgumentOutOfRangeException("Gesamtanzahl der neuen Elemente übersteigt 500!"); }
        }



        /// <summary>
        /// Adds an upper bound for rule 1: counts of 500 or more fail. In AnzahlNeu non-numeric
        /// text never reaches this check, because CheckValidation has already thrown.
        /// </summary>
        private void CheckValidation2(string value, ref bool PassValidationRule)
        {
            int number = 0;
            if (int.TryParse(value, out number))
            { if (number >= 500) {
                PassValidationRule = false; throw new ArgumentOutOfRangeException("Bitte Wert kleiner 500 eingeben!"); }
            }           
        }

        /// <summary>
        /// Accepts only integers from 8 to 10: "11" fails the upper test, "7" fails the lower one,
        /// and "9" leaves rule 4 true.
        /// </summary>
        private void CheckValidation4(string value, ref bool PassValidationRule)
        {
            PassValidationRule = true;

            if (String.IsNullOrEmpty(value)) { PassValidationRule = false;
                throw new ArgumentNullException("Feld darf nicht leer sein!"); }
            int number = 0;

            if (!int.TryParse(value, out number))
            {
                PassValidationRule = false;
                throw new ArgumentOutOfRangeException("Bitte nur Zahlen eingeben!"); }

            if (int.TryParse(value, out number))
            {
                if (number > 10) { PassValidationRule = false; throw new ArgumentOutOfRangeException("Bitte Wert kleiner 11 eingeben!"); }
            }
            if (int.TryParse(value, out number))
            {
                if (number <= 7) { PassValidationRule = false; throw new ArgumentOutOfRangeException("Bitte Wert größer 7 eingeben!"); }
            }
        }

        Visibility _GenerateId;
        /// <summary>
        /// Switched by CurrentOption: Auswahl1 shows GenerateId, Auswahl2 shows GenerateIdself, and
        /// nichts hides both.
        /// </summary>
        public Visibility GenerateId
        {
            get { return _GenerateId; }
            set { _GenerateId = value; RaisePropertyChanged(nameof(GenerateId)); }
        }
        Visibility _GenerateIdself;
        public Visibility GenerateIdself
        {
            get { return _GenerateIdself; }
            set { _GenerateIdself = value; RaisePropertyChanged(nameof(GenerateIdself));
            }
        }
        bool _rbtNumericCode;

        public bool rbtNumericCode
        {
            get { return _rbtNumericCode; }
            set { _rbtNumericCode = value; RaisePropertyChanged(nameof(rbtNumericCode)); }
        }
        bool _rbtAlphaNumericCode;

        /// <summary>
        /// Passed as the third argument of CreateNewExemplar for Auswahl1; rbtNumericCode is not
        /// read in this class.
        /// </summary>
        public bool rbtAlphaNumericCode
        {
            get { return _rbtAlphaNumericCode; }
            set { _rbtAlphaNumericCode = value; RaisePropertyChanged(nameof(rbtAlphaNumericCode)); }
        }




        #region Excel import
        public ICommand ExemplareImportCommand
        {
            get { return new RelayCommand(ExecExemplareImport, canExecExemplareImport); }
        }

        public ICommand ExemplareImportHelpCommand
        {
            // Shares canExecExemplareImport, so the help is always available.
            get { return new RelayCommand(ExecExemplareHelpImport, canExecExemplareImport); }
        }

        private void ExecExemplareHelpImport(object obj)
        {
            // Describes the expected sheet: ids in column A from row 1 and an optional comment in
            // column B, matching the column indexes 0 and 1 read by ExecExemplareImport.
            _ds.ShowMessage("Exemplare werden Anhand der Id in Spalte A für das bereits ausgewählten Lernmittel erzeugt." +
                "\nDie Id´s können numerisch oder alphanumerischen sein." +
                "\nDie Id´s beginnen in Zeile 1   " +
                "\nFormatieren Sie Felder mit führenden Nullen als Text  " +
                "\nVerwenden Sie das xlsx-Format" +
                "\nSpalte B kann optional einen Kommentar enthalten." +
                "\n", "Excel-Import für Exemplaren mit vordefinierter Id", 
                DialogButton.OK, DialogImage.Information);
        }

        private bool canExecExemplareImport(object obj)
        {
            return true;
        }

        /// <summary>
        /// Reads only the first table of the chosen file and creates one copy per row for
        /// AktuellesLernmittel. A cancelled file dialog yields null and nothing happens. An error
        /// on a single row is shown and the loop moves on to the next row. Any other exception is
        /// logged and reported in one dialog.
        /// </summary>
        private void ExecExemplareImport(object obj)
        {
            try
            {
                var ds = GetDatasetOutofExcel("Exemplardaten angeben!");
                if (ds != null)
                {
                    if (ds.Tables.Count > 0)
                    {
                        foreach (DataRow row in ds.Tables[0].Rows)
                        {
                            try
                            {
                                string strId = string.Empty;
                                // Rows without cells are skipped; a missing column B leaves the
                                // comment empty.
                                if (row.ItemArray.Length > 0)
                                { strId = row[0].ToString(); }
                                else
                                { continue; }
                                string strKommentar = string.Empty;
                                if (row.ItemArray.Length > 1)
                                { strKommentar = row[1].ToString(); }
                                // The column B text is passed for two parameters of the service
                                // call.
                                bool result = _serviceLernmittel.CreateNewExemplar(AktuellesLernmittel.Id, strId, strKommentar, strKommentar);
                                if (!result)
                                {
                                    _ds.ShowMessage("Element:" + strId + " konnte nicht erzeugt werden" +
                                        "\nElement ist schon vorhanden.", "Fehler Exemplar erzeugen",DialogButton.OK, DialogImage.Information);
                                }
                            }
                            catch (Exception ex)
                            {
                                _ds.ShowMessage(ex.Message,
                                "Fehler Exemplar erzeugen", DialogButton.OK, DialogImage.Information);
                            }
                        }
                        _ds.ShowMessage("Vorgang abgeschlossen.\n", "Exemplare wurden importiert!",
                            DialogButton.OK, DialogImage.Information);
                        // Afterwards the option is set to nichts and all four rules to true, so OK
                        // is enabled but ExecOk creates nothing for that option.
                        CurrentOption = enumCurrentOption.nichts;
                        PassValidationRule1 = true;
                        PassValidationRule2 = true;
                        PassValidationRule3 = true;
                        PassValidationRule4 = true;
                    }
                    else
                    {
                        _ds.ShowMessage("Keine Daten in Excel gefunden.", "Fehler aufgetreten!",DialogButton.OK, DialogImage.Information);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
                _ds.ShowException("Das Excel-Tabellenblatt Tabelle1 konnte nicht gefunden werden.",
                    DialogImage.Exclamation);
            }
        }
        /// <summary>
        /// Returns null when the user cancels the file dialog; otherwise ConvertExcelToDataset
        /// turns the chosen file into a DataSet.
        /// </summary>
        private DataSet GetDatasetOutofExcel(string dialogTitel)
        {
            DataSet ds = null;
            System.Windows.Forms.OpenFileDialog o = new System.Windows.Forms.OpenFileDialog();
            o.Title = dialogTitel;
            o.CheckFileExists = true;
            o.Filter = "Excel Dateien (*.xlsx, *.xls)|*.xls*|All files (*.*)|*.*";
            if (o.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                ImportExcel ie = new ImportExcel(_infoMsgRepository);

                ds = ConvertExcelToDataset.ConvertExcelFileToDataset(o.FileName);
            }
            return ds;
        }


        #endregion
        #endregion
    }
}
