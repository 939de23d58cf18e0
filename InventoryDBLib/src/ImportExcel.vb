' Imports spreadsheet data (stock records, teachers, students, classes) into the inventory
' database, and writes a sample price-list workbook through Excel COM interop. Incoming data
' arrives as a DataTable or DataSet whose first table is walked row by row, with each row handed
' to the Plausibilitaet object in m_Plausi for lookups and inserts, and failures reported through
' its EM member. The shared ToolStripProgressBar is reset to the row count before each loop and
' advanced once per row, so the caller has to assign it before any import runs. Column-removal and
' row-cleaning helpers prepare tables before insertion, and doDataReadExcel dispatches a table by
' its TableName, sending BU_BESTA through KickBestand to ImportInsertToBu_Besta.
Imports InventoryBibliothek
Imports InventoryDBLib.InventoryDBEntities
Imports Microsoft.Office.Interop

Public Class ImportExcel
    ''' <summary>
    ''' Never assigned inside this class; every import loop sets its range and steps it, so a caller
    ''' must supply it first or those loops throw at their first progress-bar access.
    ''' </summary>
    Public m_ToolStripProgressBar1 As ToolStripProgressBar

    ''' <summary>
    ''' Overwrites the field's initial value of True with the caller's choice.
    ''' </summary>
    Public Sub New(ByVal u_SPLAN_Erstimp_oder_Sync As Boolean)
        m_SPLAN_Erstimp_oder_Sync = u_SPLAN_Erstimp_oder_Sync
    End Sub

    Private m_proc_Reorg As Process

    Private m_SPLAN_Erstimp_oder_Sync As Boolean = True

    ''' <summary>
    ''' Builds a new workbook through Excel COM, writes a header row and one row per Lernmittel, and
    ''' saves it into the folder FilePath; returns True on success and False if any step throws,
    ''' with the Excel process shut down in both cases.
    ''' </summary>
    Public Function CreateExcelFile(ByVal FilePath As String, ListeLernmittel As List(Of Entities.Lernmittel)) As Boolean
        Dim oXL As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim oWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Try

            oXL = New Microsoft.Office.Interop.Excel.Application

            If oXL Is Nothing Then
                m_Plausi.EM.InfoHandling("Excel ist nicht installiert")
            End If

            ' Missing.Value is passed wherever the COM method takes optional arguments, so Excel
            ' uses its own defaults.
            Dim misval As Object = System.Reflection.Missing.Value
            oWB = oXL.Workbooks.Add(misval)
            ' Looks the sheet up by the name Tabelle1, the name a German-language Excel gives the
            ' first sheet of a new workbook; under another name the lookup throws and the function
            ' returns False.
            oSheet = CType(oWB.Sheets("Tabelle1"), Microsoft.Office.Interop.Excel.Worksheet)

            ' Row 1 holds the column headers; the five headers line up with the five values
            ' written per item below.
            oSheet.Cells(1, 1) = "ISBN"
            oSheet.Cells(1, 2) = "PreisSchule"
            oSheet.Cells(1, 3) = "PreisSchueler"
            oSheet.Cells(1, 4) = "PreisListe"
            oSheet.Cells(1, 5) = "Anzahl neuer Elemente"


            ' Data starts in row 2 directly under the headers, so item n of the list lands in row
            ' n + 1; three items fill rows 2 to 4.
            Dim Zeilenindex As Integer = 2
            For Each ItemLernmittel As Entities.Lernmittel In ListeLernmittel
                oSheet.Cells(Zeilenindex, 1) = ItemLernmittel.ISBN
                oSheet.Cells(Zeilenindex, 2) = ItemLernmittel.PreisSchule
                oSheet.Cells(Zeilenindex, 3) = ItemLernmittel.PreisSchueler
                oSheet.Cells(Zeilenindex, 4) = ItemLernmittel.PreisListe
                ' The count column is always written as 0 for every item, leaving it for the user
                ' to fill in.
                oSheet.Cells(Zeilenindex, 5) = 0
                Zeilenindex = Zeilenindex + 1
            Next


            ' FilePath is treated as a folder and the fixed file name is appended after a
            ' backslash, so an existing file of that name in the folder is the target of the save.
            oWB.SaveAs(FilePath + "\MusterPreislistenImport.xlsx", System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, _
                       System.Reflection.Missing.Value, Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
            ' The first argument asks Excel to save changes on close; the workbook was just saved,
            ' so this mainly closes it.
            oWB.Close(True, misval, misval)
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "Excel ist nicht installiert")
            ' Returning here still runs the Finally block, so Excel is quit and released on
            ' failure as well.
            Return False
        Finally
            ' Alerts are switched off before Quit so Excel does not wait on a save prompt that
            ' nobody can answer; oXL is Nothing only if creating Excel itself failed.
            If oXL IsNot Nothing Then
                oXL.DisplayAlerts = False
                oXL.Quit()
            End If
            ' Released from innermost to outermost object, sheet, then workbook, then application,
            ' so no child reference outlives its owner.
            releaseObject(oSheet)
            releaseObject(oWB)
            releaseObject(oXL)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Drops the runtime's reference to a COM object so the Excel process can end; a failure,
    ''' including ReleaseComObject throwing for Nothing when creation failed early, is swallowed so
    ''' cleanup in a Finally block never throws.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            ' Runs whether or not the release succeeded, collecting any remaining COM wrappers so
            ' their references are dropped as well.
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' Dispatches an imported table by its TableName; of the names tested, only BU_BESTA leads to
    ''' any work, which stores the copy in m_Plausi and inserts its rows.
    ''' </summary>
    Public Sub doDataReadExcel(ByRef MyDataTable As DataTable)
        Dim dsTemp As New DataSet
        ' A copy is added because a DataTable can belong to only one DataSet, so adding the
        ' caller's table could throw if it already has one; changes made during the import touch
        ' only the copy.
        dsTemp.Tables.Add(MyDataTable.Copy)
        If MyDataTable.TableName = "BU_INDI" Then
        ElseIf MyDataTable.TableName = "BU_BESTA" Then
            ' The same copied table object that is imported next is kept on m_Plausi, so edits
            ' made by the row cleanup are visible there too.
            m_Plausi.m_dsBU_BESTA = dsTemp.Tables.Item(0)
            KickBestand(dsTemp)
        ElseIf MyDataTable.TableName = "SCHUELER" OrElse MyDataTable.TableName = "Lehrer" Then
        ElseIf MyDataTable.TableName = "KLASSEN" Then
        End If
    End Sub
    ''' <summary>
    ''' For each class row with a non-empty Id, inserts the class when no class with that
    ''' designation exists yet, then links the class to the teacher found by KlassenLehrerId; runs
    ''' only when the host is Standalone or SPlan.
    ''' </summary>
    Private Sub KickKlassen(ByVal dstemp As DataSet)
        Dim r As DataRow
        If m_Plausi.m_HostAnwendung = helper.HostProgramm.Standalone Or m_Plausi.m_HostAnwendung = helper.HostProgramm.SPlan Then
            m_ToolStripProgressBar1.Minimum = 0
            ' Maximum equals the row count, but PerformStep adds the bar's current Step, which is
            ' not set here.
            m_ToolStripProgressBar1.Maximum = dstemp.Tables(0).Rows.Count
            m_ToolStripProgressBar1.Value = 0

            For Each r In dstemp.Tables(0).Rows
                ' Rows with an empty Id are skipped yet still advance the progress bar below.
                If r.Item("Id").ToString <> "" Then
                    Try

                        Dim CLehrerkz As String = r.Item("KlassenLehrerId").ToString
                        Dim CKlassenKZ As String = r.Item("KlassenBezeichnung").ToString
                        ' Both lookups run before any insert, so the teacher found here is
                        ' independent of whether the class insert succeeds.
                        Dim tmptabKlasse As DataTable = m_Plausi.checkKlasseExistsVIAKZ(CKlassenKZ)
                        Dim tmptabLehrer As DataTable = m_Plausi.checkLehrerExistsVIAKZ(CLehrerkz)
                        Try
                            ' Only an empty lookup result leads to an insert, so rerunning the
                            ' same sheet does not add a class twice; a failed insert is swallowed
                            ' and the teacher link is still attempted.
                            If tmptabKlasse.Rows.Count = 0 Then

                                m_Plausi.insertDBKlassenExcel(r)
                            End If
                        Catch ex As Exception

                        End Try

                        ' When several teachers match, only the first row's id is linked; with
                        ' none, the class is left without a teacher.
                        If tmptabLehrer.Rows.Count > 0 Then
                            m_Plausi.insertDB_KLALehrer_STANDALONE(r.Item("Id").ToString, tmptabLehrer.Rows(0).Item("id").ToString)
                        End If
                    Catch ex As Exception

                    End Try

                End If
                ' Stepped for every row, including skipped and failed ones, so the bar reaches its
                ' end after the last row.
                m_ToolStripProgressBar1.PerformStep()
            Next
        End If
    End Sub


    ''' <summary>
    ''' Creates the database tables first, then inserts each teacher row with a non-empty id; any
    ''' exception ends the whole import silently.
    ''' </summary>
    Private Sub KickLehrer(ByVal dstemp As DataSet)
        Dim r As DataRow
        Try

            ' Runs before the host check, so the tables are created even when no rows are
            ' inserted.
            m_Plausi.CreateDBTables()
            If m_Plausi.m_HostAnwendung = helper.HostProgramm.Standalone Or m_Plausi.m_HostAnwendung = helper.HostProgramm.SPlan Then
                'Lehrer Standalone

                m_ToolStripProgressBar1.Minimum = 0
                m_ToolStripProgressBar1.Maximum = dstemp.Tables(0).Rows.Count
                m_ToolStripProgressBar1.Value = 0

                For Each r In dstemp.Tables(0).Rows
                    If r.Item("id").ToString <> "" Then
                        m_Plausi.insertDBLehrerSTANDALONEExcel(r)
                    End If
                    m_ToolStripProgressBar1.PerformStep()
                Next
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Student import goes through SonderbehandSPlanSchueler with no further preparation.
    ''' </summary>
    Private Sub KickSchueler(ByVal dstemp As DataSet)
        SonderbehandSPlanSchueler(dstemp)
    End Sub

    Private Sub KickBestand(ByVal dstemp As DataSet)
        ImportInsertToBu_Besta(dstemp)
    End Sub



    ''' <summary>
    ''' Inserts each student with a non-empty Id and, when klassenId is also filled, the
    ''' student-to-class link; the progress bar is advanced before each row is handled.
    ''' </summary>
    Private Sub SonderbehandSPlanSchueler(ByRef dstemp As DataSet)
        Try
            ' Maximum is set before Minimum; for an empty table the Maximum of 0 is raised to 1
            ' when Minimum becomes 1, so the setting does not fail. The try keeps a missing bar
            ' from stopping the import.
            m_ToolStripProgressBar1.Maximum = dstemp.Tables(0).Rows.Count
            m_ToolStripProgressBar1.Minimum = 1
            m_ToolStripProgressBar1.Value = 1
        Catch ex As Exception

        End Try

        For Each r As DataRow In dstemp.Tables(0).Rows
            Try
                ' Each step is guarded on its own, so progress-bar problems never block the
                ' inserts that follow.
                m_ToolStripProgressBar1.PerformStep()
            Catch ex As Exception

            End Try
            If r.Item("Id").ToString <> "" Then
                m_Plausi.insertDBSchuelerExcel(r)
                ' The class link needs the student row inserted just before it, so the two inserts
                ' keep this order.
                If r.Item("klassenId").ToString <> "" Then
                    m_Plausi.insertDBSCHINKLA_STANDALONEExcel(r)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reinserts a saved student row and then links that student to the class with ArchivklassenID,
    ''' building the link from a two-column row with schueler_id and klasse_id.
    ''' </summary>
    Private Sub SchuelerWiederherstellen(ByVal tmpSicherung As DataRow, ByVal ArchivklassenID As String)
        m_Plausi.insertDBSchuelerSTANDALONE(tmpSicherung)


        Dim tmpSchuelerSchinklaRow As DataRow
        Dim TmpSchuelerSchuelerklassen As New DataTable
        TmpSchuelerSchuelerklassen.Columns.Add("schueler_id")
        TmpSchuelerSchuelerklassen.Columns.Add("klasse_id")


        ' NewRow gives a row with the table's columns without adding it to the table; only the row
        ' is passed on.
        tmpSchuelerSchinklaRow = TmpSchuelerSchuelerklassen.NewRow()
        tmpSchuelerSchinklaRow.Item("schueler_id") = tmpSicherung.Item("id")
        tmpSchuelerSchinklaRow.Item("klasse_id") = ArchivklassenID

        m_Plausi.insertDBSCHINKLA_STANDALONE(tmpSchuelerSchinklaRow)
    End Sub
    ''' <summary>
    ''' Inserts a class named _Archiv, both long and short designation, under the given id, so
    ''' archived students have a class to be linked to.
    ''' </summary>
    Private Sub KlasseWiederherstellen(ByVal ArchivklassenID As String)


        Dim TmpKlassenTable As New DataTable
        TmpKlassenTable.Columns.Add("bezeichnung")
        TmpKlassenTable.Columns.Add("kurz_bezeichnung")
        TmpKlassenTable.Columns.Add("id")

        Dim newRow As DataRow = TmpKlassenTable.NewRow()
        newRow.Item("bezeichnung") = "_Archiv"
        newRow.Item("kurz_bezeichnung") = "_Archiv"
        newRow.Item("id") = ArchivklassenID
        m_Plausi.insertDBKlassenSTANDALONE(newRow)
    End Sub
    ''' <summary>
    ''' True when the query for the student id returns at least one row, False when it returns none.
    ''' </summary>
    Private Function checkHatgeliehen(ByVal schid As String) As Boolean


        If (m_Plausi.getDB_BU_INDIBooksGeliehenMitBesta(schid).Rows.Count = 0) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Inserts every row of the first table of ds into the stock table after cleaning its title
    ''' columns; a failing row is reported and the loop moves on to the next one.
    ''' </summary>
    Public Sub ImportInsertToBu_Besta(ByRef ds As DataSet)
        Dim r As DataRow
        Try
            m_ToolStripProgressBar1.Minimum = 0
            m_ToolStripProgressBar1.Maximum = ds.Tables(0).Rows.Count
            m_ToolStripProgressBar1.Value = 0
            ' Step 1 makes each row advance the bar by exactly one, so 250 rows run from 0 to 250.
            m_ToolStripProgressBar1.Step = 1
            ' Guarantees these two columns exist on every row before it is passed to the insert; a
            ' column added here holds DBNull in all existing rows.
            If Not ds.Tables(0).Columns.Contains("BeschDat") Then
                ds.Tables(0).Columns.Add("BeschDat")
            End If
            If Not ds.Tables(0).Columns.Contains("InventurJN") Then
                ds.Tables(0).Columns.Add("InventurJN")
            End If


            For Each r In ds.Tables(0).Rows
                Try
                    ' Rows with a null id are not inserted but still step the bar, so the bar ends
                    ' at Maximum.
                    If Not IsDBNull(r("id")) Then

                        ' Cleaning changes the row in place, so the insert below receives the
                        ' cleaned titles.
                        checkRowQuality(r)
                        m_ToolStripProgressBar1.PerformStep()
                        m_Plausi.insertDB_BU_BESTAExcel(r, "0")
                    Else
                        m_ToolStripProgressBar1.PerformStep()

                    End If
                Catch ex As Exception
                    ' Reporting happens inside the loop, so one bad row produces one message
                    ' without ending the import.
                    m_Plausi.EM.ErrorHandling(ex, "ImportInsertToBu_Besta" & vbCrLf + ex.Message)
                End Try
            Next

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "ImportInsertToBu_Besta" & vbCrLf + ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Replaces unwanted characters in Buchtitel1 and Buchtitel2 with spaces in place; each title
    ''' is handled in its own try so a problem with one leaves the other still cleaned.
    ''' </summary>
    Private Sub checkRowQuality(ByRef row As DataRow)
        Try
            If Not IsDBNull(row.Item("Buchtitel1")) Then

                ' Walks a snapshot of the original text while the cell is rewritten; Replace swaps
                ' every occurrence of the character at once, so "Heft_A_B" becomes "Heft A B" on
                ' the first underscore.
                For Each c As Char In row.Item("Buchtitel1").ToString.ToCharArray()
                    If Not Char.IsLetterOrDigit(c) AndAlso c <> "-" AndAlso c <> "<" AndAlso c <> ">" AndAlso c <> "." _
   AndAlso c <> "," AndAlso c <> ":" AndAlso c <> ";" AndAlso c <> " " AndAlso c <> "!" AndAlso c <> "§" _
   AndAlso c <> "%" AndAlso c <> "/" AndAlso c <> "(" AndAlso c <> ")" AndAlso c <> "=" AndAlso c <> "?" _
   AndAlso c <> "´" AndAlso c <> "`" AndAlso c <> "*" AndAlso c <> "+" AndAlso c <> "#" AndAlso c <> """" Then
                        ' Kept characters are letters, digits, space and the punctuation listed
                        ' above; anything else becomes a space, so the title length stays the
                        ' same.
                        row.Item("Buchtitel1") = row.Item("Buchtitel1").ToString.Replace(c, " ")
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        Try
            ' No null check here, so a DBNull title turns into an empty string and passes through
            ' unchanged; characters that are not letters and not in the list become spaces.
            For Each c As Char In row.Item("Buchtitel2").ToString.ToCharArray()
                If Not Char.IsLetter(c) AndAlso c <> "-" AndAlso c <> "<" AndAlso c <> ">" AndAlso c <> "." _
   AndAlso c <> "," AndAlso c <> ":" AndAlso c <> ";" AndAlso c <> " " AndAlso c <> "!" AndAlso c <> "§" _
   AndAlso c <> "%" AndAlso c <> "/" AndAlso c <> "(" AndAlso c <> ")" AndAlso c <> "=" AndAlso c <> "?" _
   AndAlso c <> "´" AndAlso c <> "`" AndAlso c <> "*" AndAlso c <> "+" AndAlso c <> "#" AndAlso c <> """" Then
                    row.Item("Buchtitel2") = row.Item("Buchtitel2").ToString.Replace(c, " ")
                End If
            Next
            ' Line breaks are removed after the character pass, so any CR or LF still present
            ' after it disappears rather than becoming a space.
            row.Item("Buchtitel2") = row.Item("Buchtitel2").ToString.Replace(vbCr, "")
            row.Item("Buchtitel2") = row.Item("Buchtitel2").ToString.Replace(vbLf, "")
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Adds an empty LehrerKZ column when the sheet lacks it, so every teacher row has that column.
    ''' </summary>
    Private Sub AddMissingColumnsLehrer(ByRef ds As DataSet)
        If Not ds.Tables(0).Columns.Contains("LehrerKZ") Then
            ds.Tables(0).Columns.Add("LehrerKZ")
        End If
    End Sub
    ''' <summary>
    ''' Inserts every row of the first teacher table; the try spans the whole loop, so an exception
    ''' ends the import at that row and rows before it stay inserted.
    ''' </summary>
    Public Sub ImportInsertToLehrerSTANDALONE(ByRef ds As DataSet)
        Dim r As DataRow
        Try
            If ds.Tables.Count > 0 Then
                m_ToolStripProgressBar1.Minimum = 0
                m_ToolStripProgressBar1.Maximum = ds.Tables(0).Rows.Count
                m_ToolStripProgressBar1.Value = 1
                ' Runs before the loop so each row passed to the insert has the LehrerKZ column.
                AddMissingColumnsLehrer(ds)
                For Each r In ds.Tables(0).Rows

                    m_Plausi.insertDBLehrerSTANDALONE(r)
                    m_ToolStripProgressBar1.PerformStep()
                Next
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "ImportInsertTo LehrerStandalone" & vbCrLf + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts every student row as given; as with teachers, one failing row stops the remaining
    ''' rows, and an empty DataSet does nothing.
    ''' </summary>
    Public Sub ImportInsertToSchuelerSTANDALONE(ByRef ds As DataSet)
        Dim r As DataRow
        Try
            If ds.Tables.Count > 0 Then
                m_ToolStripProgressBar1.Minimum = 0
                m_ToolStripProgressBar1.Maximum = ds.Tables(0).Rows.Count
                m_ToolStripProgressBar1.Value = 1
                For Each r In ds.Tables(0).Rows
                    m_Plausi.insertDBSchuelerSTANDALONE(r)
                    m_ToolStripProgressBar1.PerformStep()
                Next
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "ImportInsertToSchueler Standalone" & vbCrLf + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts every student-to-class link row; the bar starts at 1 rather than at its minimum of
    ''' 0.
    ''' </summary>
    Public Sub ImportInsertToSCHINKlassenSTANDALONE(ByRef ds As DataSet)
        Dim r As DataRow
        Try
            If ds.Tables.Count > 0 Then
                m_ToolStripProgressBar1.Minimum = 0
                m_ToolStripProgressBar1.Maximum = ds.Tables(0).Rows.Count
                m_ToolStripProgressBar1.Value = 1
                For Each r In ds.Tables(0).Rows
                    m_Plausi.insertDBSCHINKLA_STANDALONE(r)
                    m_ToolStripProgressBar1.PerformStep()
                Next
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "ImportInsertToKlassenStandalone" + vbCrLf + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts every class row as given, with the same start value and stop-on-first-error
    ''' behaviour as the other standalone imports.
    ''' </summary>
    Public Sub ImportInsertToKlassenSTANDALONE(ByRef ds As DataSet)
        Dim r As DataRow
        Try
            If ds.Tables.Count > 0 Then
                m_ToolStripProgressBar1.Minimum = 0
                m_ToolStripProgressBar1.Maximum = ds.Tables(0).Rows.Count
                m_ToolStripProgressBar1.Value = 1
                For Each r In ds.Tables(0).Rows
                    m_Plausi.insertDBKlassenSTANDALONE(r)
                    m_ToolStripProgressBar1.PerformStep()
                Next
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "ImportInsertToKlassenStandalone" + vbCrLf + ex.Message)
        End Try

    End Sub
    Private Function CheckSchulname(ByVal Schulname As String, ByVal Version As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Removes a fixed set of columns from a student table; Columns.Remove throws for a missing
    ''' column, so the first absent name stops all later removals and is reported.
    ''' </summary>
    Private Sub DELETESCHUELERPARAMETERS(ByRef dstemp As DataSet)
        Try


            dstemp.Tables(0).Columns.Remove("GeschlBezPers2")
            dstemp.Tables(0).Columns.Remove("AnredeBezPers2")
            dstemp.Tables(0).Columns.Remove("StatusBezPers2")
            dstemp.Tables(0).Columns.Remove("NameBezPers2")
            dstemp.Tables(0).Columns.Remove("VNameBezPers2")
            dstemp.Tables(0).Columns.Remove("StrasseBezPers2")
            dstemp.Tables(0).Columns.Remove("PlzBezPers2")
            dstemp.Tables(0).Columns.Remove("OrtBezPers2")
            dstemp.Tables(0).Columns.Remove("TelefonBezPers2")
            dstemp.Tables(0).Columns.Remove("TeilnAmEthikUnt")
            dstemp.Tables(0).Columns.Remove("ZugKZ")
            dstemp.Tables(0).Columns.Remove("Sprachenfolge")
            dstemp.Tables(0).Columns.Remove("WeitBezPersJN")
            dstemp.Tables(0).Columns.Remove("SpeicherDatum")
            dstemp.Tables(0).Columns.Remove("SpeicherZeit")
            dstemp.Tables(0).Columns.Remove("SpeicherNutzer")
            dstemp.Tables(0).Columns.Remove("NoteDeutsch")
            dstemp.Tables(0).Columns.Remove("NoteMath")
            dstemp.Tables(0).Columns.Remove("DurchHauptfach")
            dstemp.Tables(0).Columns.Remove("NoteEnglisch")
            dstemp.Tables(0).Columns.Remove("GesamtDurchschn")
            dstemp.Tables(0).Columns.Remove("NoteFranz")
            dstemp.Tables(0).Columns.Remove("Sortiername")
            dstemp.Tables(0).Columns.Remove("ElternVt1BP2JN")
            dstemp.Tables(0).Columns.Remove("ElternVt2BP2JN")
            dstemp.Tables(0).Columns.Remove("MitglSchulkJN2")
            dstemp.Tables(0).Columns.Remove("JGNr")
            dstemp.Tables(0).Columns.Remove("SchVJ")
            dstemp.Tables(0).Columns.Remove("VollJahrJN")
            dstemp.Tables(0).Columns.Remove("AnfJahrgang")
            dstemp.Tables(0).Columns.Remove("BetreuungsUmf")
            dstemp.Tables(0).Columns.Remove("PraktikumTage")
            dstemp.Tables(0).Columns.Remove("PraktikumWochen")
            ' These two columns are removed in their own try blocks, so their absence is tolerated
            ' and the removals after them continue.
            Try
                dstemp.Tables(0).Columns.Remove("BenoetigtSonPU")
            Catch ex As Exception

            End Try
            Try
                dstemp.Tables(0).Columns.Remove("HatSonderPU")
            Catch ex As Exception

            End Try
            dstemp.Tables(0).Columns.Remove("Muttersprache")
            dstemp.Tables(0).Columns.Remove("NationKZ")
            dstemp.Tables(0).Columns.Remove("ABZeitVerkuerzg")
            dstemp.Tables(0).Columns.Remove("AsylbewerberJN")
            dstemp.Tables(0).Columns.Remove("AussiedlerJN")
            dstemp.Tables(0).Columns.Remove("BafoegJN")
            dstemp.Tables(0).Columns.Remove("BehinderungJN")
            dstemp.Tables(0).Columns.Remove("GastschuelerJN")
            dstemp.Tables(0).Columns.Remove("PflichtFreiwill")
            dstemp.Tables(0).Columns.Remove("UmschuelerJN")
            dstemp.Tables(0).Columns.Remove("GeschlBezPers")
            dstemp.Tables(0).Columns.Remove("AnredeBezPers")
            dstemp.Tables(0).Columns.Remove("TitelBezPers")
            dstemp.Tables(0).Columns.Remove("StatusBezPers")
            dstemp.Tables(0).Columns.Remove("NameBezPers")
            dstemp.Tables(0).Columns.Remove("VNameBezPers")
            dstemp.Tables(0).Columns.Remove("StrasseBezPers")
            dstemp.Tables(0).Columns.Remove("PlzBezPers")
            dstemp.Tables(0).Columns.Remove("OrtBezPers")
            dstemp.Tables(0).Columns.Remove("TelefonBezPers")
            dstemp.Tables(0).Columns.Remove("TelefaxBezPers")
            dstemp.Tables(0).Columns.Remove("EintrittKlasse")
            dstemp.Tables(0).Columns.Remove("SchulArtKZ")
            dstemp.Tables(0).Columns.Remove("VzTzBlock")
            dstemp.Tables(0).Columns.Remove("Jahrgang")
            dstemp.Tables(0).Columns.Remove("AnzahlVersStd")
            dstemp.Tables(0).Columns.Remove("VersStdkrank")
            dstemp.Tables(0).Columns.Remove("VersStduentsch")
            dstemp.Tables(0).Columns.Remove("VersStdSonst")
            dstemp.Tables(0).Columns.Remove("AnlageDatum")
            dstemp.Tables(0).Columns.Remove("DatumEinschul")
            dstemp.Tables(0).Columns.Remove("PruefungsNote")
            dstemp.Tables(0).Columns.Remove("PruefungsPunkte")
            dstemp.Tables(0).Columns.Remove("VorVertragJN")
            dstemp.Tables(0).Columns.Remove("SetMark")
            dstemp.Tables(0).Columns.Remove("AngelegtVon")
            dstemp.Tables(0).Columns.Remove("EinzelBetragFK")
            dstemp.Tables(0).Columns.Remove("ZahlMonateHJ1")
            dstemp.Tables(0).Columns.Remove("GesKostFahrHJ1")
            dstemp.Tables(0).Columns.Remove("ZahlMonateHJ2")
            dstemp.Tables(0).Columns.Remove("GesKostFahrHJ2")
            dstemp.Tables(0).Columns.Remove("GesKostFahrkart")
            dstemp.Tables(0).Columns.Remove("IdxKlasseSName")
            dstemp.Tables(0).Columns.Remove("TeilnAmReligUnt")
            dstemp.Tables(0).Columns.Remove("FahrgutscheinJN")
            dstemp.Tables(0).Columns.Remove("BarCodeID")
            dstemp.Tables(0).Columns.Remove("SchM")
            dstemp.Tables(0).Columns.Remove("SchD")

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "DeleteSchuelerParameters #3456895" & vbCrLf + ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Removes a fixed set of columns from a teacher table; everything sits in one try, so any
    ''' missing column ends the removals at that point and is reported.
    ''' </summary>
    Private Sub DELETELEHRERPARAMETERS(ByRef dstemp As DataSet)
        Try
            dstemp.Tables(0).Columns.Remove("ErmassStd1")
            dstemp.Tables(0).Columns.Remove("ErmassStd2")
            dstemp.Tables(0).Columns.Remove("ErmassStd3")
            dstemp.Tables(0).Columns.Remove("ErmassStd4")
            dstemp.Tables(0).Columns.Remove("ErmassStd5")
            dstemp.Tables(0).Columns.Remove("MauPlusLJ")
            dstemp.Tables(0).Columns.Remove("MauMinusLJ")
            dstemp.Tables(0).Columns.Remove("MauPlusVJ")
            dstemp.Tables(0).Columns.Remove("MauMinusVJ")
            dstemp.Tables(0).Columns.Remove("MauAbzurech")
            dstemp.Tables(0).Columns.Remove("DepMinusStd")
            dstemp.Tables(0).Columns.Remove("ZuHaltendStund")
            dstemp.Tables(0).Columns.Remove("PlusMinusStd")
            dstemp.Tables(0).Columns.Remove("Samstag")
            dstemp.Tables(0).Columns.Remove("Freitag")
            dstemp.Tables(0).Columns.Remove("Donnerstag")
            dstemp.Tables(0).Columns.Remove("Mittwoch")
            dstemp.Tables(0).Columns.Remove("Dienstag")
            dstemp.Tables(0).Columns.Remove("Montag")
            dstemp.Tables(0).Columns.Remove("DienstlTatAs")
            dstemp.Tables(0).Columns.Remove("Schulart1")
            dstemp.Tables(0).Columns.Remove("Schulart2")
            dstemp.Tables(0).Columns.Remove("Schulart3")
            dstemp.Tables(0).Columns.Remove("Schulart4")
            dstemp.Tables(0).Columns.Remove("Schulart5")
            dstemp.Tables(0).Columns.Remove("Schulart6")
            dstemp.Tables(0).Columns.Remove("Schulart7")
            dstemp.Tables(0).Columns.Remove("Schulart8")
            dstemp.Tables(0).Columns.Remove("Schulart9")
            dstemp.Tables(0).Columns.Remove("Schulart10")
            dstemp.Tables(0).Columns.Remove("Schulart11")
            dstemp.Tables(0).Columns.Remove("Schulart12")
            dstemp.Tables(0).Columns.Remove("Schulart13")
            dstemp.Tables(0).Columns.Remove("Schulart14")
            dstemp.Tables(0).Columns.Remove("Funktionsstelle")
            dstemp.Tables(0).Columns.Remove("GMauMinusVJ")
            dstemp.Tables(0).Columns.Remove("GDeputatSoll")
            dstemp.Tables(0).Columns.Remove("GMauPlusVJ")
            dstemp.Tables(0).Columns.Remove("GMauPlusLJ")
            dstemp.Tables(0).Columns.Remove("GMauMinusLJ")
            dstemp.Tables(0).Columns.Remove("GMauAbzurech")
            dstemp.Tables(0).Columns.Remove("GGesStdWoche")
            dstemp.Tables(0).Columns.Remove("GErmassStd1")
            dstemp.Tables(0).Columns.Remove("GErmassStd2")
            dstemp.Tables(0).Columns.Remove("GErmassStd3")
            dstemp.Tables(0).Columns.Remove("GErmassStd4")
            dstemp.Tables(0).Columns.Remove("GErmassStd5")
            dstemp.Tables(0).Columns.Remove("GSumAnrech")
            dstemp.Tables(0).Columns.Remove("GDienstlTatAs")
            dstemp.Tables(0).Columns.Remove("GUanFremdSchu")
            dstemp.Tables(0).Columns.Remove("GDeputatIst")
            dstemp.Tables(0).Columns.Remove("KDeputatSoll")
            dstemp.Tables(0).Columns.Remove("KMauMinusVJ")
            dstemp.Tables(0).Columns.Remove("KMauPlusVJ")
            dstemp.Tables(0).Columns.Remove("KMauPlusLJ")
            dstemp.Tables(0).Columns.Remove("KMauMinusLJ")
            dstemp.Tables(0).Columns.Remove("KMauAbzurech")
            dstemp.Tables(0).Columns.Remove("KGesStdWoche")
            dstemp.Tables(0).Columns.Remove("KErmassStd1")
            dstemp.Tables(0).Columns.Remove("KErmassStd2")
            dstemp.Tables(0).Columns.Remove("KErmassStd3")
            dstemp.Tables(0).Columns.Remove("KErmassStd4")
            dstemp.Tables(0).Columns.Remove("KErmassStd5")
            dstemp.Tables(0).Columns.Remove("KSumAnrech")
            dstemp.Tables(0).Columns.Remove("KDienstlTatAs")
            dstemp.Tables(0).Columns.Remove("KUanFremdSchu")

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "DeleteLehrerParameters #45907" & vbCrLf + ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Reads one named sheet of the workbook into a DataSet; returns Nothing when the conversion
    ''' throws, so callers must check for Nothing before using the result.
    ''' </summary>
    Public Function ConvertExcelBlattToDataSet(ByVal FilePath As String, ByVal TabellenBlattBezeichnung As String) As DataSet
        Dim ds As DataSet = Nothing
        Try

            ds = ConvertExcelToDataset.ConvertExcelFileToDataset2(FilePath, TabellenBlattBezeichnung)
        Catch ex As Exception

        End Try
        Return ds
    End Function
    Public Sub MySub()
    End Sub

    ''' <summary>
    ''' All database reads and writes and all error reporting in this class go through this object.
    ''' </summary>
    Private m_Plausi As Plausibilitaet
    Private Function checkFirstRow(ByVal firstrow As Array) As Boolean
        For Each row As Object In firstrow

            Try
                If row Is Nothing Then
                    Exit For
                End If
            Catch ex As Exception
                Exit For
            End Try
        Next
        Return True
    End Function
    Private m_ExceldataField As Array
    Private m_ExceldataField_Def As Array
    Private m_MerkerSource As Integer
    Private m_maxRowImport As Integer = 5000
End Class
