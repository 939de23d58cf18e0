/*
 * Implements the data service on two Entity Framework models. User accounts, subjects and school
 * types are read and written through ModelDBInventory. Language-order, religion-lesson and
 * confession value lists come from ModelDBSVP, filtered by value-type id, and profiles come from
 * an XML file under the application start folder. Each database method opens its own context in a
 * using block, so no context is shared between calls. Subject, school-type and profile lists are
 * cached in instance fields after their first load. Passwords are encrypted with InvEncryption
 * before saving and decrypted when users are read back.
 */
using EFEntities;
using Entities;
using InvClient;
using InventoryBibliothek;
using InterfacesService;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Windows;
using Unity;
using System.Data.SqlClient;
using System.Drawing.Printing;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// The list caches are per instance, so each new instance queries its lists again on first use.
    /// </summary>
    public class DataServiceSVP : IDataService
    {
        /// <summary>
        /// One logger shared by all instances and named after this class; the catch blocks below
        /// log through it and then return a fallback instead of rethrowing.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// Supplies folderAppStart, the base folder that GetWLProfile reads its XML list from.
        /// </summary>
        private readonly ConfigurationDatabase _configurationDatabase;

        public DataServiceSVP(ConfigurationDatabase configurationDatabase)
        {
            _configurationDatabase = configurationDatabase;
        }
        #region I-Message-Box

        /// <summary>
        /// Maps the service's button choice to the WPF button set; any value not listed falls back
        /// to a single OK button.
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
        /// Maps the dialog icon; unknown values show the error icon, which is also the default icon
        /// of ShowException.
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
        /// Translates the WPF result back; any unlisted result counts as No, so a caller that only
        /// checks for Yes or OK treats it as a refusal.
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
        /// Shows a single OK button and returns OK without reading the box result, so the caller
        /// cannot learn how the box was closed; the caption is fixed text.
        /// </summary>
        public DialogResponse ShowException(string message, DialogImage image = DialogImage.Error)
        {
            MessageBox.Show(message, "Caption", MessageBoxButton.OK, GetImage(image));
            return DialogResponse.OK;
        }

        /// <summary>
        /// Round trip through the three mappers: YesNo with Question shows Yes and No buttons, and
        /// clicking Yes returns DialogResponse.Yes.
        /// </summary>
        public DialogResponse ShowMessage(string message, string caption, DialogButton button, DialogImage image)
        {
            MessageBoxResult result = MessageBox.Show(message, caption, GetButton(button), GetImage(image));
            return GetResponse(result);
        }
        #endregion
        #region User-Methoden

        private Unity.IUnityContainer _container;

        /// <summary>
        /// The constructor does not set the container, so _container stays null until this is
        /// called.
        /// </summary>
        public void SetContainer(Unity.IUnityContainer container)
        {
            _container = container;
        }

        /// <summary>
        /// Saves a new account with the password encrypted, then copies the id generated by
        /// SaveChanges back onto the same Users object it returns. The password on that object
        /// stays unencrypted, and roles are not written.
        /// </summary>
        public Users CreateUser(Users user)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                est_Users nUser = new est_Users();
                nUser.passwort = InvEncryption.secEncryptString(user.passwort);
                nUser.username = user.username;
                context.BU_Users.Add(nUser);
                context.SaveChanges();
                user.id = nUser.id;
            }
            return user;
        }

        /// <summary>
        /// Looks the account up by id and replaces the stored password with the encryption of
        /// user.passwort; an unknown id is ignored and nothing is saved.
        /// </summary>
        public void SetUserPasswort(Users user)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                est_Users nUser = context.BU_Users.Where(u => u.id == user.id).FirstOrDefault();
                if (nUser != null)
                {
                    nUser.passwort = InvEncryption.secEncryptString(user.passwort);
                    context.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Returns all accounts ordered by id, with passwords decrypted and roles copied into new
        /// UserRole objects. An empty table gives an empty list, not null.
        /// </summary>
        public List<Users> GetAllUsers()
        {
            var result = new List<Users>();
            using (ModelDBInventory context = new ModelDBInventory())
            {
                foreach (var item in context.BU_Users.OrderBy(o => o.id).ToList())
                {
                    Users resUser = new Users();
                    resUser.id = item.id;
                    resUser.passwort = InvEncryption.secDecryptString(item.passwort);
                    resUser.username = item.username;
                    // Roles are read inside the using block, while the context is still open.
                    foreach (var i in item.rollen)
                    {
                        UserRole newRole = new UserRole();
                        newRole.bemerkung = i.bemerkung;
                        newRole.bezeichnung = i.bezeichnung;
                        newRole.id = i.id;
                        newRole.roleident = i.roleident;
                        resUser.rollen.Add(newRole);
                    }
                    result.Add(resUser);
                }
            }
            return result;
        }

        private Action<int, int> pushStatusBar;
        public Action<int, int> PushStatusBar { get => pushStatusBar; set => pushStatusBar = value; }
        #endregion
        #region Variable Listen
        /// <summary>
        /// A null field means not loaded yet. _listFach is shared by GetWLFaecher and
        /// GetInventoryFaecher, so whichever runs first fills it for both.
        /// </summary>
        private List<Fach> _listFach;
        private List<Profil> _listProfile;
        private List<Schulart> _listSchulart;
        /// <summary>
        /// GetWLLmArt only creates this list empty; nothing here fills it from a database.
        /// </summary>
        private List<ListeMapKeyValue> _listLmArt;
        /// <summary>
        /// Reads type-39 value-list rows keyed by wl_werteliste_id. There is no try block, so a
        /// database error reaches the caller, and the result is not cached.
        /// </summary>
        public List<ListeMapKeyValue> GetSprachfolge()
        {
            var list = new List<ListeMapKeyValue>();

            using (ModelDBSVP context = new ModelDBSVP())
            {
                foreach (var item in context.DBwerteliste.Where(s => s.wl_wt_werte_typ_id == 39).ToList())
                {
                    ListeMapKeyValue resItem = new ListeMapKeyValue();
                    resItem.Bezeichnung = item.wl_lang_bezeichnung;
                    resItem.Id = item.wl_werteliste_id.ToString();
                    list.Add(resItem);
                }

                // The second table is read only when the first gave no rows; the two sources are
                // never merged.
                if (list.Count == 0)
                {
                    foreach (var item in context.DBsvn_sd_werteliste.Where(s => s.wl_wt_werte_typ_id == 39).ToList())
                    {
                        ListeMapKeyValue resItem = new ListeMapKeyValue();
                        resItem.Bezeichnung = item.wl_lang_bezeichnung;
                        resItem.Id = item.wl_werteliste_id.ToString();
                        list.Add(resItem);
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Reads type-33 rows keyed by the row's id column, not by wl_werteliste_id as in
        /// GetSprachfolge. A failure is logged and the rows collected so far are returned, possibly
        /// none.
        /// </summary>
        public List<ListeMapKeyValue> GetRegligionsunterricht()
        {
            var list = new List<ListeMapKeyValue>();
            try
            {
                using (ModelDBSVP context = new ModelDBSVP())
                {
                    foreach (var item in context.DBwerteliste.Where(s => s.wl_wt_werte_typ_id == 33).ToList())
                    {
                        ListeMapKeyValue resItem = new ListeMapKeyValue();
                        resItem.Bezeichnung = item.wl_lang_bezeichnung;
                        resItem.Id = item.id.ToString();
                        list.Add(resItem);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return list;
        }

        /// <summary>
        /// Same pattern as GetRegligionsunterricht, with value-type id 26.
        /// </summary>
        public List<ListeMapKeyValue> GetKonfessionen()
        {
            var list = new List<ListeMapKeyValue>();
            try
            {
                using (ModelDBSVP context = new ModelDBSVP())
                {
                    foreach (var item in context.DBwerteliste.Where(s => s.wl_wt_werte_typ_id == 26).ToList())
                    {
                        ListeMapKeyValue resItem = new ListeMapKeyValue();
                        resItem.Bezeichnung = item.wl_lang_bezeichnung;
                        resItem.Id = item.id.ToString();
                        list.Add(resItem);
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex);
            }
            return list;
        }

        /// <summary>
        /// Creates the list empty on first call and then returns that same instance every time, so
        /// additions by a caller persist.
        /// </summary>
        public List<ListeMapKeyValue> GetWLLmArt()
        {
            if (_listLmArt == null)
            {
                _listLmArt = new List<ListeMapKeyValue>();
            }
            return _listLmArt;
        }
        /// <summary>
        /// Loads every BU_Fach row once, keyed by its id. Later calls return the cached list even
        /// if the table has changed.
        /// </summary>
        public List<Fach> GetWLFaecher()
        {
            if (_listFach == null)
            {
                _listFach = new List<Fach>();
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    foreach (var item in context.BU_Fach.ToList())
                    {
                        Fach resItem = new Fach();
                        resItem.Bezeichnung = item.bezeichnung;
                        resItem.Id = item.id.ToString();
                        _listFach.Add(resItem);
                    }
                }
            }
            return _listFach;
        }

        /// <summary>
        /// Runs the same query into the same cache field as GetWLFaecher, so within one instance
        /// both return the same list object.
        /// </summary>
        public List<Fach> GetInventoryFaecher()
        {
            if (_listFach == null)
            {
                _listFach = new List<Fach>();
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    foreach (var item in context.BU_Fach.ToList())
                    {
                        Fach resItem = new Fach();
                        resItem.Bezeichnung = item.bezeichnung;
                        resItem.Id = item.id.ToString();
                        _listFach.Add(resItem);
                    }
                }
            }
            return _listFach;
        }

        /// <summary>
        /// On an exception the error is logged and a one-entry placeholder list is returned.
        /// _listSchulart already holds the list created before the query, though, so later calls
        /// return that cached list, possibly empty or partial, without retrying.
        /// </summary>
        public List<Schulart> GetWLSchulart()
        {
            if (_listSchulart == null)
            {
                _listSchulart = new List<Schulart>();
                try
                {
                    using (ModelDBInventory context = new ModelDBInventory())
                    {
                        foreach (var item in context.BU_Schulart.ToList())
                        {
                            Schulart resItem = new Schulart();
                            resItem.Bezeichnung = item.bezeichnung;
                            resItem.Id = item.id.ToString();
                            _listSchulart.Add(resItem);
                        }
                    }
                    return _listSchulart;
                }
                catch (Exception ex)
                {
                    log.Error(ex);
                    return new List<Schulart>
                    {
                        new Schulart() { Bezeichnung = "Fehler bei Schulart", Id = "1" }
                    };
                }
            }
            return _listSchulart;
        }

        /// <summary>
        /// 64 Profil
        /// </summary>
        /// <returns></returns>
        public List<Profil> GetWLProfile()
        {
            // Reads the first table of wl_64.xml in the Listen subfolder. Each row needs the
            // columns wl_schluessel, wl_kuerzel, wl_kurz_bezeichnung and wl_werteliste_id, and the
            // short name becomes Bezeichnung. The cache is set before ReadXml, so if reading
            // throws, later calls return the empty list.
            if (_listProfile == null)
            {
                _listProfile = new List<Profil>();
                DataSet dsProfil = new DataSet();
                dsProfil.ReadXml(_configurationDatabase.folderAppStart + "\\Listen\\wl_64.xml");
                foreach (DataRow rowItem in dsProfil.Tables[0].Rows)
                {
                    Profil resItem = new Profil();
                    resItem.wl_schluessel = rowItem["wl_schluessel"].ToString();
                    resItem.wl_kuerzel = rowItem["wl_kuerzel"].ToString();
                    resItem.Bezeichnung = rowItem["wl_kurz_bezeichnung"].ToString();
                    resItem.Id = rowItem["wl_werteliste_id"].ToString();
                    _listProfile.Add(resItem);
                }
            }
            return _listProfile;
        }
        #endregion
        #region MetaKlassenOnBegin
        /// <summary>
        /// Returns null rather than an empty list, as do the Lernmittel, Lehrer, Schüler and
        /// InitGaeste lookups below, so callers must check for null.
        /// </summary>
        public List<MetaKlasse> GetNavigatorSchuljahrLazyLoad(Schuljahr schuljahr, bool lizenzValide)
        {
            return null;
        }
        #endregion
        #region Lernmittel
        public List<Lernmittel> GetInitBestandLernmittel()
        {
            return null;
        }

        public Lernmittel MapLernmittelFromDataRow(System.Data.DataRow item)
        {
            return null;
        }

        public Lernmittel GetLernmittelById(string v)
        {
            return null;
        }
        #endregion
        #region Lehrer

        public InvBase GetLehrerById(string v)
        {
            return null;
        }
        #endregion
        #region Schüler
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

        public void InitSchuelerLazyLoad(ref MetaKlasse tmpKL)
        {
        }
        #endregion
        #region USer-Funktionen
        /// <summary>
        /// Replaces the stored password of the account with this id by the encryption of a fixed
        /// default text; unknown ids are ignored.
        /// </summary>
        public void ResetUserPasswort(Users user)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                est_Users nUser = context.BU_Users.Where(u => u.id == user.id).FirstOrDefault();
                if (nUser != null)
                {
                    nUser.passwort = InvEncryption.secEncryptString("geheim");
                    context.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Matches usernames case-insensitively by lowering both sides. If several rows match, the
        /// last one read wins; if none match, a new empty Users object is returned, not null.
        /// </summary>
        public Users GetUsersByName(string userName)
        {
            var result = new Users();
            using (ModelDBInventory context = new ModelDBInventory())
            {
                foreach (var item in context.BU_Users.Where(o=> o.username.ToLower() == userName.ToLower()).ToList())
                {
                    Users resUser = new Users();
                    resUser.id = item.id;
                    resUser.passwort = InvEncryption.secDecryptString(item.passwort);
                    resUser.username = item.username;
                    foreach (var i in item.rollen)
                    {
                        UserRole newRole = new UserRole();
                        newRole.bemerkung = i.bemerkung;
                        newRole.bezeichnung = i.bezeichnung;
                        newRole.id = i.id;
                        newRole.roleident = i.roleident;
                        resUser.rollen.Add(newRole);
                    }
                    result = resUser;
                }
            }
            return result;
        }
        #endregion

        public MetaKlasse InitGaeste()
        {
            return null;
        }

        /// <summary>
        /// Exact-match lookup on the name; returns the first match mapped through Mapping.MapFach,
        /// or null when none exists. Returning inside the using block still disposes the context.
        /// </summary>
        public Fach GetFachbyBez(string bezeichnung)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                est_Fach fach = context.BU_Fach.Where(s => s.bezeichnung == bezeichnung).FirstOrDefault();
                if (fach != null)
                {
                    return Mapping.MapFach(fach);
                }
            }
            return null;
        }

        /// <summary>
        /// Adds a new row mapped from fa without checking for an existing name. A null fa saves
        /// nothing but still returns true; false means an exception was logged.
        /// </summary>
        public bool SetFach(Fach fa)
        {
            try
            {
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    if (fa != null)
                    {
                        context.BU_Fach.Add(Mapping.MapFach(fa));
                        context.SaveChanges();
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
        /// Same contract as SetFach, applied to BU_Schulart.
        /// </summary>
        public bool SetSchulart(Schulart sa)
        {
            try
            {
                using (ModelDBInventory context = new ModelDBInventory())
                {
                    if (sa != null)
                    {
                        context.BU_Schulart.Add(Mapping.MapSchulart(sa));
                        context.SaveChanges();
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
        /// Same first-exact-match-or-null lookup as GetFachbyBez, applied to BU_Schulart.
        /// </summary>
        public Schulart GetSchulartbyBez(string bezeichnung)
        {
            using (ModelDBInventory context = new ModelDBInventory())
            {
                est_Schulart schulart = context.BU_Schulart.Where(s => s.bezeichnung == bezeichnung).FirstOrDefault();
                if (schulart != null)
                {
                    return Mapping.MapSchulart(schulart);
                }
            }
            return null;
        }
    }
}
