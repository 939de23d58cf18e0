/*
 * Static helpers that copy DataRow columns into inventory entities: copies, learning materials,
 * students, teachers and classes. Row shapes differ between queries, so most mappers test
 * Table.Columns.Contains and choose between alternative column names, and several store 1900-01-01
 * when a date is missing. Most mappers end by setting hasChanges to false so that a freshly loaded
 * entity counts as unmodified. Errors go either to the EM of the shared _bdbd or to the class's
 * log4net logger, and most are swallowed, leaving a partly filled entity.
 */
using System;
using System.Data;
using System.Linq;
using System.Reflection;
using Entities;
using EFEntities;
using log4net;
using InventoryBibliothek;

namespace WpfInventory.Common.Services
{
    internal static class mapInventoryObj
    {
        /// <summary>
        /// Must be assigned before mapping. The catch blocks and the null-row branch of
        /// MapLernmittel call its EM.
        /// </summary>
        public static BaseDBData _bdbd;
        /// <summary>
        /// The columns id, buchid, ausgeliehen, BCdruckJN, InventurJN, verkauft, verschwunden,
        /// Zustand, leihschuelerid and leihLehrerid are read outside any try block. A row lacking
        /// any of them therefore throws out of the method, leaving ex partly filled.
        /// </summary>
        public static void MapExemplar(DataRow dr, ref Entities.Exemplar ex)
        {
            //----- Mapping
            ex.IdExemplar = dr["id"].ToString();
            ex.Id = dr["buchid"].ToString();
            ex.ausgeliehen = helpers.charToBool(dr["ausgeliehen"].ToString());
            try
            {
                // A copy that is not lent has no ausleihdatum and keeps its AusleihDatum. An
                // unparsable one throws here, and the BeschaffungsDatum assignments below are then
                // skipped, so that property keeps whatever value ex had before.
                if (!string.IsNullOrEmpty(dr["ausleihdatum"].ToString()))
                    ex.AusleihDatum = Convert.ToDateTime(dr["ausleihdatum"]);
                // The purchase date is named beschdat or, in joined results, bu_indi.beschdat, and
                // an empty value is stored as 1900-01-01. If neither column exists, the indexer
                // throws and the exception is reported by the catch below.
                if (dr.Table.Columns.Contains("beschdat"))
                {
                    if (!string.IsNullOrEmpty(dr["beschdat"].ToString()))
                    {
                        ex.BeschaffungsDatum = Convert.ToDateTime(dr["beschdat"]);
                    }
                    else
                    {
                        ex.BeschaffungsDatum = new DateTime(1900, 01, 01);
                    }
                }
                else
                {
                    if (!string.IsNullOrEmpty(dr["bu_indi.beschdat"].ToString()))
                    {
                        ex.BeschaffungsDatum = Convert.ToDateTime(dr["bu_indi.beschdat"]);
                    }
                    else
                    {
                        ex.BeschaffungsDatum = new DateTime(1900, 01, 01);
                    }
                }
            }
            catch (Exception e)
            {
                _bdbd.EM.ErrorHandlingSilent(e, "mapExemplar1:");
            }

            try
            {
                // Uses TryParse rather than Convert, so an empty, DBNull or unparsable RueckDatum
                // becomes 1900-01-01 instead of throwing. A row without the column gets the same
                // date.
                if (dr.Table.Columns.Contains("RueckDatum"))
                {
                    if (DateTime.TryParse(dr["RueckDatum"].ToString(), out DateTime dtRueckDatum))
                    {
                        ex.RueckgabeDatum = dtRueckDatum;
                    }
                    else
                    {
                        ex.RueckgabeDatum = new DateTime(1900, 01, 01);
                    }
                }
                else
                {
                    ex.RueckgabeDatum = new DateTime(1900, 01, 01);
                }
            }
            catch (Exception e)
            {
                _bdbd.EM.ErrorHandlingSilent(e, "mapExemplar2:");
            }
            ex.BCdruckJN = helpers.charToBool(dr["BCdruckJN"].ToString());
            ex.InventurJN = helpers.charToBool(dr["InventurJN"].ToString());
            ex.verkauft = helpers.charToBool(dr["verkauft"].ToString());
            ex.verschwunden = helpers.charToBool(dr["verschwunden"].ToString());
            ex.Zustand = helpers.ConvertStringZuZustand(dr["Zustand"].ToString());
            if (dr.Table.Columns.Contains("buchtitel1"))
            {
                ex.Bezeichnung = dr["buchtitel1"].ToString();
            }

            // Both ids blank means the copy is not lent. A blank student id with a teacher id
            // means a teacher borrower. Otherwise the student id wins, even when a teacher id is
            // also present.
            if (string.IsNullOrEmpty(dr["leihschuelerid"].ToString().Trim()) && string.IsNullOrEmpty(dr["leihLehrerid"].ToString().Trim()))
            {
                ex.IdLeihnehmer = string.Empty;
                ex.isLeiheSchueler = false;
                ex.personArt = PersonArt.none;
            }
            else if (string.IsNullOrEmpty(dr["leihschuelerid"].ToString().Trim()))
            {
                ex.IdLeihnehmer = dr["leihlehrerid"].ToString().Trim();
                ex.isLeiheSchueler = false;
                ex.personArt = PersonArt.Lehrer;
            }
            else
            {
                ex.IdLeihnehmer = dr["leihschuelerid"].ToString().Trim();
                ex.isLeiheSchueler = true;
                ex.personArt = PersonArt.Schueler;
                // A non-numeric id leaves idasLong at 0, so the borrower stays Schueler. Ids of
                // 900000000 and above are classed as Praktikant, e.g. 900000001 but not 899999999.
                long.TryParse(ex.IdLeihnehmer, out long idasLong);
                if(idasLong >= 900000000)
                {
                    ex.personArt = PersonArt.Praktikant;
                }
            }
            // Reset last so that the freshly mapped copy counts as unmodified.
            ex.hasChanges = false;
        }

        /// <summary>
        /// Reads Id, Titel1 and Titel2 by position (columns 0, 2 and 3) and ISBN by name, so the
        /// feeding query must keep that column order. A null row leaves lm untouched, including
        /// hasChanges, and only writes an info message.
        /// </summary>
        public static void MapLernmittel(DataRow dr, ref Entities.Lernmittel lm)
        {
            //----- Mapping
            if (dr != null)
            {
                lm.Id = dr.ItemArray[0].ToString();
                lm.Titel1 = dr.ItemArray[2].ToString();
                lm.Titel2 = dr.ItemArray[3].ToString();
                lm.ISBN = dr["isbnnr"].ToString();
                lm.hasChanges = false;
            }
            else
            {
                _bdbd.EM.InfoHandlingSilent("mapExemplar:MapLernmittel:Lernmittel existiert nicht!");
            }

        }

        /// <summary>
        /// Builds a new Lernmittel from a full book row; every column read before ORT_ID is
        /// required. Fach and Schulart are new objects that carry only a Bezeichnung and no id.
        /// ORT_ID and PROFIL_ID are optional. When present, each is matched by string id against
        /// the supplied list, and an unmatched id leaves aktOrt or ProfilLM null. The lists are
        /// only read when their column exists, so either may be null for rows without that column.
        /// </summary>
        public static Entities.Lernmittel MapLernmittelFromDataRow(DataRow item, System.Collections.Generic.List<Entities.Ort> listOrte, System.Collections.Generic.List<Entities.Profil> listProfil)
        {
            Entities.Lernmittel lm = new Entities.Lernmittel();
            lm.Id = item["buchid"].ToString();
            lm.Titel1 = item["buchtitel1"].ToString();
            lm.Titel2 = item["buchtitel2"].ToString();
            lm.ISBN = item["isbnnr"].ToString();
            lm.Autor = item["autoren"].ToString();
            lm.Herausgeber = item["herausgeber"].ToString();
            lm.Verlag = item["herausgeber"].ToString();
            lm.BestellNr = item["verlagsbestnr"].ToString();
            lm.aktFach = new Entities.Fach() { Bezeichnung = item["fach"].ToString() };
            lm.aktSchulart = new Entities.Schulart() { Bezeichnung = item["SchulartKZ"].ToString() };
            lm.Auflage = item["auflage"].ToString();
            lm.Jahrgang = item["jahrgang"].ToString();
            lm.JahrgangAb = item["jahrgang_ab"].ToString().Trim();
            lm.JahrgangBis = item["jahrgang_bis"].ToString().Trim();
            lm.PreisListe = item["listenpreis"].ToString();
            lm.PreisSchule = item["schulekpreis"].ToString();
            lm.PreisSchueler = item["schuelerekpreis"].ToString();
            lm.Bemerkung = item["bemerkungen"].ToString();
            lm.MindestbestellMenge = item["Mindestbestand"].ToString();
            if (item.Table.Columns.Contains("ORT_ID"))
            {
                lm.aktOrt = listOrte.Where(s => s.Id == item["ORT_ID"].ToString()).FirstOrDefault();
            }

            if (item.Table.Columns.Contains("PROFIL_ID"))
            {
                lm.ProfilLM = listProfil.Where(s => s.Id == item["PROFIL_ID"].ToString()).FirstOrDefault();
            }
            try
            {
                // An empty or unparsable beschdat leaves DatumEingang at its default. A missing
                // beschdat column throws, and the empty catch absorbs that.
                if (DateTime.TryParse(item["beschdat"].ToString(), out DateTime dBeschdat))
                {
                    lm.DatumEingang = dBeschdat;
                }
            }
            catch (Exception e)
            {

            }

            // nLongLast starts at 0. A missing LongLast column throws inside the try, and the
            // swallowed exception leaves the value at 0. An unparsable value also gives 0, because
            // TryParse writes 0 on failure.
            int.TryParse("0", out int nLongLast);
            try
            {
                int.TryParse(item["LongLast"].ToString(), out nLongLast);
            }
            catch (Exception e) { }
            lm.longLast = nLongLast;
            lm.hasChanges = false;
            return lm;
        }
        /// <summary>
        /// Maps a student from one of several row layouts, taking each field from whichever
        /// alternative column the row has. dtWertelisteSprache turns language ids into short names,
        /// dtReligonen feeds GetKonfessKnz, and dtWertelisteRegligionsunterricht turns the ReliHJ
        /// ids into labels. dtWertelisteSprache may be null. A null
        /// dtWertelisteRegligionsunterricht throws inside the second try and is only logged.
        /// vorname and name are read outside both try blocks and must exist.
        /// </summary>
        public static void MapSchueler(DataRow dr, DataTable dtReligonen, DataTable dtWertelisteRegligionsunterricht, DataTable dtWertelisteSprache, ref Entities.Schueler schue)
        {
            //----- Mapping
            if (dr.Table.Columns.Contains("schueler.Id"))
            {
                schue.Id = dr["schueler.Id"].ToString();
            }
            else if (dr.Table.Columns.Contains("id_inv"))
            {
                schue.Id = dr["id_inv"].ToString();
                schue.KonfessKnz = new Entities.ListeMapKeyValue() { Id = "0", Bezeichnung = dr["wl_religionszugehoerigkeit_id"].ToString() };
            }
            else
            {
                schue.Id = dr["Id"].ToString();
            }
            if (dr.Table.Columns.Contains("geburtsdatum"))
            {
                if (DateTime.TryParse(dr["geburtsdatum"].ToString(), out DateTime dGebDat))
                {
                    schue.GebDat = dGebDat;
                }
            }
            schue.Vorname = dr["vorname"].ToString();
            schue.Name = dr["name"].ToString();
            if (dr.Table.Columns.Contains("geschlecht"))
            {
                schue.Geschlecht = helpers.MapGeschlechtWaufWeiblich(dr["geschlecht"].ToString());
            }
            else if (dr.Table.Columns.Contains("wl_geschlecht_id"))
            {
                schue.Geschlecht = helpers.MapGeschlechtWaufWeiblich(dr["wl_geschlecht_id"].ToString());
            }
            else
            {
                schue.Geschlecht = helpers.MapGeschlechtWaufWeiblich(dr["pr_geschlecht"].ToString());
            }
            // Everything up to the following catch is one try. A failure on any field, such as a
            // missing strasse column or an unparsable PR_AnlageDatum, skips all later fields in
            // the block, including the language names and isPraktikant. The exception is swallowed
            // without logging.
            try
            {
                schue.Strasse = dr["strasse"].ToString();
                if (dr.Table.Columns.Contains("OrtAbk"))
                {
                    schue.Ort = dr["OrtAbk"].ToString();
                }
                else
                {
                    schue.Ort = dr["ort"].ToString();
                }
                if (dr.Table.Columns.Contains("plz"))
                {
                    schue.PLZ = dr["plz"].ToString();
                }

                if (dr.Table.Columns.Contains("hausnr"))
                {
                    schue.HausNr = dr["hausnr"].ToString();
                }
                if (dr.Table.Columns.Contains("SchulEmail"))
                {
                    schue.eMail = dr["SchulEmail"].ToString();
                }
                // E-mail priority is SchulEmail, then email1, then email. Each is used only when
                // the ones before it left the address empty.
                if (string.IsNullOrEmpty(schue.eMail))
                {
                    if (dr.Table.Columns.Contains("email1"))
                    {
                        schue.eMail = dr["email1"].ToString();
                    }

                    if (string.IsNullOrEmpty(schue.eMail))
                    {
                        if (dr.Table.Columns.Contains("email"))
                        {
                            schue.eMail = dr["email"].ToString();
                        }
                    }
                }

                if (dr.Table.Columns.Contains("telefon1"))
                {
                    schue.Telefon = dr["telefon1"].ToString();
                }
                // When a row has both telefon1 and telefon, telefon is assigned second and wins.
                if (dr.Table.Columns.Contains("telefon"))
                {
                    schue.Telefon = dr["telefon"].ToString();
                }
                if (dr.Table.Columns.Contains("Ausweisnummer"))
                {
                    schue.AusweisNr = dr["Ausweisnummer"].ToString();
                }
                if (dr.Table.Columns.Contains("PR_AnlageDatum"))
                {
                    schue.Datum_Anlage = DateTime.Parse(dr["PR_AnlageDatum"].ToString());
                }
                else
                {
                    schue.Datum_Anlage = new DateTime(1900, 1, 1);
                }

                // Each language slot prefers the fremdspracheN_id column and falls back to
                // pr_sprache_N. With neither column present, the slot keeps its previous value.
                if (dr.Table.Columns.Contains("fremdsprache1_id"))
                {
                    schue.Sprache1 = dr["fremdsprache1_id"].ToString();
                }
                else
                {
                    if (dr.Table.Columns.Contains("pr_sprache_1"))
                    {
                        schue.Sprache1 = dr["pr_sprache_1"].ToString();
                    }
                }
                if (dr.Table.Columns.Contains("fremdsprache2_id"))
                {
                    schue.Sprache2 = dr["fremdsprache2_id"].ToString();
                }
                else
                {
                    if (dr.Table.Columns.Contains("pr_sprache_2"))
                    {
                        schue.Sprache2 = dr["pr_sprache_2"].ToString();
                    }
                }
                if (dr.Table.Columns.Contains("fremdsprache3_id"))
                {
                    schue.Sprache3 = dr["fremdsprache3_id"].ToString();
                }
                else
                {
                    if (dr.Table.Columns.Contains("pr_sprache_3"))
                    {
                        schue.Sprache3 = dr["pr_sprache_3"].ToString();
                    }
                }
                // Every language row is compared with all three slots, so an id shared by two
                // slots is replaced in both. A slot without a matching row keeps its raw id.
                if (dtWertelisteSprache != null)
                {
                    foreach (DataRow drUnterRichtsfach in dtWertelisteSprache.Rows)
                    {
                        if (drUnterRichtsfach["uf_unterrichtsfach_id"].ToString() == schue.Sprache1)
                        {
                            schue.Sprache1 = drUnterRichtsfach["uf_kurz_bezeichnung"].ToString();
                        }

                        if (drUnterRichtsfach["uf_unterrichtsfach_id"].ToString() == schue.Sprache2)
                        {
                            schue.Sprache2 = drUnterRichtsfach["uf_kurz_bezeichnung"].ToString();
                        }

                        if (drUnterRichtsfach["uf_unterrichtsfach_id"].ToString() == schue.Sprache3)
                        {
                            schue.Sprache3 = drUnterRichtsfach["uf_kurz_bezeichnung"].ToString();
                        }
                    }
                }

                if (Convert.ToDouble(schue.Id) > Convert.ToDouble("899999999"))
                {
                    schue.isPraktikant = true;
                }
                else
                {
                    schue.isPraktikant = false;
                }
            }
            catch (Exception e)
            {
            }

            try
            {
                // Known abbreviations, compared in lower case, receive fixed ids, and several
                // spellings share one id (isl. and islamisch, gr.orth. and griechisch-orthodox).
                // Any other abbreviation keeps the row's own Religion_ID. In every case
                // Bezeichnung keeps the original casing from religionabk.
                if (dr.Table.Columns.Contains("religionabk") && dr.Table.Columns.Contains("Religion_ID"))
                {
                    string TempReligion = dr["religionabk"].ToString().ToLower();
                    // hier wird versucht die lt. Id herauszufinden
                    if (TempReligion == "ev.")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3001" };
                    }
                    else if (TempReligion == "isl.")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3003" };
                    }
                    else if (TempReligion == "ohne b.")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3006" };
                    }
                    else if (TempReligion == "kath." || TempReligion == "katholisch")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3002" };
                    }
                    else if (TempReligion == "and.")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3007" };
                    }
                    else if (TempReligion == "islamisch")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3003" };
                    }
                    else if (TempReligion == "neuap.")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3010" };
                    }
                    else if (TempReligion == "ev.frk.")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3012" };
                    }
                    else if (TempReligion == "alevitisch")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3014" };
                    }
                    else if (TempReligion == "gr.orth.")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3013" };
                    }
                    else if (TempReligion == "griechisch-orthodox")
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = "3013" };
                    }
                    else
                    {
                        schue.KonfessKnz = new Entities.ListeMapKeyValue() { Bezeichnung = dr["religionabk"].ToString(), Id = dr["Religion_ID"].ToString() }; ;
                    }
                }
                else if (dr.Table.Columns.Contains("religion_id"))
                {
                    // Without the abbreviation columns, the id is resolved through dtReligonen.
                    // The last fallback reads pr_konfession, which throws into the catch when that
                    // column is also missing.
                    schue.KonfessKnz = GetKonfessKnz(dr["religion_id"].ToString(), dtReligonen);
                }
                else
                {
                    schue.KonfessKnz = GetKonfessKnz(dr["pr_konfession"].ToString(), dtReligonen);
                }

                if (dr.Table.Columns.Contains("teilnahme_ru_hj_1"))
                {
                    schue.ReliHJ1 = dr["teilnahme_ru_hj_1"].ToString();
                    schue.ReliHJ2 = dr["teilnahme_ru_hj_2"].ToString();
                }
                else if (dr.Table.Columns.Contains("TeilnReligionIn"))
                {
                    // This layout carries only one value, so ReliHJ2 is set to "-".
                    schue.ReliHJ1 = dr["TeilnReligionIn"].ToString();
                    schue.ReliHJ2 = "-";
                }
                else if (dr.Table.Columns.Contains("pr_religion_1_id"))
                {
                    schue.ReliHJ1 = dr["pr_religion_1_id"].ToString();
                    schue.ReliHJ2 = dr["pr_religion_2_id"].ToString();
                }
                // Replaces the ReliHJ1 and ReliHJ2 ids with labels: from bezeichnung when the
                // table has that column, from wl_lang_bezeichnung otherwise. Values with no
                // matching row stay as they are.
                foreach (DataRow drSonderfaecherGruppe in dtWertelisteRegligionsunterricht.Rows)
                {
                    if (drSonderfaecherGruppe["id"].ToString() == schue.ReliHJ1)
                    {
                        if (drSonderfaecherGruppe.Table.Columns.Contains("bezeichnung"))
                        {
                            schue.ReliHJ1 = drSonderfaecherGruppe["bezeichnung"].ToString();
                        }
                        else
                        {
                            schue.ReliHJ1 = drSonderfaecherGruppe["wl_lang_bezeichnung"].ToString();
                        }
                    }
                    if (drSonderfaecherGruppe["id"].ToString() == schue.ReliHJ2)
                    {
                        if (drSonderfaecherGruppe.Table.Columns.Contains("bezeichnung"))
                        {
                            schue.ReliHJ2 = drSonderfaecherGruppe["bezeichnung"].ToString();
                        }
                        else
                        {
                            schue.ReliHJ2 = drSonderfaecherGruppe["wl_lang_bezeichnung"].ToString();
                        }
                    }
                }

            }
            catch (Exception e)
            {
                // Unlike the other mappers, this block reports to the class logger, not to _bdbd.
                log.Error(e);
            }
            // Runs after both catch blocks, so even a partly mapped student is flagged unmodified.
            schue.hasChanges = false;
        }

        /// <summary>
        /// An empty or null id comes back as both Id and Bezeichnung. A found row supplies the
        /// label from bezeichnung or, failing that, wl_lang_bezeichnung. An id with no row gets the
        /// label "progressiv". Any exception, such as a null table, is reported and an empty
        /// ListeMapKeyValue is returned.
        /// </summary>
        public static Entities.ListeMapKeyValue GetKonfessKnz(string id, DataTable dtReligionen)
        {
            Entities.ListeMapKeyValue NewReligionObj;
            try
            {
                if (string.IsNullOrEmpty(id))
                {
                    NewReligionObj = new Entities.ListeMapKeyValue() { Id = id, Bezeichnung = id };
                    return NewReligionObj;
                }

                // The id is placed unquoted into the filter expression, e.g. "3001" gives id =
                // 3001. An expression that cannot be evaluated ends in the catch below.
                DataRow[] drTeil = dtReligionen.Select($"id = {id}");
                if (drTeil.Length > 0)
                {
                    if (dtReligionen.Columns.Contains("bezeichnung"))
                    {
                        NewReligionObj = new Entities.ListeMapKeyValue() { Bezeichnung = drTeil[0]["bezeichnung"].ToString(), Id = id };
                        return NewReligionObj;
                    }
                    else
                    {
                        NewReligionObj = new Entities.ListeMapKeyValue() { Bezeichnung = drTeil[0]["wl_lang_bezeichnung"].ToString(), Id = id };
                        return NewReligionObj;
                    }
                }
                else
                {
                    NewReligionObj = new Entities.ListeMapKeyValue() { Id = id, Bezeichnung = "progressiv" };
                    return NewReligionObj;
                }
            }
            catch (Exception e)
            {
                _bdbd.EM.ErrorHandlingSilent(e, "#493hse5");
            }
            return new Entities.ListeMapKeyValue();
        }

        /// <summary>
        /// Reads no columns; it only marks the teacher as unmodified.
        /// </summary>
        public static void MapLehrerASV(DataRow dr, ref Entities.Lehrer leh)
        {
            leh.hasChanges = false;
        }

        /// <summary>
        /// Every column is optional, and later checks override earlier ones. A row with both
        /// LehrerName and name ends up with name, and id overrides lehrerid.
        /// </summary>
        public static void MapLehrer(DataRow dr, ref Entities.Lehrer leh)
        {
            try
            {
                if (dr.Table.Columns.Contains("LehrerName"))
                {
                    leh.Name = dr["LehrerName"].ToString();
                }
                if (dr.Table.Columns.Contains("LehrerVorname"))
                {
                    leh.Vorname = dr["LehrerVorname"].ToString();
                }
                if (dr.Table.Columns.Contains("lehrerid"))
                {
                    leh.Id = dr["lehrerid"].ToString();
                }
                if (dr.Table.Columns.Contains("vorname"))
                {
                    leh.Vorname = dr["vorname"].ToString();
                }
                if (dr.Table.Columns.Contains("name"))
                {
                    leh.Name = dr["name"].ToString();
                }
                if (dr.Table.Columns.Contains("strasse"))
                {
                    leh.Strasse = dr["strasse"].ToString();
                }
                if (dr.Table.Columns.Contains("id"))
                {
                    leh.Id = dr["id"].ToString();
                }
                if (dr.Table.Columns.Contains("ort"))
                {
                    leh.Ort = dr["ort"].ToString();
                }
                if (dr.Table.Columns.Contains("plz"))
                {
                    leh.PLZ = dr["plz"].ToString();
                }
                if (dr.Table.Columns.Contains("hausnr"))
                {
                    leh.HausNr = dr["hausnr"].ToString();
                }
                // The contact fields are read only when email1 exists. In that branch a missing
                // lehrerkz falls back to namenskuerzel, which throws if that column is absent as
                // well.
                if (dr.Table.Columns.Contains("email1"))
                {
                    if (dr.Table.Columns.Contains("lehrerkz"))
                    {
                        leh.LehrerKZ = dr["lehrerkz"].ToString();
                    }
                    else
                    {
                        leh.LehrerKZ = dr["namenskuerzel"].ToString();
                    }

                    if (dr.Table.Columns.Contains("email1"))
                    {
                        leh.eMail = dr["email1"].ToString();
                    }

                    if (dr.Table.Columns.Contains("personalnummer"))
                    {
                        leh.Personalnummer = dr["personalnummer"].ToString();
                    }

                    if (dr.Table.Columns.Contains("telefon1"))
                    {
                        leh.Telefon = dr["telefon1"].ToString();
                    }

                    if (dr.Table.Columns.Contains("geburtstag"))
                    {
                        // DateTime.Parse throws on an empty or unparsable geburtstag. The
                        // exception is reported, and the fields already mapped are kept.
                        leh.GebDat = DateTime.Parse(dr["geburtstag"].ToString());
                    }
                }
            }
            catch (Exception e)
            {
                _bdbd.EM.ErrorHandlingSilent(e, "#493765hse5");
            }
            // Runs after the catch, so even a partly mapped teacher is flagged unmodified.
            leh.hasChanges = false;
        }

        public static Entities.Klasse MapKlasseFromDataRow(DataRow item)
        {
            Entities.Klasse kl = new Entities.Klasse();
            // bezeichnung is required. The id comes from klasse_id when the row has that column
            // and from id otherwise.
            kl.Bezeichnung = item["bezeichnung"].ToString();
            if (item.Table.Columns.Contains("klasse_id"))
            {
                kl.Id = item["klasse_id"].ToString();
            }
            else
            {
                kl.Id = item["id"].ToString();
            }
            kl.hasChanges = false;
            return kl;
        }

        /// <summary>
        /// Logger named after this class; MapSchueler's religion block is the only code that writes
        /// to it.
        /// </summary>
        private static readonly log4net.ILog log = log4net.LogManager.GetLogger
(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
    }

}
