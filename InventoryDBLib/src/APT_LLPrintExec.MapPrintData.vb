' Fills the label rows of table "UEAP" in a caller-supplied DataSet for List & Label printing,
' using book stock and copy data. Each GetData function gathers its source records, creates a new
' "UEAP" row per label, lets one of the MapPrintData overloads copy and format the fields, and
' adds the row. The sources are a dialog-filtered copy table, a list of copy ids matched against
' m_Plausi.m_dsBU_BESTA, or a list of Lernmittel entities. The first two reset and fill
' arrGetDataForPrintLabelsNewgedruckteLabelsList with ten-digit copy ids, and they need
' "SubjDaten" to already hold at least one row.
Imports InventoryBibliothek.clsKonfiguration
Imports System.Windows.Forms

Imports Entities
Imports System.Data.OleDb
Imports System

Imports combit.ListLabel28
Imports InventoryBibliothek
Imports Npgsql

Partial Public Class APT_LLPrintExec


    ''' <summary>
    ''' Fills label row nr from a stock row (tmpBesta) and an individual copy row (tmpINDI). The
    ''' guarded blocks run first, and the unguarded assignments further down then overwrite several
    ''' of the same columns. An exception from those later assignments is not caught here, so it
    ''' reaches the caller.
    ''' </summary>
    Private Sub MapPrintData(ByRef nr As DataRow, ByRef tmpBesta As DataRow, ByRef tmpINDI As DataRow)
        With nr
            ' Spalten in Tabelle Labels
            ' =========================
            '"Abteilung", "Ansprechpartner", "Barcode", "BarcodeNum", "Beschaffungsart", _
            '"Buchtitel1", "Buchtitel2", "Datum_Eingang", "Fach", "Garantie", "GarantieBis", _
            '"Herausgeber", "InventarNr", "ISBN", "Jahr", "Kaufdatum", _
            '"Kaufpreis", "Klassenstufe_Von", "Klassenstufe_Bis", "Preis_Leiher", "Preis_Schule", _
            '"Preis_ms", "RaumBemerkung", "RaumBezeichnung", "Sachbegriff", _
            '"LagerArt", "SerienNr", "Standort", "Stueckzahl", "Verantwortlicher", _
            '"Schulart", "LMZustand_alt"), "LMZustand_neu"), "Autoren"
            ' =========================

            Try
                ' Any failure, such as a missing "jahrgang_ab" column, is swallowed, and the two
                ' grade columns keep their previous values.
                .Item("Klassenstufe_Von") = tmpBesta.Item("jahrgang_ab")
                .Item("Klassenstufe_Bis") = tmpBesta.Item("Jahrgang_bis")
            Catch ex As Exception
            End Try

            Try
                ' Uses "BBeschDat" when the stock row has it and otherwise falls back to
                ' "BeschDat". If neither column exists, the exception is swallowed.
                If tmpBesta.Table.Columns.Contains("BBeschDat") = True Then
                    .Item("Datum_Eingang") = tmpBesta.Item("BBeschDat")
                Else
                    .Item("Datum_Eingang") = tmpBesta.Item("BeschDat")
                End If

            Catch
            End Try

            Try
                .Item("Barcode") = CInt(tmpBesta.Item("BuchId")).ToString("0000000000")
                .Item("BarcodeNum") = CInt(tmpBesta.Item("BuchId")).ToString("0000000000")
            Catch ex As Exception

            End Try

            Try
                If tmpBesta.Table.Columns.Contains("zustand") = True Then
                    ' The same converted condition text goes into both the old and the new
                    ' condition column.
                    .Item("LMZustand_alt") = m_Plausi.GetZustandLM(tmpBesta.Item("zustand").ToString)
                    .Item("LMZustand_neu") = m_Plausi.GetZustandLM(tmpBesta.Item("zustand").ToString)
                End If
            Catch ex As Exception

            End Try

            Try
                .Item("Herausgeber") = tmpBesta.Item("Herausgeber").ToString
                ' "Lieferant" is written only when the label table has that column, and it gets
                ' the publisher value.
                If .Table.Columns.Contains("Lieferant") = True Then .Item("Lieferant") = tmpBesta.Item("herausgeber").ToString
                .Item("Autoren") = tmpBesta.Item("Autoren").ToString
            Catch ex As Exception

            End Try

            Try
                ' If the plain "Auflage" column is missing, the Catch retries with the qualified
                ' name "bu_indi.Auflage". A failure there is not caught.
                .Item("Auflage") = tmpBesta.Item("Auflage").ToString
            Catch ex As Exception
                .Item("Auflage") = tmpBesta.Item("bu_indi.Auflage").ToString
            End Try

            '============================

            .Item("Barcode") = "B" & helper.hlpMake10Null(tmpINDI.Item("ID").ToString)
            .Item("BarcodeNum") = "B" & helper.hlpMake10Null(tmpINDI.Item("ID").ToString)

            ' These assignments repeat the guarded ones above without a Try. "Lieferant" must
            ' therefore exist in the label table, or the whole call fails.
            .Item("Lieferant") = tmpBesta.Item("herausgeber").ToString
            .Item("Herausgeber") = tmpBesta.Item("Herausgeber").ToString
            .Item("Autoren") = tmpBesta.Item("Autoren").ToString

            .Item("Buchtitel1") = tmpBesta.Item("Buchtitel1").ToString
            .Item("Buchtitel2") = tmpBesta.Item("Buchtitel2").ToString
            .Item("Fach") = tmpBesta.Item("Fach").ToString
            .Item("ISBN") = tmpBesta.Item("ISBNNr").ToString
            ' "Kaufdatum" receives the stock's "jahrgang" value, not a real date.
            .Item("Kaufdatum") = tmpBesta.Item("jahrgang").ToString
            .Item("Schulart") = tmpBesta.Item("SchulartKZ").ToString

            'Preise
            Try
                Dim tmpval As Double = 0.0
                Dim tmpResult As Boolean = Double.TryParse(CStr(tmpBesta.Item("Listenpreis")), tmpval)
                ' A parseable price is formatted with two decimals and a euro sign, so 12.5 gives
                ' "12.50 €", with the decimal separator following the current culture. Anything
                ' unparseable, including DBNull, is copied as its raw text.
                If tmpResult Then .Item("Kaufpreis") = Format(CDbl(tmpBesta.Item("Listenpreis")), "0.00") + " €" Else .Item("Kaufpreis") = tmpBesta.Item("Listenpreis").ToString
            Catch ex As Exception
                .Item("Kaufpreis") = tmpBesta.Item("Listenpreis").ToString
            End Try

            Try
                Dim tmpval2 As Double = 0.0
                Dim tmpResult2 As Boolean = Double.TryParse(CStr(tmpBesta.Item("schuelerekpreis")), tmpval2)
                If tmpResult2 Then .Item("Preis_ms") = Format(CDbl(tmpBesta.Item("schuelerekpreis")), "0.00") + " €" Else .Item("Preis_ms") = tmpBesta.Item("schuelerekpreis").ToString
            Catch ex As Exception
                .Item("Preis_ms") = tmpBesta.Item("schuelerekpreis").ToString
            End Try

            Try
                Dim tmpval3 As Double = 0.0
                Dim tmpResult3 As Boolean = Double.TryParse(CStr(tmpBesta.Item("schulekpreis")), tmpval3)
                If tmpResult3 Then .Item("Preis_Schule") = Format(CDbl(tmpBesta.Item("schulekpreis")), "0.00") + " €" Else .Item("Preis_Schule") = tmpBesta.Item("schulekpreis").ToString
            Catch ex As Exception
                .Item("Preis_Schule") = tmpBesta.Item("schulekpreis").ToString
            End Try

            Try
                Dim tmpval4 As Double = 0.0
                ' "Preis_Leiher" uses the same source column, "schuelerekpreis", as "Preis_ms", so
                ' both label prices always match.
                Dim tmpResult4 As Boolean = Double.TryParse(CStr(tmpBesta.Item("schuelerekpreis")), tmpval4)
                If tmpResult4 Then .Item("Preis_Leiher") = Format(CDbl(tmpBesta.Item("schuelerekpreis")), "0.00") + " €" Else .Item("Preis_Leiher") = tmpBesta.Item("schuelerekpreis").ToString
            Catch ex As Exception
                .Item("Preis_Leiher") = tmpBesta.Item("schuelerekpreis").ToString
            End Try

            ' The remaining label columns have no source in the book data and are set to empty
            ' strings. They are outside any Try, so each column must exist in the label table.
            Dim tmpLeer As String = ""

            .Item("Abteilung") = tmpLeer
            .Item("Ansprechpartner") = tmpLeer
            .Item("Beschaffungsart") = tmpLeer
            .Item("GarantieBis") = tmpLeer
            .Item("InventarNr") = tmpLeer
            .Item("Jahr") = tmpLeer
            .Item("RaumBemerkung") = tmpLeer
            .Item("RaumBezeichnung") = tmpLeer
            .Item("Sachbegriff") = tmpLeer
            .Item("LagerArt") = tmpLeer
            .Item("SerienNr") = tmpLeer
            .Item("Standort") = tmpLeer
            .Item("Stueckzahl") = tmpLeer
            .Item("Verantwortlicher") = tmpLeer
        End With
    End Sub
    ''' <summary>
    ''' Entity overload, used by GetDataForPrintBuecher. Every block is wrapped separately, so a
    ''' failing property or missing column leaves only that group unset.
    ''' </summary>
    Private Sub MapPrintData(ByRef nr As DataRow, ByRef tmpBesta As Lernmittel)
        With nr
            ' Spalten in Tabelle Labels
            ' =========================
            '"Abteilung", "Ansprechpartner", "Barcode", "BarcodeNum", "Beschaffungsart", _
            '"Buchtitel1", "Buchtitel2", "Datum_Eingang", "Fach", "Garantie", "GarantieBis", _
            '"Herausgeber", "InventarNr", "ISBN", "Jahr", "Kaufdatum", _
            '"Kaufpreis", "Klassenstufe_Von", "Klassenstufe_Bis", "Preis_Leiher", "Preis_Schule", _
            '"Preis_ms", "RaumBemerkung", "RaumBezeichnung", "Sachbegriff", _
            '"LagerArt", "SerienNr", "Standort", "Stueckzahl", "Verantwortlicher", _
            '"Schulart", "LMZustand_alt"), "LMZustand_neu"), "Autoren"
            ' =========================

            Try
                .Item("Klassenstufe_Von") = tmpBesta.JahrgangAb
                .Item("Klassenstufe_Bis") = tmpBesta.JahrgangBis
            Catch ex As Exception
            End Try

            Try
                ' Unlike the row-based overloads, the raw Id goes into the barcode with no padding
                ' and no "B" prefix.
                .Item("Barcode") = tmpBesta.Id
                .Item("BarcodeNum") = tmpBesta.Id
            Catch ex As Exception
            End Try

            Try
                .Item("Herausgeber") = tmpBesta.Herausgeber
                If .Table.Columns.Contains("Lieferant") = True Then .Item("Lieferant") = tmpBesta.Herausgeber
                .Item("Autoren") = tmpBesta.Autor
            Catch ex As Exception
            End Try

            Try
                .Item("Auflage") = tmpBesta.Auflage
            Catch ex As Exception
            End Try

            Try
                .Item("Buchtitel1") = tmpBesta.Titel1
                .Item("Buchtitel2") = tmpBesta.Titel2
                .Item("ISBN") = tmpBesta.ISBN
            Catch ex As Exception
            End Try

            Try
                ' If aktSchulart is Nothing, the exception also skips "Fach" and "Kaufdatum",
                ' because they are in the same Try.
                .Item("Schulart") = tmpBesta.aktSchulart.Bezeichnung
                .Item("Fach") = tmpBesta.aktFach
                .Item("Kaufdatum") = tmpBesta.Jahrgang
            Catch ex As Exception
            End Try

            'Preise
            Try
                ' CDbl fails on values it cannot convert, such as an empty string. The Catch then
                ' leaves "Kaufpreis" untouched rather than writing raw text.
                .Item("Kaufpreis") = Format(CDbl(tmpBesta.PreisListe), "0.00") + " €"
            Catch
            End Try

            Try
                .Item("Preis_ms") = Format(CDbl(tmpBesta.PreisSchueler), "0.00") + " €"
            Catch
            End Try

            Try
                .Item("Preis_Leiher") = Format(CDbl(tmpBesta.PreisSchueler), "0.00") + " €"
            Catch
            End Try

            Try
                .Item("Preis_Schule") = Format(CDbl(tmpBesta.PreisSchule), "0.00") + " €"
            Catch
            End Try

            ' Blanks the label columns that have no counterpart in the entity. If one column is
            ' missing, the rest after it stay unset.
            Try
                Dim tmpLeer As String
                tmpLeer = ""

                .Item("Abteilung") = tmpLeer
                .Item("Ansprechpartner") = tmpLeer
                .Item("Beschaffungsart") = tmpLeer
                .Item("GarantieBis") = tmpLeer
                .Item("InventarNr") = tmpLeer
                .Item("Jahr") = tmpLeer
                .Item("RaumBemerkung") = tmpLeer
                .Item("RaumBezeichnung") = tmpLeer
                .Item("Sachbegriff") = tmpLeer
                .Item("LagerArt") = tmpLeer
                .Item("SerienNr") = tmpLeer
                .Item("Standort") = tmpLeer
                .Item("Stueckzahl") = tmpLeer
                .Item("Verantwortlicher") = tmpLeer
            Catch ex As Exception
            End Try
        End With
    End Sub
    ''' <summary>
    ''' Single-row overload, used by GetDataForPrintLabelsNew. Nearly every copy first checks that
    ''' the target column and the source column exist, so differing table shapes just leave fields
    ''' unset instead of throwing.
    ''' </summary>
    Private Sub MapPrintData(ByRef nr As DataRow, ByRef tmpBesta As DataRow)
        With nr
            ' Spalten in Tabelle Labels
            ' =========================
            '"Abteilung", "Ansprechpartner", "Barcode", "BarcodeNum", "Beschaffungsart", _
            '"Buchtitel1", "Buchtitel2", "Datum_Eingang", "Fach", "Garantie", "GarantieBis", _
            '"Herausgeber", "InventarNr", "ISBN", "Jahr", "Kaufdatum", _
            '"Kaufpreis", "Klassenstufe_Von", "Klassenstufe_Bis", "Preis_Leiher", "Preis_Schule", _
            '"Preis_ms", "RaumBemerkung", "RaumBezeichnung", "Sachbegriff", _
            '"LagerArt", "SerienNr", "Standort", "Stueckzahl", "Verantwortlicher", _
            '"Schulart", "LMZustand_alt"), "LMZustand_neu"), "Autoren"
            ' =========================

            Try
                ' Only "Klassenstufe_Von" is checked on the target side. A missing
                ' "Klassenstufe_Bis" throws after the first assignment, and the exception is
                ' swallowed.
                If .Table.Columns.Contains("Klassenstufe_Von") _
                    And tmpBesta.Table.Columns.Contains("jahrgang_ab") _
                    And tmpBesta.Table.Columns.Contains("Jahrgang_bis") _
                Then
                    .Item("Klassenstufe_Von") = tmpBesta.Item("jahrgang_ab")
                    .Item("Klassenstufe_Bis") = tmpBesta.Item("Jahrgang_bis")
                End If
            Catch ex As Exception
            End Try

            Try
                ' The Else branch also runs when the label table lacks "Datum_Eingang". It then
                ' tries "BeschDat", and that exception is swallowed too.
                If tmpBesta.Table.Columns.Contains("BBeschDat") = True And .Table.Columns.Contains("Datum_Eingang") = True Then
                    .Item("Datum_Eingang") = tmpBesta.Item("BBeschDat")
                Else
                    .Item("Datum_Eingang") = tmpBesta.Item("BeschDat")
                End If
            Catch ex As Exception
            End Try

            Try
                ' Sets a ten-digit barcode without prefix. GetDataForPrintLabelsNew overwrites it
                ' right after this call with a "B"-prefixed value.
                If tmpBesta.Table.Columns.Contains("Id") = True And .Table.Columns.Contains("Barcode") = True Then
                    .Item("Barcode") = CInt(tmpBesta.Item("Id")).ToString("0000000000")
                    .Item("BarcodeNum") = CInt(tmpBesta.Item("Id")).ToString("0000000000")
                End If
            Catch ex As Exception
            End Try

            Try
                ' Here the raw condition text is copied without GetZustandLM, and only into
                ' "LMZustand_alt".
                If tmpBesta.Table.Columns.Contains("zustand") = True And .Table.Columns.Contains("LMZustand_alt") = True Then
                    .Item("LMZustand_alt") = tmpBesta.Item("zustand").ToString
                End If
            Catch ex As Exception
            End Try

            Try
                If tmpBesta.Table.Columns.Contains("Herausgeber") = True And .Table.Columns.Contains("Herausgeber") = True Then
                    .Item("Herausgeber") = tmpBesta.Item("Herausgeber").ToString
                End If

                If .Table.Columns.Contains("Lieferant") = True And tmpBesta.Table.Columns.Contains("Herausgeber") = True Then
                    .Item("Lieferant") = tmpBesta.Item("herausgeber").ToString
                End If

                If .Table.Columns.Contains("Autoren") = True And tmpBesta.Table.Columns.Contains("Autoren") = True Then
                    .Item("Autoren") = tmpBesta.Item("Autoren").ToString
                End If
            Catch ex As Exception
            End Try

            Try
                If .Table.Columns.Contains("Buchtitel1") = True And tmpBesta.Table.Columns.Contains("Buchtitel1") = True Then
                    .Item("Buchtitel1") = tmpBesta.Item("Buchtitel1").ToString
                End If

                If .Table.Columns.Contains("ISBN") = True And tmpBesta.Table.Columns.Contains("ISBNNr") = True Then
                    .Item("ISBN") = tmpBesta.Item("ISBNNr").ToString
                End If

                If .Table.Columns.Contains("Buchtitel2") = True And tmpBesta.Table.Columns.Contains("Buchtitel2") = True Then
                    .Item("Buchtitel2") = tmpBesta.Item("Buchtitel2").ToString
                End If
            Catch ex As Exception
            End Try

            Try
                If .Table.Columns.Contains("Fach") = True And tmpBesta.Table.Columns.Contains("Fach") = True Then
                    .Item("Fach") = tmpBesta.Item("Fach").ToString
                End If

                If .Table.Columns.Contains("Kaufdatum") = True And tmpBesta.Table.Columns.Contains("jahrgang") = True Then
                    .Item("Kaufdatum") = tmpBesta.Item("jahrgang").ToString
                End If

                If .Table.Columns.Contains("Schulart") = True And tmpBesta.Table.Columns.Contains("SchulartKZ") = True Then
                    .Item("Schulart") = tmpBesta.Item("SchulartKZ").ToString
                End If
            Catch ex As Exception
            End Try

            'Preise
            Try
                If .Table.Columns.Contains("Kaufpreis") = True And tmpBesta.Table.Columns.Contains("Listenpreis") = True Then
                    ' DBNull turns into "" via ToString, so a missing price gives an empty
                    ' "Kaufpreis". Non-numeric text makes CDbl throw, which leaves the column
                    ' unchanged.
                    If Not tmpBesta.Item("Listenpreis").ToString = "" Then
                        If .Table.Columns.Contains("Kaufpreis") Then .Item("Kaufpreis") = Format(CDbl(tmpBesta.Item("Listenpreis")), "0.00") + " €"
                    Else
                        .Item("Kaufpreis") = ""
                    End If
                End If
            Catch
            End Try

            Try
                If .Table.Columns.Contains("Preis_ms") = True And tmpBesta.Table.Columns.Contains("schuelerekpreis") = True Then
                    If Not tmpBesta.Item("schuelerekpreis").ToString = "" Then
                        If .Table.Columns.Contains("Preis_ms") Then .Item("Preis_ms") = Format(CDbl(tmpBesta.Item("schuelerekpreis")), "0.00") + " €"
                    Else
                        .Item("Preis_ms") = ""
                    End If
                End If
            Catch
            End Try

            Try
                ' Unlike the other price blocks, only the source column is checked up front. The
                ' target check sits on the formatting line, but the empty-value branch writes
                ' "Preis_Leiher" unchecked.
                If tmpBesta.Table.Columns.Contains("schuelerekpreis") = True Then
                    If Not tmpBesta.Item("schuelerekpreis").ToString = "" Then
                        If .Table.Columns.Contains("Preis_Leiher") Then .Item("Preis_Leiher") = Format(CDbl(tmpBesta.Item("schuelerekpreis")), "0.00") + " €"
                    Else
                        .Item("Preis_Leiher") = ""
                    End If
                End If
            Catch
            End Try

            Try
                If .Table.Columns.Contains("Preis_Schule") = True And tmpBesta.Table.Columns.Contains("schulekpreis") = True Then
                    If Not tmpBesta.Item("schulekpreis").ToString = "" Then
                        If .Table.Columns.Contains("Preis_Schule") Then .Item("Preis_Schule") = Format(CDbl(tmpBesta.Item("schulekpreis")), "0.00") + " €"
                    Else
                        .Item("Preis_Schule") = ""
                    End If
                End If
            Catch
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Loads every copy via m_Plausi.getDB_BU_INDIAllBCDruck and lets the user edit that table in
    ''' dlgDruckAnzExemplare. It then builds one label per copy whose "bcdruckjn" is not "J". It
    ''' returns False only on Cancel; it returns True even after errors.
    ''' </summary>
    Private Function GetDataForPrintLabelsNew(ByRef ds As System.Data.DataSet) As Boolean
        Try
            arrGetDataForPrintLabelsNewgedruckteLabelsList = New List(Of String)

            Dim tmpView As DataTable = m_Plausi.getDB_BU_INDIAllBCDruck()

            Dim printdlg As New dlgDruckAnzExemplare

            printdlg.dtView = tmpView
            printdlg.ShowDialog()
            ' The dialog may replace or modify dtView, so the table is read back before the loop
            ' uses it.
            tmpView = printdlg.dtView
            Dim dlgResult As DialogResult = printdlg.DialogResult
            printdlg.Dispose()
            ' Only Cancel stops the print. Any other dialog result, including closing the window,
            ' continues.
            If dlgResult = DialogResult.Cancel Then Return False

            Dim neuLFDNr As Integer = 1

            Dim neuLblId As Integer = 1

            ' Every label row gets UE_SD_ID 1, which links it to the single "SubjDaten" row whose
            ' SD_ID is set here. That row must already exist.
            ds.Tables("SubjDaten").Rows(0).Item("SD_ID") = neuLblId

            For Each tmpRow As DataRow In tmpView.Rows
                Try
                    If tmpRow.Item("bcdruckjn").ToString <> "J" Then
                        Dim neueLabelnr As DataRow = ds.Tables("UEAP").NewRow
                        neueLabelnr.Item("UE_SD_ID") = neuLblId
                        MapPrintData(neueLabelnr, tmpRow)

                        ' The running number follows the added labels, skipping the excluded
                        ' copies: the first label gets 1, the second 2, and so on.
                        neueLabelnr.Item("LFDNr") = neuLFDNr
                        ' Overwrites the barcode from MapPrintData with a "B" prefix, so Id 42
                        ' gives "B0000000042". The list below gets "0000000042" without the
                        ' prefix.
                        neueLabelnr.Item("Barcode") = "B" & CInt(tmpRow.Item("Id")).ToString("0000000000")
                        neueLabelnr.Item("BarcodeNum") = "B" & CInt(tmpRow.Item("Id")).ToString("0000000000")

                        ds.Tables("UEAP").Rows.Add(neueLabelnr)

                        neuLFDNr += 1
                        arrGetDataForPrintLabelsNewgedruckteLabelsList.Add(CInt(tmpRow.Item("ID").ToString).ToString("0000000000"))
                    End If

                Catch ex As Exception
                    ' A failing row is reported and skipped, and the loop goes on with the next
                    ' copy.
                    MessageBox.Show("LLGetDataForPrintLabelsNew" + vbCrLf + ex.Message)
                End Try
            Next
        Catch ex As Exception
            MessageBox.Show("LLGetDataForPrintLabelsNew2" + vbCrLf + ex.Message)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds labels for the given copy ids. Each id is looked up with getDB_BU_INDIExemplar, and
    ''' its stock row is then searched in m_Plausi.m_dsBU_BESTA by BuchId. "LFDNr" is not set on
    ''' these rows.
    ''' </summary>
    Private Function GetDataForPrintLabelSingle(ByRef ds As System.Data.DataSet, Bu_Indi_id As String()) As Boolean
        Dim neuLFDNr As Integer = 1
        Dim neuLblId As Integer = 1

        arrGetDataForPrintLabelsNewgedruckteLabelsList = New List(Of String)

        Dim tmpRowIndi As DataRow
        Dim tmpRowBuchBesta As DataRow
        Dim text As String
        Try
            ds.Tables("SubjDaten").Rows(0).Item("SD_ID") = neuLblId

            For Each text In Bu_Indi_id
                For Each tmpRowIndi In m_Plausi.getDB_BU_INDIExemplar(text).Rows
                    ' Only an exemplar row whose id text equals the requested id exactly is used,
                    ' and the Exit For stops after the first such row.
                    If text = tmpRowIndi.Item("id").ToString Then
                        'suche passende buchbestand dazu
                        For Each tmpRowBuchBesta In m_Plausi.m_dsBU_BESTA.Rows
                            Try
                                ' Every stock row with a matching BuchId produces a label.
                                ' Duplicate BuchIds therefore give several labels, and the id is
                                ' added to the list once per label.
                                If tmpRowBuchBesta.Item("BuchId").ToString = tmpRowIndi.Item("BuchID").ToString Then

                                    Dim neueLabelnr As DataRow = ds.Tables("UEAP").NewRow
                                    neueLabelnr.Item("UE_SD_ID") = neuLblId
                                    MapPrintData(neueLabelnr, tmpRowBuchBesta, tmpRowIndi)
                                    ds.Tables("UEAP").Rows.Add(neueLabelnr)

                                    arrGetDataForPrintLabelsNewgedruckteLabelsList.Add(text)
                                    neuLFDNr += 1
                                End If
                            Catch ex As Exception
                                ' The error is reported and the scan continues with the next stock
                                ' row.
                                MessageBox.Show(vbCrLf + ex.Message)
                            End Try
                        Next

                        Exit For
                    End If
                Next
            Next
        Catch ex As Exception
            MessageBox.Show(vbCrLf + ex.Message)
        End Try

        Return True
    End Function

    Private Function GetDataForPrintBuecherStarteBuchausleihenForm(ByVal text As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Adds one label per Lernmittel via the entity overload. Unlike the other builders, it sets no
    ''' "UE_SD_ID", touches no "SubjDaten" row and does not fill the printed-id list.
    ''' </summary>
    Private Function GetDataForPrintBuecher(ByRef ds As System.Data.DataSet, ByVal AuswahlBuBesta As List(Of Entities.Lernmittel)) As Boolean
        Try
            For Each t As Lernmittel In AuswahlBuBesta
                Try
                    Dim neueLabelnr As DataRow = ds.Tables("UEAP").NewRow
                    MapPrintData(neueLabelnr, t)
                    ds.Tables("UEAP").Rows.Add(neueLabelnr)
                Catch ex As Exception
                    ' A failing entity is reported and skipped, and the remaining ones are still
                    ' added.
                    MessageBox.Show("#4984356" + vbCrLf + ex.Message)
                End Try
            Next
        Catch ex As Exception
            MessageBox.Show("#098652" + vbCrLf + ex.Message)
            ' Only an exception outside the per-item Try, such as a Nothing list, makes this
            ' builder return False.
            Return False
        End Try
        Return True
    End Function

End Class
