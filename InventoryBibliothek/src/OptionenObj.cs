/*
 * Carries the program options and the logged-on user as plain settable properties with no logic or
 * validation of its own, grouped into school address, dunning, depreciation and program-behaviour
 * settings.
 */
namespace InventoryBibliothek
{
    /// <summary>
    /// The program options (table est_Optionen) and the user who is logged on.
    /// </summary>
    public class OptionenObj
    {
        /// <summary>
        /// The Users object brings a rollen list that starts empty rather than null, so a user
        /// without roles still yields a list to check against.
        /// </summary>
        public Users aktuellerUser { get; set; }

        // school
        public string Schulname { get; set; }
        public string Strasse { get; set; }
        public string Hausnr { get; set; }
        public string PLZ { get; set; }
        public string Ort { get; set; }
        public string Telefon { get; set; }
        public string Fax { get; set; }
        public string Email { get; set; }
        public string Url { get; set; }
        public string PasswortAnmeldung { get; set; }

        // dunning (Mahnwesen)
        public string mwEMailtext1 { get; set; }
        public string mwEMailtext2 { get; set; }
        public string mwEMailtext3 { get; set; }
        public string mwEMailtext4 { get; set; }
        public string mwMailadresse { get; set; }
        public string mwPasswort { get; set; }
        public string mwPort { get; set; }
        public string mwadPostausgangsserver { get; set; }
        public string mwPreisMahnung { get; set; }
        public string mwRechnungsnummerPraefix { get; set; }
        public int mwRechnungsnummerLfdNr { get; set; }
        public int mwTageMahnung { get; set; }
        public int mwTageMail { get; set; }
        public int mwTageRDatZukunft { get; set; }
        public int mwVerkauftLMFrist { get; set; }
        public bool mwPreisLManzeigen { get; set; }
        public bool mwISBNanzeigen { get; set; }
        public bool mwIdLManzeigen { get; set; }
        public bool mwZustandLManzeigen { get; set; }
        /// <summary>
        /// Nullable, so an option that was never stored stays null and differs from an explicit
        /// false; whoever reads it decides how null counts.
        /// </summary>
        public bool? mwSendEMailBack { get; set; }
        /// <summary>
        /// When this flag reaches ExemplarAbschreibung.Initialize as false, GetAbschreibewertStr
        /// returns each price exactly as passed, whatever the term.
        /// </summary>
        public bool mwAbschreibungVerwenden { get; set; }
        public bool mwAktivFeature { get; set; }

        // depreciation
        public bool abschLinear { get; set; }
        /// <summary>
        /// A term of zero or less also makes GetAbschreibewertStr return the price unchanged; with
        /// 4 years, a price of 40,00 bought 1 full year ago gives 40 × (4 − 1) / 4 = "30,00".
        /// </summary>
        public int abschLaufzeitJahre { get; set; }

        // program behaviour
        public bool optARSetMarkierungInventur { get; set; }
        public bool optARDeleteSoldExemplar { get; set; }
        public bool optARZeigeMsgFalscherBesitzer { get; set; }
        public bool optARJumpLeihnehmer { get; set; }
        public bool optARKeepVorgang { get; set; }
        public bool optARTBuchungVerwerfen { get; set; }
        public bool optARTakeLeiheVorgang { get; set; }
        public bool optARAutomBelegDrucken { get; set; }
        /// <summary>
        /// Nullable like mwSendEMailBack, so null marks an unset value apart from false.
        /// </summary>
        public bool? OptARZustandVerschlechtern { get; set; }
        public bool optAddLeadingZeros { get; set; }
        public bool optLogikLMTausch { get; set; }
        public bool optLogikFocusCatcher { get; set; }
        public bool optLogOnPasswordAktiv { get; set; }
        public bool optSearchForUpdates { get; set; }
        public bool optHandyAppActive { get; set; }
        public bool optShowInfoProtokoll { get; set; }
        public bool optShowPrivatePersonenData { get; set; }
        public bool optCreatePrintPDF { get; set; }
        public bool optShowPrintDialog { get; set; }
        public bool optASVLoadWLFach { get; set; }
        public bool optPlaySounds { get; set; }
        public bool optSchildLehrerFilter { get; set; }
        public bool optSchildReadReg { get; set; }
        public string optSpeicherpfadMapping { get; set; }
        public string optPraktikantenKnotenBezeichnung { get; set; }
        public string optLockDBPw { get; set; }
    }
}
