' Fills the tables of a print DataSet ("SubjDaten", "UEAP", "Daten") with rows for List & Label
' reports: items issued to a class or group, item statistics, an item's log book, a copy's
' history, a student's current or full log, and a teacher's current log. Each function reads rows
' through m_Plausi, builds a new row per source row, and copies fields into it. The "Daten"
' routines expect row 0 of "Daten" to already hold the school header, which they copy into every
' new row. Failures inside one row are shown or logged and the loop moves on, so a report can
' print with some rows or fields missing.
Imports System.Drawing
Imports System.Windows.Forms
Imports Npgsql
Imports combit.ListLabel28
Imports System.Data

Imports System.Security.Cryptography
Imports Entities
Imports InventoryBibliothek

Partial Public Class APT_LLPrintExec

#Region "Datenaufbereitung Druck"

#Region "GetDataForPrintAusgegebeneLernmittelKlasse"
    ''' <summary>
    ''' Builds the class or group issue list. The header comes from the first selected item, and the
    ''' usage rows come from m_Plausi.GetAusgegebeneLernmittel for that item only. Each usage row is
    ''' routed to a student insert, a teacher insert, or the class/group branch. The counter i,
    ''' starting at 1, is passed to every insert helper. Outer errors are logged and the function
    ''' still returns True.
    ''' </summary>
    Private Function GetDataForPrintAusgegebeneLernmittelKlasse(ByRef ds As DataSet, ByVal AuswahlLernmittel As List(Of Lernmittel), ByVal klagrup As MetaKlasse) As Boolean
        Try
            Dim i As Integer = 1
            Try
                ' Any failure here is swallowed, such as no row 0, a missing column or klagrup
                ' being Nothing, and the class label stays unset.
                ds.Tables("SubjDaten").Rows(0).Item("Klassenbezeichnung") = klagrup.Bezeichnung
            Catch ex As Exception

            End Try
            ' AuswahlLernmittel must not be empty, because Item(0) on an empty list throws into
            ' the outer catch, which logs and still returns True.
            MapPrintData(ds.Tables("SubjDaten").Rows(0), AuswahlLernmittel.Item(0))

            Dim tmpusage As DataTable = m_Plausi.GetAusgegebeneLernmittel(helper.hlpMake10Null(AuswahlLernmittel.Item(0).ID))
            For Each tmprow As DataRow In tmpusage.Rows
                Dim objSuS As Schueler = Nothing

                ' The student id is tested first, so a usage row carrying both ids is treated as a
                ' student loan.
                If Trim(tmprow("leihSchuelerId").ToString) <> String.Empty Then
                    Dim tmp As DataTable = m_Plausi.getDBSchueler(tmprow("leihSchuelerId").ToString)

                    ' No student row found means nothing is added for this usage row; the loop
                    ' continues.
                    If tmp.Rows.Count > 0 Then
                        MapPrintDataAusgegebeneLernmittelKlasseinsertData2(ds, tmp.Rows(0), i, objSuS)
                    End If
                ElseIf Trim(tmprow("leihlehrerId").ToString) <> String.Empty Then
                    Dim tmp As DataTable = m_Plausi.getDBLehrer(tmprow("leihlehrerId").ToString)

                    ' The teacher lookup is also guarded against Nothing, not only against zero
                    ' rows.
                    If Not tmp Is Nothing AndAlso tmp.Rows.Count > 0 Then
                        MapPrintDataAusgegebeneLernmittelKlasseinsertData2Leh(ds, tmp.Rows(0), i)
                    End If
                Else

                    ' GetType Is compares exact runtime types, so a subclass of Gruppe or Klasse
                    ' would not match either branch and would fall through to the message below.
                    If GetType(Gruppe) Is klagrup.GetType Then
                        Dim tmp As DataTable = m_Plausi.getDB_bu_gruppe_person(klagrup.ID)
                        ' Stops at the first group member whose trimmed schueler_id equals
                        ' objSuS.ID, so at most one row is inserted per usage row.
                        For Each objrowP As DataRow In tmp.Rows
                            If Not objSuS Is Nothing AndAlso Trim(objSuS.ID) = Trim(objrowP.Item("schueler_id").ToString) Then
                                MapPrintDataAusgegebeneLernmittelKlasseinsertData(ds, tmprow, i, objSuS)
                                Exit For
                            End If
                        Next
                    ElseIf GetType(Klasse) Is klagrup.GetType Then


                        Try
                            If Not objSuS Is Nothing Then
                                If objSuS.KlassenKZ = klagrup.Bezeichnung Then
                                    MapPrintDataAusgegebeneLernmittelKlasseinsertData(ds, tmprow, i, objSuS)

                                End If
                            Else
                                MapPrintDataAusgegebeneLernmittelKlasseinsertData(ds, tmprow, i, objSuS)
                            End If

                        Catch ex As Exception
                            m_Plausi.EM.ErrorHandling(ex, "Fehler bei Request objKlasse")
                        End Try
                    Else
                        ' Any other MetaKlasse type aborts the whole loop at the first usage row
                        ' that reaches this branch, and returns False.
                        MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse/Gruppe aus.")
                        Return False
                    End If
                End If
            Next

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintAusgegebeneLernmittelKlasse")
        End Try
        Return True
    End Function
#End Region

#Region "GetDataForPrintLMStatistik"
    ''' <summary>
    ''' Adds one "UEAP" row per selected item. SetStatValuesToTable fills the statistics by item ID
    ''' first, then MapPrintData adds the item's own fields. An item whose row fails shows a message
    ''' and is skipped without stopping the others. The function always returns True.
    ''' </summary>
    Private Function GetDataForPrintLMStatistik(ByRef ds As DataSet, ByVal AuswahlLernmittel As List(Of Lernmittel)) As Boolean
        Try
            For Each obj As Lernmittel In AuswahlLernmittel
                Try
                    Dim tmpbesta As DataRow = ds.Tables("UEAP").NewRow
                    SetStatValuesToTable(obj.ID, tmpbesta)
                    MapPrintData(tmpbesta, obj)
                    ds.Tables("UEAP").Rows.Add(tmpbesta)
                Catch ex As Exception
                    MessageBox.Show("GetDataForPrintLMStatistik1" & ex.Message)
                End Try
            Next
        Catch ex As Exception
            MessageBox.Show("GetDataForPrintLMStatistik2" & ex.Message)
        End Try
        Return True
    End Function
#End Region

#Region "GetDataForPrintLogBuchLernmittel"
    ''' <summary> Datensatz für Log Buch für Lernmittel </summary>
    Private Function GetDataForPrintLogBuchLernmittel(ByRef ds As DataSet, ByVal dtBuchAusleihenForm As List(Of Lernmittel)) As Boolean
        ' The selection form is opened first, and a False result from it cancels printing before
        ' any rows are built.
        Try
            If GetDataForPrintBuecherStarteBuchausleihenForm("Lernmittel für Druck auswählen") = False Then
                Return False
            End If
            ' The Exit For at the end of this loop ends it after the first entry, so only
            ' dtBuchAusleihenForm's first item contributes log rows.
            For Each row As Lernmittel In dtBuchAusleihenForm
                Dim tmpbestas As DataTable = m_Plausi.getDB_BU_LOG_LMDruck(row.ID)
                For Each tmprow As DataRow In tmpbestas.Rows
                    Try
                        Dim tmpbesta As DataRow = ds.Tables("Daten").NewRow
                        tmpbesta("LMtitel1") = tmprow("Buchtitel1").ToString
                        tmpbesta("LMtitel2") = tmprow("Buchtitel2").ToString
                        Try
                            ' The stock id is converted with CInt and padded to ten digits, for
                            ' example 42 becomes "0000000042". DBNull or non-numeric text throws
                            ' and leaves LMBarcode unset.
                            tmpbesta("LMBarcode") = CInt(tmprow("blo_bu_besta_id")).ToString("0000000000")
                        Catch ex As Exception

                        End Try
                        Try
                            ' The "B" prefix marks a copy barcode, while subject barcodes below
                            ' use "S".
                            tmpbesta("LMBarcodeExemplar") = "B" & helper.hlpMake10Null(tmprow("blo_bu_indi_id").ToString)
                        Catch ex As Exception

                        End Try

                        ' This reads header row 0 of "Daten". If that table is empty, the index
                        ' throws, the per-row catch shows a message, and every log row is skipped.
                        tmpbesta("Schulname") = ds.Tables("Daten").Rows(0)("Schulname").ToString
                        tmpbesta("Schulname2") = ds.Tables("Daten").Rows(0)("Schulname2").ToString

                        MapStaticData(tmpbesta, tmprow)

                        ' A log row with neither a student id nor a teacher id is still added, but
                        ' without any subject fields.
                        If tmprow("blo_sch_id").ToString <> "" Then
                            Try
                                Dim tmp As DataTable = m_Plausi.getDBSchueler(tmprow("blo_sch_id").ToString)
                                tmpbesta("SubjVorname") = tmp.Rows(0)("vorname")
                                tmpbesta("SubjNachname") = tmp.Rows(0)("name")
                                tmpbesta("SubjBarcode") = "S" & helper.hlpMake10Null(tmp.Rows(0)("id").ToString)
                                ' Street and house number are joined with a "." between them.
                                tmpbesta("SubjStrasse") = tmp.Rows(0)("strasse").ToString & "." & tmp.Rows(0)("hausnr").ToString
                                tmpbesta("SubjOrt") = tmp.Rows(0)("ort")
                                tmpbesta("SubjPLZ") = tmp.Rows(0)("plz")

                            Catch ex2 As Exception
                                m_Plausi.EM.ErrorHandlingSilent(ex2, "GetDataForPrintLogBuchLernmittel:" & vbNewLine & ex2.Message)
                            End Try
                        ElseIf tmprow("blo_leh_id").ToString <> "" Then
                            Try
                                Dim tmp As DataTable = m_Plausi.getDBLehrer(tmprow("blo_leh_id").ToString)
                                tmpbesta("SubjVorname") = tmp.Rows(0)("vorname")
                                tmpbesta("SubjNachname") = tmp.Rows(0)("name")
                                ' Teachers here get the same "S" prefix as students, unlike the
                                ' "L" used in GetDataForPrintLogBuchLehAktuell.
                                tmpbesta("SubjBarcode") = "S" & helper.hlpMake10Null(tmp.Rows(0)("id").ToString)
                                tmpbesta("SubjStrasse") = tmp.Rows(0)("strasse").ToString & "." & tmp.Rows(0)("hausnr").ToString
                                tmpbesta("SubjOrt") = tmp.Rows(0)("ort")
                                tmpbesta("SubjPLZ") = tmp.Rows(0)("plz")

                            Catch ex2 As Exception
                                m_Plausi.EM.ErrorHandlingSilent(ex2, "GetDataForPrintLogBuchLernmittel:2" & vbNewLine & ex2.Message)
                            End Try
                        End If
                        ds.Tables("Daten").Rows.Add(tmpbesta)

                    Catch ex As Exception
                        MessageBox.Show("GetDataForPrintLogBuchSch" & ex.Message)
                    End Try
                Next
                Exit For
            Next

        Catch ex As Exception
            MessageBox.Show("GetDataForPrintLogBuchSch 2" & ex.Message)
        End Try
        Return True
    End Function
#End Region

#Region "GetDataForPrintLogBuchExemplarHistory"
    ''' <summary> History eines Exemplars </summary>
    Private Function GetDataForPrintLogBuchExemplarHistory(ByRef ds As DataSet, ByVal exemplarID As String) As Boolean
        ' Lists every log entry of one copy. Each entry gets the borrower's name, the item fields,
        ' the full school header from "Daten" row 0 and a formatted price. Only an error outside
        ' the per-row handling returns False.
        Try
            Dim tmpbestas As DataTable = m_Plausi.getDB_BU_LOG_HistoryExemplar(exemplarID)
            For Each tmprow As DataRow In tmpbestas.Rows
                Try
                    Dim tmpbesta As DataRow = ds.Tables("Daten").NewRow

                    ' An empty teacher id sends the row down the student path, even when the
                    ' student id is empty too.
                    If tmprow("BLO_LEH_ID").ToString = String.Empty Then
                        Dim tmp As DataTable = m_Plausi.getDBSchueler(tmprow("BLO_SCH_ID").ToString)
                        ' The "Keine Daten gefunden" placeholder is only written when the lookup
                        ' returns Nothing. An empty result table leaves both name columns unset.
                        If Not tmp Is Nothing Then
                            If tmp.Rows.Count > 0 Then
                                If tmp.Columns.Contains("vorname") Then tmpbesta("SubjVorname") = tmp.Rows(0)("vorname")
                                If tmp.Columns.Contains("name") Then tmpbesta("SubjNachname") = tmp.Rows(0)("name")
                            End If
                        Else
                            tmpbesta("SubjVorname") = "Keine Daten"
                            tmpbesta("SubjNachname") = "gefunden"
                        End If
                    Else
                        Dim tmp As DataTable = m_Plausi.getDBLehrer(tmprow("BLO_LEH_ID").ToString)
                        If Not tmp Is Nothing Then
                            If tmp.Rows.Count > 0 Then
                                If tmp.Columns.Contains("vorname") Then tmpbesta("SubjVorname") = tmp.Rows(0)("vorname")
                                If tmp.Columns.Contains("name") Then tmpbesta("SubjNachname") = tmp.Rows(0)("name")
                            End If
                        Else
                            tmpbesta("SubjVorname") = "Keine Daten"
                            tmpbesta("SubjNachname") = "gefunden"
                        End If
                    End If

                    tmpbesta("LMtitel1") = tmprow("Buchtitel1").ToString
                    tmpbesta("LMtitel2") = tmprow("Buchtitel2").ToString
                    Try
                        ' The stock id goes through hlpMake10Null as text here, not through CInt
                        ' as in GetDataForPrintLogBuchLernmittel.
                        tmpbesta("LMBarcode") = helper.hlpMake10Null(tmprow("blo_bu_besta_id").ToString)
                    Catch ex As Exception

                    End Try
                    Try

                        tmpbesta("LMBarcodeExemplar") = "B" & helper.hlpMake10Null(tmprow("blo_bu_indi_id").ToString)
                    Catch ex As Exception

                    End Try


                    ' All header columns must exist in "Daten" row 0. A missing one throws and
                    ' skips this history row with a message.
                    tmpbesta("Schulname") = ds.Tables("Daten").Rows(0)("Schulname").ToString
                    tmpbesta("Schulname2") = ds.Tables("Daten").Rows(0)("Schulname2").ToString
                    tmpbesta("Strasse") = ds.Tables("Daten").Rows(0)("Strasse").ToString
                    tmpbesta("PLZ") = ds.Tables("Daten").Rows(0)("PLZ").ToString
                    tmpbesta("Ort") = ds.Tables("Daten").Rows(0)("Ort").ToString
                    tmpbesta("Telefon") = ds.Tables("Daten").Rows(0)("Telefon").ToString
                    tmpbesta("faxnummer") = ds.Tables("Daten").Rows(0)("faxnummer").ToString
                    tmpbesta("email") = ds.Tables("Daten").Rows(0)("email").ToString

                    MapStaticData(tmpbesta, tmprow)
                    Try
                        ' The price is shown with two decimals and a euro sign, using the current
                        ' culture's separator, so 12.5 becomes "12.50 €" or "12,50 €". DBNull or
                        ' non-numeric text falls back to the raw value.
                        tmpbesta("xDef1") = Format(CDbl(tmprow("schuelerekpreis")), "0.00") & " €"
                    Catch ex As Exception
                        tmpbesta("xDef1") = tmprow("schuelerekpreis").ToString
                    End Try

                    ds.Tables("Daten").Rows.Add(tmpbesta)

                Catch ex As Exception
                    MessageBox.Show("GetDataForPrintLogBuchSch" & ex.Message)
                End Try
            Next
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLogBuchExemplarHistory")
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "GetDataForPrintLogBuchSchAktuell"
    ''' <summary>
    ''' Lists a student's current loans. Subject and class fields come from the passed objSchueler
    ''' rather than from the log rows.
    ''' </summary>
    Public Function GetDataForPrintLogBuchSchAktuell(ByRef ds As DataSet, ByVal schueler As objSchueler) As Boolean
        Try
            ' An ID of ten zeros is treated as no student, and the function returns False without
            ' touching ds.
            If schueler.ID = "0000000000" Then Return False
            Dim tmpbestas As DataTable = m_Plausi.getDB_BU_LOG_schuelerDruckAktuell(schueler.ID)
            For Each tmprow As DataRow In tmpbestas.Rows
                Try
                    Dim tmpbesta As DataRow = ds.Tables("Daten").NewRow

                    tmpbesta("LMtitel1") = tmprow("Buchtitel1").ToString
                    tmpbesta("LMtitel2") = tmprow("Buchtitel2").ToString
                    Try
                        tmpbesta("LMBarcode") = helper.hlpMake10Null(tmprow("blo_bu_besta_id").ToString)
                    Catch ex As Exception

                    End Try
                    Try

                        tmpbesta("LMBarcodeExemplar") = "B" & helper.hlpMake10Null(tmprow("blo_bu_indi_id").ToString)
                    Catch ex As Exception

                    End Try


                    tmpbesta("Schulname") = ds.Tables("Daten").Rows(0)("Schulname").ToString
                    tmpbesta("Schulname2") = ds.Tables("Daten").Rows(0)("Schulname2").ToString

                    MapStaticData(tmpbesta, tmprow)
                    ' These are assigned after MapStaticData, so they take precedence if it writes
                    ' the same columns.
                    tmpbesta("Klassenbezeichnung") = schueler.KlassenKZ
                    tmpbesta("Klassenlehrer") = schueler.KLLehrerKZ
                    tmpbesta("SubjVorname") = schueler.Vorname
                    tmpbesta("SubjNachname") = schueler.Name
                    tmpbesta("SubjBarcode") = "S" & helper.hlpMake10Null(schueler.ID)
                    tmpbesta("SubjStrasse") = schueler.Strasse
                    tmpbesta("SubjOrt") = schueler.Wohnort
                    tmpbesta("SubjPLZ") = schueler.PLZ

                    ' If CDbl fails, the catch stores the unformatted text instead.
                    Try
                        tmpbesta("xDef1") = Format(CDbl(tmprow("schuelerekpreis")), "0.00") & " €"
                    Catch ex As Exception

                        tmpbesta("xDef1") = tmprow("schuelerekpreis").ToString
                    End Try

                    ds.Tables("Daten").Rows.Add(tmpbesta)

                Catch ex As Exception
                    MessageBox.Show("GetDataForPrintLogBuchSch" & ex.Message)
                End Try
            Next
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLogBuchSchAktuell")
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "GetDataForPrintLogBuchSchGesamt"
    ''' <summary>
    ''' Works like GetDataForPrintLogBuchSchAktuell, but reads the complete log through
    ''' getDB_BU_LOG_schuelerDruckGesamt and has no check for the all-zero ID.
    ''' </summary>
    Private Function GetDataForPrintLogBuchSchGesamt(ByRef ds As DataSet, ByVal schueler As objSchueler) As Boolean
        Try
            Dim tmpbestas As DataTable = m_Plausi.getDB_BU_LOG_schuelerDruckGesamt(schueler.ID)
            Dim tmpsuss As objSchueler = schueler
            For Each tmprow As DataRow In tmpbestas.Rows
                Try
                    Dim tmpbesta As DataRow = ds.Tables("Daten").NewRow

                    tmpbesta("LMtitel1") = tmprow("Buchtitel1").ToString
                    tmpbesta("LMtitel2") = tmprow("Buchtitel2").ToString
                    Try
                        tmpbesta("LMBarcode") = helper.hlpMake10Null(tmprow("blo_bu_besta_id").ToString)
                    Catch ex As Exception

                    End Try
                    Try

                        tmpbesta("LMBarcodeExemplar") = "B" & helper.hlpMake10Null(tmprow("blo_bu_indi_id").ToString)
                    Catch ex As Exception

                    End Try


                    tmpbesta("Schulname") = ds.Tables("Daten").Rows(0)("Schulname").ToString
                    tmpbesta("Schulname2") = ds.Tables("Daten").Rows(0)("Schulname2").ToString
                    MapStaticData(tmpbesta, tmprow)
                    tmpbesta("Klassenbezeichnung") = tmpsuss.KlassenKZ
                    tmpbesta("Klassenlehrer") = tmpsuss.KLLehrerKZ
                    tmpbesta("SubjVorname") = tmpsuss.Vorname
                    tmpbesta("SubjNachname") = tmpsuss.Name
                    ' The barcode uses schueler.ID directly, while the other subject fields are
                    ' read through tmpsuss.
                    tmpbesta("SubjBarcode") = "S" & helper.hlpMake10Null(schueler.ID.ToString)
                    tmpbesta("SubjStrasse") = tmpsuss.Strasse
                    tmpbesta("SubjOrt") = tmpsuss.Wohnort
                    tmpbesta("SubjPLZ") = tmpsuss.PLZ
                    Try
                        tmpbesta("xDef1") = Format(CDbl(tmprow("schuelerekpreis")), "0.00") & " €"
                    Catch ex As Exception

                        tmpbesta("xDef1") = tmprow("schuelerekpreis").ToString
                    End Try

                    ds.Tables("Daten").Rows.Add(tmpbesta)

                Catch ex As Exception
                    MessageBox.Show("GetDataForPrintLogBuchSch" & ex.Message)
                End Try
            Next
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLogBuchSchGesamt")
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "GetDataForPrintLogBuchLehAktuell"
    ''' <summary>
    ''' Lists a teacher's current loans. MapPrintDataZustand fills the item and event fields, and
    ''' the subject fields come from the passed objLehrer. Outer errors are only shown in a message
    ''' box, and the function always returns True.
    ''' </summary>
    Private Function GetDataForPrintLogBuchLehAktuell(ByRef ds As DataSet, ByVal lehrer As objLehrer) As Boolean
        Try
            Dim tmpbestas As DataTable = m_Plausi.getDB_BU_LOG_LehrerDruckAktuell(lehrer.ID)
            Dim tmpsuss As objLehrer = lehrer
            For Each tmprow As DataRow In tmpbestas.Rows
                Try
                    Dim tmpbesta As DataRow = ds.Tables("Daten").NewRow
                    MapPrintDataZustand(tmpbesta, tmprow)


                    tmpbesta("Schulname") = ds.Tables("Daten").Rows(0)("Schulname").ToString
                    tmpbesta("Schulname2") = ds.Tables("Daten").Rows(0)("Schulname2").ToString
                    ' Class and class-teacher columns are blanked because they do not apply to
                    ' teachers.
                    tmpbesta("Klassenbezeichnung") = ""
                    tmpbesta("Klassenlehrer") = ""
                    tmpbesta("SubjVorname") = tmpsuss.VorName
                    tmpbesta("SubjNachname") = tmpsuss.Name
                    ' The "L" prefix marks a teacher barcode here.
                    tmpbesta("SubjBarcode") = "L" & helper.hlpMake10Null(lehrer.ID.ToString)
                    ' The private address fields of objLehrer are used as the subject address.
                    tmpbesta("SubjStrasse") = tmpsuss.PrivatStrasse
                    tmpbesta("SubjOrt") = tmpsuss.PrivatOrt
                    tmpbesta("SubjPLZ") = tmpsuss.PrivatPLZ

                    ds.Tables("Daten").Rows.Add(tmpbesta)

                Catch ex As Exception
                    MessageBox.Show("GetDataForPrintLogBuchSch" & ex.Message)
                End Try
            Next
        Catch ex As Exception
            MessageBox.Show("GetDataForPrintLogBuchSch 2" & ex.Message)
        End Try
        Return True
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Copies one log row into a print row. The parameters run in the opposite direction to their
    ''' names elsewhere in this class: nr is the target and tmpbesta is the source. A missing source
    ''' column in the unguarded assignments throws to the caller, whose per-row catch skips the row.
    ''' </summary>
    Private Sub MapPrintDataZustand(ByRef nr As DataRow, ByRef tmpbesta As DataRow)

        nr("LMtitel1") = tmpbesta("Buchtitel1").ToString
        nr("LMtitel2") = tmpbesta("Buchtitel2").ToString

        ' Both the new and the old condition are copied, so the report can show the change
        ' recorded by this event.
        nr("LMZustand_neu") = tmpbesta("blo_zustand_neu").ToString
        nr("LMZustand_alt") = tmpbesta("blo_zustand_alt").ToString
        nr("Vorgang") = tmpbesta("blo_vorgang").ToString
        nr("VorgangDatum") = tmpbesta("blo_datum").ToString
        nr("VorgangZeit") = tmpbesta("blo_time").ToString

        Try
            ' Barcode failures are swallowed individually, so the other fields are still filled.
            nr("LMBarcode") = helper.hlpMake10Null(tmpbesta("blo_bu_besta_id").ToString)
        Catch ex As Exception

        End Try
        Try
            nr("LMBarcodeExemplar") = "B" & helper.hlpMake10Null(tmpbesta("blo_bu_indi_id").ToString)
        Catch ex As Exception

        End Try
        Try
            ' The price is formatted with two decimals and a euro sign; if conversion fails, the
            ' raw text is used.
            nr("xDef1") = Format(CDbl(tmpbesta("schuelerekpreis")), "0.00") & " €"
        Catch ex As Exception

            nr("xDef1") = tmpbesta("schuelerekpreis").ToString
        End Try
        ' The ISBN is copied last and is unguarded, so a missing ISBNNr column rejects the whole
        ' row after all the earlier fields were set.
        nr("ISBN") = tmpbesta("ISBNNr").ToString

    End Sub
End Class
