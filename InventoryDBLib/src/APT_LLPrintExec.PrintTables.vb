' Builds and fills the in-memory DataSet used for printing. It has two tables: a header table
' SubjDaten with school and subject fields, and a detail table UEAP with one row per lending item,
' person or instruction line. CreatePrintTableSubUeap creates both tables, links them by a
' relation from SD_ID to UE_SD_ID and seeds each with one row. The other methods then append UEAP
' rows, or fill SubjDaten fields from database rows and Schueler objects. Because of the
' relation's constraints, any UEAP row with a non-null UE_SD_ID needs a SubjDaten row with that
' SD_ID first, and several mappers share a ByRef counter that numbers rows across calls.
Imports System.Data
Imports System.Drawing
Imports Microsoft.VisualBasic
Imports Npgsql
Imports System.Data.SqlClient
Imports Entities
Imports System.Windows.Forms

Partial Public Class APT_LLPrintExec

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Returns a new DataSet with the full column layout of both tables, one empty UEAP row and one
    ''' SubjDaten row whose ids are 0 and whose school fields come from the options. Apart from the
    ''' two id columns, UE_SD_ID and the stat_ counters, every column is a String, so callers store
    ''' prices and dates already formatted.
    ''' </summary>
    Public Function CreatePrintTableSubUeap() As DataSet
        Dim datasetPrint As New DataSet
        Dim TableSubjD As New DataTable("SubjDaten")

        ' Detail table. Each printed line (a book, a pupil, a teacher or an instruction text)
        ' becomes one row here.
        Dim Ueap As New DataTable("UEAP")
        Dim columnSubjDId As New DataColumn("SD_ID", GetType(System.Int32))
        Dim columnSubjDKlaId As New DataColumn("SD_KLA_ID", GetType(System.Int32))
        TableSubjD.Columns.Add(columnSubjDId)
        TableSubjD.Columns.Add(columnSubjDKlaId)

        datasetPrint.Tables.Add(TableSubjD)

        Dim columnUeap_SD_ID As New DataColumn("UE_SD_ID", GetType(System.Int32))
        Dim columnUeapLMZustand_alt As New DataColumn("LMZustand_alt", GetType(String))

        Ueap.Columns.Add(columnUeap_SD_ID)
        Ueap.Columns.Add(columnUeapLMZustand_alt)

        datasetPrint.Tables.Add(Ueap)

        ' Adding this relation to the DataSet also creates a unique constraint on SD_ID and a
        ' foreign key on UE_SD_ID. While EnforceConstraints is True, adding a UEAP row whose
        ' UE_SD_ID has no matching SD_ID throws. Rows whose UE_SD_ID is left null are not checked.
        Dim Rel2 As New DataRelation("rel2", columnSubjDId, columnUeap_SD_ID)

        datasetPrint.Relations.Add(Rel2)

        ' These header columns are added after the relation exists. Adding columns does not affect
        ' the relation, because it only refers to SD_ID and UE_SD_ID.
        TableSubjD.Columns.Add(New DataColumn("Schulname", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Schulname2", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SText1", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Strasse", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("PLZ", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Ort", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Telefon", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("FaxNummer", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("EMail", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Url", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Schuljahr", GetType(System.String)))

        TableSubjD.Columns.Add(New DataColumn("Auflage", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Autoren", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Buchtitel1", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Buchtitel2", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Barcode", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("BarcodeNum", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("ISBN", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Klassenbezeichnung", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Klassenlehrer", GetType(System.String)))

        TableSubjD.Columns.Add(New DataColumn("SubjVorname", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjNachname", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjBarcode", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjStrasse", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjHausnr", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjOrt", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjPLZ", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjArt", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("SubjGeschlecht", GetType(System.String)))

        TableSubjD.Columns.Add(New DataColumn("Erziehungsberechtigter1", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Erziehungsberechtigter2", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("LMTitel1", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("LMTitel2", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Preis_ms", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Preis_Leiher", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Preis_Schule", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Preis_Aktuell", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("Kaufpreis", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("LMBarcode", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("LMBarcodeExemplar", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("LMZustand_alt", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("LMZustand_neu", GetType(System.String)))

        TableSubjD.Columns.Add(New DataColumn("Vorgang", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("VorgangDatum", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("VorgangZeit", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("ortBezeichnung", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("ortBarcode", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("ortArt", GetType(System.String)))

        TableSubjD.Columns.Add(New DataColumn("xDef1", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("xDef2", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("xDef3", GetType(System.String)))
        TableSubjD.Columns.Add(New DataColumn("xDef4", GetType(System.String)))

        ' Text columns of the detail table. Some names repeat header columns (Klassenlehrer,
        ' Strasse, ISBN); the two tables keep them separately, and each mapper writes only to the
        ' table it targets.
        Ueap.Columns.Add(New DataColumn("KlassenBez", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Klassenlehrer", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Vorname", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Nachname", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Strasse", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Geburtstag", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Ort", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("PLZ", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Telefon", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("EMail", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Sprachen", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Lernmittel", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Religionsteilnehmer", GetType(System.String)))

        Ueap.Columns.Add(New DataColumn("Preis_aktuell", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("LMZustand_neu", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Vorgang", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("VorgangDatum", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("VorgangZeit", GetType(System.String)))

        Ueap.Columns.Add(New DataColumn("Nummer", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Abteilung", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Ansprechpartner", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Auflage", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Autoren", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Buchtitel1", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Buchtitel2", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Barcode", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("BarcodeNum", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Beschaffungsart", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Fach", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("GarantieBis", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Gegenstand", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Herausgeber", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("ISBN", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("InventarNr", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Jahr", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Kaufdatum", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Kaufpreis", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Preis_ms", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Preis_Leiher", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Preis_Schule", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("LFDNr", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Lieferant", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("RaumBemerkung", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("RaumBezeichnung", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Sachbegriff", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("LagerArt", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Schulart", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("SerienNr", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Standort", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Stueckzahl", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Verantwortlicher", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Bestellnummer", GetType(System.String)))
        ' Neue Statistikfelder
        Ueap.Columns.Add(New DataColumn("stat_neu_iLager", GetType(System.Int32)))
        ' The statistics columns are typed Int32, so anything assigned to them must convert to an
        ' integer or the assignment throws. They stay DBNull until a caller sets them.
        Ueap.Columns.Add(New DataColumn("stat_neu_verliehen", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_neu_Gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_neu_verkauft", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_neu_verschwunden", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_neu_unbekannt", GetType(System.Int32)))

        Ueap.Columns.Add(New DataColumn("stat_gut_iLager", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_gut_verliehen", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_gut_Gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_gut_verkauft", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_gut_verschwunden", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_gut_unbekannt", GetType(System.Int32)))

        Ueap.Columns.Add(New DataColumn("stat_mittel_iLager", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_mittel_verliehen", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_mittel_Gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_mittel_verkauft", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_mittel_verschwunden", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_mittel_unbekannt", GetType(System.Int32)))

        Ueap.Columns.Add(New DataColumn("stat_schlecht_iLager", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_schlecht_verliehen", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_schlecht_Gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_schlecht_verkauft", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_schlecht_verschwunden", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_schlecht_unbekannt", GetType(System.Int32)))

        Ueap.Columns.Add(New DataColumn("stat_unbek_iLager", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unbek_verliehen", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unbek_Gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unbek_verkauft", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unbek_verschwunden", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unbek_unbekannt", GetType(System.Int32)))

        Ueap.Columns.Add(New DataColumn("stat_unzureichend_iLager", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unzureichend_verliehen", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unzureichend_Gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unzureichend_verkauft", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unzureichend_verschwunden", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_unzureichend_unbekannt", GetType(System.Int32)))

        Ueap.Columns.Add(New DataColumn("stat_verliehen_gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_Gesamt_gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_iLager_gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_verkauft_gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_verschwunden_gesamt", GetType(System.Int32)))
        Ueap.Columns.Add(New DataColumn("stat_verschwunden_unbekannt", GetType(System.Int32)))

        Ueap.Columns.Add(New DataColumn("LMTitel1", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("LMTitel2", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("LMBarcode", GetType(System.String)))

        Ueap.Columns.Add(New DataColumn("Klassenstufe_von", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Klassenstufe_bis", GetType(System.String)))

        Ueap.Columns.Add(New DataColumn("Datum_Eingang", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Datum_Ausgabe", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Datum_Ruecknahme", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Datum_Ausmuster", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Datum_Mahnung", GetType(System.String)))

        Ueap.Columns.Add(New DataColumn("PaketBezeichnung", GetType(System.String)))

        Ueap.Columns.Add(New DataColumn("Def1", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Def2", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Def3", GetType(System.String)))
        Ueap.Columns.Add(New DataColumn("Def4", GetType(System.String)))


        ' This empty detail row is added before any header row exists. It still passes the foreign
        ' key because its UE_SD_ID is null.
        Dim tmprow2 As DataRow = Ueap.NewRow()
        Ueap.Rows.Add(tmprow2)

        ' The header row is filled before Rows.Add and takes SD_ID 0. That makes 0 the only parent
        ' id available, so detail rows created with IndexCounterSubjD 0 link to it.
        Dim tmprow As DataRow = TableSubjD.NewRow()
        InitSchuldatenDruck(TableSubjD, tmprow)
        TableSubjD.Rows.Add(tmprow)

        Return datasetPrint
    End Function
    ''' <summary>
    ''' Fills the header row's ids with 0 and the school address fields with trimmed values from
    ''' m_Plausi._optionen; Schulname2, SText1, Url and Schuljahr stay null. If reading an option
    ''' fails, a message box is shown. Fields assigned before the failure keep their values, and the
    ''' caller still adds the row.
    ''' </summary>
    Private Sub InitSchuldatenDruck(ByRef dtSubjD As DataTable, ByRef tmprow As DataRow)
        Try
            tmprow.Item("SD_ID") = 0
            tmprow.Item("SD_KLA_ID") = 0
            tmprow.Item("Schulname") = Trim(m_Plausi._optionen.Schulname)
            tmprow.Item("Strasse") = Trim(m_Plausi._optionen.Strasse)
            tmprow.Item("PLZ") = Trim(m_Plausi._optionen.PLZ)
            tmprow.Item("Ort") = Trim(m_Plausi._optionen.Ort)
            tmprow.Item("Telefon") = Trim(m_Plausi._optionen.Telefon)
            tmprow.Item("FaxNummer") = Trim(m_Plausi._optionen.Fax)
            tmprow.Item("EMail") = Trim(m_Plausi._optionen.Email)
        Catch ex As Exception
            ' The method name is prefixed to the exception text so the message box shows where the
            ' failure came from.
            MessageBox.Show("InitSchuldatenDruck" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a Schueler's personal data into the subject columns of a SubjDaten row. The barcode
    ''' is "S" followed by helper.hlpMake10Null applied to the Id text, and the street is joined
    ''' with the house number by one space. The phone number goes into xDef1, which has no dedicated
    ''' column.
    ''' </summary>
    Private Sub GetSchuelerData(ByRef SD As DataRow, ByVal aktschueler As Schueler)
        SD.Item("SubjVorname") = aktschueler.Vorname
        SD.Item("SubjNachname") = aktschueler.Name
        SD.Item("SubjBarcode") = "S" & helper.hlpMake10Null(aktschueler.Id.ToString)
        SD.Item("SubjStrasse") = aktschueler.Strasse & " " & aktschueler.HausNr
        SD.Item("SubjPLZ") = aktschueler.PLZ
        SD.Item("SubjOrt") = aktschueler.Ort
        SD.Item("xDef1") = aktschueler.Telefon
    End Sub

    ''' <summary>
    ''' Copies ISBN, old and new condition, and process type, date and time from a booking row into
    ''' a print row. ToString turns DBNull into an empty string, so missing values print blank. A
    ''' missing column still throws to the caller.
    ''' </summary>
    Private Sub MapStaticData(ByRef nr As DataRow, ByRef tmpBesta As DataRow)
        nr.Item("ISBN") = tmpBesta("ISBNNr").ToString
        nr.Item("LMZustand_neu") = tmpBesta("blo_zustand_neu").ToString
        nr.Item("LMZustand_alt") = tmpBesta("blo_zustand_alt").ToString()
        nr.Item("Vorgang") = tmpBesta("blo_vorgang").ToString()
        nr.Item("VorgangDatum") = tmpBesta("blo_datum").ToString()
        nr.Item("VorgangZeit") = tmpBesta("blo_time").ToString()
    End Sub

    ''' <summary>
    ''' Appends a UEAP row with fixed instruction text for parents in Buchtitel1 and an empty LFDNr.
    ''' It links the row to header id objIndexCounterSCH, which must already exist as an SD_ID or
    ''' Rows.Add throws.
    ''' </summary>
    Private Sub insertHelperLine(ByRef ds As DataSet, ByVal objIndexCounterSCH As Integer)
        Dim nr As DataRow = ds.Tables("UEAP").NewRow()
        nr("Buchtitel1") = "Liebe Eltern, bitte kreuzen Sie in der untenstehenden Liste diejenigen Bücher an, die Sie ausleihen möchten. "
        nr("LFDNr") = String.Empty
        nr("UE_SD_ID") = objIndexCounterSCH
        ds.Tables("UEAP").Rows.Add(nr)
    End Sub

    ''' <summary>
    ''' Appends one pupil line to UEAP and advances the caller's running number i only when a row is
    ''' actually added. UE_SD_ID is never set here, so these rows are not tied to a header row.
    ''' </summary>
    Private Sub MapPrintDataAusgegebeneLernmittelKlasseinsertData(ByRef ds As DataSet, ByRef row As DataRow, ByRef i As Integer, objsch As Schueler)
        Dim nr As DataRow = ds.Tables("UEAP").NewRow()
        Try
            nr("KlassenBez") = objsch.KlassenKZ
        Catch ex As Exception
            ' Reached for example when objsch is Nothing. The line then still prints, with "?" as
            ' the class.
            nr("KlassenBez") = "?"
        End Try
        Try
            ' The number is written first and the name next. A later failure, such as a missing
            ' source column, therefore still leaves a usable partial row for the catch block to
            ' judge.
            nr("Nummer") = i
            nr("Vorname") = row("Vorname").ToString()
            nr("Nachname") = row("Name").ToString()
            nr("Strasse") = row("strasse").ToString() & " " & row("hausnr").ToString()
            nr("PLZ") = row("plz").ToString()
            nr("ort") = row("ort").ToString()
            nr("Telefon") = row("telefon1").ToString()
            nr("EMail") = row("email1").ToString()
            nr("Barcode") = "S" + helper.hlpMake10Null(row("leihSchuelerId").ToString())
            nr("BarcodeNum") = "B" & row("id").ToString()
            ds.Tables("UEAP").Rows.Add(nr)
            i = i + 1
        Catch ex As Exception
            ' A row that failed partway is kept only if a non-blank surname was copied before the
            ' failure. nr("Nachname") is DBNull until set, and its ToString gives an empty string,
            ' so rows that failed before the surname are dropped and i is not advanced.
            If Not String.IsNullOrEmpty(Trim(nr("Nachname").ToString)) Then
                ds.Tables("UEAP").Rows.Add(nr)
                i = i + 1
            End If
        End Try
    End Sub
    ''' <summary>
    ''' A variant of the pupil line that always adds the row and advances i. Failures while reading
    ''' Vorname or Name are not caught and reach the caller.
    ''' </summary>
    Private Sub MapPrintDataAusgegebeneLernmittelKlasseinsertData2(ByRef ds As DataSet, ByRef row As DataRow, ByRef i As Integer, objsch As Schueler)
        Dim nr As DataRow = ds.Tables("UEAP").NewRow()
        Try
            nr("KlassenBez") = objsch.KlassenKZ
        Catch ex As Exception
            nr("KlassenBez") = "?"
        End Try
        nr("Nummer") = i
        nr("Vorname") = row("Vorname").ToString()
        nr("Nachname") = row("Name").ToString()
        ' Address and barcodes are optional. If any of them fails, the fields set before the
        ' failure remain and only the barcode is retried.
        Try
            nr("Strasse") = row("strasse").ToString() & " " & row("hausnr").ToString()
            nr("PLZ") = row("plz").ToString()
            nr("ort") = row("ort").ToString()
            nr("Barcode") = "S" + helper.hlpMake10Null(row("leihSchuelerId").ToString())
            nr("BarcodeNum") = "B" & row("id").ToString()
        Catch ex As Exception
            Try
                ' Fallback barcode built from the first column of the source row, for rows without
                ' a leihSchuelerId column. If this also fails, the row is added without a barcode.
                nr("Barcode") = "S" + helper.hlpMake10Null(row(0).ToString())
            Catch ex1 As Exception
            End Try
        End Try
        ds.Tables("UEAP").Rows.Add(nr)
        i = i + 1
    End Sub
    ''' <summary>
    ''' Teacher variant. Both barcode columns get "L" plus helper.hlpMake10Null applied to the id.
    ''' There is no error handling, so a missing column aborts before the row is added, and i stays
    ''' unchanged.
    ''' </summary>
    Private Sub MapPrintDataAusgegebeneLernmittelKlasseinsertData2Leh(ByRef ds As DataSet, ByRef row As DataRow, ByRef i As Integer)
        Dim nr As DataRow = ds.Tables("UEAP").NewRow()
        nr("Nummer") = i
        nr("Vorname") = row("Vorname").ToString()
        nr("Nachname") = row("Name").ToString()
        nr("Strasse") = row("strasse").ToString() & " " & row("hausnr").ToString()
        nr("PLZ") = row("plz").ToString()
        nr("ort") = row("ort").ToString()
        nr("Barcode") = "L" + helper.hlpMake10Null(row("id").ToString())
        nr("BarcodeNum") = "L" + helper.hlpMake10Null(row("id").ToString())
        ds.Tables("UEAP").Rows.Add(nr)
        i = i + 1
    End Sub


    ''' <summary>
    ''' Turns each lending row of dt into one UEAP line under header id IndexCounterSubjD. Lines are
    ''' numbered from 1 in both Nummer and LFDNr, and book, price, class and condition data are
    ''' copied. A row that fails anywhere is reported in a message box and skipped, and the loop
    ''' goes on with the next row.
    ''' </summary>
    Public Sub MapPrintDataSchuelerToPrintDataset(ByRef ds As DataSet, ByRef dt As DataTable,
                                                  ByVal IndexCounterSubjD As Integer,
                                                  ByVal IndexCounterKLASSE As Integer,
                                                  ByVal mklasse As MetaKlasse)
        ' tmpline is advanced only after a successful Rows.Add, so skipped rows leave no gaps in
        ' the printed numbering. For example, if the second of three rows fails, the remaining
        ' rows are numbered 1 and 2.
        Dim tmpline As Integer = 1
        Dim tmpLMTitel As String = String.Empty
        For Each row As DataRow In dt.Rows
            Try
                Dim nr As DataRow = ds.Tables("UEAP").NewRow()
                nr("Nummer") = tmpline
                ' Rows.Add below throws if IndexCounterSubjD is not an existing SD_ID in
                ' SubjDaten. The outer catch then reports the error and no line is added.
                nr("UE_SD_ID") = IndexCounterSubjD
                ' tmpLMTitel stays an empty string, so Ansprechpartner, SerienNr, Standort,
                ' Stueckzahl and Verantwortlicher are written as empty text, not left DBNull.
                nr("Ansprechpartner") = tmpLMTitel
                nr("Auflage") = row("Auflage").ToString()
                nr("Autoren") = row("Autoren").ToString()
                nr("Buchtitel1") = row("Buchtitel1").ToString()
                nr("Buchtitel2") = row("Buchtitel2").ToString()
                ' The book barcode and its numeric column get the same value: "B" plus
                ' helper.hlpMake10Null applied to the Id.
                nr("Barcode") = "B" + helper.hlpMake10Null(row("Id").ToString)
                nr("BarcodeNum") = "B" + helper.hlpMake10Null(row("Id").ToString)

                ' Columns without a source field get fixed literal text; Lieferant reuses the
                ' publisher and Kaufdatum the jahrgang field.
                nr("Beschaffungsart") = "Beschaffungsart"
                nr("Fach") = row("Fach").ToString()
                nr("GarantieBis") = "keine Garantie"
                nr("Gegenstand") = "kein Gegenstand"
                nr("Herausgeber") = row("Herausgeber").ToString()
                nr("ISBN") = row("ISBNNr").ToString()

                nr("InventarNr") = "kein Inventar"
                nr("Jahr") = "kein Jahr"
                nr("Kaufdatum") = row("jahrgang").ToString()

                nr("LFDNr") = tmpline
                nr("Lieferant") = row("herausgeber").ToString()
                nr("RaumBemerkung") = "RaumBemerkung"
                nr("RaumBezeichnung") = "Raum Bezeichnung"
                nr("Sachbegriff") = "Sbg"
                nr("LagerArt") = "LagerArt"
                nr("Schulart") = row("SchulartKZ").ToString()
                nr("SerienNr") = tmpLMTitel
                nr("Standort") = tmpLMTitel
                nr("Stueckzahl") = tmpLMTitel
                nr("Verantwortlicher") = tmpLMTitel
                Try
                    Dim LP As Double = 0.0
                    ' Double.TryParse uses the current culture, and Format writes with it too. For
                    ' example, in a culture with a decimal comma, "12,5" parses to 12.5 and prints
                    ' as "12,50 €". Text that does not parse leaves the price blank.
                    If (Double.TryParse(row("Listenpreis").ToString(), LP)) Then
                        nr("Kaufpreis") = Format(LP, "0.00") + " €"
                    Else
                        nr("Kaufpreis") = String.Empty
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim spd As Double = 0.0
                    ' The pupil's own price fills both Preis_ms and Preis_Leiher. Each price block
                    ' has its own catch, so a missing price column blanks only that price and
                    ' keeps the line.
                    If (Double.TryParse(row("schuelerekpreis").ToString(), spd)) Then
                        nr("Preis_ms") = Format(spd, "0.00") + " €"
                        nr("Preis_Leiher") = Format(spd, "0.00") + " €"
                    Else
                        nr("Preis_ms") = String.Empty
                        nr("Preis_Leiher") = String.Empty
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim slp As Double = 0.0
                    If Double.TryParse(row("schulekpreis").ToString, slp) Then
                        nr("Preis_Schule") = Format(slp, "0.00") + " €"
                    Else
                        nr("Preis_Schule") = String.Empty
                    End If
                Catch ex As Exception
                End Try
                ' If mklasse is Nothing, the exception is ignored. KlassenBez and Klassenlehrer
                ' then both stay unset, because the second assignment is never reached.
                Try
                    nr("KlassenBez") = mklasse.Bezeichnung
                    nr("Klassenlehrer") = "KlassenLehrer:#7923843"
                Catch ex As Exception
                End Try
                ' Old and new condition are both taken from the same zustand value through
                ' m_Plausi.GetZustandLM, so they print identically.
                nr("LMZustand_alt") = m_Plausi.GetZustandLM(row("zustand").ToString)
                nr("LMZustand_neu") = m_Plausi.GetZustandLM(row("zustand").ToString)
                ' CDate needs parseable date text. A DBNull ausleihdatum becomes "" and throws
                ' here, which sends the row to the outer catch, so it is not printed.
                nr("VorgangDatum") = CDate(row("ausleihdatum").ToString).ToShortDateString()

                nr("Def1") = row("Jahrgang_ab").ToString()
                nr("Def2") = row("Jahrgang_bis").ToString()

                ' DataColumnCollection.Contains and the item lookup fall back to case-insensitive
                ' names. "Klassenstufe_Von" therefore finds the column created as
                ' "Klassenstufe_von", and the year range is written to both Def1/Def2 and these
                ' columns.
                If nr.Table.Columns.Contains("Klassenstufe_Von") = True Then
                    nr("Klassenstufe_Von") = row("Jahrgang_ab").ToString()
                    nr("Klassenstufe_Bis") = row("Jahrgang_bis").ToString()
                End If

                ds.Tables("UEAP").Rows.Add(nr)
                tmpline += 1
            Catch ex As Exception
                ' The message shows the text prefix plus the exception message. Each failing row
                ' raises its own message box, and processing continues with the next row.
                MessageBox.Show("GetDataForPrintLernmittelDesSchueler" + ex.Message)
            End Try
        Next

    End Sub

End Class
