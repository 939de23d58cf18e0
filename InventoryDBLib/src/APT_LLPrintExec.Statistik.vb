' Fills rows of a print DataSet: per-book stock statistics broken down by condition, one barcode
' row per class, and a numbered reminder list with price totals. SetStatValuesToTable runs five
' per-condition count queries for one book and picks the count column name that the current host
' program's database returns. It hands each result to a Map method, which zeroes six condition
' columns, copies the matching counts and writes their sum. GetDataForPrintKlassen and
' GetDataForPrintMahnliste append rows to the caller's UEAP table, and the reminder list also
' writes running totals into a SUBJDATEN row. Errors are passed to m_Plausi.EM.ErrorHandling and
' not rethrown, and both row builders return True whatever happens.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Entities
Imports InventoryBibliothek
Imports combit.ListLabel28.DataProviders
Imports InventoryDBLib.helper
Imports combit.ListLabel28

Partial Public Class APT_LLPrintExec

    ''' <summary>
    ''' Fills every stat_* column of newrow for one book. The caller must supply a row whose table
    ''' already defines all thirty stat columns, because the Map methods below write to them by
    ''' name.
    ''' </summary>
    Private Sub SetStatValuesToTable(ByVal buchID As String, ByRef newrow As DataRow)
        ' The local names do not match the queries they hold: the Ausgeliehen result goes to
        ' MapStatVerliehen, the Gesamt result to MapStatGesamt, the Lager result to MapStatiLager,
        ' and so on, pairing each query with the category of the same meaning.
        Dim anzGesamt As DataTable = Me.m_Plausi.getDB_BU_INDIBooksAnzahlZustandAusgeliehen(buchID)
        Dim anzVerkauft As DataTable = Me.m_Plausi.getDB_BU_INDIBooksAnzahlZustandGesamt(buchID)
        Dim anziLager As DataTable = Me.m_Plausi.getDB_BU_INDIBooksAnzahlZustandLager(buchID)
        Dim anzverkauftGesamt As DataTable = Me.m_Plausi.getDB_BU_INDIBooksAnzahlZustandVerkauft(buchID)
        Dim anzVerschwunden As DataTable = Me.m_Plausi.getDB_BU_INDIBooksAnzahlZustandVerschwunden(buchID)

        ' Each host database names the aggregated count column differently, so the Map methods
        ' read the count under this name instead of a fixed one.
        Dim colName4 As String = ""

        Select Case Me.m_Plausi.m_HostAnwendung
            Case helper.HostProgramm.SVP
                colName4 = "count"
            Case helper.HostProgramm.ASV
                colName4 = "count"
            Case helper.HostProgramm.Standalone

                colName4 = "Expr1000"
            Case helper.HostProgramm.SPlan, helper.HostProgramm.Schild
                colName4 = "Expr1000"
            Case helper.HostProgramm.Atlantis
                colName4 = "count(bu_indi.zustand)"
            Case Else
                ' An unknown host raises here, after all five queries have already run and before
                ' newrow is touched.
                Throw New NotImplementedException
        End Select

        ' Each call writes only its own category's seven columns, so these calls can run in any
        ' order.
        MapStatVerliehen(newrow, anzGesamt, colName4)
        MapStatGesamt(newrow, anzVerkauft, colName4)
        MapStatiLager(newrow, anziLager, colName4)
        MapStatverkauft(newrow, anzverkauftGesamt, colName4)
        MapStatverschwunden(newrow, anzVerschwunden, colName4)

    End Sub


    ''' <summary>
    ''' Expects dt4 rows of the form (zustand, count). Example: rows ("n", 3) and ("G ", 2) give neu
    ''' = 3, gut = 2, the other four 0, and stat_verschwunden_gesamt = 5.
    ''' </summary>
    Private Sub MapStatverschwunden(ByRef newrow As DataRow, ByVal dt4 As DataTable, ByVal resultSpalteName As String)

        ' The zero defaults keep a condition with no result row from staying DBNull, which would
        ' make the CInt sum below throw.
        newrow("stat_unbek_verschwunden") = 0
        newrow("stat_neu_verschwunden") = 0
        newrow("stat_gut_verschwunden") = 0
        newrow("stat_mittel_verschwunden") = 0
        newrow("stat_schlecht_verschwunden") = 0
        newrow("stat_unzureichend_verschwunden") = 0

        ' Codes are matched after trimming and upper-casing. A code outside U/N/G/M/S/Z is
        ' ignored, and if a code appears twice the later row overwrites the earlier count.
        For Each row As DataRow In dt4.Rows
            If Trim(row("zustand").ToString.ToUpper) = "U" Then
                newrow("stat_unbek_verschwunden") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "N" Then
                newrow("stat_neu_verschwunden") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "G" Then
                newrow("stat_gut_verschwunden") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "M" Then
                newrow("stat_mittel_verschwunden") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "S" Then
                newrow("stat_schlecht_verschwunden") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "Z" Then
                newrow("stat_unzureichend_verschwunden") = row(resultSpalteName)
            End If
        Next

        ' CInt throws if a copied count is DBNull or not numeric, and the exception leaves the
        ' method.
        newrow("stat_verschwunden_gesamt") = CInt(newrow("stat_unzureichend_verschwunden")) + CInt(newrow("stat_schlecht_verschwunden")) + CInt(newrow("stat_neu_verschwunden")) + CInt(newrow("stat_mittel_verschwunden")) + CInt(newrow("stat_gut_verschwunden")) + CInt(newrow("stat_unbek_verschwunden"))

    End Sub

    ''' <summary>
    ''' Same scheme as MapStatverschwunden, applied to the sold counts and filling the *_verkauft
    ''' columns and stat_verkauft_gesamt.
    ''' </summary>
    Private Sub MapStatverkauft(ByRef newrow As DataRow, ByVal dt3 As DataTable, ByVal resultSpalteName As String)

        newrow("stat_unbek_verkauft") = 0
        newrow("stat_neu_verkauft") = 0
        newrow("stat_gut_verkauft") = 0
        newrow("stat_mittel_verkauft") = 0
        newrow("stat_schlecht_verkauft") = 0
        newrow("stat_unzureichend_verkauft") = 0

        For Each row As DataRow In dt3.Rows
            If Trim(row("zustand").ToString.ToUpper) = "U" Then
                newrow("stat_unbek_verkauft") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "N" Then
                newrow("stat_neu_verkauft") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "G" Then
                newrow("stat_gut_verkauft") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "M" Then
                newrow("stat_mittel_verkauft") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "S" Then
                newrow("stat_schlecht_verkauft") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "Z" Then
                newrow("stat_unzureichend_verkauft") = row(resultSpalteName)
            End If
        Next

        newrow("stat_verkauft_gesamt") = CInt(newrow("stat_unzureichend_verkauft")) + CInt(newrow("stat_schlecht_verkauft")) + CInt(newrow("stat_neu_verkauft")) + CInt(newrow("stat_mittel_verkauft")) + CInt(newrow("stat_gut_verkauft")) + CInt(newrow("stat_unbek_verkauft"))

    End Sub

    ''' <summary>
    ''' Same scheme, applied to the lent counts, ending in stat_verliehen_gesamt.
    ''' </summary>
    Private Sub MapStatVerliehen(ByRef newrow As DataRow, ByVal dt As DataTable, ByVal resultSpalteName As String)

        newrow("stat_unbek_verliehen") = 0
        newrow("stat_neu_verliehen") = 0
        newrow("stat_gut_verliehen") = 0
        newrow("stat_mittel_verliehen") = 0
        newrow("stat_schlecht_verliehen") = 0
        newrow("stat_unzureichend_verliehen") = 0

        For Each row As DataRow In dt.Rows
            If Trim(row("zustand").ToString.ToUpper) = "U" Then
                newrow("stat_unbek_verliehen") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "N" Then
                newrow("stat_neu_verliehen") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "G" Then
                newrow("stat_gut_verliehen") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "M" Then
                newrow("stat_mittel_verliehen") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "S" Then
                newrow("stat_schlecht_verliehen") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "Z" Then
                newrow("stat_unzureichend_verliehen") = row(resultSpalteName)
            End If
        Next

        newrow("stat_verliehen_gesamt") = CInt(newrow("stat_unzureichend_verliehen")) + CInt(newrow("stat_unbek_verliehen")) + CInt(newrow("stat_neu_verliehen")) + CInt(newrow("stat_gut_verliehen")) + CInt(newrow("stat_mittel_verliehen")) + CInt(newrow("stat_schlecht_verliehen"))
    End Sub

    ''' <summary>
    ''' Same scheme, applied to the overall counts, ending in stat_Gesamt_gesamt.
    ''' </summary>
    Private Sub MapStatGesamt(ByRef newrow As DataRow, ByVal dt1 As DataTable, ByVal resultSpalteName As String)

        newrow("stat_unbek_Gesamt") = 0
        newrow("stat_neu_Gesamt") = 0
        newrow("stat_gut_Gesamt") = 0
        newrow("stat_mittel_Gesamt") = 0
        newrow("stat_schlecht_Gesamt") = 0
        newrow("stat_unzureichend_Gesamt") = 0

        For Each row As DataRow In dt1.Rows
            ' Here Trim runs before ToUpper instead of after it. For single-letter codes this
            ' gives the same comparison result.
            If Trim(row("zustand").ToString()).ToUpper = "U" Then
                newrow("stat_unbek_Gesamt") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "N" Then
                newrow("stat_neu_Gesamt") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "G" Then
                newrow("stat_gut_Gesamt") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "M" Then
                newrow("stat_mittel_Gesamt") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "S" Then
                newrow("stat_schlecht_Gesamt") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "Z" Then
                newrow("stat_unzureichend_Gesamt") = row(resultSpalteName)
            End If
        Next

        newrow("stat_Gesamt_gesamt") = CInt(newrow("stat_unzureichend_Gesamt")) + CInt(newrow("stat_unbek_Gesamt")) + CInt(newrow("stat_neu_Gesamt")) + CInt(newrow("stat_gut_Gesamt")) + CInt(newrow("stat_mittel_Gesamt")) + CInt(newrow("stat_schlecht_Gesamt"))

    End Sub

    ''' <summary>
    ''' Same scheme, applied to the in-stock counts, ending in stat_iLager_gesamt.
    ''' </summary>
    Private Sub MapStatiLager(ByRef newrow As DataRow, ByVal dt2 As DataTable, ByVal resultSpalteName As String)

        newrow("stat_unbek_iLager") = 0
        newrow("stat_neu_iLager") = 0
        newrow("stat_gut_iLager") = 0
        newrow("stat_mittel_iLager") = 0
        newrow("stat_schlecht_iLager") = 0
        newrow("stat_unzureichend_iLager") = 0

        For Each row As DataRow In dt2.Rows
            If Trim(row("zustand").ToString.ToUpper) = "U" Then
                newrow("stat_unbek_iLager") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "N" Then
                newrow("stat_neu_iLager") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "G" Then
                newrow("stat_gut_iLager") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "M" Then
                newrow("stat_mittel_iLager") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "S" Then
                newrow("stat_schlecht_iLager") = row(resultSpalteName)
            ElseIf Trim(row("zustand").ToString.ToUpper) = "Z" Then
                newrow("stat_unzureichend_iLager") = row(resultSpalteName)
            End If
        Next

        newrow("stat_iLager_gesamt") = CInt(newrow("stat_unzureichend_iLager")) + CInt(newrow("stat_schlecht_iLager")) + CInt(newrow("stat_neu_iLager")) + CInt(newrow("stat_mittel_iLager")) + CInt(newrow("stat_gut_iLager")) + CInt(newrow("stat_unbek_iLager"))
    End Sub

    ''' <summary>
    ''' Adds one UEAP row per class returned by getDB_klassenAlleOhneSchueler, with its name and a
    ''' class barcode. The DataSet must already contain a UEAP table with PaketBezeichnung, Barcode
    ''' and BarcodeNum columns.
    ''' </summary>
    Private Function GetDataForPrintKlassen(ByRef ds As DataSet) As Boolean
        Try

            Dim dt As DataTable = m_Plausi.getDB_klassenAlleOhneSchueler()

            For Each row As DataRow In dt.Rows
                Try
                    Dim newrow As DataRow
                    newrow = ds.Tables("UEAP").NewRow
                    newrow("PaketBezeichnung") = row("bezeichnung").ToString()

                    ' Class barcodes carry the prefix "K" in front of the id formatted by
                    ' hlpMake10Null. Barcode and BarcodeNum receive the same text.
                    newrow("Barcode") = "K" + hlpMake10Null(row("klasse_id").ToString)
                    newrow("BarcodeNum") = "K" + hlpMake10Null(row("klasse_id").ToString)
                    ds.Tables("UEAP").Rows.Add(newrow)
                Catch ex As Exception

                    ' A failing class row is logged and skipped, and the loop goes on with the
                    ' next class.
                    m_Plausi.EM.ErrorHandling(ex, "getdataforprintklassen #2938293")
                End Try
            Next
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintKlassen #8999")

        End Try

        ' Returns True even when loading or adding rows failed, so callers cannot detect errors
        ' from the result.
        Return True
    End Function


    ''' <summary>
    ''' Builds one UEAP row per list entry whose copy resolves to a stock row, numbered from 1. It
    ''' also writes the cumulative price, 75 % and 25 % totals into the SUBJDATEN row indexed by
    ''' UE_SD_ID.
    ''' </summary>
    Private Function GetDataForPrintMahnliste(ByRef ds As DataSet, ByVal tmpList As List(Of MahnwesenObj), Optional UE_SD_ID As Integer = 0) As Boolean
        Try

            ' Starting inventory number built from the current time: weighted month, day and year,
            ' plus hour·minute·second, plus milliseconds. The largest time product is 23·59·59 =
            ' 80063, so the Integer cannot overflow. Now is read separately for each term.
            Dim newinventarNr As Integer = 46 * Now.Month + 31 * Now.Day + 245 * Now.Year + Now.Hour * Now.Minute * Now.Second + Now.Millisecond

            Dim Gesamtpreis As Double = 0
            Dim Def1 As Double = 0
            Dim Def2 As Double = 0

            ' Counts only rows actually added, so entries that are skipped leave no gaps in Nummer
            ' or LFDNr.
            Dim laufendeNummer As Integer = 1

            For Each bu_indi As MahnwesenObj In tmpList
                Try
                    Dim row As DataRow = m_Plausi.GetDB_BU_BESTA_ElementViaBu_indi(bu_indi.ExemplarId)
                    ' A copy without a stock row adds nothing but still reaches the SUBJDATEN
                    ' update below.
                    If Not row Is Nothing Then
                        Dim newRowPrint As DataRow = ds.Tables("UEAP").NewRow
                        newRowPrint("Nummer") = laufendeNummer
                        newRowPrint("UE_SD_ID") = UE_SD_ID

                        MapPrintData(newRowPrint, row)

                        ' Set after MapPrintData, so this value wins if that call also fills
                        ' InventarNr. Each added row takes the next consecutive number.
                        newRowPrint("InventarNr") = newinventarNr.ToString
                        newRowPrint("LFDNr") = (laufendeNummer)

                        newinventarNr += 1
                        ' Example: Listenpreis 20 gives Kaufpreis "20.00 €", Def1 "15.00 €" and
                        ' Def2 "5.00 €", and adds 20, 15 and 5 to the totals. If the cast fails on
                        ' the first line, the empty Catch leaves the row without prices, and it is
                        ' still added.
                        Try
                            newRowPrint("Kaufpreis") = Format(CType(row("Listenpreis"), Double), "0.00") & " €"
                            Gesamtpreis = Gesamtpreis + CType(row("Listenpreis"), Double)
                            Def1 = Def1 + CType(row("Listenpreis"), Double) * 75 / 100
                            Def2 = Def2 + CType(row("Listenpreis"), Double) * 25 / 100
                            newRowPrint("Def1") = Format(CType(row("Listenpreis"), Double) * 75 / 100, "0.00") & " €"
                            newRowPrint("Def2") = Format(CType(row("Listenpreis"), Double) * 25 / 100, "0.00") & " €"
                        Catch
                        End Try

                        ds.Tables("UEAP").Rows.Add(newRowPrint)
                        laufendeNummer = laufendeNummer + 1
                    End If
                    ' Runs on every iteration, so the SUBJDATEN row always holds the totals
                    ' accumulated so far, and after the loop it holds the full sums.
                    Try
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID).Item("xDef1") = Format(Gesamtpreis, "0.00") & " €"
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID).Item("xDef2") = Format(Def1, "0.00") & " €"
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID).Item("xDef3") = Format(Def2, "0.00") & " €"
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID).Item("xDef4") = "Buchhandlung:"
                    Catch ex As Exception
                        ' If writing to row UE_SD_ID fails, the same values go to row UE_SD_ID -
                        ' 1. When that also fails, for example with the default 0 giving index -1,
                        ' the outer per-entry Catch logs it.
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1).Item("xDef1") = Format(Gesamtpreis, "0.00") & " €"
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1).Item("xDef2") = Format(Def1, "0.00") & " €"
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1).Item("xDef3") = Format(Def2, "0.00") & " €"
                        ds.Tables("SUBJDATEN").Rows(UE_SD_ID - 1).Item("xDef4") = "Buchhandlung:"
                    End Try
                Catch ex As Exception
                    m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLeihKaufListe " & vbNewLine & ex.Message)
                End Try

            Next

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "GetDataForPrintLeihKaufListe #98989" & vbNewLine & ex.Message)

        End Try

        ' Always True, as in GetDataForPrintKlassen.
        Return True
    End Function

End Class
