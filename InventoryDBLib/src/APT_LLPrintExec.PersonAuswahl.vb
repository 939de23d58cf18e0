' Fills print data sets for combit.Reporting list and label projects: a header row in "SubjDaten"
' and detail rows in "UEAP", taken from queries on m_Plausi or from the entities passed in. Each
' public entry point follows the same order: Me.CreatePrintTableSubUeap builds the empty data set,
' a GetDataForPrint helper fills it, and OneStarterForAll runs the named project file with a
' driving table name and, for some lists, a value from m_Plausi. Label printing ends with a yes/no
' prompt. On Yes, every id in arrGetDataForPrintLabelsNewgedruckteLabelsList is marked as printed
' in the database. Errors are reported through m_Plausi.EM or message boxes, not rethrown.
Imports System.Drawing.Printing
Imports Entities
Imports InventoryBibliothek
Imports Npgsql
Imports System.Security.Cryptography
Imports combit.Reporting
Imports InventoryDBLib.MyErrorHandler

Partial Public Class APT_LLPrintExec
    ''' <summary>
    ''' Returns through SD either the existing first "SubjDaten" row (index 0) or a new row built
    ''' from that first row's columns 2 and 4 to 10. Columns 0, 1 and 3 of the new row keep their
    ''' defaults. The new row is created with NewRow but is not added to the table here.
    ''' </summary>
    Private Sub GetSubjDatenSchule(ByRef ds As DataSet,
                               IndexCounterSubjD As Int32,
                               ByRef SD As DataRow)
        If IndexCounterSubjD = 0 Then
            ' Index 0 hands out the stored row itself, so the caller's changes to SD go straight
            ' into the table.
            SD = ds.Tables("SubjDaten").Rows(IndexCounterSubjD)
        Else
            SD = ds.Tables("SubjDaten").NewRow

            ' Row 0 must already exist, otherwise this indexer throws; every later subject starts
            ' from the header values of the first one.
            SD(2) = ds.Tables("SubjDaten").Rows(0)(2)
            SD(4) = ds.Tables("SubjDaten").Rows(0)(4)
            SD(5) = ds.Tables("SubjDaten").Rows(0)(5)
            SD(6) = ds.Tables("SubjDaten").Rows(0)(6)
            SD(7) = ds.Tables("SubjDaten").Rows(0)(7)
            SD(8) = ds.Tables("SubjDaten").Rows(0)(8)
            SD(9) = ds.Tables("SubjDaten").Rows(0)(9)
            SD(10) = ds.Tables("SubjDaten").Rows(0)(10)
        End If
    End Sub
    ''' <summary>
    ''' LERNMITTEL des Schülers der gewählten BUCHUNGEN
    ''' </summary>
    Private Function GetDataForPrintLernmittelDerKlasse(ByRef ds As DataSet,
                                                                            aktklasse As objKlasse
                                                                            ) As Boolean
        ' The outer Try turns any failure outside the per-row loop into an error report and a
        ' False result.
        Try
            ' A missing class teacher or a failed assignment is ignored, so the header keeps
            ' whatever it held before. The ?. operators turn missing teacher fields into empty
            ' text instead of throwing.
            Try
                ds.Tables("SubjDaten").Rows(0)("Klassenbezeichnung") = aktklasse.Name
                ds.Tables("SubjDaten").Rows(0)("Klassenlehrer") = aktklasse.KlassenLehrer?.Kürzel & ", " &
                                                 aktklasse.KlassenLehrer?.Name & ", " &
                                                 aktklasse.KlassenLehrer?.VorName
            Catch ex As Exception
            End Try
            ' The header has already been written at this point, but for the guest node the method
            ' stops with False before any subject fields or detail rows are filled.
            If aktklasse.Name = hlpNamePraktikantenKnoten Then
                MessageBox.Show("Diese Druckliste ist für Gäste nicht verfügbar.")
                Return False
            End If
            ' The header describes a class, not a person, so the personal fields are cleared and
            ' the barcode gets the "K" prefix with the class id.
            ds.Tables("SubjDaten").Rows(0)("SubjVorname") = ""
            ds.Tables("SubjDaten").Rows(0)("SubjNachname") = ""
            ds.Tables("SubjDaten").Rows(0)("SubjBarcode") = "K" & hlpMake10Null(aktklasse.ID.ToString)
            ds.Tables("SubjDaten").Rows(0)("SubjStrasse") = ""
            ds.Tables("SubjDaten").Rows(0)("SubjPLZ") = ""
            ds.Tables("SubjDaten").Rows(0)("SubjOrt") = ""

            ' Nummer counts printed rows from 1 and advances only after a row is added.
            Dim lernmittelNummervergeber As Integer = 1
            Dim Param As String = ""
            Dim dtTmp As DataTable = m_Plausi.getDB_BU_INDIBooksGeliehenMitBestaKLA(aktklasse.ID)
            For Each r As DataRow In dtTmp.Rows
                Try
                    ' When the query returns a column "C", a row is skipped whenever its C value
                    ' matches the row just before it. Only neighbouring duplicates collapse: C
                    ' values A, A, B, A give three printed rows, numbered 1, 2 and 3.
                    If dtTmp.Columns.Contains("C") Then
                        '-> nicht mehrfach drucken, wenn es mehrere Leihnehmer gibt
                        If Param <> r("C").ToString Then
                            Param = r("C").ToString
                            Dim rowUEAP As DataRow = ds.Tables("UEAP").NewRow
                            rowUEAP("Nummer") = lernmittelNummervergeber
                            MapPrintData(rowUEAP, r)
                            ' Barcode and BarcodeNum are filled the same way from BuchId, with no
                            ' letter prefix.
                            rowUEAP("Barcode") = hlpMake10Null(r("BuchId").ToString)
                            rowUEAP("BarcodeNum") = hlpMake10Null(r("BuchId").ToString)
                            ds.Tables("UEAP").Rows.Add(rowUEAP)
                            lernmittelNummervergeber += 1
                        End If
                    Else
                        ' Without a "C" column, each result row becomes one detail row.
                        Dim rowUEAP As DataRow = ds.Tables("UEAP").NewRow
                        rowUEAP("Nummer") = lernmittelNummervergeber
                        MapPrintData(rowUEAP, r)
                        rowUEAP("Barcode") = hlpMake10Null(r("BuchId").ToString)
                        rowUEAP("BarcodeNum") = hlpMake10Null(r("BuchId").ToString)
                        ds.Tables("UEAP").Rows.Add(rowUEAP)
                        lernmittelNummervergeber += 1
                    End If

                Catch ex As Exception
                    ' A failing row is reported and skipped, and the loop goes on. The number is
                    ' not advanced, so numbering stays without gaps.
                    m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLernmittel der Klasse" & ex.Message)
                End Try
            Next
        Catch ex As Exception
            ' After this message the function returns False so the caller stops before printing.
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLernmittel der Klasse" & vbNewLine & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fills teacher rows. A list of more than one teacher prints every teacher from the school
    ''' year query. A single teacher prints only the query row whose LehrerID equals that teacher's
    ''' Id.
    ''' </summary>
    Private Sub GetDataForPrintLehrer(ByRef ds As DataSet,
                                                  liLehrer As List(Of Entities.Lehrer),
                                                  aktuellesSchuljahrID As String
                                                  )
        ' Hier kommen wir auf den Lehrer oder alle Lehrer, je nachdem welcher Knoten aktiviert wurde.

        Try
            Dim mehrereLehrer As Boolean = False
            ' An empty list throws here, and the outer Catch then shows the hint to pick a
            ' teacher.
            Dim aktlehrer As Entities.Lehrer = liLehrer(0)
            If liLehrer.Count > 1 Then mehrereLehrer = True

            ' The header uses the first teacher's name for both the class and the class teacher
            ' field, even when all teachers are printed.
            ds.Tables("SubjDaten").Rows(0)("Klassenbezeichnung") = aktlehrer.Name
            ds.Tables("SubjDaten").Rows(0)("Klassenlehrer") = aktlehrer.Name

            Dim row As DataRow
            Dim lehrerNummervergeber As Integer = 1

            ' When the school year query returns no rows, the detail rows come from the entity
            ' list instead, with names and ids only.
            Dim dtLehrer As DataTable = m_Plausi.GetLehrerPrintData(aktuellesSchuljahrID)

            If dtLehrer.Rows.Count = 0 Then
                For Each a As Lehrer In liLehrer
                    Dim rowUEAP As DataRow = ds.Tables("UEAP").NewRow
                    rowUEAP("Nummer") = lehrerNummervergeber
                    rowUEAP("Vorname") = a.Vorname
                    rowUEAP("Nachname") = a.Name
                    ' Teacher barcodes get the prefix "L" before the hlpMake10Null value of the
                    ' id.
                    rowUEAP("Barcode") = "L" & hlpMake10Null(a.Id)
                    rowUEAP("BarcodeNum") = "L" & hlpMake10Null(a.Id)
                    ds.Tables("UEAP").Rows.Add(rowUEAP)
                    lehrerNummervergeber += 1
                Next
            Else
                ' The query rows, not liLehrer, decide which teachers are printed in the
                ' multi-teacher case, so teachers missing from the query do not appear.
                For Each row In dtLehrer.Rows
                    Try
                        Dim rowUEAP As DataRow = ds.Tables("UEAP").NewRow

                        If mehrereLehrer Then
                            rowUEAP("Nummer") = lehrerNummervergeber
                            rowUEAP("Vorname") = row("LehrerVorname").ToString
                            rowUEAP("Nachname") = row("LehrerName").ToString
                            rowUEAP("Barcode") = "L" & hlpMake10Null(row("LehrerID").ToString)
                            rowUEAP("BarcodeNum") = "L" & hlpMake10Null(row("LehrerID").ToString)
                            ds.Tables("UEAP").Rows.Add(rowUEAP)
                            lehrerNummervergeber += 1
                        Else
                            ' Ids are compared as text, so the match depends on LehrerID and Id
                            ' having the same string form.
                            If row("LehrerID").ToString = aktlehrer.Id Then
                                rowUEAP("Nummer") = lehrerNummervergeber
                                rowUEAP("Vorname") = row("LehrerVorname").ToString
                                rowUEAP("Nachname") = row("LehrerName").ToString
                                ' The single-teacher row sets Sprachen, Lernmittel and
                                ' Religionsteilnehmer to empty text, while the multi-teacher row
                                ' leaves them unset.
                                rowUEAP("Sprachen") = ""
                                rowUEAP("Lernmittel") = ""
                                rowUEAP("Religionsteilnehmer") = ""
                                rowUEAP("Barcode") = "L" & hlpMake10Null(row("LehrerID").ToString)
                                rowUEAP("BarcodeNum") = "L" & hlpMake10Null(row("LehrerID").ToString)
                                ds.Tables("UEAP").Rows.Add(rowUEAP)
                                lehrerNummervergeber += 1
                            End If
                        End If
                    Catch ex As Exception
                        ' A failing query row is reported and skipped, and the counter is not
                        ' advanced.
                        m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLehrer" & ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("Bitte wählen Sie im Navigator einen Lehrer aus." & vbNewLine & "Der Wurzelknoten Lehrer wählt alle Lehrer aus.")
        End Try
    End Sub
    ''' <summary>
    ''' Fügt der ds DataSet mit der Struktur der TabelleGesamt die Bestandsliste hinzu.
    ''' </summary>
    ''' <param name="selector">'''Inventur'''' oder '''= '''Schuljahrsende'''&gt;&gt;Geliehene'''</param>
    Private Function GetDataForPrintBuecherInventur(ByRef ds As DataSet, selector As String) As Boolean
        ' Copies each inventory query row for the given selector into a new "UEAP" row through
        ' MapPrintData, without numbering or barcodes.
        Try
            For Each row As DataRow In m_Plausi.getDB_BU_INDIBooksGeliehenMitBestaInventur(selector).Rows
                Try
                    Dim rowUEAP As DataRow = ds.Tables("UEAP").NewRow
                    MapPrintData(rowUEAP, row)
                    ds.Tables("UEAP").Rows.Add(rowUEAP)
                Catch ex As Exception
                    ' A failing row shows its message and the loop continues with the next one.
                    MessageBox.Show(vbNewLine & ex.Message)
                End Try
            Next

        Catch ex As Exception
            MessageBox.Show(vbNewLine & ex.Message)
        End Try
        ' Returns True in every case, including after a failed query, so callers cannot tell that
        ' an error happened.
        Return True
    End Function
    ''' <summary>
    ''' Prints labels for the given copy ids, then asks whether to mark them as printed. The prompt
    ''' runs whatever OneStarterForAll returns.
    ''' </summary>
    Public Sub btnLMExemplare_Druck(ByVal Bu_indi_id() As String)
        Try
            Dim ds As DataSet = Me.CreatePrintTableSubUeap()
            ' A False from the data step ends the method before the label project is started.
            If GetDataForPrintLabelSingle(ds, Bu_indi_id) = False Then Exit Sub
            ' A non-empty m_DListe1 is passed on to the label run; otherwise empty text is passed.
            If Me.m_Plausi.m_DListe1 <> "" Then
                OneStarterForAll(ds, "\Listen\LabelLernmittel.lbl", combit.Reporting.LlProject.Label, "UEAP", Me.m_Plausi.m_DListe1)
            Else
                OneStarterForAll(ds, "\Listen\LabelLernmittel.lbl", combit.Reporting.LlProject.Label, "UEAP", "")
            End If

            CheckExemplareExtension1()
        Catch ex As Exception
            Me.m_Plausi.EM.ErrorHandling(ex, "btnLMExemplare_Druck" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rechnungsdruck, Listendruck pro Person
    ''' </summary>
    ''' <param name="pers"></param>
    Public Sub printMahnPersonAuswahl(pers As Entities.Person, listVorgang As List(Of VorgangBuchenObj))
        ' The type checks compare exact runtime types, so a subclass of Schueler or Lehrer does
        ' not take these branches. The reminder list is built for Schueler only.
        Try
            If pers.GetType Is GetType(Entities.Lehrer) Then
                printRNGLehrer()
                m_Plausi.EM.InfoHandling("Rechnungsdruck nicht implementiert für lehrer")
            ElseIf pers.GetType Is GetType(Entities.Schueler) Then
                ' Probe
                Dim ds As DataSet = printRNGSchueler(pers, listVorgang)
                ' The first table of the data set drives the list, whichever table
                ' CreatePrintTableSubUeap puts first.
                OneStarterForAll(ds, "\Listen\MahnungSchueler.lst", combit.Reporting.LlProject.List, ds.Tables(0).TableName, "")
            Else
                m_Plausi.EM.InfoHandling("Rechnungsdruck nicht implementiert für Person")
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "printProtPersonAuswahl" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rechnungsdruck, Listendruck pro Person
    ''' </summary>
    ''' <param name="pers"></param>
    Public Sub printRNGPersonAuswahl(pers As Entities.Person, listVorgang As List(Of VorgangBuchenObj))
        ' Invoices take the same data path as reminders but also accept Praktikant, and they use
        ' the RechnungPerson list.
        Try
            If pers.GetType Is GetType(Entities.Lehrer) Then
                printRNGLehrer()
                m_Plausi.EM.InfoHandling("Rechnungsdruck nicht implementiert für lehrer")
            ElseIf pers.GetType Is GetType(Entities.Schueler) Or pers.GetType Is GetType(Entities.Praktikant) Then
                ' Probe
                Dim ds As DataSet = printRNGSchueler(pers, listVorgang)
                OneStarterForAll(ds, "\Listen\RechnungPerson.lst", combit.Reporting.LlProject.List, ds.Tables(0).TableName, "")
            Else
                m_Plausi.EM.InfoHandling("Rechnungsdruck nicht implementiert für Person")
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "printProtPersonAuswahl" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Listendruck mit Log-Buchungen pro Person
    ''' </summary>
    ''' <param name="pers"></param>
    Public Sub printProtPersonAuswahl(pers As Entities.Person, listVorgang As List(Of VorgangBuchenObj))
        ' Booking logs use the same data set as invoices, printed through the LogBuchungenPerson
        ' list.
        Try
            If pers.GetType Is GetType(Entities.Lehrer) Then
                printRNGLehrer()
            ElseIf pers.GetType Is GetType(Entities.Schueler) Or pers.GetType Is GetType(Entities.Praktikant) Then
                ' Probe
                Dim ds As DataSet = printRNGSchueler(pers, listVorgang)
                OneStarterForAll(ds, "\Listen\LogBuchungenPerson.lst", combit.Reporting.LlProject.List, ds.Tables(0).TableName, "")
            Else
                ' Probe
                Dim ds As DataSet = printRNGSchueler(pers, listVorgang)
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "printProtPersonAuswahl" & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the person data set: it writes the header and the current bookings, sums the student
    ''' prices into xDef2, and then puts an empty row at the top of "UEAP". The klasse passed on
    ''' stays Nothing, so the class teacher is not set through that path.
    ''' </summary>
    Private Function printRNGSchueler(pers As Entities.Schueler, listVorgang As List(Of VorgangBuchenObj)) As DataSet

        Dim klasse As objKlasse = Nothing
        Dim ds As DataSet = Me.CreatePrintTableSubUeap

        '**************** LOG-INFOS (Anmeldung, Leihe, Rückgabe) *****************
        Dim dtLog As DataTable = m_Plausi.getDB_BUlogInfoVIABU_INDI(pers.Id)

        '**************** HEADER-INFOS + AKTUELLE BESTÄNDE *****************
        If GetDataForPrintAktuelleBuchungenDesSchueler(ds, klasse, listVorgang, pers) = False Then
            ' Having no bookings is only reported; the data set is still returned and printed.
            m_Plausi.EM.InfoHandling("Keine aktuellen Buchungen vorhanden.")
        End If
        ' The first "UEAP" row is dropped only when other rows follow it, so a table holding a
        ' single row keeps it.
        If ds.Tables("UEAP").Rows.Count > 1 Then ds.Tables("UEAP").Rows.RemoveAt(0)

        Dim preisManuellGesamt As Double = 0
        For Each r As DataRow In ds.Tables("UEAP").Rows
            Try
                Dim preisTemp As Double = 0
                ' Preis_ms holds text such as "12,50 €" or "12.50 €". Removing the euro sign
                ' leaves "12,50 ", which TryParse reads in the current culture as 12.5. Empty or
                ' non-numeric prices fail to parse and are left out of the sum.
                If Double.TryParse(r("Preis_ms").ToString.Replace("€", ""), preisTemp) Then
                    preisManuellGesamt += preisTemp
                End If
            Catch ex As Exception

            End Try
        Next
        ' With prices 12.50 and 7.00, xDef2 becomes "19,50 €" or "19.50 €", depending on the
        ' culture's decimal separator.
        ds.Tables("SubjDaten").Rows(0).Item("xDef2") = Format(preisManuellGesamt, "0.00").ToString & " €"
        '**************** LOG-BUCHUNGEN *****************
        ds.Tables("UEAP").Rows.InsertAt(ds.Tables("UEAP").NewRow, 0)
        Return ds

    End Function
    ''' <summary>
    ''' Writes the student's header fields and one "UEAP" row per booking. Book details come from
    ''' the stock element of each booking's IdLernmittel. Columns the list does not use are set to
    ''' empty text.
    ''' </summary>
    Private Function GetDataForPrintAktuelleBuchungenDesSchueler(ByRef ds As DataSet,
                                                             klasse As objKlasse,
                                                             listVorgang As List(Of VorgangBuchenObj),
                                                             aktschueler As Schueler
                                                             ) As Boolean
        ' noWert fills the unused columns with empty text, so they are not left as DBNull.
        Dim noWert As String = ""
        Try

            ' Within this file, klasse always arrives as Nothing, and ?. then skips the teacher
            ' assignment.
            Try
                'Klasse bedeutet das es sich um einen Schüler handelt.
                If klasse?.KlassenLehrer IsNot Nothing Then
                    ds.Tables("SubjDaten").Rows(0)("Klassenlehrer") = klasse.KlassenLehrer.Kürzel & ", " &
                                                 klasse.KlassenLehrer.Name & ", " &
                                                 klasse.KlassenLehrer.VorName
                End If
            Catch ex As Exception

            End Try

            '*********** Schüler-Element für LOG-Daten
            'AKTUELLER SCHÜLER
            ds.Tables("SubjDaten").Rows(0)("Klassenbezeichnung") = aktschueler.KlassenKZ
            ' Student barcodes use the prefix "S"; the header takes address data directly from the
            ' entity.
            ds.Tables("SubjDaten").Rows(0)("SubjVorname") = aktschueler.Vorname
            ds.Tables("SubjDaten").Rows(0)("SubjNachname") = aktschueler.Name
            ds.Tables("SubjDaten").Rows(0)("SubjBarcode") = "S" & hlpMake10Null(aktschueler.Id.ToString)
            ds.Tables("SubjDaten").Rows(0)("SubjStrasse") = aktschueler.Strasse
            ds.Tables("SubjDaten").Rows(0)("SubjPLZ") = aktschueler.PLZ
            ds.Tables("SubjDaten").Rows(0)("SubjOrt") = aktschueler.Ort


            '---------------------BUCHUNGEN generieren-------------
            Dim buchungNummervergeber As Integer = 1

            'Collect VorgangBuchen-Objekte and store in List
            For Each vb As VorgangBuchenObj In listVorgang
                ' The lookup sits outside the per-row Try, so a failing query ends the whole
                ' method with False. A missing result only fails when its fields are read, and
                ' only that booking is skipped.
                Dim rowBUCH As DataRow = m_Plausi.GetDB_BU_BESTA_Element(vb.IdLernmittel)
                Try
                    Dim rowUEAP As DataRow = ds.Tables("UEAP").NewRow
                    rowUEAP("Nummer") = buchungNummervergeber
                    ' Abteilung carries the borrower id of the booking.
                    rowUEAP("Abteilung") = vb.IdLeihnehmer
                    rowUEAP("Ansprechpartner") = noWert
                    rowUEAP("Autoren") = rowBUCH("Autoren").ToString
                    rowUEAP("Buchtitel1") = rowBUCH("Buchtitel1").ToString
                    rowUEAP("Buchtitel2") = rowBUCH("Buchtitel2").ToString

                    Try
                        ' A failure in either barcode is swallowed and leaves that one column
                        ' unset, without dropping the row. Barcode gets the prefix "B" with the
                        ' copy id; BarcodeNum takes the item id with no prefix.
                        rowUEAP("Barcode") = "B" & hlpMake10Null(vb.IdExemplar)
                    Catch ex As Exception
                    End Try
                    Try
                        rowUEAP("BarcodeNum") = hlpMake10Null(vb.IdLernmittel)
                    Catch ex As Exception
                    End Try
                    rowUEAP("Beschaffungsart") = noWert
                    rowUEAP("Fach") = rowBUCH("Fach").ToString
                    rowUEAP("GarantieBis") = noWert
                    rowUEAP("Gegenstand") = noWert
                    rowUEAP("Herausgeber") = rowBUCH("Herausgeber").ToString
                    rowUEAP("ISBN") = rowBUCH("ISBNNr").ToString

                    rowUEAP("InventarNr") = noWert
                    rowUEAP("Jahr") = noWert
                    rowUEAP("Kaufdatum") = noWert
                    Try
                        ' A numeric list price such as 19.9 becomes "19,90 €" or "19.90 €". DBNull
                        ' or text that CDbl cannot read is copied unformatted.
                        rowUEAP("Kaufpreis") = Format(CDbl(rowBUCH("Listenpreis")), "0.00").ToString & " €"
                    Catch ex As Exception
                        rowUEAP("Kaufpreis") = rowBUCH("Listenpreis").ToString
                    End Try
                    Try
                        ' Preis_ms and Preis_Leiher both come from schuelerekpreis, and Preis_ms
                        ' is the column later summed into xDef2.
                        rowUEAP("Preis_ms") = Format(CDbl(rowBUCH("schuelerekpreis")), "0.00").ToString & " €"
                    Catch ex As Exception
                        rowUEAP("Preis_ms") = rowBUCH("schuelerekpreis").ToString
                    End Try
                    Try
                        rowUEAP("Preis_Leiher") = Format(CDbl(rowBUCH("schuelerekpreis")), "0.00").ToString & " €"
                    Catch ex As Exception
                        rowUEAP("Preis_Leiher") = rowBUCH("schuelerekpreis").ToString
                    End Try
                    Try
                        ' Preis_Schule follows the same formatting, with a raw-text fallback, from
                        ' schulekpreis.
                        rowUEAP("Preis_Schule") = Format(CDbl(rowBUCH("schulekpreis")), "0.00").ToString & " €"
                    Catch ex As Exception
                        rowUEAP("Preis_Schule") = rowBUCH("schulekpreis").ToString
                    End Try
                    rowUEAP("LFDNr") = noWert
                    rowUEAP("Lieferant") = noWert
                    rowUEAP("RaumBemerkung") = noWert
                    rowUEAP("RaumBezeichnung") = noWert
                    rowUEAP("Sachbegriff") = noWert
                    rowUEAP("LagerArt") = noWert
                    rowUEAP("Schulart") = noWert
                    rowUEAP("SerienNr") = noWert
                    rowUEAP("Standort") = noWert
                    rowUEAP("Stueckzahl") = noWert
                    rowUEAP("Verantwortlicher") = noWert
                    ds.Tables("UEAP").Rows.Add(rowUEAP)
                    ' The counter only advances after a row is added. Rows that fail are reported
                    ' and skipped, so Nummer stays without gaps.
                    buchungNummervergeber += 1
                Catch ex As Exception
                    m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintAktuelleBuchungenDesSchueler" & vbNewLine & ex.Message)
                End Try
            Next
            ' Runs after all booking rows are in place and receives the whole "UEAP" table.
            m_Plausi.MakeBULog_speaking2(ds.Tables("UEAP"))
        Catch ex As Exception
            ' Only failures outside the per-row Try reach this point. Rows added before the
            ' failure stay in the data set.
            Return False
        End Try
        Return True
    End Function
    Private Sub printRNGLehrer()

    End Sub

    ''' <summary>
    ''' Prints labels for the copies chosen by GetDataForPrintLabelsNew, sorted by subject and then
    ''' by title. The printed-marking prompt appears only when OneStarterForAll returns True.
    ''' </summary>
    Public Sub CheckExemplare()
        Try
            Dim ds As DataSet = Me.CreatePrintTableSubUeap()
            If GetDataForPrintLabelsNew(ds) = False Then Exit Sub
            ' The sort must run before printing, because label order follows the row order of
            ' "UEAP".
            SortTable("Fach ASC, Buchtitel1 ASC", ds, "UEAP")
            If Me.m_Plausi.m_DListe1 <> "" Then
                If OneStarterForAll(ds, "\Listen\LabelLernmittel.lbl", combit.Reporting.LlProject.Label, "UEAP", Me.m_Plausi.m_DListe1) Then
                    CheckExemplareExtension1()
                End If
            Else
                If OneStarterForAll(ds, "\Listen\LabelLernmittel.lbl", combit.Reporting.LlProject.Label, "UEAP", "") Then
                    CheckExemplareExtension1()
                End If
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "CheckExemplare")
        End Try
    End Sub
    ''' <summary>
    ''' Marks labels as printed after the user confirms. The answer No leaves the database
    ''' unchanged.
    ''' </summary>
    Private Sub CheckExemplareExtension1()
        Dim abfrage = MessageBox.Show("Haben Sie die angezeigten Labels ausgedruckt?" & vbNewLine &
                                        "Bei Ja werden sie als gedruckt markiert.", "Labels als gedruckt markieren?", MessageBoxButtons.YesNo)
        If abfrage = DialogResult.Yes Then
            ' Each id is updated on its own with "J". The list is whatever the earlier data step
            ' left in this field, so marking depends on that step having run first.
            For Each buch_indi_id As String In Me.arrGetDataForPrintLabelsNewgedruckteLabelsList
                m_Plausi.updateDB_BU_INDI_BCDruckJN(buch_indi_id, "J")
            Next
        End If
    End Sub

    Public Sub btnLehrmittelrueckgabe_Click()
        Try
            Dim ds As DataSet = Me.CreatePrintTableSubUeap
            ' The list is driven by "SubjDaten" of a freshly built data set, with no data filled
            ' in by this method.
            OneStarterForAll(ds, "\Listen\Befehlstableau Lehrmittelrückgabe.lst", combit.Reporting.LlProject.List, "SubjDaten", "")
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "btnLehrmittelrueckgabe_Click" & vbNewLine & ex.Message)
        End Try
    End Sub

    Public Sub btnLehrmittelausgabe_Click()
        Try
            Dim ds As DataSet = Me.CreatePrintTableSubUeap
            ' Same pattern as the return list: the empty structure is printed with the
            ' Lehrmittelausgabe project.
            OneStarterForAll(ds, "\Listen\Befehlstableau Lehrmittelausgabe.lst", combit.Reporting.LlProject.List, "SubjDaten", "")
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "btnLehrmittelausgabe_Click" & vbNewLine & ex.Message)
        End Try
    End Sub

    Public Sub btnTestBarcodes_Click()
        Try
            Dim ds As DataSet = Me.CreatePrintTableSubUeap
            ' Prints the scanner coding list from the empty structure, driven by "SubjDaten".
            OneStarterForAll(ds, "\Listen\Scanner Codierung.lst", combit.Reporting.LlProject.List, "SubjDaten", "")
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "btnTestBarcodes_Click" & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Prints the student list of the chosen class. With no class, it shows a hint instead of
    ''' printing.
    ''' </summary>
    Public Sub btnDLSchuelerDKlasse_Click(lmk As Entities.MetaKlasse)
        Try
            If lmk IsNot Nothing Then
                Dim ds As DataSet = Me.CreatePrintTableSubUeap
                GetDataForPrintKlasse(ds, lmk)
                ' A non-empty m_DListe6 is passed on to the run; otherwise empty text is passed.
                If Me.m_Plausi.m_DListe6 <> "" Then
                    If OneStarterForAll(ds, "\Listen\Schueler.lst", combit.Reporting.LlProject.List, "SubjDaten", Me.m_Plausi.m_DListe6) Then

                    End If
                Else
                    If OneStarterForAll(ds, "\Listen\Schueler.lst", combit.Reporting.LlProject.List, "SubjDaten", "") Then

                    End If
                End If
            Else
                MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus.")
            End If
        Catch ex As Exception
            ' Any error shows the class hint together with the exception message and is also
            ' passed to the silent error handler.
            MessageBox.Show("err:Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills praktikant data and prints it driven by "SubjDaten". Any error is answered with the
    ''' hint to choose a class.
    ''' </summary>
    Public Sub btnDLPraktikanten_Click()
        Try
            Dim ds As DataSet = Me.CreatePrintTableSubUeap
            GetDataForPrintPraktikanten(ds)
            OneStarterForAll(ds, "\Listen\Praktikanten.lst", combit.Reporting.LlProject.List, "SubjDaten", "")
        Catch ex As Exception
            ' The exception text is not shown and is not logged here.
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus.")
        End Try
    End Sub

End Class
