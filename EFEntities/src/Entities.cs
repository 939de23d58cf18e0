/*
 * Maps dbo tables whose names start with est_ to Entity Framework entity classes. Unlike the asv
 * entities, every key here is a single int column, which Entity Framework 6 treats as a
 * store-generated identity by convention. est_lernmittel also uses navigation properties instead
 * of raw id strings. Only the properties marked virtual can be lazy-loaded, while est_exemplar
 * sets date defaults in its constructor and turns a null deletion flag into false in its setter.
 */
using System;
using System.Collections.Generic;
using InventoryBibliothek;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Entity;

namespace EFEntities
{
    [Table("est_config", Schema = "dbo")]
    public class est_config
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        public string value  { get; set; }
        public string identgruppe { get; set; }
        public int ident { get; set; }
        /// <summary>
        /// ident and ident2 are non-nullable, so a NULL in either column stops the row from
        /// loading.
        /// </summary>
        public double ident2 { get; set; }
    }

    [Table("est_dokumente", Schema = "dbo")]
    public class est_dokumente
    {
        [Key]
        [Column("id")]
        public int id { get; set; }
        /// <summary>
        /// The whole file content is read with every query that returns whole est_dokumente rows.
        /// </summary>
        public byte[] dokument { get; set; }
        public string  beschreibung { get; set; }
        public string dokart { get; set; }
        public string filename { get; set; }
        public string fileending { get; set; }
        public string hashfile { get; set; }
        public System.DateTime datumanlage { get; set; }
        public string personid { get; set; }
        public EFEntities.PersonArt personart { get; set; }
    }

    [Table("est_lernmittel", Schema = "dbo")]
    public class est_lernmittel
    {
        /// <summary>
        /// Creates exemplare as an empty set so that adding to it never hits null on a new object.
        /// Entity Framework also runs this constructor when it materializes a row.
        /// </summary>
        public est_lernmittel()
        {
            exemplare = new HashSet<est_exemplar>();
        }

        /// <summary>
        /// These virtual navigation properties can be lazy-loaded through proxies when lazy loading
        /// is enabled on the context.
        /// </summary>
        public virtual est_Ort ort { get; set; }
        public virtual est_Schulart schulart { get; set; }
        public virtual est_Profil profil { get; set; }
        public virtual est_Fach fach { get; set; }
        public virtual est_Jahrgang jahrgang { get; set; }
        public virtual ICollection<est_pakete_sort> paketsort_id { get; set; }
        /// <summary>
        /// Not virtual, so it is never lazy-loaded. It fills only through Include, explicit
        /// loading, or fix-up when exemplars are loaded into the same context.
        /// </summary>
        public ICollection<est_exemplar> exemplare { get; set; }
        public virtual ICollection<est_Paket> pakete { get; set; }
        [Key]
        [Column("index")]
        public int index { get; set; }
        /// <summary>
        /// Required rejects both null and the empty string, so SaveChanges validation fails for an
        /// est_lernmittel without a buchid.
        /// </summary>
        [Required]
        public string buchid { get; set; }
        public string buchtitel1 { get; set; }
        public string buchtitel2 { get; set; }
        public string isbnnr { get; set; }
        public string autoren { get; set; }
        public string herausgeber { get; set; }
        public string verlagbestnr { get; set; }
        public string verlag { get; set; }
        public string auflage { get; set; }
        public string lmart { get; set; }
        public string listenpreis { get; set; }
        public string schuelerekpreis { get; set;}
        public string anzahl { get; set; }
        public string mindestbestand { get; set; }
        public string bestellbestand { get; set; }
        public string fuer_schueler { get; set; }
        public string fuer_lehrer { get; set; }
        public string buchjn { get; set; }
        public string jahrgang_ab { get; set; }
        public string jahrgang_bis { get; set; }
        public string preis_ms { get; set; }
        public string preis_leiher { get; set; }
        public string preis_schule { get; set; }
        public string keinepaurueck { get; set; }
        public string bemerkungen { get; set; }
        public string bezeichnung { get; set; }
        public int sort { get; set; }
    }

    [Table("est_praktikant", Schema = "dbo")]
    public class est_praktikant
    {
        [Key]
        [Column("index")]
        public int index { get; set; }
        public string id { get; set; }
        public string name { get; set; }
        public string vorname { get; set; }
        public Geschlecht geschlecht { get; set; }
        public System.DateTime geburtstag { get; set; }
        public System.DateTime anlagedatum { get; set; }
        public string strasse { get; set; }
        public string hausnummer { get; set; }
        public string plz { get; set; }
        public string ort { get; set; }
        public string email { get; set; }
        public string telefon { get; set; }
        public string konfession { get; set; }
        public string religion1 { get; set; }
        public string religion2 { get; set; }
        public string sprache1 { get; set; }
        public string sprache2 { get; set; }
        public string sprache3 { get; set; }
    }

    [Table("est_exemplar", Schema = "dbo")]
    public class est_exemplar
    {
        /// <summary>
        /// A plain bool, so the nullable property below can never return null.
        /// </summary>
        private bool _geloeschtjn;


        /// <summary>
        /// New exemplars start with 1900-01-01 in every date instead of null, so "no date" checks
        /// must test for that value as well as null. Stored NULLs still load as null, because
        /// materialization overwrites these defaults after the constructor runs.
        /// </summary>
        public est_exemplar()
        {
            bezahltdatum = new DateTime(1900, 1, 1);
            ausleihdatum = new DateTime(1900, 1, 1);
            beschdat = new DateTime(1900, 1, 1);
            rueckdatum = new DateTime(1900, 1, 1);
            deldatum = new DateTime(1900, 1, 1);

        }
        [Key]
        [Column("index")]
        public int index { get; set; }
        /// <summary>
        /// Not virtual, so it is not lazy-loaded; it stays null unless it is loaded explicitly or
        /// through Include.
        /// </summary>
        public est_lernmittel  lernmittel { get; set; }
        public string id { get; set; }
        public string personid { get; set; }
        public PersonArt personart { get; set; }
        public string personname { get; set; }
        public string personnamev { get; set; }
        public string buchid { get; set; }
        public enumLernmittelZustand zustand { get; set; }
        public Verbleib verbleib { get; set; }
        public string auflage { get; set; }
        public bool bcdruckjn { get; set; }
        public bool inventurjn { get; set; }
        public Nullable<DateTime> ausleihdatum { get; set; }
        public Nullable<DateTime> rueckdatum { get; set; }
        public Nullable<DateTime> bezahltdatum { get; set; }
        public Nullable<DateTime> beschdat { get; set; }
        public Nullable<DateTime> deldatum { get; set; }
        public string bemerkungen { get; set; }
        public string preis { get; set; }
        public int haltbarkeitJahre { get; set; }
        public int sort { get; set; }
        public Nullable<bool> geloeschtjn
        {
            get { return _geloeschtjn; }
            set
            {
                // Turns null into false. For example, setting geloeschtjn = null and reading it
                // back gives false, and saving writes false rather than NULL.
                _geloeschtjn = value.GetValueOrDefault(); 
            }
        }
    }
}
