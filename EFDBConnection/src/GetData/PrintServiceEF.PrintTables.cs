/*
 * Builds the in-memory DataSets that feed printed reports, and records in the database that
 * barcode labels have been printed. SetLabelprintcounter asks the user through the dialog service
 * whether printing succeeded. Only on a Yes does it load the undeleted copies of each given
 * Lernmittel that are not yet flagged in BU_Indi. It sets their bcdruckjn flag and saves all
 * changes in one call. CreatePrintTableSubUeap and CreatePrintTableKlaSubUeap build near-identical
 * schemas: a SubjDaten table linked to a wide UEAP table through relation "rel2", and in the
 * second variant a Klassen table above SubjDaten through "rel1".
 */
using InterfacesService;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using EFEntities;
using EFDBConnection.GetData;
using Entities;
using Npgsql;
using System.Data.Entity;
using System.Data.SqlClient;
using System.Windows.Forms;
using DataRow = System.Data.DataRow;
using log4net;
using InventoryBibliothek;

namespace EFDBConnection.GetData
{
    public partial class PrintServiceEF : IPrintService
    {
        /// <summary>
        /// Marks labels as printed, but only after the user confirms that the printout worked. It
        /// does nothing at all when the answer is No or when listeLM is null. Example: with two
        /// Lernmittel whose Id values are 5 and 7, three unflagged copies of 5 and none of 7,
        /// exactly three BU_Indi rows get bcdruckjn = true, and they are written together by the
        /// single SaveChanges at the end.
        /// </summary>
        void SetLabelprintcounter(List<Lernmittel> listeLM)
        {
            // brueck is declared nullable, but it is assigned from a plain bool comparison, so it
            // only ever holds true or false.
            bool? brueck;
            DialogResponse msgRes;
            // The call blocks until the user answers the Yes/No question. The answer is what gates
            // the database write, so nothing is flagged without a confirmation.
            msgRes = _serviceDialog.ShowMessage("Wenn die Etiketten gedruckt wurden,\n klicken Sie ja, um den Marker zu setzen", "Etiketten gedruckt?", DialogButton.YesNo, DialogImage.Question);
            brueck = msgRes == DialogResponse.Yes;
            if (brueck == true)
            {
                // A null list skips the database entirely. An empty list still opens a context and
                // calls SaveChanges, which then has nothing to write.
                if (listeLM != null)
                {
                    // One context serves every item in the list. All modified copies are therefore
                    // tracked together and persisted by the one SaveChanges below, rather than one
                    // save per Lernmittel.
                    using (ModelDBInventory db = new ModelDBInventory())
                    {
                        foreach (var item in listeLM)
                        {
                            // Selects only the copies of this Lernmittel (buchid == item.Id) that
                            // are not yet flagged. A geloeschtjn value of null is treated the same
                            // as false, so copies with no deletion value are included and copies
                            // marked deleted are skipped. ToList materialises the entities so that
                            // the change tracker sees the assignments made below.
                            var exmpls = db.BU_Indi.Where(u => u.bcdruckjn == false && u.buchid == item.Id && (u.geloeschtjn == false || u.geloeschtjn == null)).ToList();
                            if (exmpls != null)
                            {
                                foreach (var exs in exmpls)
                                {
                                    // Changing the tracked entity is enough. The context records
                                    // the modification, and the UPDATE is only issued when
                                    // SaveChanges runs after the whole list has been processed.
                                    exs.bcdruckjn = true;
                                }
                            }
                        }
                        // Writes every flag set in the loops above in one call. If it throws, the
                        // exception leaves this method unhandled and the context is still disposed
                        // by the using block.
                        db.SaveChanges();
                    }
                }
            }
        }
        /// <summary>
        /// Builds the two-level print schema: SubjDaten as parent and UEAP as child, joined on
        /// SD_ID → UE_SD_ID. It returns it with one blank UEAP row, after handing a fresh SubjDaten
        /// row to InitSchuldatenDruck. The steps run in order. Tables and key columns come first,
        /// then the relation, then the SubjDaten blocks, then the remaining UEAP columns, and the
        /// detached row is created last so it carries the full SubjDaten schema.
        /// </summary>
        private DataSet CreatePrintTableSubUeap()
        {
            DataSet dsPrint = new DataSet();
            // SubjDaten starts with only its two key columns. SD_ID is the parent key for rel2,
            // and SD_KLA_ID is the column the Klassen variant links to. Any columns
            // SubjDatenBlock1/2 add come after these two.
            DataTable tblSubjDat = new DataTable("SubjDaten");
            DataColumn ColSubjDatID = new DataColumn("SD_ID", typeof(System.Int32));
            DataColumn ColSubjDatKlaID = new DataColumn("SD_KLA_ID", typeof(System.Int32));
            tblSubjDat.Columns.Add(ColSubjDatID);
            tblSubjDat.Columns.Add(ColSubjDatKlaID);
            dsPrint.Tables.Add(tblSubjDat);

            // UEAP's first column UE_SD_ID is the child key back to SubjDaten. It and
            // LMZustand_alt are created as variables here because the relation below needs the
            // column objects themselves.
            DataTable tblUeAp = new DataTable("UEAP");
            DataColumn ColUeApSDID = new DataColumn("UE_SD_ID", typeof(System.Int32));
            DataColumn ColUeApOldLMZustand = new DataColumn("LMZustand_alt", typeof(System.String));
            tblUeAp.Columns.Add(ColUeApSDID);
            tblUeAp.Columns.Add(ColUeApOldLMZustand);

            dsPrint.Tables.Add(tblUeAp);


            // This two-column DataRelation constructor creates constraints by default. That means
            // a unique constraint on SD_ID and a foreign key on UE_SD_ID. Every UEAP row must then
            // have a UE_SD_ID that matches an existing SD_ID or is null, and duplicate SD_ID
            // values in SubjDaten throw.
            DataRelation relUeAp = new DataRelation("rel2", ColSubjDatID, ColUeApSDID);
            dsPrint.Relations.Add(relUeAp);

            // Both blocks receive the SubjDaten table only after it has been added to the DataSet
            // and bound into rel2. They run before drPerson is created so that the new row sees
            // whatever columns they add.
            SubjDatenBlock1(tblSubjDat);
            SubjDatenBlock2(tblSubjDat);

            // These UEAP columns are typed as String, including dates and prices such as Kaufdatum
            // and Kaufpreis. A report reading them therefore gets text, not DateTime or numeric
            // values, and any formatting has to happen before the value is stored.
            tblUeAp.Columns.Add(new DataColumn("Erziehungsberechtigter1", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Erziehungsberechtigter2", typeof(System.String)));

            tblUeAp.Columns.Add(new DataColumn("PersonenId", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Klassenlehrer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Vorname", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Nachname", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Strasse", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Hausnr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Geburtstag", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Ort", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("PLZ", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Telefon", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("EMail", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Sprachen", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Lernmittel", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Religionsteilnehmer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("KlassenBez", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Geschlecht", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("LMZustand_neu", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Vorgang", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("VorgangDatum", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("VorgangZeit", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Nummer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Abteilung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Ansprechpartner", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Auflage", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Jahrgang", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Autoren", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Buchtitel1", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Buchtitel2", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Barcode", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("BarcodeNum", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Beschaffungsart", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Fach", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("GarantieBis", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Gegenstand", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Herausgeber", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("ISBN", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("InventarNr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Jahr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Kaufdatum", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Kaufpreis", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_ms", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_Leiher", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_Schule", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_Aktuell", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("LFDNr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Lieferant", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Bemerkung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Rechnungsnummer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("RaumBemerkung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("RaumBezeichnung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Sachbegriff", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("LagerArt", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Schulart", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("SerienNr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Standort", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Stueckzahl", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Verantwortlicher", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Bestellnummer", typeof(System.String)));

            // The Int32 statistics form a grid of eight condition groups by six state columns,
            // giving 48 columns. The conditions are neu, sehrgut, gut, mittel, schlecht,
            // sehrschlecht, unbek and unzureichend. The states are iLager, verliehen, Gesamt,
            // verkauft, verschwunden and unbekannt. Each column is a plain storage column with no
            // Expression, so nothing here computes or checks them and whoever fills the row must
            // set every value.
            tblUeAp.Columns.Add(new DataColumn("stat_neu_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_gut_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_mittel_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_unbek_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_unbekannt", typeof(System.Int32)));

            // The six total columns are ordinary columns too, not expressions over the grid above.
            // A total stays DBNull unless it is assigned, even when every per-condition value in
            // the row has been filled.
            tblUeAp.Columns.Add(new DataColumn("stat_verliehen_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_Gesamt_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_iLager_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_verkauft_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_verschwunden_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_verschwunden_unbekannt", typeof(System.Int32)));

            // The trailing String columns finish the UEAP layout. This variant includes
            // Datum_Mahnung between Datum_Ausmuster and PaketBezeichnung.
            tblUeAp.Columns.Add(new DataColumn("Klassenstufe_von", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Klassenstufe_bis", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Eingang", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Ausgabe", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Ruecknahme", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Ausmuster", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Mahnung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("PaketBezeichnung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def1", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def2", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def3", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def4", typeof(System.String)));
            // UEAP leaves this method with exactly one row in which every column is DBNull,
            // including UE_SD_ID. The rel2 foreign key accepts that row because null child keys
            // are not checked against SubjDaten.
            tblUeAp.Rows.Add(tblUeAp.NewRow());

            // NewRow only builds a detached row with the table's current columns, so it has to
            // come after SubjDatenBlock1/2. Whether the row is ever added to SubjDaten is left to
            // InitSchuldatenDruck, which receives the table, the row and two zero arguments.
            DataRow drPerson = tblSubjDat.NewRow();
            InitSchuldatenDruck(tblSubjDat, drPerson, 0, 0);

            // The caller gets both tables and the rel2 relation in one DataSet. A parent SubjDaten
            // row can then reach its UEAP rows through GetChildRows("rel2").
            return dsPrint;
        }
        /// <summary>
        /// Builds the three-level print schema: Klassen above SubjDaten above UEAP. It reuses the
        /// SubjDaten and UEAP layout of CreatePrintTableSubUeap, but returns the tables without
        /// adding any UEAP or Klassen row and without calling InitSchuldatenDruck.
        /// </summary>
        private DataSet CreatePrintTableKlaSubUeap()
        {
            DataSet dsPrint = new DataSet();
            // Klassen holds only KLA_ID, the parent key for rel1, and Klassenname.
            DataTable tblKlassen = new DataTable("Klassen");
            DataColumn coKlasseneId = new DataColumn("KLA_ID", typeof(System.Int32));
            DataColumn coKlassenName = new DataColumn("Klassenname", typeof(System.String));
            tblKlassen.Columns.Add(coKlasseneId);
            tblKlassen.Columns.Add(coKlassenName);
            dsPrint.Tables.Add(tblKlassen);


            // SubjDaten is rebuilt here with the same two leading key columns as in the two-level
            // variant. SD_KLA_ID now actually serves as a child key, pointing at KLA_ID.
            DataTable tblSubjDat = new DataTable("SubjDaten");
            DataColumn ColSubjDatID = new DataColumn("SD_ID", typeof(System.Int32));
            DataColumn ColSubjDatKlaID = new DataColumn("SD_KLA_ID", typeof(System.Int32));
            tblSubjDat.Columns.Add(ColSubjDatID);
            tblSubjDat.Columns.Add(ColSubjDatKlaID);
            dsPrint.Tables.Add(tblSubjDat);

            // UEAP again begins with the key column UE_SD_ID and LMZustand_alt. All three tables
            // are added to the DataSet before any relation is created, because a DataRelation can
            // only join columns of tables in the same DataSet.
            DataTable tblUeAp = new DataTable("UEAP");
            DataColumn ColUeApSDID = new DataColumn("UE_SD_ID", typeof(System.Int32));
            DataColumn ColUeApOldLMZustand = new DataColumn("LMZustand_alt", typeof(System.String));
            tblUeAp.Columns.Add(ColUeApSDID);
            tblUeAp.Columns.Add(ColUeApOldLMZustand);



            dsPrint.Tables.Add(tblUeAp);

            // Passing false for createConstraints means rel1 adds no unique constraint on KLA_ID
            // and no foreign key on SD_KLA_ID. SubjDaten rows may therefore reference a class id
            // that has no Klassen row, and duplicate KLA_ID values do not throw. Navigation
            // through GetChildRows("rel1") still works.
            DataRelation relation = new DataRelation("rel1", coKlasseneId, ColSubjDatKlaID, false);
            dsPrint.Relations.Add(relation);
            // rel2 uses the default constructor, so unlike rel1 it enforces SD_ID uniqueness and
            // requires every non-null UE_SD_ID to exist in SubjDaten.
            DataRelation relUeAp = new DataRelation("rel2", ColSubjDatID, ColUeApSDID);
            dsPrint.Relations.Add(relUeAp);


            // Called after both relations exist, as in the two-level variant, so SubjDaten
            // receives the same columns in the same order in both schemas.
            SubjDatenBlock1(tblSubjDat);
            SubjDatenBlock2(tblSubjDat);



            // From here on the UEAP column list matches CreatePrintTableSubUeap name for name and
            // type for type, with one exception near the end.
            tblUeAp.Columns.Add(new DataColumn("Erziehungsberechtigter1", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Erziehungsberechtigter2", typeof(System.String)));

            tblUeAp.Columns.Add(new DataColumn("PersonenId", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Klassenlehrer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Vorname", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Nachname", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Strasse", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Hausnr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Geburtstag", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Ort", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("PLZ", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Telefon", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("EMail", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Sprachen", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Lernmittel", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Religionsteilnehmer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("KlassenBez", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Geschlecht", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("LMZustand_neu", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Vorgang", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("VorgangDatum", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("VorgangZeit", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Nummer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Abteilung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Ansprechpartner", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Auflage", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Jahrgang", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Autoren", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Buchtitel1", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Buchtitel2", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Barcode", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("BarcodeNum", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Beschaffungsart", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Fach", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("GarantieBis", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Gegenstand", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Herausgeber", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("ISBN", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("InventarNr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Jahr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Kaufdatum", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Kaufpreis", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_ms", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_Leiher", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_Schule", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Preis_Aktuell", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("LFDNr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Lieferant", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Bemerkung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Rechnungsnummer", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("RaumBemerkung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("RaumBezeichnung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Sachbegriff", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("LagerArt", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Schulart", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("SerienNr", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Standort", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Stueckzahl", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Verantwortlicher", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Bestellnummer", typeof(System.String)));

            // The same grid applies here: eight condition groups by six states, 48 Int32 columns
            // in all. None has an Expression, so all values must be supplied by the code that
            // fills the rows.
            tblUeAp.Columns.Add(new DataColumn("stat_neu_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_neu_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrgut_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_gut_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_gut_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_mittel_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_mittel_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_schlecht_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_sehrschlecht_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_unbek_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unbek_unbekannt", typeof(System.Int32)));

            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_iLager", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_verliehen", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_Gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_verkauft", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_verschwunden", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_unzureichend_unbekannt", typeof(System.Int32)));

            // The totals are six stored Int32 columns. They are not derived from the per-condition
            // columns above.
            tblUeAp.Columns.Add(new DataColumn("stat_verliehen_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_Gesamt_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_iLager_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_verkauft_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_verschwunden_gesamt", typeof(System.Int32)));
            tblUeAp.Columns.Add(new DataColumn("stat_verschwunden_unbekannt", typeof(System.Int32)));

            // This list has no Datum_Mahnung column; PaketBezeichnung follows Datum_Ausmuster
            // directly. A row filler that sets Datum_Mahnung by name would get an
            // ArgumentException from the DataRow indexer on tables built here, so code shared
            // between the two variants must check the column first.
            tblUeAp.Columns.Add(new DataColumn("Klassenstufe_von", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Klassenstufe_bis", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Eingang", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Ausgabe", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Ruecknahme", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Datum_Ausmuster", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("PaketBezeichnung", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def1", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def2", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def3", typeof(System.String)));
            tblUeAp.Columns.Add(new DataColumn("Def4", typeof(System.String)));
            // All three tables are returned exactly as this method leaves them. No row is added to
            // Klassen or UEAP here, and no SubjDaten row is created or initialised.
            return dsPrint;
        }
    }
}
