/*
 * Holds one booking line for a scan or lending operation on a learning material. It is filled
 * either from an Exemplar, a specific copy with borrower, condition and sale data, or from a
 * Lernmittel, a title without a copy, which gets an empty IdExemplar and condition neu. Most other
 * members are auto-properties that callers set directly, and only Bemerkung sets hasChanges. A
 * shared static log records errors caught while copying from an Exemplar.
 */
using System;
using InventoryBibliothek;
using System.Windows.Media.Imaging;
using EFEntities;
using log4net;
using System.Reflection;

namespace Entities
{
    public class VorgangBuchenObj
    {
        #region Constructors
        /// <summary>
        /// Clears the deletion and duplicate flags. Auswahl starts true through its field
        /// initializer.
        /// </summary>
        public VorgangBuchenObj()
        {
            geloeschtjn = false;
            this.idDouble = false;
            this.lmidDouble = false;
        }
        #endregion
        
        #region Init Methods-------------------------------------------------------------------------------------------------

        #region For Exemplar
        //------------------------------------------
        // InitFrom Exemplar
        //------------------------------------------


        public void InitFromExemplar(Exemplar obj)
        {
            Exemplar tmp = obj;
            this.IdLernmittel = tmp.Id ;
            // Titel and ISBN are copied only when non-empty, so values already on this object are
            // kept rather than overwritten by blanks.
            if (!String.IsNullOrEmpty(tmp.Titel))
            {
                this.Titel = tmp.Titel;
            }
            if (!String.IsNullOrEmpty(tmp.ISBN))
            {
                this.ISBN = tmp.ISBN ;
            }

            this.Zustand =tmp.Zustand;
          
            this.IdExemplar = tmp.IdExemplar ;
            this.IdLeihnehmer = tmp.IdLeihnehmer;
            this.personnamev = tmp.personnamev;
            this.personname = tmp.personname;
            this.Bemerkung = tmp.Bemerkung ;
           
            this.Fach = tmp.Fach ;
            this.AktuellerPreis = tmp.AktuellerPreis;
            // If reading the deletion flag or the kind throws, the error is logged and the item
            // falls back to not deleted and PersonArt.EXTERN. Fields copied before this block keep
            // their values.
            try
            {
                // Only an explicit true marks the item deleted; null and false both give false.
                if(tmp.geloeschtjn != null && tmp.geloeschtjn == true)
                {
                    this.geloeschtjn = true;
                }
                else
                {
                    this.geloeschtjn = false;
                }
                this.personArt = tmp.personArt;
            }
            catch (Exception ex)
            {
                log.Error(ex);
                this.geloeschtjn = false;
                this.personArt = PersonArt.EXTERN;
            }
            // Copied after the try block, so it is set even when the fallback path was taken.
            this.verkauft = tmp.verkauft;
        }

        #endregion

        #region For Lernmittelll
        //------------------------------------------
        // InitFrom Lernmittel
        //------------------------------------------

        public void InitFromLernmittel(InvBase obj)
        {
            // The cast throws InvalidCastException if obj is not a Lernmittel, so callers must
            // pass one.
            Lernmittel tmp = (Lernmittel)obj;
            this.IdLernmittel = tmp.Id;
            this.Titel = tmp.Titel1;
            this.ISBN = tmp.ISBN;
            // A title without a copy is booked as new with an empty IdExemplar. Borrower, price
            // and flags are left as they were.
            this.Zustand = enumLernmittelZustand.neu;
            this.IdExemplar = string.Empty;
        }
        #endregion
        #endregion
        #region properties
        
        /// <summary>
        /// New items start selected.
        /// </summary>
        private Boolean _Auswahl = true;
        public Boolean Auswahl
        {
            get
            {
                return this._Auswahl;
            }
            set
            {
                this._Auswahl = value;
            }
        }

        public BitmapImage IconVorgang { get; set; }

        #region Scaffold column: 4
        public string Titel { get; set; }
        #endregion

        public string IdExemplar { get; set; }

        #region Scaffold column: 6
        public string IdLernmittel { get; set; }
        #endregion

        #region Scaffold column: 10
        public string ISBN { get; set; }
        #endregion

        public string IdLeihnehmer {get; set;}

        public PersonArt personArt { get; set; }

        public string LeihnehmerName { get; set; }

        private String _Bemerkung;

        public String Bemerkung { 
            get { return this._Bemerkung; } 
            // The only property in this class that sets hasChanges.
            set { this._Bemerkung = value; hasChanges = true; } 
        }
        

        public string personname { get; set; }
        public string personnamev { get; set; }

        public string Fach { get; set; }

        public string AktuellerPreis{ get; set; }

        public Boolean isLeiheSchuelerSwitchaktiv { get; set; }


        public Boolean verkauft { get; set; }

        public Boolean geloeschtjn { get; set; }

        public bool idDouble { get; set; }
        public bool lmidDouble { get; set; }

        private Boolean checkLeihnehmer;
        public Boolean CheckLeihnehmer
        {
            get { return checkLeihnehmer; }
            set { checkLeihnehmer = value; }
        }

        public Boolean hasErrors { get; set; }
        public Boolean hasChanges { get; set; }

        public enumLernmittelZustand Zustand { get; set; }

        public enumLernmittelZustand Zustandalt { get; set; }

        public enumLernmittelZustandScan ZustandDefault { get; set; }

        public DateTime RueckgabeAm { get; set; }

        // istLeiheSchueler Schul-Scannen-Mode
        public Boolean isLeiheSchueler { get; set; }

        // isSammelbuchung Schul-Scannen-Mode
        public Boolean isSammelbuchung { get; set; }

        public VorgangAusgabeScanner Vorgang { get; set; }

        /// <summary>
        /// One logger shared by all instances, named after this class.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        #endregion
    }
}
