/*
 * Loads spreadsheet rows, given as a DataTable, into the inventory database in one of two modes.
 * KlasseSchImportToDBBasis empties seven tables, then for each row maps a copy, sets its holder
 * and status through decideStatus, links it to an existing or new title by lmid, and creates the
 * Praktikant and their group membership when the schid is new. BestandImportToDBBasis empties the
 * copy, title and BU_Fach tables, then creates each title once per ISBN and one copy per row with
 * condition, dates and lender. Both imports save after every row and report progress through
 * PushStatusBar.
 */
using EFDBConnection.GetData;
using EFEntities;
using Entities;
using InterfacesService;
using InventoryBibliothek;
using System;
using System.Data;
using System.Linq;
using Unity;

namespace EFDBConnection.Import
{
    /// <summary>
    /// Services are resolved from the Unity container at the start of each import call, not in the
    /// constructor, so they only need to be registered by the time an import runs.
    /// </summary>
    public class ExcelImportSchulkartei
    {
        IUnityContainer _container;
        public ExcelImportSchulkartei(IUnityContainer cont, Action<int, int> pushStatusBar)
        {
            _container = cont;
            // The callback may be null; both imports check it before calling.
            PushStatusBar = pushStatusBar;
        }

        private Action<int, int> pushStatusBar;

        public Action<int, int> PushStatusBar
        {
            get { return pushStatusBar; }
            set { pushStatusBar = value; }
        }


        /// <summary>
        /// Every column read here is guarded by Columns.Contains, so a missing column yields an
        /// empty string instead of an exception.
        /// </summary>
        public void KlasseSchImportToDBBasis(DataTable schimp)
        {
            IPraktikantenService servPrakt = _container.Resolve<IPraktikantenService>();
            ILernmittelService servLmit = _container.Resolve<ILernmittelService>();
            IPersonenService servPers = _container.Resolve<IPersonenService>();
            IGruppenService servGrp = _container.Resolve<IGruppenService>();
            ILogbuchService servLogb = _container.Resolve<ILogbuchService>();

            using (var context = new ModelDBInventory())
            {
                try
                {
                    // All seven tables are emptied with a single SaveChanges, so the removals are
                    // committed together or not at all; each ToList first loads every row into
                    // memory.
                    context.BU_Besta.RemoveRange(context.BU_Besta.ToList());
                    context.BU_Indi.RemoveRange(context.BU_Indi.ToList());
                    context.BU_Gruppe_Personen.RemoveRange(context.BU_Gruppe_Personen.ToList());
                    context.BU_Mahnwesen.RemoveRange(context.BU_Mahnwesen.ToList());
                    context.BU_Gruppe.RemoveRange(context.BU_Gruppe.ToList());
                    context.BU_Praktikant.RemoveRange(context.BU_Praktikant.ToList());
                    context.BU_Log.RemoveRange(context.BU_Log.ToList());

                    context.SaveChanges();
                }
                catch (Exception ex)
                {
                    // On failure every tracked entry is reloaded from the database, which returns
                    // the entities marked for removal to Unchanged, so the later SaveChanges calls
                    // do not retry the removals and the import continues on top of the existing
                    // data.
                    foreach (var entry in context.ChangeTracker.Entries().ToList())
                    {
                        entry.Reload();
                    }

                    IDialogService dia = _container.Resolve<IDialogService>();

                    dia.ShowException(ex, DialogImage.Error);
                }

                // p counts every row, including rows that decideStatus drops, so the final
                // progress value equals the row count.
                int p = 0;
                foreach (DataRow row in schimp.Rows)
                {
                    p++;
                    string schid = "";
                    string lehid = "";
                    string statusBuch = "";

                    if (row.Table.Columns.Contains("schid"))
                    {
                        schid = row["schid"].ToString();
                    }
                    if (row.Table.Columns.Contains("lehid"))
                    {
                        lehid = row["lehid"].ToString();
                    }
                    if (row.Table.Columns.Contains("status_buch"))
                    {
                        statusBuch = row["status_buch"].ToString();
                    }

                    EFEntities.est_exemplar ex = Mapping.MapExemplar(row);
                    // ex is passed by ref because decideStatus sets it to null for the statuses
                    // ABGESCH and VERK; such rows add nothing but still reach the save and the
                    // progress update below.
                    decideStatus(servLogb, schid, lehid, ref ex, statusBuch);

                    if (ex != null)
                    {
                        servLogb.WriteLogMessage(ex, VorgangVergabe.ImportAtlantis, enumLernmittelZustand.Unbekannt);
                        context.BU_Indi.Add(ex);
                        string lmid = "";


                        // ich erwarte die ISBN in lmid
                        if (row.Table.Columns.Contains("lmid"))
                        {
                            lmid = row["lmid"].ToString();
                        }

                        if (!string.IsNullOrEmpty(lmid))
                        {
                            // The lookup queries the database, so a title added for an earlier row
                            // is found only because SaveChanges runs at the end of each row.
                            est_lernmittel containBook = context.BU_Besta.Where(s => s.buchid == lmid).FirstOrDefault();
                            if (containBook != null)
                            {
                                containBook.exemplare.Add(ex);
                                ex.lernmittel = containBook;
                            }
                            else
                            {
                                est_lernmittel newLmz = Mapping.MapLernmittel(row);
                                newLmz.exemplare.Add(ex);
                                ex.lernmittel = newLmz;
                                context.BU_Besta.Add(newLmz);
                            }

                        }
                        // The copy and its title are saved before the service calls below create
                        // the Praktikant and group.
                        context.SaveChanges();

                        // A Praktikant is created only for the first row with a given schid; later
                        // rows with the same schid only add copies, and rows with an empty schid
                        // create none.
                        if (context.BU_Praktikant.Where(s => s.id == schid).FirstOrDefault() == null)
                        {
                            if (!string.IsNullOrEmpty(schid))
                            {
                                Praktikant prakt = new Praktikant();

                                if (row.Table.Columns.Contains("schname"))
                                {
                                    prakt.Vorname = row["schname"].ToString();
                                }
                                if (row.Table.Columns.Contains("name_1"))
                                {
                                    prakt.Name = row["name_1"].ToString();
                                }

                                if (row.Table.Columns.Contains("schid"))
                                {
                                    prakt.Id = row["schid"].ToString();
                                }

                                servPrakt.SaveUpdatePraktikant(prakt);

                                if (prakt != null)
                                {
                                    string klasse = "";
                                    if (row.Table.Columns.Contains("klasse"))
                                    {
                                        klasse = row["klasse"].ToString();
                                    }

                                    // Groups are matched by name only; when none matches, a group
                                    // with that name and Jahrgang "Atlantis-Import" is inserted,
                                    // and the id returned by InsertGruppe is set before adding the
                                    // person, so later rows with the same klasse reuse that group.
                                    Gruppe cls = servGrp.GetGruppeByName(klasse);
                                    if (cls != null)
                                    {
                                        servGrp.InsertPersonInGruppe(cls, prakt);
                                    }
                                    else
                                    {
                                        Gruppe newKlasse = new Gruppe
                                        {
                                            Bezeichnung = klasse,
                                            Jahrgang = "Atlantis-Import"
                                        };

                                        newKlasse.Id = servGrp.InsertGruppe(newKlasse);
                                        servGrp.InsertPersonInGruppe(newKlasse, prakt);
                                    }

                                }

                            }
                        }
                    }
                    context.SaveChanges();

                    if (PushStatusBar != null)
                    {
                        // Progress is reported as (total rows, rows done), e.g. (10, 3) after the
                        // third of ten rows.
                        PushStatusBar(schimp.Rows.Count, p);
                    }
                }
            }
        }


        /// <summary>
        /// The holder is set first: a non-empty lehid wins over schid, so lehid "L1" with schid
        /// "S1" gives Lehrer with id "L1"; only a schid gives Prakt; neither gives Unbekannt with
        /// an empty id.
        /// </summary>
        private static void decideStatus(InterfacesService.ILogbuchService servLogb, string schid, string lehid, ref est_exemplar ex, string statusVergabe)
        {
            if (string.IsNullOrEmpty(lehid))
            {
                if (!string.IsNullOrEmpty(schid))
                {
                    ex.personart = PersonArt.Prakt;
                    ex.personid = schid;
                }
                else
                {
                    ex.personart = PersonArt.Unbekannt;
                    ex.personid = "";
                }
            }
            else
            {
                ex.personart = PersonArt.Lehrer;
                ex.personid = lehid;
            }


            // The status may then override the holder: RUECK, VERSCHW and an empty status clear
            // it, RUECK and the empty status also reset both dates to the same fixed early date,
            // and any unlisted status leaves the copy as mapped.
            switch (statusVergabe)
            {
                case "ABGESCH":
                    { ex = null; break; }
                case "AUSLEIH":
                    { ex.verbleib = Verbleib.Verliehen; break; }
                case "RUECK":
                    {
                        ex.verbleib = Verbleib.imBestand;
                        ex.personart = PersonArt.Unbekannt;
                        ex.ausleihdatum = new DateTime(1900, 01, 01);
                        ex.rueckdatum = new DateTime(1900, 01, 01);
                        ex.personid = "";
                        break;
                    }
                case "VERK":
                    { ex = null; break; }
                case "VERSCHW":
                    {
                        ex.verbleib = Verbleib.Verschwunden;
                        ex.personart = PersonArt.Unbekannt;
                        ex.personid = "";
                        break;
                    }
                case "":
                    {
                        ex.verbleib = Verbleib.imBestand;
                        ex.zustand = enumLernmittelZustand.DefektMaterial;
                        ex.personart = PersonArt.Unbekannt;
                        ex.personid = "";
                        ex.ausleihdatum = new DateTime(1900, 01, 01);
                        ex.rueckdatum = new DateTime(1900, 01, 01);
                        break;
                    }
            }
        }



        /// <summary>
        /// Unlike the other import, isbn, exid, datausg and entliehen are read without
        /// Columns.Contains, so these columns must exist; the table wipe is not wrapped in
        /// try/catch, so a failing SaveChanges ends the import with an exception.
        /// </summary>
        public void BestandImportToDBBasis(DataTable schimp)
        {

            ILernmittelService servLmit = _container.Resolve<ILernmittelService>();

            using (var context = new ModelDBInventory())
            {
                context.BU_Indi.RemoveRange(context.BU_Indi.ToList());
                context.BU_Besta.RemoveRange(context.BU_Besta.ToList());
                context.BU_Fach.RemoveRange(context.BU_Fach.ToList());

                context.SaveChanges();

                int y = 0;
                foreach (DataRow row in schimp.Rows)
                {
                    y++;
                    est_lernmittel lm = null;
                    string tmpisbn = row["isbn"].ToString();

                    // Titles are matched by isbnnr; a newly added title is saved and read back so
                    // that lm holds the stored row, whose buchid is passed on to
                    // CreateNewExemplar.
                    est_lernmittel existLm = context.BU_Besta.Where(s => s.isbnnr == tmpisbn).FirstOrDefault();
                    if (existLm == null)
                    {
                        lm = Mapping.MapLernmittel(row);

                        // logik felder setzen:
                        if (row.Table.Columns.Contains("verlag"))
                        {
                            lm.verlag = row["verlag"].ToString();
                            lm.herausgeber = row["verlag"].ToString();
                        }

                        context.BU_Besta.Add(lm);
                        context.SaveChanges();

                        lm = context.BU_Besta.Where(s => s.isbnnr == tmpisbn).FirstOrDefault();
                    }
                    else
                    {
                        lm = existLm;
                    }

                    // Exemplare werden in jedem Falle angehängt
                    string exidtmp = row["exid"].ToString();
                    // The copy is created through the service and then fetched by exidtmp in this
                    // context, so that its fields can be set and saved here.
                    servLmit.CreateNewExemplar(lm?.buchid, exidtmp);

                    est_exemplar ex = context.BU_Indi.Where(e => e.id == exidtmp).FirstOrDefault();
                    lm.exemplare.Add(ex);

                    if (row.Table.Columns.Contains("ZUSTAND0"))
                    {
                        // "0" and "1" both give DefektMaterial, "2" Gut, "3" GutGebraucht, "4"
                        // Guenstig, "5" Geloescht and any other text Unbekannt; without the column
                        // the condition stays as the service created it.
                        switch (row["ZUSTAND0"].ToString())
                        {
                            case "1":
                                { ex.zustand = enumLernmittelZustand.DefektMaterial; break; }
                            case "2":
                                { ex.zustand = enumLernmittelZustand.Gut; break; }
                            case "3":
                                { ex.zustand = enumLernmittelZustand.GutGebraucht; break; }
                            case "0":
                                { ex.zustand = enumLernmittelZustand.DefektMaterial; break; }
                            case "4":
                                { ex.zustand = enumLernmittelZustand.Guenstig; break; }
                            case "5":
                                { ex.zustand = enumLernmittelZustand.Geloescht; break; }
                            default:
                                { ex.zustand = InventoryBibliothek.enumLernmittelZustand.Unbekannt; break; }
                        }
                    }

                    // The issue date is parsed with the current culture; the return date lies 730
                    // days later, and an unparsable value leaves both dates unchanged.
                    if (DateTime.TryParse(row["datausg"].ToString(), out DateTime dateausgabe))
                    {
                        // Rückgabedatum berechnen
                        ex.rueckdatum = dateausgabe.AddDays(730);
                        ex.ausleihdatum = dateausgabe;
                    }

                    // The flag is compared with the exact text "True", as a boolean column gives
                    // through ToString; any other value, including "true" or an empty cell, marks
                    // the copy as in stock with no holder.
                    if (row["entliehen"].ToString() == "True")
                    {
                        string tmpschid = row["schid"].ToString();

                        ex.personid = tmpschid;
                        ex.personart = PersonArt.Schueler;
                        ex.verbleib = Verbleib.Verliehen;

                    }
                    else
                    {
                        ex.personid = string.Empty;
                        ex.personart = PersonArt.Unbekannt;
                        ex.verbleib = Verbleib.imBestand;
                    }

                    // One save per row keeps each copy's changes committed before the next row's
                    // lookups.
                    context.SaveChanges();

                    if (PushStatusBar != null)
                    {
                        PushStatusBar(schimp.Rows.Count, y);
                    }
                }


            }
        }
    }
}
