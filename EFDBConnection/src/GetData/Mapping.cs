/*
 * Converts data between several shapes in both directions: database entities (the est_* classes
 * and the SVP, SA, SI and ASV person classes), rows from imported tables, objects from the ASV API
 * client, and the view objects in Entities. Read mappers copy fields, fill in substitute values
 * for nulls and reset hasChanges. Write mappers either update the tracked entity they are given or
 * create a new one. Several mappers open their own short-lived database context, either to look up
 * a related row by name or to loop until a random ID is unused, so they cost queries and return
 * entities that no context is tracking. A copy's whereabouts are one Verbleib value in the
 * database but three booleans plus a Status in the view, and the MapVerbleib overloads translate
 * between these and the scanner transaction enum.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using log4net;

using EFEntities;

namespace EFDBConnection.GetData
{
    /// <summary>
    /// Stateless apart from the logger and the shared Random. Every method takes its input as a
    /// parameter and returns a new or updated object, and none keeps results between calls.
    /// </summary>
    public static class Mapping
    {
        /// <summary>
        /// Used only by the two catch blocks, in MapPerson(DataRow) and MapPerson(ASVSchueler),
        /// that log an exception and still return a partly filled object.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// This is the sentinel for "no date" used across this class. Nullable database dates and
        /// unparseable import values are replaced by 1900-01-01 rather than left null.
        /// </summary>
        private static DateTime localDBMinVal = new DateTime(1900, 1, 1);
        /// <summary>
        /// Reads a stored copy into a view copy. item must not be null, because verbleib, zustand
        /// and the dates are read from it before the null test inside the try. Reading
        /// item.lernmittel may load the related title row.
        /// </summary>
        public static Entities.Exemplar MapExemplar(EFEntities.est_exemplar item)
        {
            Entities.Exemplar exemplar = new Entities.Exemplar();
            // The status flags (verkauft, ausgeliehen, verschwunden) and Status are derived from
            // verbleib before the other fields are copied.
            MapVerbleib(ref exemplar, item);
            exemplar.Zustand = item.zustand;

            // Missing loan, return, paid and removal dates become 1900-01-01. A missing
            // acquisition date becomes the current time instead, so that the depreciation below
            // starts from today.
            exemplar.AusleihDatum = item.ausleihdatum ?? new DateTime(1900,1,1);
            exemplar.BeschaffungsDatum = item.beschdat ?? DateTime.Now;
            exemplar.RueckgabeDatum = item.rueckdatum ?? new DateTime(1900, 1, 1);
            exemplar.BezahltDatum = item.bezahltdatum ?? new DateTime(1900, 1, 1);
            exemplar.AusmusterungDatum = item.deldatum ?? new DateTime(1900, 1, 1);
            // The barcode-printed and inventory flags are copied as they stand, including null.
            exemplar.BCdruckJN = item.bcdruckjn;
            // Bezeichnung and Bemerkung both receive the remarks text. The write-back overload
            // reads only Bemerkung, so a change made to Bezeichnung in the view is not stored.
            exemplar.Bezeichnung = item.bemerkungen;
            exemplar.Bemerkung = item.bemerkungen;
            exemplar.InventurJN = item.inventurjn;
            // A null deletion flag is shown as false, so the view never reports an unknown
            // deletion state.
            exemplar.geloeschtjn = item.geloeschtjn == null ? false : item.geloeschtjn;
            exemplar.personArt = item.personart;
            // IdExemplar holds the copy's own key, while both Id and IdLernmittel hold the title's
            // buchid. The write-back overload reads IdExemplar and IdLernmittel and ignores Id.
            exemplar.IdExemplar = item.id;
            exemplar.Id = item.buchid;
            exemplar.IdLernmittel = item.buchid;
            // Borrower data is copied even when personart marks a place rather than a person. In
            // that case personid holds the place's key.
            exemplar.IdLeihnehmer = item.personid;
            exemplar.personname = item.personname;
            exemplar.personnamev = item.personnamev;
            // Only the two pupil person types count as a pupil loan. Every other personart,
            // including null, gives false.
            exemplar.isLeiheSchueler = item.personart == EFEntities.PersonArt.Schueler || item.personart == EFEntities.PersonArt.SchuelerVG ? true : false;

            // An exception thrown anywhere inside, including while reading lernmittel or
            // buchtitel1, falls through to the catch. Titel may already be set when that happens.
            try
            {

                // item has already been dereferenced above, so only the lernmittel check can take
                // effect here. Without a loaded lernmittel, Titel and AktuellerPreis keep their
                // defaults.
                if (item != null && item.lernmittel != null)
                {
                    // Only the first title line is shown on the copy. buchtitel2 is not used here.
                    exemplar.Titel = item.lernmittel?.buchtitel1;
                    // The current value is depreciated from BeschaffungsDatum, which may be
                    // DateTime.Now when the database had no date.
                    exemplar.AktuellerPreis = InventoryBibliothek.ExemplarAbschreibung.GetAbschreibewertStr(exemplar.BeschaffungsDatum, item.lernmittel.preis_leiher);
                }

            }
            catch (Exception ex)
            {


                // If depreciation throws, the stored price is used, so a broken price string does
                // not stop the mapping.
                exemplar.AktuellerPreis = item.preis;
            }
            // hasChanges is reset last because the setters above may have set it.
            exemplar.hasChanges = false;
            return exemplar;
        }
        /// <summary>
        /// Builds a copy row from an imported table. Every column is optional, and absent columns
        /// leave the entity's defaults.
        /// </summary>
        public static EFEntities.est_exemplar MapExemplar(DataRow dr)
        {
            // Builds a new copy entity from an import row. Only the purchase date, title ID, copy
            // ID, borrower, person type, verbleib, loan and return dates, and the deletion fields
            // are ever set. Every other column in the row is ignored.
            EFEntities.est_exemplar exemplar = new est_exemplar();
            // The current time is the default only when the "beschdat" column is absent. If the
            // column is present but unparseable, the value becomes 1900-01-01.
            exemplar.beschdat = DateTime.Now;
            // The else branch belongs to the inner TryParse, not to the Contains test. A present
            // but DBNull cell turns into an empty string, fails to parse, and so gets
            // localDBMinVal.
            if (dr.Table.Columns.Contains("beschdat"))
                if (DateTime.TryParse(dr["beschdat"].ToString(), out DateTime DTbesch))
                    exemplar.beschdat = DTbesch;
                else
                    exemplar.beschdat = localDBMinVal;

            // The title reference comes only from "lmid". A DBNull cell gives an empty buchid, and
            // nothing generates a title ID here.
            if (dr.Table.Columns.Contains("lmid"))
                exemplar.buchid = dr["lmid"].ToString();
            // A DBNull "exid" gives an empty string, which the generator check below then
            // replaces.
            if (dr.Table.Columns.Contains("exid"))
                exemplar.id = dr["exid"].ToString();

            // An empty or missing "exid" gets a freshly generated "EX" ID, which needs a database
            // round trip.
            if (string.IsNullOrEmpty(exemplar.id))
                exemplar.id = GenerateExemplarID();

            // An empty "schid" cell counts as no borrower, exactly like a missing column.
            if (dr.Table.Columns.Contains("schid"))
                exemplar.personid = dr["schid"].ToString();
            // A person ID marks the copy as lent to a pupil, and its verbleib is set to AmLager.
            // In MapVerbleib this enum value corresponds to ausgeliehen. A copy without a person
            // is booked to a place, with Verkauft, which maps to in stock.
            if (!string.IsNullOrEmpty(exemplar.personid))
            {
                exemplar.personart = EFEntities.PersonArt.Schueler;
                exemplar.verbleib = EFEntities.Verbleib.AmLager;
            }
            else
            {
                exemplar.personart = EFEntities.PersonArt.Ort;
                exemplar.verbleib = EFEntities.Verbleib.Verkauft;
            }


            // "datrueck" is read only when "datausleih" exists. A table without "datrueck" leaves
            // the return date unset.
            if (dr.Table.Columns.Contains("datausleih"))
            {
                // An unparseable loan date becomes localDBMinVal, so a row with an empty
                // "datausleih" still gets a loan date, just the sentinel one.
                if (DateTime.TryParse(dr["datausleih"].ToString(), out DateTime DTausleih))
                    exemplar.ausleihdatum = DTausleih;
                else
                    exemplar.ausleihdatum = localDBMinVal;

                // As with beschdat, the else binds to the inner TryParse. A missing "datrueck"
                // column leaves rueckdatum untouched, while an unparseable value gives
                // localDBMinVal.
                if (dr.Table.Columns.Contains("datrueck"))
                if (DateTime.TryParse(dr["datrueck"].ToString(), out DateTime DTrueckgabe))
                    exemplar.rueckdatum = DTrueckgabe;
                else
                    exemplar.rueckdatum = localDBMinVal;
            }

            // Only the text "true", in any case, sets the flag. A boolean column's "True" matches,
            // but "1", "J" or an empty cell give false.
            if (dr.Table.Columns.Contains("geloeschtjn"))
                exemplar.geloeschtjn = dr["geloeschtjn"].ToString().ToLower() == "true" ? true : false;
            // The deletion date is set only when the column exists. An empty or unparseable cell
            // becomes localDBMinVal, not null.
            if (dr.Table.Columns.Contains("deldatum"))
            {
                if (DateTime.TryParse(dr["deldatum"].ToString(), out DateTime datum))
                    exemplar.deldatum = datum;
                else
                    exemplar.deldatum = localDBMinVal;
            }

            return exemplar;
        }
        /// <summary>
        /// When buindi is passed, that tracked entity is updated in place and returned. Otherwise a
        /// new, untracked entity is created.
        /// </summary>
        public static EFEntities.est_exemplar MapExemplar(Entities.Exemplar item, EFEntities.est_exemplar buindi = null)
        {
            // Writes a view copy back into a copy entity. Every scalar field is overwritten, so
            // callers must pass a fully populated view object.
            EFEntities.est_exemplar exemplar;

            if (buindi == null)
            {
                exemplar = new est_exemplar();

            }
            else
            {
                exemplar = buindi;
            }



            // verbleib is derived from the three flags rather than taken from Status. See the
            // overload taking an est_exemplar by ref.
            MapVerbleib(ref exemplar, item);

            // Dates are stored as the view holds them, including substitutes made by the read
            // overload. Example: a row read with a null beschdat shows DateTime.Now, and mapping
            // it back stores that moment as the purchase date.
            exemplar.zustand = item.Zustand;
            exemplar.ausleihdatum = item.AusleihDatum;
            exemplar.beschdat = item.BeschaffungsDatum;
            exemplar.rueckdatum = item.RueckgabeDatum;
            exemplar.bezahltdatum = item.BezahltDatum;
            exemplar.deldatum = item.AusmusterungDatum;
            exemplar.bcdruckjn = item.BCdruckJN;
            exemplar.bemerkungen = item.Bemerkung;

            // personart and the borrower ID are written without checks, so a copy can be stored
            // with a person type that does not fit the state the flags describe.
            exemplar.personart = item.personArt;
            exemplar.inventurjn = item.InventurJN;
            // A null deletion flag in the view is stored as false.
            exemplar.geloeschtjn = item.geloeschtjn == null ? false : item.geloeschtjn;
            // The key is taken as it stands. Unlike the import overload, an empty IdExemplar does
            // not get a generated ID here.
            exemplar.id = item.IdExemplar;
            exemplar.buchid = item.IdLernmittel;
            // The borrower reference comes from IdLeihnehmer, so clearing it in the view clears
            // the stored borrower.
            exemplar.personid = item.IdLeihnehmer;
            // The displayed, possibly depreciated price is written back into preis.
            exemplar.preis = item.AktuellerPreis;

            return exemplar;
        }

        /// <summary>
        /// The enum values do not match by name. Verkauf maps to TransferIntern and Verschwunden
        /// maps to ReaktivierungRueckgabe. These pairs are the inverse of the Verbleib-to-scanner
        /// mapping further down.
        /// </summary>
        internal static VorgangVergabe MapVorgang(InventoryBibliothek.VorgangAusgabeScanner vorgang)
        {
            // Ausgabe and Ruecknahme map to values of the same name. Any scanner value not listed,
            // including one added to that enum later, gives OhneVorgang.
            switch (vorgang)
            {
                case InventoryBibliothek.VorgangAusgabeScanner.Ausgabe:
                    return VorgangVergabe.Ausgabe;
                case InventoryBibliothek.VorgangAusgabeScanner.Ruecknahme:
                    return VorgangVergabe.Ruecknahme;
                case InventoryBibliothek.VorgangAusgabeScanner.Verkauf:
                    return VorgangVergabe.TransferIntern;
                case InventoryBibliothek.VorgangAusgabeScanner.Verschwunden:
                    return VorgangVergabe.ReaktivierungRueckgabe;
                default:
                    return VorgangVergabe.OhneVorgang;
            }
        }

        /// <summary>
        /// Unlike the scanner overload, this one can also produce Prolongation, Verlust,
        /// Outsourcing, Verkauf, ReaktivierungBeschaedigung and CommentVorgang. Multi-letter
        /// strings never match, so "AB" gives OhneVorgang.
        /// </summary>
        internal static VorgangVergabe MapVorgang(string vorgang)
        {
            // Single-letter codes, matched in any case. A null argument throws. Unknown letters
            // give OhneVorgang.
            switch (vorgang.ToUpper())
            {
                case "A":
                    return VorgangVergabe.Ausgabe;
                case "R":
                    return VorgangVergabe.Ruecknahme;
                case "P":
                    return VorgangVergabe.Prolongation;
                case "X":
                    return VorgangVergabe.Verlust;
                case "U":
                    return VorgangVergabe.Outsourcing;
                case "S":
                    return VorgangVergabe.Verkauf;
                case "D":
                    return VorgangVergabe.ReaktivierungBeschaedigung;
                case "N":
                    return VorgangVergabe.ReaktivierungRueckgabe;
                case "T":
                    return VorgangVergabe.TransferIntern;
                case "C":
                    return VorgangVergabe.CommentVorgang;
                default:
                    return VorgangVergabe.OhneVorgang;
            }
        }

        /// <summary>
        /// o must not be null. LagerArt stays null when the place has no type, unlike
        /// MapLernmittel, which always creates an Ort_Art object. hasChanges is listed last in the
        /// initializer, so it is reset after the property setters have run.
        /// </summary>
        internal static Entities.Ort MapOrt(est_Ort o)
        {
            return new Entities.Ort
            {
                Bemerkung = o.bemerkung,
                Bezeichnung = o.bezeichnung,
                Id = o.id.ToString(),
                LagerArt = o.ortart == null ? null : new Entities.Ort_Art
                {
                    Bezeichnung = o.ortart?.bezeichnung,
                    Id = o.ortart?.id.ToString(),
                },
                hasChanges = false
            };
        }

        /// <summary>
        /// As with MapExemplar, a passed dbOrt is updated in place. If dbortart is missing, a new
        /// place type is built from the view's Id, with 0 when that Id is not numeric. The place is
        /// added to the type's orte collection so that both sides of the relation agree.
        /// </summary>
        internal static est_Ort MapOrt(Entities.Ort o, est_Ort dbOrt = null, EFEntities.est_Orte_Art dbortart = null)
        {

            EFEntities.est_Ort ort;
            // dbOrt should be the tracked entity when an existing place is being edited. Otherwise
            // a new place is created and its key is left to the entity's default.
            if (dbOrt == null)
            {
                ort = new EFEntities.est_Ort();
            }
            else
            {
                ort = dbOrt;
            }

            // Remarks and name are always overwritten, including with null.
            ort.bemerkung = o.Bemerkung;
            ort.bezeichnung = o.Bezeichnung;
            // When LagerArt is null, the existing ortart of dbOrt is left unchanged rather than
            // cleared.
            if (o.LagerArt != null)
            {
                // The new type is not looked up in the database, even when one with that Id
                // exists, so saving can insert a second type unless the caller passes dbortart.
                if (dbortart == null)
                {
                    int id = 0;
                    // The result of TryParse is discarded. id keeps 0 on failure. Example: "7"
                    // gives 7, "abc" or null give 0.
                    _ = int.TryParse(o.LagerArt.Id, out id);
                    ort.ortart = new EFEntities.est_Orte_Art
                    {
                        bezeichnung = o.LagerArt?.Bezeichnung,
                        id = id
                    };
                    // This relies on a new est_Orte_Art having a usable orte collection, because
                    // Add is called on it directly.
                    ort.ortart.orte.Add(ort);
                }
                else
                {
                    // The caller's tracked type is attached as it is. Its fields are not updated
                    // from o.LagerArt.
                    ort.ortart = dbortart;
                }
            }
            return ort;
        }


        /// <summary>
        /// Copies one log entry field by field. The transaction is turned into text with ToString.
        /// exemplarid ends up in LernmittelId, so the view's LernmittelId holds a copy ID.
        /// </summary>
        internal static Entities.LogbuchEintrag MapLog(est_Log item)
        {
            return new Entities.LogbuchEintrag
            {
                DatumBuchung = item.datum,
                LernmittelId = item.exemplarid,
                personArt = item.personart,
                LeihnehmerId = item.personid,
                Vorgang = item.vorgang.ToString(),
                Zustandvorher = item.zustandalt,
                Zustandnachher = item.zustandjetzt
            };
        }
        /// <summary>
        /// Jahrgang and Fach carry only the related names and are null when the navigation property
        /// is not loaded. The initializer resets hasChanges after the other setters.
        /// </summary>
        internal static Entities.Paket MapPaket(est_Paket item)
        {
            return new Entities.Paket
            {
                Id = item.id,
                Jahrgang = item.jahrgang?.bezeichnung,
                Schulart = item.schulart,
                SortOrder = item.sort,
                hasChanges = false,
                Bezeichnung = item.bezeichnung,
                Fach = item.fach?.bezeichnung
            };
        }

        /// <summary>
        /// The numeric key becomes text. hasChanges is reset last in the initializer.
        /// </summary>
        internal static Entities.Ort_Art MapOrtArt(EFEntities.est_Orte_Art item)
        {
            return new Entities.Ort_Art()
            {
                Bezeichnung = item.bezeichnung,
                Id = item.id.ToString(),
                hasChanges = false
            };
        }

        /// <summary>
        /// A new package gets a random "PA" + 8-character ID that is not checked against the
        /// database, unlike the LM, EX and PR IDs. An existing package takes its ID from the view.
        /// Fach is not written back.
        /// </summary>
        internal static EFEntities.est_Paket MapPaket(Entities.Paket item, EFEntities.est_Paket tmp = null)
        {
            // tmp should be a tracked package when one is being edited. Which branch runs decides
            // whether the ID is generated or copied from the view.
            EFEntities.est_Paket pa;
            if (tmp == null)
            {
                // The random ID is set before any other field, and the ID is not checked for
                // collisions.
                pa = new EFEntities.est_Paket()
                {
                    id = "PA" + RndStringID(8)
                };
            }
            else
            {
                pa = tmp;
                // The view's Id is written onto the existing entity, so a view Id that differs
                // from the entity's key changes the key property.
                pa.id = item.Id;
            }

            // School type, sort order and name are overwritten unconditionally.
            pa.schulart = item.Schulart;
            pa.sort = item.SortOrder;
            pa.bezeichnung = item.Bezeichnung;
            // This always assigns a Jahrgang entity. An unknown or null name creates a new
            // est_Jahrgang with that name.
            pa.jahrgang = MapJahrGangDB(item.Jahrgang);

            return pa;
        }




        /// <summary>
        /// Maps a book title together with all its loaded copies. Each copy goes through
        /// MapExemplar, which accesses lernmittel again.
        /// </summary>
        public static Entities.Lernmittel MapLernmittel(EFEntities.est_lernmittel item)
        {
            // Reads a title with its copies into a view title. item must not be null. Each copy is
            // mapped with MapExemplar(est_exemplar), which also computes depreciation for each
            // copy.
            Entities.Lernmittel m = null;
            // Only Titel1, Titel2, ISBN and Bezeichnung turn null into an empty string. The rest
            // pass null through. The name pairs are not literal: BestellNr comes from
            // bestellbestand, PreisListe from preis_schule, PreisSchueler from preis_leiher and
            // PreisSchule from preis_ms, and the write overload must use the same pairs.
            m = new Entities.Lernmittel
            {
                Id = item.buchid,
                Titel1 = item.buchtitel1 == null ? string.Empty : item.buchtitel1,
                Titel2 = item.buchtitel2 == null ? string.Empty : item.buchtitel2,
                ISBN = item.isbnnr == null ? string.Empty : item.isbnnr,
                Auflage = item.auflage,
                Autor = item.autoren,
                Bemerkung = item.bemerkungen,
                BestellNr = item.bestellbestand,
                MindestbestellMenge = item.mindestbestand,
                Verlag = item.verlag,
                VerlagBestNr = item.verlagbestnr,
                Bezeichnung = item.bezeichnung == null ? string.Empty : item.bezeichnung,
                Herausgeber = item.herausgeber,
                Jahrgang = item?.jahrgang?.bezeichnung,
                JahrgangAb = item.jahrgang_ab,
                JahrgangBis = item.jahrgang_bis,
                PreisListe = item.preis_schule,
                PreisSchueler = item.preis_leiher,
                PreisSchule = item.preis_ms,
                LmArt = item.lmart,
                sort = item.sort
            };

            // Exemplare is set only when at least one copy is loaded. With no copies, it keeps
            // whatever the Lernmittel constructor gave it.
            if (item.exemplare != null && item.exemplare.Count > 0)
            {
                m.Exemplare = new List<Entities.Exemplar>();
                foreach (est_exemplar tmpit in item.exemplare)
                {
                    // If a copy's lernmittel points back to this title, each mapping reads the
                    // title's preis_leiher again to compute that copy's value.
                    Entities.Exemplar ex = MapExemplar(tmpit);
                    m.Exemplare.Add(ex);
                }
            }
            // ISBN was already normalised in the initializer. This block repeats that and also
            // turns "" into string.Empty.
            if (string.IsNullOrEmpty(item.isbnnr))
            {
                m.ISBN = string.Empty;
            }
            else
            {
                m.ISBN = item.isbnnr;
            }

            // Fach, Schulart, Ort and Profil objects are always created, even when the navigation
            // property is null. In that case their fields are null, so callers cannot test the
            // object itself for null.
            m.aktFach = new Entities.Fach
            {
                Bezeichnung = item.fach?.bezeichnung,
                Id = item.fach?.id.ToString()
            };
            // Schulart follows the same pattern as Fach, so both Bezeichnung and Id are null when
            // no school type is linked.
            m.aktSchulart = new Entities.Schulart
            {
                Bezeichnung = item.schulart?.bezeichnung,
                Id = item.schulart?.id.ToString()
            };
            // This guards against the constructor having already created an Ort. Either way, every
            // field is overwritten below.
            if (m.aktOrt == null)
            {
                m.aktOrt = new Entities.Ort();
            }

            m.aktOrt.Bemerkung = item.ort?.bemerkung;
            m.aktOrt.Bezeichnung = item.ort?.bezeichnung;
            // With no place loaded, Id is null rather than empty, and the nested LagerArt is still
            // created with null fields.
            m.aktOrt.Id = item.ort?.id.ToString();
            m.aktOrt.LagerArt = new Entities.Ort_Art()
            {
                Bezeichnung = item.ort?.ortart?.bezeichnung,
                Id = item.ort?.ortart?.id.ToString()
            };
            m.ProfilLM = new Entities.Profil
            {
                Bezeichnung = item.profil?.bezeichnung,
                Id = item.profil?.id.ToString()
            };
            // Setting the place fields above may have marked the place as changed, so both flags
            // are reset last.
            m.aktOrt.hasChanges = false;
            m.hasChanges = false;
            return m;
        }

        /// <summary>
        /// An empty view Id produces a new "LM" ID. Jahrgang and Profil are only replaced when a
        /// name is given, so an empty name keeps the previous relation on an existing entity.
        /// </summary>
        public static EFEntities.est_lernmittel MapLernmittel(Entities.Lernmittel item, EFEntities.est_lernmittel bubesta = null)
        {
            // bubesta should be the tracked title when an existing one is edited. Otherwise a new
            // entity is created.
            EFEntities.est_lernmittel lern;

            if (bubesta == null)
            {
                lern = new est_lernmittel();

            }
            else
            {
                lern = bubesta;

            }

            // Titles are written as they are. Unlike the read overload, null is not turned into an
            // empty string here.
            lern.buchtitel1 = item.Titel1;
            lern.buchtitel2 = item.Titel2;
            // Only a null or empty Id triggers generation, which queries the database until an
            // unused ID is found.
            lern.buchid = string.IsNullOrEmpty(item.Id) ? GenerateBuchID() : item.Id;
            lern.auflage = item.Auflage;
            lern.autoren = item.Autor;
            lern.bemerkungen = item.Bemerkung;
            // These are the inverse of the read overload's pairs. BestellNr goes to
            // bestellbestand, PreisListe to preis_schule, PreisSchueler to preis_leiher and
            // PreisSchule to preis_ms.
            lern.bestellbestand = item.BestellNr;
            lern.mindestbestand = item.MindestbestellMenge;
            lern.verlag = item.Verlag;
            lern.verlagbestnr = item.VerlagBestNr;
            lern.bezeichnung = item.Bezeichnung;
            lern.herausgeber = item.Herausgeber;
            lern.jahrgang_ab = item.JahrgangAb;
            lern.jahrgang_bis = item.JahrgangBis;
            lern.preis_schule = item.PreisListe;
            lern.preis_leiher = item.PreisSchueler;
            lern.preis_ms = item.PreisSchule;
            lern.sort = item.sort;
            lern.lmart = item.LmArt;

            // The Jahrgang entity is looked up by name in a separate context, or newly built when
            // the name is unknown.
            if (!string.IsNullOrEmpty(item.Jahrgang))
                lern.jahrgang = MapJahrGangDB(item.Jahrgang);

            // A null ISBN is stored as an empty string, so the database never receives null from
            // this path.
            if (string.IsNullOrEmpty(item.ISBN))
            {
                lern.isbnnr = string.Empty;
            }
            else
            {

                lern.isbnnr = item.ISBN;
            }


            // The profile is looked up by name in a separate context. An unknown name produces a
            // new, unsaved est_Profil.
            if (!string.IsNullOrEmpty(item.ProfilLM?.Bezeichnung))
                lern.profil = MapProfilDB(item.ProfilLM?.Bezeichnung);

            return lern;
        }
        /// <summary>
        /// Imports a book title from a table row. "lmId" takes precedence over "Id", and an empty
        /// value, a missing value or "0" produces a generated ID.
        /// </summary>
        public static EFEntities.est_lernmittel MapLernmittel(DataRow item)
        {
            // Builds a new title entity from an import row. Every column is optional except that
            // each ID path can end in generation, which queries the database.
            EFEntities.est_lernmittel lern = new est_lernmittel();
            if (item.Table.Columns.Contains("titel1"))
                lern.buchtitel1 = item["titel1"].ToString().Replace(Environment.NewLine, " ");
            if (item.Table.Columns.Contains("titel2"))
                lern.buchtitel2 = item["titel2"].ToString().Replace(Environment.NewLine, " ");

            if (item.Table.Columns.Contains("lmId"))
            {
                // A present but DBNull "lmId" becomes an empty string and gets a generated ID. The
                // "Id" column is then not consulted.
                lern.buchid = string.IsNullOrEmpty(item["lmId"].ToString()) ? GenerateBuchID() : item["lmId"].ToString();
            }
            else if (item.Table.Columns.Contains("Id"))
            {
                lern.buchid = string.IsNullOrEmpty(item["Id"].ToString()) ? GenerateBuchID() : item["Id"].ToString();
            }
            else
            {
                lern.buchid = GenerateBuchID();
            }
            
            // This runs after all three branches, so "0" from either "lmId" or "Id" is replaced. A
            // second generation happens only in that case.
            if (lern.buchid == "0") lern.buchid = GenerateBuchID();
            // Both type columns may be present, and the later assignment below overrides this one.
            if (item.Table.Columns.Contains("lmart"))
                lern.lmart = item["lmart"].ToString();
            if (item.Table.Columns.Contains("Autor"))
                lern.autoren = item["Autor"].ToString();
            if (item.Table.Columns.Contains("Bemerkungen"))
                lern.bemerkungen = item["Bemerkungen"].ToString();
            // When both "lmart" and "medium_art_aufloesung" exist, the latter wins because it is
            // assigned afterwards.
            if (item.Table.Columns.Contains("medium_art_aufloesung"))
                lern.lmart = item["medium_art_aufloesung"].ToString();
            // The edition comes only from "auflage_aufloesung". No plain edition column is read.
            if (item.Table.Columns.Contains("auflage_aufloesung"))
                lern.auflage = item["auflage_aufloesung"].ToString();
            if (item.Table.Columns.Contains("Verlag"))
                lern.verlag = item["Verlag"].ToString();
            // mindestbestand holds the number of copies available. It defaults to "0".
            lern.mindestbestand = "0";

            if (item.Table.Columns.Contains("anz_verfuegbar"))
            {
                // Available stock is the total minus the lent, sold and missing copies. Example:
                // 30 - 12 - 3 - 1 = 18. Values that cannot be parsed count as 0, so the result can
                // be negative.
                if (item.Table.Columns.Contains("anz_ausgeliehen") && item.Table.Columns.Contains("anz_verkauft")
                            && item.Table.Columns.Contains("anz_verschwunden"))
                {
                    int.TryParse(item["anz_verfuegbar"].ToString(), out int v2);
                    int.TryParse(item["anz_ausgeliehen"].ToString(), out int s3);
                    int.TryParse(item["anz_verkauft"].ToString(), out int v);
                    int.TryParse(item["anz_verschwunden"].ToString(), out int s2);
                    lern.mindestbestand = ((v2 - s3 - v - s2)).ToString();
                }
            }
            else if (item.Table.Columns.Contains("AnzahlExemplare"))
            {
                // This is used only when "anz_verfuegbar" is absent. An unparseable count leaves
                // mindestbestand at "0".
                if (int.TryParse(item["AnzahlExemplare"].ToString(), out int num))
                    lern.mindestbestand = num.ToString();
            }

            // The price is kept as text exactly as it appears in the cell, with no number parsing.
            if (item.Table.Columns.Contains("Preis"))
                lern.preis_leiher = item["Preis"].ToString();
            // A present but empty ISBN cell is stored as an empty string. Without the column,
            // isbnnr is left unset.
            if (item.Table.Columns.Contains("ISBN"))
            {
                if (string.IsNullOrEmpty(item["ISBN"].ToString()))
                {
                    lern.isbnnr = string.Empty;
                }
                else
                {
                    lern.isbnnr = item["ISBN"].ToString();
                }
            }
            if (item.Table.Columns.Contains("fach"))
            {
                // Empty subject cells are skipped, so no subject is linked rather than an unnamed
                // one being created.
                if (!string.IsNullOrEmpty(item["fach"].ToString()))
                {
                    var fachname = item["fach"].ToString();
                    // A subject is looked up by name in its own context. The entity returned comes
                    // from a context that has already been disposed. An unknown name produces a
                    // new est_Fach.
                    using (var context = new ModelDBInventory())
                    {
                        // The comparison is exact on bezeichnung as the query sends it. A name
                        // that differs only in spacing creates a new subject.
                        var fachquery = context.BU_Fach.Where(s => s.bezeichnung == fachname).FirstOrDefault();
                        if (fachquery == null)
                        {
                            lern.fach = new est_Fach()
                            {
                                bezeichnung = fachname
                            };
                        }
                        else
                        {
                            // Linking an entity from the disposed context to a title that is later
                            // saved in another context may make that context treat it as a new
                            // row.
                            lern.fach = fachquery;
                        }
                    }
                }
            }

            return lern;
        }

        /// <summary>
        /// Builds a list entry for a deleted copy. Both dates become text in the current culture's
        /// format, and a null date becomes an empty string.
        /// </summary>
        public static Entities.ExemplarDeleted MapExemplarDEl(est_exemplar item)
        {

            return new Entities.ExemplarDeleted
            {
                IdExemplar = item.id,
                Bemerkung = item.bemerkungen,
                BeschaffungsDatum = item.beschdat.ToString(),
                DeleteDatum = item.deldatum.ToString()
            };
        }
        /// <summary>
        /// A single shared instance is used so that rapid calls do not create several generators
        /// that share a time-based seed and so produce identical IDs.
        /// </summary>
        static readonly Random random = new Random();
        /// <summary>
        /// A length of 0 gives an empty string. A negative length throws, because Enumerable.Repeat
        /// rejects a negative count. Each character is drawn on its own from the 32 symbols.
        /// </summary>
        public static string RndStringID(int length)
        {
            // The alphabet has 32 symbols and leaves out I, O, Q and V. An 8-character ID
            // therefore has 32^8 = 1,099,511,627,776 possible values. The one shared Random
            // instance is not thread-safe, so calls from parallel threads can corrupt its state.
            return new string(Enumerable.Repeat("0123456789ABCDEFGHJKLMNPRSTUWXYZ", length)
                .Select(s => s[random.Next(s.Length)]).ToArray());
        }

        /// <summary>
        /// Produces an unused title ID in the form "LM" plus 8 random characters. It is used by
        /// both MapLernmittel write paths when no usable ID is given.
        /// </summary>
        private static string GenerateBuchID()
        {

            var generatedBuchID = string.Empty;
            // The context lives only for the search. No row is inserted, so the ID is not
            // reserved.
            using (var context = new ModelDBInventory())
            {
                var weiterSuchen = true;
                while (weiterSuchen)
                {
                    generatedBuchID = "LM" + RndStringID(8);
                    // The whole table is fetched into memory before the count is taken, so the
                    // check costs a query per attempt. The loop repeats until a random "LM" +
                    // 8-character ID is not found in BU_Besta. It never gives up, and it does not
                    // reserve the ID, so a row inserted between this check and the save can still
                    // produce a collision.
                    if (context.BU_Besta.Where(i => i.buchid == generatedBuchID).ToList().Count == 0)
                    {
                        weiterSuchen = false;
                    }
                }
            }



            return generatedBuchID;
        }

        /// <summary>
        /// Produces an unused copy ID in the form "EX" plus 8 random characters. It is called only
        /// from MapExemplar(DataRow) when "exid" is missing or empty.
        /// </summary>
        private static string GenerateExemplarID()
        {

            var generatedExemplarID = string.Empty;
            using (var context = new ModelDBInventory())
            {
                var weiterSuchen = true;
                while (weiterSuchen)
                {
                    // Same scheme as GenerateBuchID, with the "EX" prefix, checked against
                    // BU_Indi. The ID is only known to be free at the moment of the check.
                    generatedExemplarID = "EX" + RndStringID(8);
                    if (context.BU_Indi.Where(i => i.id == generatedExemplarID).ToList().Count == 0)
                    {
                        weiterSuchen = false;
                    }
                }
            }



            return generatedExemplarID;
        }
        /// <summary>
        /// Produces an unused trainee ID in the form "PR" plus 8 random characters. It is called
        /// from MapPerson(Praktikant) when the view Id is "-1".
        /// </summary>
        private static string GeneratePraktikantenID()
        {

            var generatedPraktikantenID = string.Empty;
            using (var context = new ModelDBInventory())
            {
                var weiterSuchen = true;
                while (weiterSuchen)
                {
                    // Same scheme with the "PR" prefix, checked against BU_Praktikant.
                    generatedPraktikantenID = "PR" + RndStringID(8);
                    if (context.BU_Praktikant.Where(i => i.id == generatedPraktikantenID).ToList().Count == 0)
                    {
                        weiterSuchen = false;
                    }
                }
            }



            return generatedPraktikantenID;
        }

        /// <summary>
        /// Turns a stored whereabouts value into the scanner transaction that fits it. KeinScanMhr
        /// and any unlisted value both give Verschwunden, so this direction loses the difference
        /// between them.
        /// </summary>
        internal static InventoryBibliothek.VorgangAusgabeScanner MapVerbleib(Verbleib vorgang)
        {
            switch (vorgang)
            {
                case Verbleib.VonSchuelerEntliehen:
                    return InventoryBibliothek.VorgangAusgabeScanner.Verkauf;
                case Verbleib.Verschwunden:
                    return InventoryBibliothek.VorgangAusgabeScanner.Verschwunden;
                case Verbleib.AmLager:
                    return InventoryBibliothek.VorgangAusgabeScanner.Ausgabe;
                case Verbleib.Verkauft:
                    return InventoryBibliothek.VorgangAusgabeScanner.Ruecknahme;
                case Verbleib.KeinScanMhr:
                    return InventoryBibliothek.VorgangAusgabeScanner.Verschwunden;
                default:
                    return InventoryBibliothek.VorgangAusgabeScanner.Verschwunden;
            }
        }

        /// <summary>
        /// This is the inverse of the overload above for the four named scanner values. Any other
        /// scanner value gives KeinScanMhr. Example: Verschwunden goes to Verschwunden and back to
        /// Verschwunden, but KeinScanMhr goes to Verschwunden and comes back as Verschwunden.
        /// </summary>
        internal static EFEntities.Verbleib MapVerbleib(InventoryBibliothek.VorgangAusgabeScanner vorgang)
        {
            switch (vorgang)
            {
                case InventoryBibliothek.VorgangAusgabeScanner.Ausgabe:
                    return Verbleib.AmLager;
                case InventoryBibliothek.VorgangAusgabeScanner.Ruecknahme:
                    return Verbleib.Verkauft;
                case InventoryBibliothek.VorgangAusgabeScanner.Verkauf:
                    return Verbleib.VonSchuelerEntliehen;
                case InventoryBibliothek.VorgangAusgabeScanner.Verschwunden:
                    return Verbleib.Verschwunden;
                default:
                    return Verbleib.KeinScanMhr;
            }
        }

        /// <summary>
        /// Collapses the three J/N flag columns of an import row into one Verbleib, using the same
        /// pairs as the view-flag overload further down.
        /// </summary>
        internal static Verbleib MapVerbleib(DataRow tmp)
        {
            
            // Only "J", in any case, sets a flag. Each of the three columns must exist, or the
            // indexer throws.
            bool ausgeliehen = tmp["ausgeliehen"].ToString().ToUpper() == "J" ? true : false;
            bool verkauft = tmp["verkauft"].ToString().ToUpper() == "J" ? true : false;
            bool verschwunden = tmp["verschwunden"].ToString().ToUpper() == "J" ? true : false;

            // The checks run in order. Sold alone gives VonSchuelerEntliehen. Lent alone gives
            // AmLager. Missing alone gives Verschwunden. No flag gives Verkauft. Any other
            // combination gives KeinScanMhr. The names of Verbleib values do not match the flags
            // they stand for. MapVerbleib(ref Exemplar) shows which pairs belong together.
            if (verkauft && !verschwunden && !ausgeliehen)
            {
                return Verbleib.VonSchuelerEntliehen;
            }   // vekauft
            // Example: ausgeliehen "J", verkauft "N", verschwunden "N" returns AmLager here. The
            // same row with verschwunden "J" falls through to KeinScanMhr.
            if (!verkauft && !verschwunden)
            {
                if (ausgeliehen) return Verbleib.AmLager;
            }
            // Reached when sold is false and at least one other flag is set, or when sold is true
            // together with another flag. Only missing-without-lent returns here.
            if (!verkauft)
            {
                if (verschwunden && !ausgeliehen) return Verbleib.Verschwunden;        //verschwunden
            }
            // After the checks above, this is true only when all three flags are clear, since lent
            // alone has already returned.
            if (!verkauft && !verschwunden && !ausgeliehen)
                return Verbleib.Verkauft;

            return Verbleib.KeinScanMhr;
        }

        /// <summary>
        /// This is the reverse of the three-flag mapping below. Verkauft and KeinScanMhr both clear
        /// all flags, so a round trip turns KeinScanMhr into Verkauft.
        /// </summary>
        public static void MapVerbleib(ref Entities.Exemplar e, est_exemplar i)
        {
            // Sets Status and all three flags in every branch, so no flag from an earlier state
            // survives. A null or unknown verbleib takes the default branch.
            switch (i.verbleib)
            {
                // VonSchuelerEntliehen sets the sold flag but shows Status ausgeliehen.
                case Verbleib.VonSchuelerEntliehen:
                    e.Status = InventoryBibliothek.enumLernmittelStatus.ausgeliehen;
                    e.verkauft = true;
                    e.ausgeliehen = false;
                    e.verschwunden = false;
                    break;
                case Verbleib.Verschwunden:
                    e.Status = InventoryBibliothek.enumLernmittelStatus.vermisst;
                    e.verkauft = false;
                    e.ausgeliehen = false;
                    e.verschwunden = true;
                    break;
                // AmLager sets the lent flag and shows Status verliehen.
                case Verbleib.AmLager:
                    e.Status = InventoryBibliothek.enumLernmittelStatus.verliehen;
                    e.verkauft = false;
                    e.ausgeliehen = true;
                    e.verschwunden = false;
                    break;
                // Verkauft clears every flag and shows inInventur, the same as the default branch.
                case Verbleib.Verkauft:
                    e.Status = InventoryBibliothek.enumLernmittelStatus.inInventur;
                    e.verkauft = false;
                    e.ausgeliehen = false;
                    e.verschwunden = false;
                    break;
                default:
                    e.Status = InventoryBibliothek.enumLernmittelStatus.inInventur;
                    e.verkauft = false;
                    e.ausgeliehen = false;
                    e.verschwunden = false;
                    break;
            }
        }

        /// <summary>
        /// Index strings "1" to "5" follow the order of the switch. Anything else, including null,
        /// gives KeinScanMhr.
        /// </summary>
        public static Verbleib MapVerbleib(string index)
        {
            // A null index matches no case and gives KeinScanMhr. Leading zeros or spaces, such as
            // " 1", also give KeinScanMhr.
            switch (index)
            {
                case "1":
                    return Verbleib.VonSchuelerEntliehen;
                case "2":
                    return Verbleib.Verschwunden;
                case "3":
                    return Verbleib.AmLager;
                case "4":
                    return Verbleib.Verkauft;
                case "5":
                    return Verbleib.KeinScanMhr;
                default:
                    return Verbleib.KeinScanMhr;
            }
        }

        /// <summary>
        /// Exactly one flag, or none at all, is valid. Two or more flags set at once are stored as
        /// KeinScanMhr.
        /// </summary>
        public static void MapVerbleib(ref EFEntities.est_exemplar i, Entities.Exemplar e)
        {
            // Example: lent true and missing true matches none of the four single-flag patterns,
            // so the copy is stored as KeinScanMhr.
            if (e.verkauft && !e.verschwunden && !e.ausgeliehen)
            {
                i.verbleib = Verbleib.VonSchuelerEntliehen;
            }   // vekauft
            else if (!e.verkauft && !e.verschwunden && e.ausgeliehen)
            {
                i.verbleib = Verbleib.AmLager;
            }   // ausgeliehen
            else if (!e.verkauft && e.verschwunden && !e.ausgeliehen)
            {
                i.verbleib = Verbleib.Verschwunden;
            }   //verschwunden
            else if (!e.verkauft && !e.verschwunden && !e.ausgeliehen)
            {
                i.verbleib = Verbleib.Verkauft;
            }   //verkauft
            else
            {
                // Katastrophenstatus hier
                i.verbleib = Verbleib.KeinScanMhr;
            }
        }
        /// <summary>
        /// Reads a group. Jahrgang and Fach carry only names. Schulart is the school type's
        /// ToString text, and null when none is set. Members are not copied into the view.
        /// </summary>
        public static Entities.Gruppe MapGruppe(est_Gruppe item)
        {
            return new Entities.Gruppe
            {
                Id = item.id.ToString(),
                Bezeichnung = item.bezeichnung,
                Schulart = item.schulart?.ToString(),
                Fach = item.fach?.bezeichnung,
                Jahrgang = item.jahrgang?.bezeichnung
            };
        }
        /// <summary>
        /// The ID is 0 when the view ID is not numeric. Personen must not be null, or the loop
        /// throws.
        /// </summary>
        public static est_Gruppe MapGruppe(Entities.Gruppe item)
        {
            // Always builds a new entity, so an existing group cannot be updated in place through
            // this method.
            est_Gruppe gr = new est_Gruppe();
            int id = 0;
            // A non-numeric Id gives 0, just as in MapFach and MapSchulart.
            _ = int.TryParse(item.Id, out id);
            gr.id = id;
            gr.bezeichnung = item.Bezeichnung;
            gr.schulart = item.Schulart;
            // Each member becomes a new membership row holding only the person ID and type.
            foreach (Entities.Person tmp in item.Personen)
            {
                gr.personen.Add(MapPerson(tmp));
            }
            // This always assigns a Jahrgang. A null or unknown name produces a new, unsaved
            // est_Jahrgang.
            gr.jahrgang = MapJahrGangDB(item.Jahrgang);
            return gr;
        }

        /// <summary>
        /// Copies API classes into view classes. A null list throws when the loop starts. The
        /// result is typed as MetaKlasse, and each element is an Entities.Klasse.
        /// </summary>
        public static List<Entities.MetaKlasse> MapApiKlassen(List<ASVApiClient.Klasse> myKlassen)
        {
            List<Entities.MetaKlasse> tmpList = new List<Entities.MetaKlasse>();

            foreach (ASVApiClient.Klasse tmp in myKlassen)
            {
                Entities.Klasse k = new Entities.Klasse();
                k.Schulart = tmp.Schulart;
                k.Fach = tmp.Fach;
                k.Bezeichnung = tmp.Bezeichnung;
                k.Id = tmp.Id;
                k.Index = tmp.Index;
                k.Jahrgang = tmp.Jahrgang;
                tmpList.Add(k);
            }
            return tmpList;
        }

        /// <summary>
        /// Each call opens its own context. The entity it returns is no longer tracked by any
        /// context, and the new entity built for an unknown name is not saved here.
        /// </summary>
        private static est_Jahrgang MapJahrGangDB(string nameJahrgang)
        {
            // A new context is opened for each lookup, so mapping many rows costs one query per
            // call.
            using (var context = new ModelDBInventory())
            {
                // Exact match on bezeichnung. When several year groups share a name, the first one
                // the database returns is used.
                est_Jahrgang jahrgangdb = context.BU_Jahrgang.Where(s => s.bezeichnung == nameJahrgang)?.FirstOrDefault();
                if (jahrgangdb == null)
                {
                    return new est_Jahrgang
                    {
                        bezeichnung = nameJahrgang
                    };
                }

                else
                {
                    return jahrgangdb;
                }
            }
        }


        /// <summary>
        /// Same scheme as MapJahrGangDB but for profiles. It is called from the title write mapping
        /// only when a profile name is given.
        /// </summary>
        private static est_Profil MapProfilDB(string nameProfil)
        {
            using (var context = new ModelDBInventory())
            {
                est_Profil tmp = context.BU_Profil.Where(s => s.bezeichnung == nameProfil)?.FirstOrDefault();
                if (tmp == null)
                {
                    return new est_Profil
                    {
                        bezeichnung = nameProfil
                    };
                }

                else
                {
                    return tmp;
                }
            }
        }

        /// <summary>
        /// The numeric key becomes text. esa must not be null.
        /// </summary>
        public static Entities.Fach MapFach(est_Fach esa)
        {
            return new Entities.Fach { Bezeichnung = esa.bezeichnung, Id = esa.id.ToString() };
        }
        /// <summary>
        /// Always builds a new subject entity. A non-numeric Id gives 0.
        /// </summary>
        public static est_Fach MapFach(Entities.Fach sa)
        {
            est_Fach fa = new est_Fach();
            fa.bezeichnung = sa.Bezeichnung;
            int id = 0;
            // sa.Id is read with ToString, so a null Id throws before TryParse is reached.
            _ = int.TryParse(sa.Id.ToString(), out id);
            fa.id = id;
            return fa;
        }
        /// <summary>
        /// Copies sort order, name and key, with the key as text.
        /// </summary>
        public static Entities.Schulart MapSchulart(est_Schulart esa)
        {
            return new Entities.Schulart { sort = esa.sort, Bezeichnung = esa.bezeichnung, Id = esa.id.ToString() };
        }
        /// <summary>
        /// Always builds a new entity. A non-numeric Id gives 0, and a null Id throws at ToString.
        /// </summary>
        public static est_Schulart MapSchulart(Entities.Schulart sa)
        {
            est_Schulart sc = new est_Schulart();
            sc.sort = sa.sort;
            sc.bezeichnung = sa.Bezeichnung;
            int id = 0;
            _ = int.TryParse(sa.Id.ToString(), out id);
            sc.id = id;
            return sc;
        }

        /// <summary>
        /// Builds one group membership row. Neither the group nor any other person data is set
        /// here.
        /// </summary>
        public static EFEntities.est_Gruppe_Personen MapPerson(Entities.Person tmp)
        {
            return new est_Gruppe_Personen
            {
                personid = tmp.Id,
                personArt = tmp.personArt
            };
        }

        /// <summary>
        /// Reads a pupil from the SVP tables. Religion is looked up through MapKonfess, which
        /// queries only when the host program is ASV. A null birthday becomes localDBMinVal through
        /// MapGebdat.
        /// </summary>
        public static Entities.Schueler MapPerson(EFEntities.SVPSchueler sch)
        {
            Entities.Schueler sp = new Entities.Schueler
            {
                Name = sch.name,
                Id = sch.id.ToString(),
                Vorname = sch.vorname,
                Strasse = sch.strasse,
                Ort = sch.ort,
                PLZ = sch.plz,
                KonfessKnz = MapKonfess(sch.religion_id),
                GebDat = MapGebdat(sch.geburtstag),
                HausNr = sch.hausnr,
                Geschlecht = MapGeschlechtSVP(sch.geschlecht)
            };
            return sp;
        }

        /// <summary>
        /// Copies API persons into view pupils. A null list throws when the loop starts. Every
        /// element is created as a Schueler, whatever kind of person the API sent.
        /// </summary>
        internal static List<Entities.Person> MapApiSchueler(List<ASVApiClient.Person> myKlassen)
        {
            List<Entities.Person> tmpList = new List<Entities.Person>();

            foreach (var tmp in myKlassen)
            {
                Entities.Schueler k = new Entities.Schueler();
                k.Name = tmp.Name;
                k.Vorname = tmp.Vorname;
                k.Strasse = tmp.Strasse;
                k.Ort = tmp.Ort;
                k.PLZ = tmp.PLZ;
                k.HausNr = tmp.HausNr;
                k.eMail = tmp.eMail;
                k.Id = tmp.Id;
                k.Index = tmp.Index;
                k.GebDat = tmp.GebDat;
                k.Telefon = tmp.Telefon;
                tmpList.Add(k);
            }
            return tmpList;
        }

        /// <summary>
        /// Reads a pupil from the SI tables. The religion key/value is built directly from the
        /// row's abbreviation and ID, with no lookup.
        /// </summary>
        public static Entities.Schueler MapPerson(EFEntities.SISchueler sch)
        {
            Entities.Schueler res = new Entities.Schueler
            {
                Name = sch.Name,
                Id = sch.id.ToString(),
                Vorname = sch.Vorname,
                Strasse = sch.Strasse,
                HausNr = sch.Hausnr,
                Ort = sch.OrtAbk,
                PLZ = sch.PLZ,
                GebDat = MapGebdat(sch.Geburtsdatum),
                Geschlecht = MapGeschlechtSchild(sch.Geschlecht),
                eMail = sch.SchulEmail,

                Telefon = sch.Telefon,
                KonfessKnz = new Entities.ListeMapKeyValue()
                {
                    Bezeichnung = sch.ReligionAbk,
                    Id = sch.Religion_Id.ToString()
                },
                ReliHJ1 = "test",
                AusweisNr = sch.Ausweisnummer
            };
            // The school address is preferred, and the private email fills in only when the school
            // one is null or empty.
            if (string.IsNullOrEmpty(res.eMail))
                res.eMail = sch.EMail;
            return res;
        }

        /// <summary>
        /// Only "3" gives männlich. Every other value, including null, gives weiblich.
        /// </summary>
        private static string MapGeschlechtSchild(string geschlecht)
        {
            if (geschlecht == "4") return "weiblich";
            else if (geschlecht == "3") return "männlich";
            return "weiblich";
        }

        /// <summary>
        /// Null, 4 and every value other than 3 give weiblich. Only 3 gives männlich.
        /// </summary>
        private static string MapGeschlechtSchild(int? geschlecht)
        {
            if (!geschlecht.HasValue) return "weiblich";
            if (geschlecht.Value == 4) return "weiblich";
            else if (geschlecht.Value == 3) return "männlich";
            return "weiblich";
        }

        /// <summary>
        /// Reads a pupil from the SA tables, which the import overload below fills. Only the first
        /// guardian's names are used, and only the first phone and email fields.
        /// </summary>
        public static Entities.Schueler MapPerson(EFEntities.SASchueler sch)
        {
            Entities.Schueler sp = new Entities.Schueler
            {
                Name = sch.name,
                Id = sch.id.ToString(),
                Vorname = sch.vorname,
                Strasse = sch.strasse,
                HausNr = sch.hausnr,
                Ort = sch.ort,
                PLZ = sch.plz,
                KonfessKnz = MapKonfess(sch.religion_id),
                GebDat = MapGebdat(sch.geburtstag),
                Geschlecht = MapGeschlechtSVP(sch.geschlecht),
                ErzNachnamen = sch.Erz1Nachname,
                ErzVornamen = sch.Erz1Vorname,
                Bibliotheksnummer = sch.bibliotheksnummer,
                Ortsteil = sch.ortsteil,
                Telefon = sch.telefon1,
                eMail = sch.email1
            };
            return sp;
        }

        /// <summary>
        /// When several alias columns are present, the later one wins. For example, "asvschid"
        /// overrides "BARCODE", which overrides "id". Errors are logged and the partly filled
        /// entity is still returned.
        /// </summary>
        public static EFEntities.SASchueler MapPerson(DataRow dr)
        {
            // Returns a new entity even when the row is empty. In that case every string field
            // stays unset and geburtstag is DateTime.Now.
            EFEntities.SASchueler sch = new EFEntities.SASchueler();
            //Personeninformationen
            try
            {
                // Each alias pair is checked in order, and the upper-case import column wins when
                // both exist. Example: a row with "Name" and "ZUNAME_S" takes the name from
                // "ZUNAME_S".
                if (dr.Table.Columns.Contains("Name"))
                    sch.name = dr["Name"].ToString();
                if (dr.Table.Columns.Contains("ZUNAME_S"))
                    sch.name = dr["ZUNAME_S"].ToString();
                if (dr.Table.Columns.Contains("Vorname"))
                    sch.vorname = dr["Vorname"].ToString();
                if (dr.Table.Columns.Contains("VORNAME_S"))
                    sch.vorname = dr["VORNAME_S"].ToString();
                if (dr.Table.Columns.Contains("id"))
                    sch.id = dr["id"].ToString();
                if (dr.Table.Columns.Contains("BARCODE"))
                    sch.id = dr["BARCODE"].ToString();
                if (dr.Table.Columns.Contains("asvschid"))
                    sch.id = dr["asvschid"].ToString();
                // The sex text goes through MapGeschlechtSVP, so any value it does not list, such
                // as "M" or "male", is stored as weiblich.
                if (dr.Table.Columns.Contains("Geschlecht"))
                    sch.geschlecht = MapGeschlechtSVP(dr["Geschlecht"].ToString());
                if (dr.Table.Columns.Contains("ausweisnr"))
                    sch.ausweisnr = dr["ausweisnr"].ToString();
                // "email1" overrides "email", and below, "telefon1" overrides "telefon".
                if (dr.Table.Columns.Contains("email"))
                    sch.email1 = dr["email"].ToString();
                if (dr.Table.Columns.Contains("email1"))
                    sch.email1 = dr["email1"].ToString();
                if (dr.Table.Columns.Contains("telefon"))
                    sch.telefon1 = dr["telefon"].ToString();
                if (dr.Table.Columns.Contains("telefon1"))
                    sch.telefon1 = dr["telefon1"].ToString();
                if (dr.Table.Columns.Contains("ErzNachname"))
                    sch.Erz1Nachname = dr["ErzNachname"].ToString();
                if (dr.Table.Columns.Contains("ErzVorname"))
                    sch.Erz1Vorname = dr["ErzVorname"].ToString();
                if (dr.Table.Columns.Contains("Wohnort"))
                    sch.ort = dr["Wohnort"].ToString();
                if (dr.Table.Columns.Contains("PLZ"))
                    sch.plz = dr["PLZ"].ToString();
                if (dr.Table.Columns.Contains("HausNr"))
                    sch.hausnr = dr["HausNr"].ToString();
                if (dr.Table.Columns.Contains("Strasse"))
                    sch.strasse = dr["Strasse"].ToString();
                if (dr.Table.Columns.Contains("bibnr"))
                    sch.bibliotheksnummer = dr["bibnr"].ToString();
                if (dr.Table.Columns.Contains("ortsteil"))
                    sch.ortsteil = dr["ortsteil"].ToString();
                // If the birth date is missing or unparseable, it becomes the current time, not
                // 1900-01-01.
                sch.geburtstag = DateTime.Now;
                if (dr.Table.Columns.Contains("Geburtsdatum"))
                {
                    if (DateTime.TryParse(dr["Geburtsdatum"].ToString(), out DateTime gebdatValid))
                        sch.geburtstag = gebdatValid;
                }
            }
            catch (Exception ex)
            {
                // An exception stops filling at the failing column. Fields read before it are
                // kept, and geburtstag may still be unset if the failure came earlier.
                log.Error(ex);
            }
            return sch;
        }
        private static Entities.ListeMapKeyValue MapKonfess(int? v)
        {
            // Null gives null. An ID that cannot be resolved, or a host program other than ASV,
            // gives an empty key/value object rather than null.
            if (!v.HasValue) return null;
            // This object is returned as is when no matching value is found, so callers get a
            // key/value with null fields, not null.
            Entities.ListeMapKeyValue tmp = new Entities.ListeMapKeyValue();

            // The host program is checked on every call. For hosts other than ASV, no query runs.
            if (InventoryBibliothek.ConfigurationDatabase.GetSVPrg() == InventoryBibliothek.helpers.HostProgramm.ASV)
            {
                using (ModelDBSVP context = new ModelDBSVP())
                {
                    // Looks the religion ID up in the value list of the SVP database. The first
                    // match supplies the long text.
                    EFEntities.SVPwerteliste value = context.DBwerteliste.Where(s => s.id == v)?.FirstOrDefault();
                    if (value != null)
                    {
                        tmp = new Entities.ListeMapKeyValue()
                        {
                            Bezeichnung = value.wl_lang_bezeichnung,
                            Id = v.ToString(),
                        };
                    }
                }
            }
            return tmp;
        }

        /// <summary>
        /// Copies API schools. A null list throws when the loop starts. Dienststellenname receives
        /// the same text as Bezeichnung.
        /// </summary>
        public static List<InventoryBibliothek.Schule> MapApiSchulen(List<ASVApiClient.Schule> mySchulen)
        {
            List<InventoryBibliothek.Schule> tmpList = new List<InventoryBibliothek.Schule>();

            foreach (var tmp in mySchulen)
            {
                var k = new InventoryBibliothek.Schule();
                k.Id = tmp.Id;
                k.SchuljahrID = tmp.SchuljahrID;
                k.wl_schulart_asv_id = tmp.wl_schulart_asv_id;
                k.Bezeichnung = tmp.Bezeichnung;
                k.Dienststellenname = tmp.Bezeichnung;
                tmpList.Add(k);
            }
            return tmpList;
        }

        private static DateTime MapGebdat(DateTime? geburtstag)
        {
            if (!geburtstag.HasValue) return localDBMinVal;
            // The copy through Ticks drops the DateTimeKind, so the result is always Unspecified.
            return new DateTime(geburtstag.Value.Ticks);
        }

        /// <summary>
        /// Builds a trainee entity for saving. MapGeschlecht parses the view's sex text as a
        /// Geschlecht name, so any text that is not a member name throws, while null or empty give
        /// X.
        /// </summary>
        internal static EFEntities.est_praktikant MapPerson(Entities.Praktikant item)
        {
            EFEntities.est_praktikant prakt = new est_praktikant
            {

                name = item.Name,
                vorname = item.Vorname,
                geschlecht = MapGeschlecht(item.Geschlecht),
                strasse = item.Strasse,
                hausnummer = item.HausNr,
                ort = item.Ort,
                plz = item.PLZ,
                telefon = item.Telefon,
                email = item.eMail

            };

            // Dates before 1900-01-01 are raised to that minimum.
            if (item.GebDat.Ticks < localDBMinVal.Ticks)
                prakt.geburtstag = localDBMinVal;
            else
                prakt.geburtstag = item.GebDat;
            // The creation date follows the same minimum rule as the birth date. Example: a
            // default DateTime has fewer ticks than localDBMinVal and is stored as localDBMinVal.
            if (item.Datum_Anlage.Ticks < localDBMinVal.Ticks)
                prakt.anlagedatum = localDBMinVal;
            else
                prakt.anlagedatum = item.Datum_Anlage;
            // Languages and religions are copied as the view holds them, with no lookup.
            prakt.sprache1 = item.Sprache1;
            prakt.sprache2 = item.Sprache2;
            prakt.sprache3 = item.Sprache3;
            prakt.religion1 = item.ReliHJ1;
            prakt.religion2 = item.ReliHJ2;
            // The ID "-1" marks a new trainee and gets a generated "PR" ID.
            if (item.Id == "-1")
            {
                // Each generation runs its own query loop. Any other Id, including an empty one,
                // is kept as it is.
                prakt.id = GeneratePraktikantenID();
            }
            else
            {
                prakt.id = item.Id;
            }


            return prakt;

        }

        /// <summary>
        /// Copies API school years. Unlike the other API mappers, a null list gives an empty
        /// result.
        /// </summary>
        public static List<InventoryBibliothek.Schuljahr> MapApiSchuljahre(List<ASVApiClient.Schuljahr> mySchuljahre)
        {
            List<InventoryBibliothek.Schuljahr> tmpList = new List<InventoryBibliothek.Schuljahr>();

            if (mySchuljahre != null)
                foreach (var tmp in mySchuljahre)
                {
                    InventoryBibliothek.Schuljahr k = new InventoryBibliothek.Schuljahr();
                    // The same source value fills both fields, once as its own type and once as
                    // text.
                    k.SchuleSchuljahrId = tmp.SchuljahrId;
                    k.SchuljahrId = tmp.SchuljahrId.ToString();
                    k.Bezeichnung = tmp.Bezeichnung;
                    k.Id = tmp.Id;
                    tmpList.Add(k);
                }
            return tmpList;
        }

        /// <summary>
        /// Reads a trainee for the view. A null row gives a placeholder trainee with "unbek." names
        /// and nothing else set.
        /// </summary>
        internal static Entities.Praktikant MapPerson(EFEntities.est_praktikant item)
        {
            if (item == null)
            {
                return new Entities.Praktikant { Vorname = "unbek.", Name = "unbek." };
            }
            // KlassenKZ is fixed to "Praktikant", and reminders are always off for trainees.
            // hasChanges is reset last in the initializer.
            Entities.Praktikant prakt = new Entities.Praktikant
            {

                Name = item.name,
                Id = item.id?.ToString(),
                Vorname = item.vorname,
                KlassenKZ = "Praktikant",
                Geschlecht = InventoryBibliothek.helpers.MapGeschlechtWaufWeiblich(item.geschlecht.ToString()),
                isMahnwesen = false,
                Strasse = item.strasse,
                GebDat = item.geburtstag,
                eMail = item.email,
                Datum_Anlage = item.anlagedatum,
                HausNr = item.hausnummer?.ToString(),
                Ort = item.ort?.ToString(),
                PLZ = item.plz?.ToString(),
                Telefon = item.telefon?.ToString(),
                Sprache1 = item.sprache1,
                Sprache2 = item.sprache2,
                Sprache3 = item.sprache3,
                ReliHJ1 = item.religion1,
                ReliHJ2 = item.religion2,
                hasChanges = false
            };



            return prakt;

        }

        /// <summary>
        /// Reads a teacher from the SVP tables. Sex goes through MapGeschlechtSVP, so any value it
        /// does not list becomes weiblich.
        /// </summary>
        public static Entities.Lehrer MapPerson(EFEntities.SVPLehrer leh)
        {
            Entities.Lehrer res = new Entities.Lehrer
            {
                Name = leh.name,
                Id = leh.id.ToString(),
                Vorname = leh.vorname,
                Strasse = leh.strasse,
                Ort = leh.ort,
                PLZ = leh.plz,
                eMail = leh.email1,
                Telefon = leh.telefon1,
                Geschlecht = MapGeschlechtSVP(leh.geschlecht)
            }; 
            return res;
        }

        /// <summary>
        /// Reads a teacher from the ASV tables. With the ASVBL host, it runs extra queries for the
        /// address and for each communication entry.
        /// </summary>
        public static Entities.Lehrer MapPerson(EFEntities.ASVLehrer leh)
        {
            Entities.Lehrer res = new Entities.Lehrer
            {
                Name = leh.familienname,
                Vorname = leh.vornamen,
                Id = leh.id,
                GebDat = leh.geburtsdatum,
                Geschlecht = InventoryBibliothek.helpers.MapGeschlechtWaufWeiblich(leh.wl_geschlecht_id)
            }; 
            // Address and contact data are only loaded for the ASVBL host. For other hosts, these
            // fields stay null.
            if(InventoryBibliothek.ConfigurationDatabase.GetSVPrg() == InventoryBibliothek.helpers.HostProgramm.ASVBL)
            {
                using(var context = new ModelDBASV())
                {
                    // If several address rows match, each overwrites the last, so the last row
                    // read wins.
                    var anschrift = context.DbAnschrift.Where(a => a.id == leh.anschrift_id).ToList();
                    foreach (var tmp in anschrift)
                    {
                        res.Ort = tmp.ortsbezeichnung;
                        res.PLZ = tmp.postleitzahl;
                        res.Strasse = tmp.strasse;
                        res.HausNr = tmp.nummer;
                    }
                    // Each link row triggers its own query for the communication entries, so the
                    // query count grows with the number of contacts.
                    var leh_kom = context.Dblehrer_kommunikation.Where(s => s.lehrer_stamm_id == leh.id).ToList();
                    foreach (var tmp in leh_kom)
                    {
                       var kom = context.DbKommunikation.Where(s=> s.id == tmp.kommunikation_id).ToList();
                        foreach(var tmp2 in kom)
                        {
                            // Types "2087_1" and "2087_2" both write Telefon, so the last matching
                            // row read wins.
                            switch (tmp2.wl_kommunikationstyp_id)
                            {
                                case "2087_1":
                                    res.Telefon = tmp2.kommunikationsadresse;
                                    break;
                                case "2087_7":
                                    res.eMail = tmp2.kommunikationsadresse;
                                    break;
                                case "2087_2":
                                    res.Telefon = tmp2.kommunikationsadresse;
                                    break;
                                default:break;
                            }
                        }
                    }
                }
            }

            return res;
        }

        /// <summary>
        /// Reads a teacher from the SA tables, which MapPersonLehrer fills. The fields are copied
        /// one to one.
        /// </summary>
        public static Entities.Lehrer MapPerson(EFEntities.SALehrer leh)
        {
            Entities.Lehrer res = new Entities.Lehrer
            {
                Name = leh.name,
                Id = leh.id,
                Vorname = leh.vorname,
                Geschlecht = InventoryBibliothek.helpers.MapGeschlechtWaufWeiblich(leh.geschlecht),
                eMail = leh.email1,
                Strasse = leh.strasse,
                HausNr = leh.hausnr,
                PLZ = leh.plz,
                Ort = leh.ort,
                Telefon = leh.telefon1,
                GebDat = leh.gebdat
            }; 
            return res;
        }

        /// <summary>
        /// Reads a teacher from the SI tables. The sex code goes through the int overload of
        /// MapGeschlechtSchild.
        /// </summary>
        internal static Entities.Lehrer MapPerson(EFEntities.SILehrer leh)
        {
            Entities.Lehrer res = new Entities.Lehrer
            {
                Name = leh.Nachname,
                Id = leh.id.ToString(),
                Vorname = leh.Vorname,
                Kuerzel = leh.Kuerzel,
                GebDat = MapGebdat(leh.Geburtsdatum),
                Geschlecht = MapGeschlechtSchild(leh.Geschlecht),
                Strasse = leh.Strasse,
                PLZ = leh.PLZ,
                Telefon = leh.Tel,
                eMail = leh.EMailDienstlich
            }; 
            // The official email is preferred, and the private one fills in only when it is empty.
            if (string.IsNullOrEmpty(res.eMail))
                res.eMail = leh.EMail;
           // Every SI teacher gets the same fixed key/value here rather than one read from the
           // row.
           res.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = "", Id = "999" };
            return res;
        }

        /// <summary>
        /// Builds a teacher entity from an import row. Missing columns leave fields unset, except
        /// gebdat, which defaults to localDBMinVal.
        /// </summary>
        public static EFEntities.SALehrer MapPersonLehrer(DataRow dr)
        {
            EFEntities.SALehrer sch = new EFEntities.SALehrer();
            if (dr.Table.Columns.Contains("Name"))
                sch.name = dr["Name"].ToString();
            if (dr.Table.Columns.Contains("id"))
                sch.id = dr["id"].ToString();
            if (dr.Table.Columns.Contains("Vorname"))
                sch.vorname = dr["Vorname"].ToString();
            // "Vornamen" overrides "Vorname" when both columns exist.
            if (dr.Table.Columns.Contains("Vornamen"))
                sch.vorname = dr["Vornamen"].ToString();
            if (dr.Table.Columns.Contains("Geschlecht"))
                sch.geschlecht = MapGeschlechtSVP(dr["Geschlecht"].ToString());
            if (dr.Table.Columns.Contains("strasse"))
                sch.strasse = dr["strasse"].ToString();
            sch.gebdat = localDBMinVal;
            if (dr.Table.Columns.Contains("gebdat"))
            {
                try
                {
                    // The result of TryParse is ignored. A failed parse yields DateTime.MinValue,
                    // which the comparison below rejects.
                    DateTime.TryParse(dr["gebdat"].ToString(), out DateTime gdat);
                    // Example: an empty cell fails to parse, gdat is DateTime.MinValue, the test
                    // fails and gebdat stays localDBMinVal. Only dates later than that minimum are
                    // taken.
                    if (gdat > localDBMinVal)
                        sch.gebdat = gdat;
                }
                catch (Exception)
                {
                    sch.gebdat = localDBMinVal;
                }
            }
            if (dr.Table.Columns.Contains("ort"))
                sch.ort = dr["ort"].ToString();
            if (dr.Table.Columns.Contains("telefon"))
                sch.telefon1 = dr["telefon"].ToString();
            if (dr.Table.Columns.Contains("email"))
                sch.email1 = dr["email"].ToString();
            if (dr.Table.Columns.Contains("hausnr"))
                sch.hausnr = dr["hausnr"].ToString();
            if (dr.Table.Columns.Contains("plz"))
                sch.plz = dr["plz"].ToString();


            return sch;
        }

        /// <summary>
        /// Reads a pupil from the ASV tables. A null row gives an empty Schueler. Address, contact,
        /// religion, languages and entry and exit data are loaded only for the ASVBL host.
        /// </summary>
        public static Entities.Schueler MapPerson(EFEntities.ASVSchueler sch)
        {
            Entities.Schueler res = new Entities.Schueler();
            if (sch != null)
            {
                res.Name = sch.familienname;
                res.Id = sch.id;
                res.Vorname = sch.rufname;
                res.ASVSchuelernummer = sch.schuelernummer;
                res.GebDat = sch.geburtsdatum;
                res.Geschlecht = InventoryBibliothek.helpers.MapGeschlechtWaufWeiblich(sch.wl_geschlecht_id);
                // For the ASV host, the empty branch below means only the basic fields above are
                // filled.
                if (InventoryBibliothek.ConfigurationDatabase.GetSVPrg() == InventoryBibliothek.helpers.HostProgramm.ASVBL)
                {
                    // A failure in any step skips the steps after it, including the entry and exit
                    // dates, but keeps what was already filled.
                    try
                    {
                        // One context is shared by all four loaders, so they read a consistent set
                        // but run many small queries.
                        using (var context = new ModelDBASV())
                        {
                            LogicAnschrift(sch, res, context);
                            LogicKommunikation(sch, res, context);
                            LogicReligion(sch, res, context);
                            LogicSprachfolge(sch, res, context);
                        }
                        // Dates before the year 2000 are treated as missing and become 1900-01-01.
                        if (!sch.austrittsdatum.HasValue)
                            res.austrittsdatum = localDBMinVal;
                        else if (sch.austrittsdatum.Value.Year < 2000)
                            res.austrittsdatum = localDBMinVal;
                        else res.austrittsdatum = sch.austrittsdatum.Value;

                        if (!sch.eintrittsdatum.HasValue)
                            res.eintrittsdatum = localDBMinVal;
                        else if (sch.eintrittsdatum.Value.Year < 2000)
                            res.eintrittsdatum = localDBMinVal;
                        else res.eintrittsdatum = sch.eintrittsdatum.Value;

                        // The entry remark is copied unchanged, including null.
                        res.eintrittsbemerkung = sch.eintrittsbemerkung;
                    }
                    catch (Exception ex)
                    {
                        // Exceptions are logged and not rethrown, so callers cannot tell a partly
                        // filled pupil from a complete one.
                        log.Error(ex);
                    }
                }
                else if (InventoryBibliothek.ConfigurationDatabase.GetSVPrg() == InventoryBibliothek.helpers.HostProgramm.ASV)
                {

                }
            }

            return res;
        }

        /// <summary>
        /// Fills up to three foreign languages in sortierung order. Example: two languages A and B
        /// give Sprache1 A, Sprache2 B and Sprache3 "0". With no languages, all three stay as they
        /// were.
        /// </summary>
        private static void LogicSprachfolge(EFEntities.ASVSchueler sch, Entities.Schueler res, ModelDBASV context)
        {
            List<ASVfremdsprache> lstfremdsprachen = context.Dbfremdsprache.Where(s => s.schueler_stamm_id == sch.id).OrderBy(f => f.sortierung).ToList();
            int i = 0;
            foreach (var tmp in lstfremdsprachen)
            {
                // The first language resets Sprache2 and Sprache3 to "0". Languages beyond the
                // third are ignored.
                if (i == 0)
                {
                    res.Sprache1 = tmp.unterrichtsfach_id;
                    res.Sprache2 = 0.ToString();
                    res.Sprache3 = 0.ToString();
                }
                else if (i == 1)
                {
                    res.Sprache2 = tmp.unterrichtsfach_id;
                }
                else if (i == 2)
                {
                    res.Sprache3 = tmp.unterrichtsfach_id;
                }
                i++;
            }
        }

        /// <summary>
        /// Loads the religion key/value and the religion choices for both half years. A missing
        /// value leaves the matching field unchanged.
        /// </summary>
        private static void LogicReligion(EFEntities.ASVSchueler sch, Entities.Schueler res, ModelDBASV context)
        {
            // The religion key/value uses the short form as text. It is set only when the ID is
            // found.
            var tmpRelig = context.Dbwl_wert.Where(s => s.id == sch.wl_religionszugehoerigkeit_id).FirstOrDefault();
            if (tmpRelig != null)
            {
                var konf = new Entities.ListeMapKeyValue
                {
                    Bezeichnung = tmpRelig.kurzform,
                    Id = tmpRelig.id
                };
                res.KonfessKnz = konf;
            }

            // Only one school-year row is read. Without OrderBy, the database decides which one is
            // used when there are several.
            var schueler_schuljahr = context.Dbschueler_schuljahr.Where(s => s.schueler_stamm_id == sch.id).FirstOrDefault();
            if (schueler_schuljahr != null)
            {
                try
                {
                    // The first and second half-year choices are looked up separately. Only the ID
                    // is stored, not the name.
                    var erstereligion = context.DbWl_religion.Where(s => s.id == schueler_schuljahr.religion_ethik_id)?.FirstOrDefault();
                    if (erstereligion != null)
                    {
                        res.ReliHJ1 = erstereligion.id;
                    }
                    var zweitereligion = context.DbWl_religion.Where(s => s.id == schueler_schuljahr.religion_ethik_2hj_id)?.FirstOrDefault();
                    if (zweitereligion != null)
                    {
                        res.ReliHJ2 = zweitereligion.id;
                    }
                }
                catch (Exception)
                {
                    // An exception sets both half years to "0", even if the first was already
                    // filled.
                    res.ReliHJ1 = 0.ToString();
                    res.ReliHJ2 = 0.ToString();
                }
            }
        }

        /// <summary>
        /// Copies phone and email from the pupil's communication entries. Codes not listed are
        /// ignored, and a later match overwrites an earlier one.
        /// </summary>
        private static void LogicKommunikation(EFEntities.ASVSchueler sch, Entities.Schueler res, ModelDBASV context)
        {
            // One query for the links, then one query for each link.
            var lstSk = context.Dbschueler_kommunikation.Where(s => s.schueler_stamm_id == sch.id).ToList();
            foreach (var tmp in lstSk)
            {
                var komm = context.DbKommunikation.Where(s => s.id == tmp.kommunikation_id).ToList();
                foreach (var k in komm)
                {
                    switch (k.wl_kommunikationstyp_id)
                    {
                        case "2087_1":
                            res.Telefon = k.kommunikationsadresse;
                            break;
                        case "2087_7":
                            res.eMail = k.kommunikationsadresse;
                            break;
                        case "2087_2":
                            res.Telefon = k.kommunikationsadresse;
                            break;
                        default:break;
                    }
                }
            }

        }

        /// <summary>
        /// First the addresses without a person_id are tried, and the first one that has a street
        /// wins. Otherwise each address is copied in turn until one of type "1016_03" is found, so
        /// that type wins, and failing that the last address wins.
        /// </summary>
        private static void LogicAnschrift(EFEntities.ASVSchueler sch, Entities.Schueler res, ModelDBASV context)
        {
            // Loads all address links of the pupil once. Both passes below run over this list.
            var lstsan = context.Dbschueler_anschrift.Where(s => s.schueler_stamm_id == sch.id).ToList();
            // Copies one address into the four address fields together, so the fields always come
            // from the same row.
            void UebernehmeAnschrift(ASVanschrift ans)
            {
                res.Strasse = ans.strasse;
                res.HausNr = ans.nummer;
                res.Ort = ans.ortsbezeichnung;
                res.PLZ = ans.postleitzahl;
            }
            // First pass: only links without a person_id are used.
            foreach (var item in lstsan)
            {
                if (item.person_id == null)
                {
                    var ans = context.DbAnschrift.Where(s => s.id == item.anschrift_id).ToList();
                    foreach (var tmp in ans)
                    {
                        UebernehmeAnschrift(tmp);
                        // The test runs after copying, so an address without a street still
                        // overwrites the fields before the search goes on.
                        if (!string.IsNullOrEmpty(res.Strasse))
                            return;
                    }
                }
            }

            // The second pass runs only when the first found no address with a street. It goes
            // over every link, including those with a person_id.
            bool isBreak = false;
            foreach (var item in lstsan)
            {

                if (isBreak) break;
                var ans = context.DbAnschrift.Where(s => s.id == item.anschrift_id).ToList();
                foreach (var a in ans)
                {
                    if (a.wl_anschriftstyp_id == "1016_03")
                    {
                        UebernehmeAnschrift(a);
                        isBreak = true;
                        break;
                    }

                    // An address of another type is copied too. If no address of type "1016_03"
                    // exists, the last one read stays.
                    UebernehmeAnschrift(a);
                }//wl_anschriftstyp_id 1016_03

            }
        }

        /// <summary>
        /// Builds a reminder entry for a copy. id and buchid must not be null, because ToString is
        /// called on them before Trim. The return date is formatted in the current culture.
        /// </summary>
        internal static Entities.MahnwesenObj MapMahnwesen(est_exemplar item)
        {
            return new Entities.MahnwesenObj
            {
                ExemplarId = item.id.ToString().Trim(),
                RueckgabeAm = item.rueckdatum.ToString(),
                LernmittelID = item.buchid.ToString().Trim(),
                ISBN = item.lernmittel?.isbnnr?.ToString(),
                Titel1 = item.lernmittel?.buchtitel1?.ToString(),
                Titel2 = item.lernmittel?.buchtitel2?.ToString(),
                Preis = item.lernmittel?.schuelerekpreis?.ToString(),
                Bemerkung = item.bemerkungen?.ToString(),
                PersonID = item.personid?.ToString().Trim(),
                PersonArt = item.personart
            };
        }

        /// <summary>
        /// Null and empty both give X. Other text must be a member name, in any case.
        /// </summary>
        public static Geschlecht MapGeschlecht(string geschlecht)
        {
            if (string.IsNullOrEmpty(geschlecht)) return EFEntities.Geschlecht.X;
            // Parsing ignores case. An unknown name throws an ArgumentException.
            return (Geschlecht)Enum.Parse(typeof(EFEntities.Geschlecht), geschlecht, true);
        }

        private static string MapGeschlecht(Geschlecht geschlecht)
        {
            // This returns the name of the enum's underlying type code, not the name of the
            // member.
            return geschlecht.GetTypeCode().ToString();
        }

        /// <summary>
        /// The comparison is case-sensitive. Any value not listed, including null, gives weiblich.
        /// </summary>
        private static string MapGeschlechtSVP(string geschlecht)
        {
            string res = "";
            switch (geschlecht)
            {
                case "m": res = "männlich"; break;
                case "männl.": res = "männlich"; break;
                case "w": res = "weiblich"; break;
                case "weibl.": res = "weiblich"; break;
                case "männlich": res = "männlich"; break;
                default: res = "weiblich"; break;
            }
            return res;
        }
        /// <summary>
        /// Writes the view options into a new options entity. Values are copied as they are, except
        /// that a null OptARZustandVerschlechtern is stored as false. A few members differ in case
        /// between the two types, such as optarautombelegdrucken and optlogikfocuscatcher.
        /// </summary>
        public static est_Optionen MapOptionen(InventoryBibliothek.OptionenObj opt)
        {
            // The timestamp is set when the options are mapped, not when they are saved.
            EFEntities.est_Optionen res = new est_Optionen
            {
                abschLinear = opt.abschLinear,
                abschLaufzeitJahre = opt.abschLaufzeitJahre,
                Email = opt.Email,
                Url = opt.Url,
                Fax = opt.Fax,
                Hausnr = opt.Hausnr,
                mwadPostausgangsserver = opt.mwadPostausgangsserver,
                mwAktivFeature = opt.mwAktivFeature,
                mwEMailtext1 = opt.mwEMailtext1,
                mwEMailtext2 = opt.mwEMailtext2,
                mwEMailtext3 = opt.mwEMailtext3,
                mwEMailtext4 = opt.mwEMailtext4,
                mwMailadresse = opt.mwMailadresse,
                mwPasswort = opt.mwPasswort,
                mwPort = opt.mwPort,
                mwSendEMailBack = opt.mwSendEMailBack,
                mwZustandLManzeigen = opt.mwZustandLManzeigen,
                mwIdLManzeigen = opt.mwIdLManzeigen,
                mwISBNanzeigen = opt.mwISBNanzeigen,
                mwPreisLManzeigen = opt.mwPreisLManzeigen,
                mwPreisMahnung = opt.mwPreisMahnung,
                mwTageMahnung = opt.mwTageMahnung,
                mwTageMail = opt.mwTageMail,
                mwTageRDatZukunft = opt.mwTageRDatZukunft,
                mwAbschreibungVerwenden = opt.mwAbschreibungVerwenden,
                mwRechnungsnummerLfdNr = opt.mwRechnungsnummerLfdNr,
                mwRechnungsnummerPraefix = opt.mwRechnungsnummerPraefix,
                optAddLeadingZeros = opt.optAddLeadingZeros,
                optARDeleteSoldExemplar = opt.optARDeleteSoldExemplar,
                optARJumpLeihnehmer = opt.optARJumpLeihnehmer,
                optARKeepVorgang = opt.optARKeepVorgang,
                optARSetMarkierungInventur = opt.optARSetMarkierungInventur,
                optARTakeLeiheVorgang = opt.optARTakeLeiheVorgang,
                optARTBuchungVerwerfen = opt.optARTBuchungVerwerfen,
                optARZeigeMsgFalscherBesitzer = opt.optARZeigeMsgFalscherBesitzer,
                optARZustandVerschlechtern = opt.OptARZustandVerschlechtern == null ? false : (bool)opt.OptARZustandVerschlechtern,
                optHandyAppActive = opt.optHandyAppActive,
                optLockDBPw = opt.optLockDBPw,
                optLogikLMTausch = opt.optLogikLMTausch,
                optLogOnPasswordAktiv = opt.optLogOnPasswordAktiv,
                optarautombelegdrucken = opt.optARAutomBelegDrucken,
                optSearchForUpdates = opt.optSearchForUpdates,
                optlogikfocuscatcher = opt.optLogikFocusCatcher,
                optShowInfoProtokoll = opt.optShowInfoProtokoll,
                optShowPrivatePersonenData = opt.optShowPrivatePersonenData,
                optSpeicherpfadMapping = opt.optSpeicherpfadMapping,
                Ort = opt.Ort,
                PasswortAnmeldung = opt.PasswortAnmeldung,
                PLZ = opt.PLZ,
                Schulname = opt.Schulname,
                Strasse = opt.Strasse,
                Telefon = opt.Telefon,
                timestamp = DateTime.Now
            };
            return res;
        }
        /// <summary>
        /// opt must not be null. Example: a row with null abschLaufzeitJahre and null
        /// mwRechnungsnummerLfdNr reads as 6 years and 1. Email and Url fall back to fixed texts
        /// when null or empty. The reminder day counts default to 0. OptARZustandVerschlechtern
        /// keeps null.
        /// </summary>
        public static InventoryBibliothek.OptionenObj MapOptionen(EFEntities.est_Optionen opt)
        {
            // Null database values are replaced by the defaults shown here. Most toggles default
            // to true, and the depreciation period defaults to 6 years.
            InventoryBibliothek.OptionenObj res = new InventoryBibliothek.OptionenObj
            {
                abschLinear = opt.abschLinear == null ? true : (bool)opt.abschLinear,
                abschLaufzeitJahre = opt.abschLaufzeitJahre == null ? 6 : (int)opt.abschLaufzeitJahre,
                Email = string.IsNullOrEmpty(opt.Email) ? "info@Elnonix.de" : opt.Email,
                Url = string.IsNullOrEmpty(opt.Url) ? "www.Elnonix.de" : opt.Url,
                Fax = opt.Fax,
                Hausnr = opt.Hausnr,
                mwadPostausgangsserver = opt.mwadPostausgangsserver,
                mwAktivFeature = opt.mwAktivFeature == null ? true : (bool)opt.mwAktivFeature,
                mwEMailtext1 = opt.mwEMailtext1,
                mwEMailtext2 = opt.mwEMailtext2,
                mwEMailtext3 = opt.mwEMailtext3,
                mwEMailtext4 = opt.mwEMailtext4,
                mwMailadresse = opt.mwMailadresse,
                mwPasswort = opt.mwPasswort,
                mwPort = opt.mwPort,
                mwSendEMailBack = opt.mwSendEMailBack,
                mwPreisLManzeigen = opt.mwPreisLManzeigen == null ? true : (bool)opt.mwPreisLManzeigen,
                mwZustandLManzeigen = opt.mwZustandLManzeigen == null ? true : (bool)opt.mwZustandLManzeigen,
                mwIdLManzeigen = opt.mwIdLManzeigen == null ? true : (bool)opt.mwIdLManzeigen,
                mwISBNanzeigen = opt.mwISBNanzeigen == null ? true : (bool)opt.mwISBNanzeigen,
                mwAbschreibungVerwenden = opt.mwAbschreibungVerwenden ?? false,
                mwPreisMahnung = opt.mwPreisMahnung,
                mwTageMahnung = opt.mwTageMahnung == null ? 0 : (int)opt.mwTageMahnung,
                mwTageMail = opt.mwTageMail == null ? 0 : (int)opt.mwTageMail,
                mwTageRDatZukunft = opt.mwTageRDatZukunft == null ? 0 : (int)opt.mwTageRDatZukunft,
                mwRechnungsnummerLfdNr = opt.mwRechnungsnummerLfdNr == null ? 1 : (int)opt.mwRechnungsnummerLfdNr,
                mwRechnungsnummerPraefix = opt.mwRechnungsnummerPraefix,
                optARAutomBelegDrucken = opt.optarautombelegdrucken == null ? false : (bool)opt.optarautombelegdrucken,
                optAddLeadingZeros = opt.optAddLeadingZeros ?? true,
                optARDeleteSoldExemplar = opt.optARDeleteSoldExemplar ?? true,
                optARJumpLeihnehmer = opt.optARJumpLeihnehmer ?? true,
                optARKeepVorgang = opt.optARKeepVorgang ?? true,
                optARSetMarkierungInventur = opt.optARSetMarkierungInventur ?? true,
                optARTakeLeiheVorgang = opt.optARTakeLeiheVorgang ?? true,
                optARTBuchungVerwerfen = opt.optARTBuchungVerwerfen ?? true,
                optARZeigeMsgFalscherBesitzer = opt.optARZeigeMsgFalscherBesitzer ?? true,
                OptARZustandVerschlechtern = opt.optARZustandVerschlechtern,
                optHandyAppActive = opt.optHandyAppActive == null ? true : (bool)opt.optHandyAppActive,
                optLockDBPw = opt.optLockDBPw,
                optLogikLMTausch = opt.optLogikLMTausch == null ? true : (bool)opt.optLogikLMTausch,
                optLogOnPasswordAktiv = opt.optLogOnPasswordAktiv == null ? true : (bool)opt.optLogOnPasswordAktiv,
                optSearchForUpdates = opt.optSearchForUpdates == null ? false : (bool)opt.optSearchForUpdates,
                optLogikFocusCatcher = opt.optlogikfocuscatcher == null ? false : (bool)opt.optlogikfocuscatcher,
                optShowInfoProtokoll = opt.optShowInfoProtokoll == null ? true : (bool)opt.optShowInfoProtokoll,
                optShowPrivatePersonenData = opt.optShowPrivatePersonenData == null ? true : (bool)opt.optShowPrivatePersonenData,
                optSpeicherpfadMapping = opt.optSpeicherpfadMapping,
                Ort = opt.Ort,
                PasswortAnmeldung = opt.PasswortAnmeldung,
                PLZ = opt.PLZ,
                Schulname = opt.Schulname,
                Strasse = opt.Strasse,
                Telefon = opt.Telefon

            };
            return res;
        }

        /// <summary>
        /// Copies a stored document field by field, with no lookups or conversions.
        /// </summary>
        public static Entities.Dokument MapDokument(EFEntities.est_dokumente dok)
        {
            Entities.Dokument res = new Entities.Dokument()
            {
                id = dok.id,
                datumanlage = dok.datumanlage,
                beschreibung = dok.beschreibung,
                dokument = dok.dokument,
                fileending = dok.fileending,
                filename = dok.filename,
                personart = dok.personart,
                personid = dok.personid,
                hashfile = dok.hashfile,
                dokart = dok.dokart
            };
            return res;
        }
        /// <summary>
        /// The inverse of the read overload. It always builds a new entity, so an existing row is
        /// not updated in place here.
        /// </summary>
        public static EFEntities.est_dokumente MapDokument(Entities.Dokument dok)
        {
            EFEntities.est_dokumente res = new EFEntities.est_dokumente()
            {
                id = dok.id,
                datumanlage = dok.datumanlage,
                beschreibung = dok.beschreibung,
                dokument = dok.dokument,
                fileending = dok.fileending,
                filename = dok.filename,
                personart = dok.personart,
                personid = dok.personid,
                hashfile = dok.hashfile,
                dokart = dok.dokart
            };

            return res;
        }
        /// <summary>
        /// Copies one configuration entry field by field.
        /// </summary>
        public static Entities.InvConfigListe MapInvConfigListe(est_config item)
        {
            Entities.InvConfigListe opt = new Entities.InvConfigListe
            {
                ident = item.ident,
                ident2 = item.ident2,
                value = item.value,
                id = item.id,
                identgruppe = item.identgruppe
            };
            return opt;
        }
        /// <summary>
        /// Builds a new configuration entity with the view's id, so the caller decides whether it
        /// is inserted or attached.
        /// </summary>
        public static est_config MapInvConfigListe(Entities.InvConfigListe item)
        {
            EFEntities.est_config tmp = new est_config
            {
                ident = item.ident,
                ident2 = item.ident2,
                value = item.value,
                id = item.id,
                identgruppe = item.identgruppe
            };
            return tmp;

        }

        /// <summary>
        /// Builds a reminder entry from a booking. Titel fills both title lines, and Status is
        /// always ohneBemerkungVorbereitet. The return date is formatted in the current culture.
        /// </summary>
        internal static Entities.MahnwesenObj MapVorgangBuchenObjToVorgang(Entities.VorgangBuchenObj item)
        {
            return new Entities.MahnwesenObj
            {
                ExemplarId = item.IdExemplar,
                LernmittelID = item.IdLernmittel,
                PersonID = item.IdLeihnehmer,
                PersonArt = item.personArt,
                RueckgabeAm = item.RueckgabeAm.ToString(),
                ISBN = item.ISBN,
                Titel1 = item.Titel,
                Titel2 = item.Titel,
                Preis = item.AktuellerPreis,
                Status = EFEntities.StatusMW.ohneBemerkungVorbereitet,
                Bemerkung = item.Bemerkung
            };
        }
    }
}
