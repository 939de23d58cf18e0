/*
 * Maps tables of the asv schema to plain Entity Framework entity classes through data-annotation
 * attributes. Each class names its table with Table, marks a string id as its key with Key, and
 * maps that key to the column id; every other property maps by convention to a column of the same
 * name. Links between tables are held only as string columns ending in _id, with no navigation
 * properties, so a query that needs related rows must join or filter on those strings itself. Many
 * classes repeat the columns client_key, create_date, create_user and version.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.ComponentModel.DataAnnotations;

namespace EFEntities
{
    /// <summary>
    /// Key and Column are repeated on every class below because the key property must be declared
    /// explicitly; the remaining columns need no attributes because their property names already
    /// match the column names.
    /// </summary>
    [Table("svp_wl_schuljahr", Schema = "asv")]
    public class ASVschuljahre
    {
        /// <summary>
        /// The key is a string, so Entity Framework does not generate it by convention; a caller
        /// inserting a row must set a unique id first. This applies to every class in this file.
        /// </summary>
        [Key]
        [Column("id")]
        public string id { get; set; }
        /// <summary>
        /// Non-nullable value types such as this int require a non-NULL column value; a NULL in the
        /// database makes materialization of the row throw instead of yielding zero.
        /// </summary>
        public int sortierung_asd { get; set; }
        public string schluessel { get; set; }
        public string kurzform { get; set; }
    }

    [Table("svp_schule_stamm", Schema = "asv")]
    public class ASVschule_stamm
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schulart_kurzform { get; set; }
        public string dienststellenname { get; set; }
        /// <summary>
        /// Loaded in full with every query that returns whole ASVschule_stamm rows; a query that
        /// projects only the text columns avoids reading the binary data.
        /// </summary>
        public byte[] schullogo { get; set; }
        public string wl_schulart_asv_id { get; set; }

    }

    /// <summary>
    /// Holds nothing but its key and two link ids, schule_stamm_id and schuljahr_id, which are
    /// stored as plain strings and are not checked against any other entity here.
    /// </summary>
    [Table("svp_schule_schuljahr", Schema = "asv")]
    public class ASVschule_schuljahr
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schule_stamm_id { get; set; }
        public string schuljahr_id { get; set; }
    }

    [Table("svp_klasse", Schema = "asv")]
    public class ASVklassen
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string klassenname_lang { get; set; }
        public string klassenname { get; set; }
        public string schule_schuljahr_id { get; set; }
        public string wl_klassenart_id { get; set; }
        public string wl_schuelersortierung_id { get; set; }
        public int sortierung { get; set; }
        public string client_key { get; set; }
        /// <summary>
        /// These two dates are nullable, so a missing bound reads as null. The non-nullable
        /// create_date below differs: if it is left unset on a new object, DateTime.MinValue
        /// (0001-01-01) is what gets written.
        /// </summary>
        public DateTime? aktiv_von { get; set; }
        public DateTime? aktiv_bis { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        /// <summary>
        /// version is an ordinary int with no ConcurrencyCheck or Timestamp attribute, so Entity
        /// Framework does not compare it on update. Any increment has to be done by the calling
        /// code. The same holds for every version property in this file.
        /// </summary>
        public int version { get; set; }
    }
    
    [Table("svp_klassengruppe", Schema = "asv")]
    public class ASVklassengruppe
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string klasse_id { get; set; }
        public string bildungsgang_id { get; set; }
        public string kennung { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
        public int sortierung { get; set; }
    }

    [Table("svp_anschrift", Schema = "asv")]
    public class ASVanschrift
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string strasse { get; set; }
        public string nummer { get; set; }
        public string postleitzahl { get; set; }
        public string ortsbezeichnung { get; set; }
        public string ortsteil { get; set; }
        public string wl_staat_id { get; set; }
        public string wl_anschriftstyp_id { get; set; }
        public string gemeinde_id { get; set; }
        public string schule_stamm_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// Unlike most classes here, version and the flag columns below are nullable, so rows whose
    /// values are NULL load without error.
    /// </summary>
    [Table("svp_schueler_anschrift", Schema = "asv")]
    public class ASVschueler_anschrift
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string person_id { get; set; }
        public string schueler_stamm_id { get; set; }
        public string wl_anschriftstyp_id { get; set; }
        public string anschrift_id { get; set; }

        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int? version { get; set; }
        /// <summary>
        /// These flags are int? rather than bool, so callers test them against numbers such as 1
        /// and must handle null separately. For example, a row with NULL in hauptansprechpartner
        /// loads as null, not 0.
        /// </summary>
        public int? auskunftsberechtigt { get; set; }
        public int? hauptansprechpartner { get; set; }
        public int? im_verteiler_schriftverkehr { get; set; }
        public int? reiter_nr { get; set; }
    }

    /// <summary>
    /// Pairs a kommunikation_id with a schueler_stamm_id. ASVlehrer_kommunikation and
    /// ASVperson_komunikation below have the same shape for their own id columns, but their version
    /// is a non-nullable int.
    /// </summary>
    [Table("svp_schueler_kommunikation", Schema = "asv")]
    public class ASVschueler_kommunikation
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string kommunikation_id { get; set; }
        public string schueler_stamm_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int? version { get; set; }
    }

    [Table("svp_lehrer_stamm_kommunikation", Schema = "asv")]
    public class ASVlehrer_kommunikation
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string kommunikation_id { get; set; }
        public string lehrer_stamm_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// The class name is spelled ASVkomunikation even though its table is svp_kommunikation;
    /// queries must use the class name as it is written.
    /// </summary>
    [Table("svp_kommunikation", Schema = "asv")]
    public class ASVkomunikation
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string anschrift_id { get; set; }
        public string wl_kommunikationstyp_id { get; set; }
        public string kommunikationsadresse { get; set; }
        /// <summary>
        /// Non-nullable, so a row with NULL sortierung cannot be loaded through this class.
        /// </summary>
        public int sortierung { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    [Table("svp_person_kommunikation", Schema = "asv")]
    public class ASVperson_komunikation
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string person_id { get; set; }
        public string kommunikation_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// Student master row. geburtsdatum is non-nullable while eintrittsdatum and austrittsdatum are
    /// nullable, so only the latter two may be NULL in stored rows.
    /// </summary>
    [Table("svp_schueler_stamm", Schema = "asv")]
    public class ASVSchueler
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schuelernummer { get; set; }
        public string schule_stamm_id { get; set; }
        public string familienname { get; set; }
        public string rufname { get; set; }
        public string vornamen { get; set; }
        /// <summary>
        /// bild is mapped as a string column, not as binary data as schullogo is in
        /// ASVschule_stamm.
        /// </summary>
        public string bild { get; set; }
        public string wl_geschlecht_id { get; set; }
        public string wl_anrede_id { get; set; }
        public string wl_staatsangehoerigkeit_id { get; set; }
        public string wl_geburtsdatum_art_id { get; set; }
        public string wl_religionszugehoerigkeit_id { get; set; }
        public string fremdsprache_id { get; set; }
        public DateTime geburtsdatum { get; set; }
        public string geburtsort { get; set; }
        public string geburtsname { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int sortierung { get; set; }
        public int version { get; set; }
        public string wl_geburtsland_id { get; set; }
        public string eintrittsbemerkung { get; set; }
        public string austrittsbemerkung { get; set; }
        public DateTime? eintrittsdatum { get; set; }
        public DateTime? austrittsdatum { get; set; }
        public string wl_austritt_grund_id { get; set; }
    }

    /// <summary>
    /// Stores the per-year links for a student as strings: schuljahr_id, klassengruppe_id and two
    /// separate religion_ethik columns. Nothing here enforces that these ids exist.
    /// </summary>
    [Table("svp_schueler_schuljahr", Schema = "asv")]
    public class ASVschueler_schuljahr
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schueler_stamm_id { get; set; }
        public string schuljahr_id { get; set; }
        public string klassengruppe_id { get; set; }
        public string religion_ethik_id { get; set; }
        public string religion_ethik_2hj_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// Has no audit or version columns, only its key and two text or id values.
    /// </summary>
    [Table("svp_schuelerfach", Schema = "asv")]
    public class ASVschuelerfach
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string anzeigeform { get; set; }
        public string unterrichtsfach_id { get; set; }
    }

    /// <summary>
    /// Teacher master row. Both stammschule_id and verwaltet_von_schule_id are plain string ids
    /// with no navigation to a school entity.
    /// </summary>
    [Table("svp_lehrer_stamm", Schema = "asv")]
    public class ASVLehrer
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string listenname { get; set; }
        public DateTime geburtsdatum { get; set; }
        public string vornamen { get; set; }
        public string familienname { get; set; }
        public string anschrift_id { get; set; }
        public string wl_geschlecht_id { get; set; }
        public string wl_konfession_id { get; set; }
        public string stammschule_id { get; set; }
        public string verwaltet_von_schule_id { get; set; }
        public string geburtsort { get; set; }
        /// <summary>
        /// Int16 maps to a 16-bit integer column. If the store type differs, materialization fails
        /// with a type mismatch rather than converting the value.
        /// </summary>
        public Int16 ist_lbv { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// Holds only its key, klasse_id and lehrer_schuljahr_schule_id; there is no audit column on
    /// this table.
    /// </summary>
    [Table("svp_klassenleitung", Schema = "asv")]
    public class ASVklassenleitung
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string klasse_id { get; set; }
        public string lehrer_schuljahr_schule_id { get; set; }
    }

    [Table("svp_lehrer_schuljahr_schule", Schema = "asv")]
    public class ASVlehrer_schuljahr_schule
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schule_schuljahr_id { get; set; }
        public string lehrer_schuljahr_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// lehrer_stamm_id and schuljahr_id are plain strings, and the class does not declare any
    /// uniqueness for that pair.
    /// </summary>
    [Table("svp_lehrer_schuljahr", Schema = "asv")]
    public class ASVlehrer_schuljahr
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string lehrer_stamm_id { get; set; }
        public string schuljahr_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// Like the other classes whose tables start with svp_wl_, it holds only an id and display
    /// text, with no client_key, create_date or version.
    /// </summary>
    [Table("svp_wl_teilnahme_religion_ethik", Schema = "asv")]
    public class ASVwl_religion
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string kurzform { get; set; }
        public string langform { get; set; }
    }

    [Table("svp_wl_unterrichtsfach", Schema = "asv")]
    public class ASVwl_unterrichtsfach
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schluessel { get; set; }
        public string anzeigeform { get; set; }
        public string wl_lehrbereich_id { get; set; }
        public string kurzform { get; set; }
        public string langform { get; set; }
        /// <summary>
        /// Mapped as an int flag rather than bool, so comparisons use numbers. Like the other
        /// non-nullable columns, a NULL here fails materialization.
        /// </summary>
        public int ist_fremdsprache { get; set; }
        public string bemerkung { get; set; }
    }

    [Table("svp_wl_schulart_unterrichtsfach", Schema = "asv")]
    public class ASVwl_schulart_unterrichtsfach
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string unterrichtsfach_id { get; set; }
        public string wl_schulart_asv_id { get; set; }
    }

    /// <summary>
    /// Generic value row: werteliste_id groups rows, and anzeigeform and kurzform give their texts.
    /// Queries filter on werteliste_id to get one group.
    /// </summary>
    [Table("svp_wl_wert", Schema = "asv")]
    public class ASVwl_wert
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string werteliste_id { get; set; }
        public string anzeigeform { get; set; }
        public string kurzform { get; set; }
    }

    [Table("svp_fremdsprache", Schema = "asv")]
    public class ASVfremdsprache
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schueler_stamm_id { get; set; }
        public string unterrichtsfach_id { get; set; }
        public string sortierung { get; set; }
    }

    /// <summary>
    /// Holds only schueler_stamm_id and kommunikation_id besides its key.
    /// </summary>
    [Table("svp_schueler_ansprechpartner", Schema = "asv")]
    public class ASVschueler_ansprechpartner
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schueler_stamm_id { get; set; }
        public string kommunikation_id { get; set; }
    }

    [Table("svp_wl_schulverzeichnis_zentral", Schema = "asv")]
    public class ASVwl_schulverzeichnis_zentral
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schulnummer { get; set; }
        public string dienststellenname { get; set; }
        public string anschrift_id { get; set; }
    }

    /// <summary>
    /// Contains no text column of its own, only links to a student and to an
    /// ASVfreitext_bezeichnung-style id.
    /// </summary>
    [Table("svp_schueler_freitext", Schema = "asv")]
    public class ASVschueler_freitext
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schueler_stamm_id { get; set; }
        public string freitext_bezeichnung_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    [Table("svp_freitext_bezeichnung", Schema = "asv")]
    public class ASVfreitext_bezeichnung
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schule_stamm_id { get; set; }
        public string bezeichnung { get; set; }
        /// <summary>
        /// nr is a non-nullable int and is read as given; nothing here enforces its range or
        /// uniqueness.
        /// </summary>
        public int nr { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    [Table("svp_person", Schema = "asv")]
    public class ASVperson
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schule_stamm_id { get; set; }
        public string wl_personentyp_id { get; set; }
        public string familienname { get; set; }
        public string vornamen { get; set; }
        public string anschrift_id { get; set; }
        public string wl_anrede_id { get; set; }
        public string wl_geschlecht_id { get; set; }
        /// <summary>
        /// personal is an int flag, not bool, and a NULL in the column fails materialization.
        /// </summary>
        public int personal { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }
    
    /// <summary>
    /// The Table attribute applies to ASVbetrieb even though a blank line separates them, because
    /// C# attaches an attribute to the next declaration regardless of whitespace.
    /// </summary>
    [Table("svp_betrieb", Schema = "asv")]

    public class ASVbetrieb
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string name1 { get; set; }
        public string name2 { get; set; }
        public string schule_stamm_id { get; set; }
        public string anschrift_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// Links a betrieb_id to a person_id by string ids only.
    /// </summary>
    [Table("svp_betrieb_beruf_person", Schema = "asv")]
    public class ASVbetrieb_beruf_person
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string betrieb_id { get; set; }
        public string person_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

    /// <summary>
    /// Links a schueler_schuljahr_id to a betrieb_beruf_person_id by plain strings, with the usual
    /// audit and version columns.
    /// </summary>
    [Table("svp_ausbildung", Schema = "asv")]
    public class ASVausbildung
    {
        [Key]
        [Column("id")]
        public string id { get; set; }
        public string schueler_schuljahr_id { get; set; }
        public string betrieb_beruf_person_id { get; set; }
        public string client_key { get; set; }
        public DateTime create_date { get; set; }
        public string create_user { get; set; }
        public int version { get; set; }
    }

}
