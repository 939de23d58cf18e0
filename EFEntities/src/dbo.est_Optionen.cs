/*
 * Maps dbo.est_Optionen, a wide settings row with mw-prefixed options, Schulname with address and
 * contact columns, opt-prefixed switches, absch settings and a startupDB string. Most switches are
 * Nullable<bool>, so each has three states, and code reading them must decide what NULL means.
 * Values that look numeric, such as mwPort and mwPreisMahnung, are strings, so parsing them is
 * left to callers. Only PasswortAnmeldung uses an explicit backing field; every other member is an
 * auto-property.
 */
namespace EFEntities
{
    using System;
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;
    
    [Table("est_Optionen", Schema = "dbo")]
    public partial class est_Optionen
    {
        [Key]
        [Column("id")]
        public int id { get; set; }

        public string bezeichnung { get; set; }

        public Nullable<System.DateTime> timestamp { get; set; }

        public string mwPasswort { get; set; }

        public string mwPort { get; set; }

        public Nullable<bool> mwPreisLManzeigen { get; set; }

        public Nullable<bool> mwZustandLManzeigen { get; set; }

        public Nullable<bool> mwIdLManzeigen { get; set; }

        public Nullable<bool> mwISBNanzeigen { get; set; }

        public string mwPreisMahnung { get; set; }

        /// <summary>
        /// These day counts are Nullable&lt;int&gt;, so an unset value reads as null, not 0.
        /// </summary>
        public Nullable<int> mwTageMahnung { get; set; }

        public Nullable<int> mwTageMail { get; set; }

        public Nullable<int> mwTageRDatZukunft { get; set; }

        /// <summary>
        /// A numeric counter kept apart from the string mwRechnungsnummerPraefix; combining the two
        /// is up to callers.
        /// </summary>
        public Nullable<int> mwRechnungsnummerLfdNr { get; set; }

        public string mwRechnungsnummerPraefix { get; set; }

        public string Schulname { get; set; }

        public string Strasse { get; set; }

        public string Hausnr { get; set; }

        public string PLZ { get; set; }

        public string Ort { get; set; }

        public string Url { get; set; }

        public string Telefon { get; set; }

        public string Email { get; set; }

        public string Fax { get; set; }

        /// <summary>
        /// Reads and writes the private field declared at the end of the class directly, with no
        /// checks or conversion.
        /// </summary>
        public string PasswortAnmeldung {
            get => this.passwordAnmeldung;
            set => this.passwordAnmeldung = value;
        }

        public Nullable<bool> optShowPrivatePersonenData { get; set; }

        public Nullable<bool> optarautombelegdrucken { get; set; }

        public Nullable<bool> optLogOnPasswordAktiv { get; set; }

        public Nullable<bool> optlogikfocuscatcher { get; set; }

        public Nullable<bool> optSearchForUpdates { get; set; }

        /// <summary>
        /// A string, unlike the bool switches around it.
        /// </summary>
        public string optLockDBPw { get; set; }

        public Nullable<bool> optHandyAppActive { get; set; }

        public string mwadPostausgangsserver { get; set; }

        public Nullable<bool> mwAktivFeature { get; set; }

        public string mwEMailtext1 { get; set; }

        public string mwEMailtext2 { get; set; }

        public string mwEMailtext3 { get; set; }

        public string mwEMailtext4 { get; set; }

        public string mwMailadresse { get; set; }

        public Nullable<bool> mwPreisAnzeigen { get; set; }

        public Nullable<bool> mwSendEMailBack { get; set; }

        public Nullable<bool> mwAbschreibungVerwenden { get; set; }

        public Nullable<bool> optARDeleteSoldExemplar { get; set; }

        public Nullable<bool> optARZeigeMsgFalscherBesitzer { get; set; }

        public Nullable<bool> optARSetMarkierungInventur { get; set; }

        public Nullable<bool> optAddLeadingZeros { get; set; }

        public Nullable<bool> optLogikLMTausch { get; set; }

        public Nullable<bool> optShowInfoProtokoll { get; set; }

        public Nullable<bool> optARKeepVorgang { get; set; }

        public Nullable<bool> optARTakeLeiheVorgang { get; set; }

        public Nullable<bool> optARJumpLeihnehmer { get; set; }

        public Nullable<bool> optARTBuchungVerwerfen { get; set; }

        public string optSpeicherpfadMapping { get; set; }

        public Nullable<bool> optARZustandVerschlechtern { get; set; }

        public Nullable<bool> abschLinear { get; set; }

        /// <summary>
        /// Nullable&lt;int&gt;, paired with the Nullable&lt;bool&gt; abschLinear just above.
        /// </summary>
        public Nullable<int> abschLaufzeitJahre { get; set; }

        public string startupDB { get; set; }
        /// <summary>
        /// Declared last; EF maps the public property, not this field, which only code inside this
        /// class can reach.
        /// </summary>
        private string passwordAnmeldung;
    }
}
