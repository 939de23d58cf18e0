/*
 * Provides the data-access service behind IDataService. It reads and writes user accounts in the
 * inventory database, passing passwords through InvEncryption on the way in and out. Value lists
 * come from one of three sources, chosen by ConfigurationDatabase.GetSVPrg(): the ASV database,
 * XML files under folderAppStart\Listen, or inventory tables. The subject, inventory-subject,
 * school-type, profile and material-type lists are built on the first call, cached in internal
 * fields and returned on later calls; DataServiceSax overrides the virtual list methods and fills
 * the same fields. Every database method opens and disposes its own context. SetContainer must be
 * called before GetWLFaecher runs on a WinSchuleStandard host.
 */
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using static InventoryBibliothek.helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Policy;
using System.Windows;
using System.Windows.Controls;
using Unity;
using Application = System.Windows.Application;
using Common = InventoryBibliothek.Common;
using DataTable = System.Data.DataTable;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Die Klasse stellt alle Verbindungen zu Datenbanken her.
    /// </summary>
    public class DataServiceEF : IDataService
    {
        /// <summary>
        /// Supplies folderAppStart, the base folder that GetRegligionsunterricht, GetKonfessionen
        /// and GetWLProfile join with \Listen\... to locate their XML value lists.
        /// </summary>
        readonly ConfigurationDatabase _configurationDatabase;
        /// <summary>
        /// Assigned only through SetContainer and dereferenced in GetWLFaecher on the
        /// WinSchuleStandard path, so that call throws if SetContainer has not run first.
        /// </summary>
        private IUnityContainer _container;

        /// <summary>
        /// Lazily filled caches: a null field means "not loaded yet", and after the first call the
        /// same list instance is handed out each time. No method here resets them, so rows added
        /// later, for example through SetFach, do not appear in an already loaded list of this
        /// instance. They are internal so DataServiceSax can fill them in its overrides.
        /// </summary>
        internal List<Fach> _listFach;
        internal List<Fach> _listInventoryFach;
        internal List<Profil> _listProfile;
        internal List<Schulart> _listSchulart;
        internal List<ListeMapKeyValue> _listLmArt;

        Action<int, int> pushStatusBar;

        /// <summary>
        /// Logger bound to DataServiceEF as declaring type; DataServiceSax inherits it, so its
        /// errors are logged under this type as well.
        /// </summary>
        internal static readonly log4net.ILog log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public DataServiceEF(ConfigurationDatabase configurationDatabase)
        {
            _configurationDatabase = configurationDatabase;
        }

        /// <summary>
        /// Converts the library's DialogButton to the WPF MessageBoxButton; any value not listed
        /// falls back to OK, so a dialog always shows at least one button.
        /// </summary>
        private static MessageBoxButton GetButton(DialogButton button)
        {
            switch (button)
            {
                case DialogButton.OK:
                    return MessageBoxButton.OK;
                case DialogButton.OKCancel:
                    return MessageBoxButton.OKCancel;
                case DialogButton.YesNo:
                    return MessageBoxButton.YesNo;
                case DialogButton.YesNoCancel:
                    return MessageBoxButton.YesNoCancel;
                default:
                    return MessageBoxButton.OK;
            }
        }

        /// <summary>
        /// Any value not listed falls back to the Error image.
        /// </summary>
        private static MessageBoxImage GetImage(DialogImage image)
        {
            switch (image)
            {
                case DialogImage.Asterisk:
                    return MessageBoxImage.Asterisk;
                case DialogImage.Error:
                    return MessageBoxImage.Error;
                case DialogImage.Exclamation:
                    return MessageBoxImage.Exclamation;
                case DialogImage.Hand:
                    return MessageBoxImage.Hand;
                case DialogImage.Information:
                    return MessageBoxImage.Information;
                case DialogImage.None:
                    return MessageBoxImage.None;
                case DialogImage.Question:
                    return MessageBoxImage.Question;
                case DialogImage.Stop:
                    return MessageBoxImage.Stop;
                case DialogImage.Warning:
                    return MessageBoxImage.Warning;
                default:
                    return MessageBoxImage.Error;
            }
        }

        /// <summary>
        /// Converts the WPF result back to DialogResponse; an unlisted result becomes No, so a
        /// caller testing for Yes or OK treats it as a refusal.
        /// </summary>
        private static DialogResponse GetResponse(MessageBoxResult result)
        {
            switch (result)
            {
                case MessageBoxResult.Cancel:
                    return DialogResponse.Cancel;
                case MessageBoxResult.No:
                    return DialogResponse.No;
                case MessageBoxResult.None:
                    return DialogResponse.None;
                case MessageBoxResult.OK:
                    return DialogResponse.OK;
                case MessageBoxResult.Yes:
                    return DialogResponse.Yes;
                default:
                    return DialogResponse.No;
            }
        }
        /// <summary>
        /// Shows an OK-only dialog with the fixed caption "Caption" and returns OK without reading
        /// the MessageBox result, so the image is the only thing the caller can vary.
        /// </summary>
        public DialogResponse ShowException(string message, DialogImage image = DialogImage.Error)
        {
            MessageBox.Show(message, "Caption", MessageBoxButton.OK, GetImage(image));
            return DialogResponse.OK;
        }

        /// <summary>
        /// Unlike ShowException, the user's choice is passed back: for example, DialogButton.YesNo
        /// followed by a click on Yes yields DialogResponse.Yes through GetResponse.
        /// </summary>
        public DialogResponse ShowMessage(string message, string caption, DialogButton button, DialogImage image)
        {
            MessageBoxResult result = MessageBox.Show(message, caption, GetButton(button), GetImage(image));

            return GetResponse(result);
        }

        public void SetContainer(IUnityContainer container)
        {
            _container = container;
        }

        /// <summary>
        /// Inserts a new est_Users row holding the encrypted password; after SaveChanges the
        /// generated key in neu.id is copied into the passed object, which is returned with its id
        /// set. Entries in user.rollen are not written.
        /// </summary>
        public Users CreateUser(Users user)
        {
            using (ModelDBInventory db = new ModelDBInventory())
            {
                EFEntities.est_Users neu = new EFEntities.est_Users();
                neu.passwort = InvEncryption.secEncryptString(user.passwort);
                neu.username = user.username;
                db.BU_Users.Add(neu);
                db.SaveChanges();
                user.id = neu.id;
            }
            return user;
        }

        public void SetUserPasswort(Users user)
        {
            using (ModelDBInventory DB = new ModelDBInventory())
            {
                // Looks up by id; when no row matches, nothing is saved and no error is raised.
                EFEntities.est_Users ef_usr = DB.BU_Users.Where(u => u.id == user.id).FirstOrDefault();
                if (ef_usr != null)
                {
                    ef_usr.passwort = InvEncryption.secEncryptString(user.passwort);
                    DB.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Same lookup as SetUserPasswort, but stores a fixed default password, encrypted, and
        /// ignores user.passwort; an unknown id is silently skipped.
        /// </summary>
        public void ResetUserPasswort(Users user)
        {
            using (ModelDBInventory DB = new ModelDBInventory())
            {
                EFEntities.est_Users ef_usr = DB.BU_Users.Where(u => u.id == user.id).FirstOrDefault();
                if (ef_usr != null)
                {
                    ef_usr.passwort = InvEncryption.secEncryptString("geheim");
                    DB.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Returns every user sorted by username, with passwords decrypted by secDecryptString, so
        /// callers receive plain-text passwords. Each role in item.rollen is copied field by field
        /// into a new UserRole attached to the user.
        /// </summary>
        public List<Users> GetAllUsers()
        {
            List<Users> listUsers = new List<Users>();
            using (ModelDBInventory DB = new ModelDBInventory())
            {
                foreach (var item in DB.BU_Users.OrderBy(o => o.username).ToList())
                {
                    Users u = new Users();
                    u.id = item.id;
                    u.passwort = InvEncryption.secDecryptString(item.passwort);
                    u.username = item.username;
                    foreach (EFEntities.est_User_Role item1 in item.rollen)
                    {
                        UserRole r = new UserRole();
                        r.bemerkung = item1.bemerkung;
                        r.bezeichnung = item1.bezeichnung;
                        r.id = item1.id;
                        r.roleident = item1.roleident;
                        u.rollen.Add(r);
                    }
                    listUsers.Add(u);
                }
            }
            return listUsers;
        }

        /// <summary>
        /// Compares names case-insensitively by lowering both sides. When no user matches, an empty
        /// Users with default values is returned instead of null; when several match, u is
        /// overwritten on each pass, so the last one returned by the query wins.
        /// </summary>
        public Users GetUsersByName(string userName)
        {
            Users u = new Users();
            using (ModelDBInventory DB = new ModelDBInventory())
            {
                foreach (var item in DB.BU_Users.Where(o => o.username.ToLower() == userName.ToLower()).ToList())
                {
                    Users _u = new Users();
                    _u.id = item.id;
                    _u.passwort = InvEncryption.secDecryptString(item.passwort);
                    _u.username = item.username;
                    foreach (EFEntities.est_User_Role item1 in item.rollen)
                    {
                        UserRole r = new UserRole();
                        r.bemerkung = item1.bemerkung;
                        r.bezeichnung = item1.bezeichnung;
                        r.id = item1.id;
                        r.roleident = item1.roleident;
                        _u.rollen.Add(r);
                    }
                    u = _u;
                }
            }
            return u;
        }
        /// <summary>
        /// Callback taking two ints; it is only stored here and handed back by the getter.
        /// </summary>
        public Action<int, int> PushStatusBar { get => pushStatusBar; set => pushStatusBar = value; }

        /// <summary>
        /// Lists the foreign-language subjects from the ASV database (ist_fremdsprache == 1) whose
        /// bemerkung is null or empty; anzeigeform becomes the display text and id the key. No
        /// exception handling, so database errors reach the caller.
        /// </summary>
        public virtual List<Entities.ListeMapKeyValue> GetSprachfolge()
        {
            List<ListeMapKeyValue> lm = new List<ListeMapKeyValue>();
            using (ModelDBASV DB = new ModelDBASV())
            {
                foreach (var item in DB.DbWl_unterrichtsfach.Where(d => d.ist_fremdsprache == 1 && string.IsNullOrEmpty(d.bemerkung)).ToList())
                {
                    var row = new ListeMapKeyValue();
                    row.Bezeichnung = item.anzeigeform;
                    row.Id = item.id;
                    lm.Add(row);
                }
            }

            return lm;
        }

        /// <summary>
        /// On a WinSchuleStandard host the ASV religion table (kurzform, id) is returned directly.
        /// Otherwise Listen\wl_Nummer33.xml is read, and a missing file yields an empty list. Any
        /// exception is logged, and the rows collected up to that point are returned.
        /// </summary>
        public virtual List<ListeMapKeyValue> GetRegligionsunterricht()
        {
            List<ListeMapKeyValue> lm = new List<ListeMapKeyValue>();
            try
            {
                // Code 33 Regligionsunterricht 
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.WinSchuleStandard)
                {
                    using (ModelDBASV DB = new ModelDBASV())
                    {
                        foreach (var item in DB.DbWl_religion.ToList())
                        {
                            var row = new ListeMapKeyValue();
                            row.Bezeichnung = item.kurzform;
                            row.Id = item.id;
                            lm.Add(row);
                        }
                    }
                    return lm;
                }

                DataSet ifds = new DataSet();
                // Plain string concatenation, so folderAppStart is expected without a trailing
                // backslash; with one, the path would contain a doubled separator.
                string fi = _configurationDatabase.folderAppStart + @"\Listen\wl_Nummer33.xml";

                if (File.Exists(fi))
                {
                    ifds.ReadXml(fi);
                    // Only the first table of the DataSet is read; a file whose data lands in a
                    // later table is ignored.
                    foreach (DataRow item in ifds.Tables[0].Rows)
                    {
                        var row = new ListeMapKeyValue();
                        // The display column depends on the file layout: bezeichnung when present,
                        // otherwise wl_lang_bezeichnung. An id column must exist either way; if it
                        // is missing, the exception is caught below and the list stays partly
                        // filled.
                        if (ifds.Tables[0].Columns.Contains("bezeichnung"))
                        {
                            row.Bezeichnung = item["bezeichnung"].ToString();
                        }
                        else
                        {
                            row.Bezeichnung = item["wl_lang_bezeichnung"].ToString();
                        }
                        
                        row.Id = item["id"].ToString();
                        lm.Add(row);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return lm;
        }

        /// <summary>
        /// Same structure as GetRegligionsunterricht: on WinSchuleStandard the ASV Dbwl_wert rows
        /// with werteliste_id "1037" (kurzform, id) are used; otherwise the file
        /// Listen\wl_Religionen.xml is read.
        /// </summary>
        public virtual List<ListeMapKeyValue> GetKonfessionen()
        {
            List<ListeMapKeyValue> lm = new List<ListeMapKeyValue>();
            try
            {
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.WinSchuleStandard)
                {
                    // Windows Schlue
                    using (ModelDBASV DB = new ModelDBASV())
                    {
                        foreach (var item in DB.Dbwl_wert.Where(s => s.werteliste_id == "1037").ToList())
                        {
                            var row = new ListeMapKeyValue();
                            row.Bezeichnung = item.kurzform;
                            row.Id = item.id;
                            lm.Add(row);
                        }
                    }
                    return lm;
                }

                DataSet ifds = new DataSet();
                string fi = _configurationDatabase.folderAppStart + @"\Listen\wl_Religionen.xml";

                if (File.Exists(fi))
                {
                    ifds.ReadXml(fi);
                    foreach (DataRow item in ifds.Tables[0].Rows)
                    {
                        var row = new ListeMapKeyValue();
                        if (ifds.Tables[0].Columns.Contains("bezeichnung"))
                        {
                            row.Bezeichnung = item["bezeichnung"].ToString();
                        }
                        else
                        {
                            row.Bezeichnung = item["wl_lang_bezeichnung"].ToString();
                        }
                        row.Id = item["id"].ToString();
                        lm.Add(row);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }

            return lm;
        }
        #region IDataService Mitglied

        /// <summary>
        /// Builds the distinct material types from the lmart column of BU_Besta. Rows are sorted by
        /// lmart, empty or null values are skipped and the HashSet drops repeats, so ids are
        /// numbered 1, 2, ... in sorted order. Example: lmart values "Buch", "Atlas", "Buch", ""
        /// give Atlas = "1" and Buch = "2". These ids are positions rather than keys, so they shift
        /// whenever a new value sorts earlier.
        /// </summary>
        public List<ListeMapKeyValue> GetWLLmArt()
        {
            if (_listLmArt == null)
            {
                _listLmArt = new List<ListeMapKeyValue>();
                HashSet<string> addedValues = new HashSet<string>();
                int id = 0;
                using (ModelDBInventory DB = new ModelDBInventory())
                {
                    foreach (var item in DB.BU_Besta.OrderBy(s => s.lmart).ToList())
                    {
                        if (!String.IsNullOrEmpty(item.lmart) && addedValues.Add(item.lmart))
                        {
                            var row = new ListeMapKeyValue();
                            row.Bezeichnung = item.lmart;
                            id += 1;
                            row.Id = id.ToString();
                            _listLmArt.Add(row);
                        }
                    }
                }
            }
            // Checked on every call, not only on the first load. When the database yields no lmart
            // values, the two defaults are added to the cached list; the count is then 2, so they
            // are not added again.
            if (_listLmArt.Count == 0)
            {
                // Set Inital Startpointers 
                var row = new ListeMapKeyValue();
                row.Bezeichnung = "Buch";
                row.Id = "1";
                _listLmArt.Add(row);
                var row1 = new ListeMapKeyValue();
                row1.Bezeichnung = "Taschenrechner";
                row1.Id = "2";
                _listLmArt.Add(row1);
            }
            return _listLmArt;
        }
        /// <summary>
        /// On WinSchuleStandard, the flag optASVLoadWLFach of the OptionenObj registered as "optio"
        /// decides the source: when true, ASV subjects sorted by langform are used; when false, the
        /// inventory BU_Fach table. WinSchuleSAXStandalone and every other host use BU_Fach.
        /// </summary>
        public virtual List<Fach> GetWLFaecher()
        {
            if (_listFach == null)
            {
                _listFach = new List<Fach>();
                var sv = ConfigurationDatabase.GetSVPrg();
                switch (sv)
                {
                    case HostProgramm.WinSchuleStandard:
                        // Windows Schlue
                        if (!_container.Resolve<OptionenObj>("optio").optASVLoadWLFach)
                        {
                            // C# does not allow falling through into another case, so goto default
                            // jumps explicitly to the shared BU_Fach block.
                            goto default;
                        }
                        using (ModelDBASV DB = new ModelDBASV())
                        {
                            foreach (var item in DB.DbWl_unterrichtsfach.OrderBy(s => s.langform).ToList())
                            {
                                Fach row = new Fach();
                                row.Bezeichnung = item.langform;
                                row.Id = item.id.ToString();
                                _listFach.Add(row);
                            }
                        }
                        return _listFach;
            
                    case HostProgramm.WinSchuleSAXStandalone:
                    default:
                        using (ModelDBInventory DB = new ModelDBInventory())
                        {
                            foreach (var item in DB.BU_Fach.ToList())
                            {
                                Fach row = new Fach();
                                row.Bezeichnung = item.bezeichnung;
                                row.Id = item.id.ToString();
                                _listFach.Add(row);
                            }
                        }
                        break;
                }
            }
            return _listFach;
        }
        /// <summary>
        /// Always reads BU_Fach from the inventory database, whatever the host. It has its own
        /// cache, so it stays independent of GetWLFaecher even when that method returns ASV
        /// subjects.
        /// </summary>
        public virtual List<Fach> GetInventoryFaecher()
        {
            if (_listInventoryFach == null)
            {
                _listInventoryFach = new List<Fach>();
                using (ModelDBInventory DB = new ModelDBInventory())
                {
                    foreach (var item in DB.BU_Fach.ToList())
                    {
                        Fach row = new Fach();
                        row.Bezeichnung = item.bezeichnung;
                        row.Id = item.id.ToString();
                        _listInventoryFach.Add(row);
                    }
                }
            }
            return _listInventoryFach;
        }

        /// <summary>
        /// Returns the first subject whose bezeichnung equals the argument, as compared by the
        /// database, mapped through Mapping.MapFach; returns null when none matches.
        /// </summary>
        public Fach GetFachbyBez(string bezeichnung)
        {
            using (ModelDBInventory DB = new ModelDBInventory())
            {
                EFEntities.est_Fach ef_Fach = DB.BU_Fach.Where(s => s.bezeichnung == bezeichnung).FirstOrDefault();
                if (ef_Fach != null)
                {
                    return Mapping.MapFach(ef_Fach);
                }
            }
            return null;
        }

        /// <summary>
        /// Adds the subject as a new row without checking for an existing bezeichnung, so calling
        /// it twice can create two rows unless the database rejects the duplicate. A null argument
        /// saves nothing but still returns true; false comes only from a logged exception.
        /// </summary>
        public bool SetFach(Fach fa)
        {
            try
            {
                using (ModelDBInventory DB = new ModelDBInventory())
                {
                    if (fa != null)
                    {
                        DB.BU_Fach.Add(Mapping.MapFach(fa));
                        DB.SaveChanges();
                    }
                }
                return true;
            }
            catch (Exception ex)
            {

                log.Error(ex);
            }
            return false;
        }

        /// <summary>
        /// On WinSchuleStandard, school types come from ASV Dbschule_stamm, excluding the row with
        /// id "sys" and using schulart_kurzform as text; this path has no try block, so errors
        /// propagate. Other hosts read BU_Schulart.
        /// </summary>
        public virtual List<Schulart> GetWLSchulart()
        {
            if (_listSchulart == null)
            {
                _listSchulart = new List<Schulart>();
                if (ConfigurationDatabase.GetSVPrg() == HostProgramm.WinSchuleStandard)
                {
                    // Windows Schlue
                    using (ModelDBASV DB = new ModelDBASV())
                    {
                        foreach (var item in DB.Dbschule_stamm.Where(s => s.id != "sys").ToList())
                        {
                            Schulart row = new Schulart();
                            row.Bezeichnung = item.schulart_kurzform;
                            row.Id = item.id;
                            _listSchulart.Add(row);
                        }
                    }
                    return _listSchulart;
                }
                try
                {
                    using (ModelDBInventory DB = new ModelDBInventory())
                    {
                        foreach (var item in DB.BU_Schulart.ToList())
                        {
                            Schulart row = new Schulart();
                            row.Bezeichnung = item.bezeichnung;
                            row.Id = item.id.ToString();
                            _listSchulart.Add(row);
                        }
                    }
                    return _listSchulart;
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                }
                // The placeholder entry is returned but not cached. _listSchulart already holds
                // the list created above, empty or partly filled, so the next call returns that
                // list instead of retrying the query.
                return new List<Schulart>() { new Schulart() { Bezeichnung = "Fehler bei Schulart", Id = "1" } };
            }
            return _listSchulart;
        }

        /// <summary>
        /// Same lookup pattern as GetFachbyBez, applied to BU_Schulart and mapped through
        /// Mapping.MapSchulart; returns null when nothing matches.
        /// </summary>
        public Schulart GetSchulartbyBez(string bezeichnung)
        {
            using (ModelDBInventory DB = new ModelDBInventory())
            {
                EFEntities.est_Schulart ef_fa = DB.BU_Schulart.Where(s => s.bezeichnung == bezeichnung).FirstOrDefault();
                if (ef_fa != null)
                {
                    return Mapping.MapSchulart(ef_fa);
                }
            }
            return null;
        }

        /// <summary>
        /// Same rules as SetFach: a null argument still returns true, there is no duplicate check,
        /// and false comes only after a logged exception.
        /// </summary>
        public bool SetSchulart(Schulart sa)
        {
            try
            {
                using (ModelDBInventory DB = new ModelDBInventory())
                {
                    if (sa != null)
                    {
                        DB.BU_Schulart.Add(Mapping.MapSchulart(sa));
                        DB.SaveChanges();
                    }
                }
                return true;
            }
            catch (Exception ex)
            {

                log.Error(ex);
            }
            return false;
        }
        /// <summary>
        /// Reads profiles from Listen\wl_64.xml, mapping wl_kurz_bezeichnung to the display text
        /// and wl_werteliste_id to Id. There is no try block: a malformed file or a missing column
        /// throws to the caller, and the cache is then left as a non-null empty list, so later
        /// calls return it without rereading. A missing file also caches an empty list.
        /// </summary>
        public virtual List<Profil> GetWLProfile()
        {
            if (_listProfile == null)
            {
                _listProfile = new List<Profil>();
                string fi = _configurationDatabase.folderAppStart + @"\Listen\wl_64.xml";
                if (File.Exists(fi))
                {
                    DataSet ldd = new DataSet();
                    ldd.ReadXml(fi);
                    foreach (DataRow item in ldd.Tables[0].Rows)
                    {
                        Profil op = new Profil();
                        op.wl_schluessel = item["wl_schluessel"].ToString();
                        op.wl_kuerzel = item["wl_kuerzel"].ToString();
                        op.Bezeichnung = item["wl_kurz_bezeichnung"].ToString();
                        op.Id = item["wl_werteliste_id"].ToString();
                        this._listProfile.Add(op);
                    }
                }
            }
            return _listProfile;
        }

        #endregion IDataService Mitglied
        #region "NavigatorTree"
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Schuljahr schuljahr, bool lizenzValide)
        {
            return null;
        }
        #endregion
        #region "Lernmittel"
        public List<Lernmittel> GetInitBestandLernmittel()
        {
            return null;
        }

        public Lernmittel MapLernmittelFromDataRow(DataRow item)
        {
            return null;
        }

        public Lernmittel GetLernmittelById(string v)
        {
            return null;
        }

        public InvBase GetLehrerById(string v)
        {
            return null;
        }

        public InvBase GetSchuelerByIdAusweis(string v)
        {
            return null;
        }

        public InvBase GetSchuelerById(string v)
        {
            return null;
        }

        public InvBase GetExemplarById(string val)
        {
            return null;
        }
        #endregion
        #region "LazyLoad"
        public void InitSchuelerLazyLoad(ref MetaKlasse tmpKL)
        {
            
        }

        public MetaKlasse InitGaeste()
        {
            return null;
        }
        #endregion
    }
}
