' Lets the user open an Excel workbook, shows its header cells as clickable source labels beside
' the columns of a target table, records click-pairs of source and target labels in m_arrZuord,
' and then fills m_dtImport from the sheet and writes it to XML. ExcelImportieren must run first:
' it fills m_ExceldataField and the source panel. StartImportExcel then rebuilds m_dtImport from a
' schema file through a MapTargetTo method and copies rows by fixed column positions, choosing the
' mapper by the configured host program (SchILD or SAX). The fields m_ExceldataField, m_dtImport,
' m_arrZuord and the drag flags are shared by all of these steps and the label click handlers.
Imports helper = InventoryBibliothek.helpers


Public Class ImportZuordnung

    ''' <summary>
    ''' Base folder that is prefixed directly to "Tabellen\..." with no separator added, so it must
    ''' end with a path separator for files to land in its Tabellen subfolder.
    ''' </summary>
    Private m_PfadMyDocs As String
    Private m_DDMoveAction As Boolean = False
    ''' <summary>
    ''' True between a click on a source label and the next click on a target label; only then does
    ''' a target click create a mapping.
    ''' </summary>
    Private m_DDdragIT As Boolean = False
    ''' <summary>
    ''' Set by ButtonDelZuord; the next target click removes a mapping and then clears this flag.
    ''' </summary>
    Private m_DDDelZuord As Boolean = False

    ''' <summary>
    ''' Used by SelectImportTarget; ToolStripComboBoxImportArt maps its display texts onto these
    ''' values.
    ''' </summary>
    Public Enum ImportDatenArt
        Schuelerdaten = 0
        Lehrerdaten = 1
        Lernmitteldaten = 2
        Klassendaten = 3
    End Enum

    ''' <summary>
    ''' Key is the number taken from a source label name ("lbl7" gives 7), value is the number of a
    ''' target label ("lblTarget03" gives 3). ExcelImportieren replaces it with an empty dictionary.
    ''' </summary>
    Public Property m_arrZuord As Dictionary(Of Integer, Integer)
        Get
            Return m_arrZuordprivat
        End Get
        Set(value As Dictionary(Of Integer, Integer))
            m_arrZuordprivat = value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty, so the ContainsKey and ContainsValue checks work before any mapping is made.
    ''' </summary>
    Private m_arrZuordprivat As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Cell values from sheet row 2 down to row m_maxRowImport, as a 1-based two-dimensional array,
    ''' so index (1, c) is sheet row 2, column c.
    ''' </summary>
    Private m_ExceldataField As Array
    Private m_ExceldataField_Def As Array
    ''' <summary>
    ''' Assigned from a string in GetAHandleFromLBL by implicit conversion.
    ''' </summary>
    Private m_MerkerSource As Integer
    ''' <summary>
    ''' Last sheet row that is read; with data starting at row 2 this gives 4999 data rows, which is
    ''' why the mapping loops run 1 To m_maxRowImport - 1.
    ''' </summary>
    Private m_maxRowImport As Integer = 5000
    Private m_Plausi As Plausibilitaet

    ''' <summary>
    ''' m_dtImport stays Nothing until a MapTargetTo method or StartImportExcel builds it.
    ''' </summary>
    Sub New(u_db As Plausibilitaet, u_PfadMyDocs As String)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.m_PfadMyDocs = u_PfadMyDocs
        m_Plausi = u_db
    End Sub

    ''' <summary>
    ''' Takes an existing table and mapping, so ToolStripButtonStartImport_Click can read
    ''' m_dtImport.TableName without an earlier import.
    ''' </summary>
    Sub New(u_db As Plausibilitaet, u_PfadMyDocs As String, u_dtImport As DataTable, u_arrZuord As Dictionary(Of Integer, Integer))

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.m_PfadMyDocs = u_PfadMyDocs
        m_Plausi = u_db
        m_dtImport = u_dtImport
        m_arrZuord = u_arrZuord

    End Sub


    ''' <summary>
    ''' Selects the check by the table's name, so m_dtImport must be set; after the checks the
    ''' dialog returns DialogResult.OK and closes.
    ''' </summary>
    Private Sub ToolStripButtonStartImport_Click(sender As Object, e As EventArgs) Handles ToolStripButtonStartImport.Click
        'm_arrZuord('BIB-Feld', 'FeldHeader') im Import 
        Select Case m_dtImport.TableName
            Case "SCHUELER"
                ' And evaluates both ContainsValue calls; for example, {5→16, 2→1} satisfies this
                ' condition.
                If Not (m_arrZuord.ContainsValue(16) And m_arrZuord.ContainsValue(1)) Then
                End If
            Case "LEHRER"
                If Not m_arrZuord.ContainsValue(10) Then

                End If
            Case "BU_BESTA"
                If Not m_arrZuord.ContainsValue(10) Then

                End If
            Case "KLASSEN"
                If Not m_arrZuord.ContainsValue(3) Then

                End If
            Case Else
                If Not m_arrZuord.ContainsKey(1) Then

                End If
        End Select
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns False if the dialog is cancelled or any step throws, and True after the first
    ''' worksheet has been read. Either way m_arrZuord and the source panel have already been reset.
    ''' </summary>
    Public Function ExcelImportieren(ImpArt As String) As Boolean
        Try
            m_arrZuord = New Dictionary(Of Integer, Integer)
            Dim excelapplication As New Microsoft.Office.Interop.Excel.Application
            Me.PanelImportFields.Controls.Clear()
            Try
                Dim fn As String = ""
                Try
                    ' The import kind is offered as the default file name in the dialog.
                    Me.OpenFileDialog1.FileName = ImpArt
                    Me.OpenFileDialog1.CheckFileExists = True
                    Me.OpenFileDialog1.CheckPathExists = True
                    Me.OpenFileDialog1.Filter = "Excel Dateien (*.xlsx, *.xls)|*.xls*|All files (*.*)|*.*"
                    If Me.OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                        Return False
                    End If
                    fn = Me.OpenFileDialog1.FileName
                Catch ex As Exception
                    Return False
                End Try
                ' The new Excel instance holds only this workbook, so Workbooks(1) is the file
                ' just opened.
                excelapplication.Workbooks.Open(fn)
                Dim worksheetfrom As Microsoft.Office.Interop.Excel.Worksheet =
                    excelapplication.Workbooks(1).Worksheets(1)
                ' Creates the source labels from row 1 and loads m_ExceldataField, which the later
                ' mappers read.
                ExcelDatenAuslesen(worksheetfrom)
                worksheetfrom = Nothing
            Catch ex As Exception
                Windows.Forms.MessageBox.Show("ExcelOeffnen" & vbNewLine & ex.Message)
                Return False
            End Try
            excelapplication.Quit()
            excelapplication = Nothing
            ' Enabled only after a workbook has been read successfully.
            Me.ToolStripButtonStartImport.Enabled = True
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("ExcelOeffnen2" & vbNewLine & ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Passes Nothing as the mapping, so StartImportExcel uses the form's m_arrZuord and also saves
    ''' it to the .inv file.
    ''' </summary>
    Public Sub ExecImport(importart As String)
        Try
            Me.ToolStripButtonStartImport.Enabled = False
            StartImportExcel(importart, Nothing)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("ToolStripButtonStartImport_Click" & ex.Message)
        End Try
        Me.ToolStripButtonStartImport.Enabled = True
    End Sub

    ''' <summary>
    ''' importart must be the enum name without umlaut ("Schuelerdaten"), not the combo box text.
    ''' Each case rebuilds m_dtImport from its schema file, so rows from an earlier run are dropped.
    ''' </summary>
    Public Sub StartImportExcel(importart As String, Optional arrZuordnung As Dictionary(Of Integer, Integer) = Nothing)

        Try
            ' A mapping passed in replaces the form's mapping and also skips the .inv save at the
            ' end.
            If arrZuordnung IsNot Nothing Then m_arrZuord = arrZuordnung
            Select Case importart
                Case "Schuelerdaten"
                    MapTargetToSchuelerdaten()
                    ' TableName decides the output names, e.g. "SCHUELER" gives
                    ' Tabellen\SCHUELER.xml and Tabellen\SCHUELER.xsd.
                    m_dtImport.TableName = "SCHUELER"
                    ExecExcelImport()

                Case "Lehrerdaten"
                    MapTargetToLehrerdaten()
                    m_dtImport.TableName = "Lehrer"
                    ExecExcelImportLehrer()

                Case "Lernmitteldaten"
                    MapTargetToLernmitteldaten()
                    m_dtImport.TableName = "BU_BESTA"
                    ' Both mappers run over the same rows: a row with column 26 filled goes
                    ' through BestandSaxExcelMapping, and one with column 26 empty but column 1
                    ' filled goes through BestandSchulkartei, so each sheet row yields at most one
                    ' table row.
                    ExecExcelImportBestandSax()
                    ExecExcelImportBestandSchulkartei()

                Case "Klassendaten"
                    MapTargetToKlassendaten()
                    m_dtImport.TableName = "KLASSEN"
                    ExecExcelImport()

                Case Else
                    Windows.Forms.MessageBox.Show("Datentabelle konnte nicht zugeordnet werden.")
                    Exit Sub
            End Select

            Dim ds As New DataSet
            ' Works because the MapTargetTo methods store a Copy(), which belongs to no DataSet.
            ds.Tables.Add(m_dtImport)
            ds.WriteXml(m_PfadMyDocs & "Tabellen\" & m_dtImport.TableName & ".xml")
            ds.WriteXmlSchema(m_PfadMyDocs & "Tabellen\" & m_dtImport.TableName & ".xsd")
            ' The .inv file is written only when the mapping came from this form.
            If arrZuordnung Is Nothing Then
                helper.hlpDictionaryIntIntSet(
                    m_PfadMyDocs & "Tabellen\" & m_dtImport.TableName & ".inv", m_arrZuord)
            End If

        Catch ex As Exception
            Windows.Forms.MessageBox.Show("StartImportExcel" & vbNewLine & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' checkFirstRow returns True on every path, so both ranges are always read.
    ''' </summary>
    Private Sub ExcelDatenAuslesen(ByRef ws As Microsoft.Office.Interop.Excel.Worksheet)
        ' A whole-row range, so the array covers every sheet column, and fixed indices such as 56
        ' stay in bounds.
        Dim arrdata As Array = ws.Range("1:1").Value
        Dim varCheck As Boolean = checkFirstRow(arrdata)

        If varCheck Then
            m_ExceldataField_Def = ws.Range("1:" & m_maxRowImport.ToString).Value
            m_ExceldataField = ws.Range("2:" & m_maxRowImport.ToString).Value
        End If
    End Sub

    ''' <summary>
    ''' Cuts the text before "=", dropping the space in front of it: "Name = Vorname" has "=" at
    ''' index 5, and Left(s, 4) gives "Name". If there is no "=", IndexOf returns -1, Left gets -2
    ''' and throws, and the text comes back unchanged.
    ''' </summary>
    Private Function getgleichweg(ByVal s As String) As String
        Try
            Dim sg As Integer = s.IndexOf("=")
            s = Strings.Left(s, sg - 1)

            Return s
        Catch ex As Exception
            Return s
        End Try
    End Function
    ''' <summary>
    ''' Same cut as getgleichweg, applied to the label's text through late binding; it returns the
    ''' full text when there is no "=".
    ''' </summary>
    Private Function IMPgetUrsprungswert(ByRef sender As Object) As String
        Dim rStr As String = ""
        Try
            rStr = sender.text.ToString()
            Dim sg As Integer = rStr.IndexOf("=")
            rStr = Strings.Left(rStr, sg - 1)
            Return rStr
        Catch ex As Exception
            Return rStr
        End Try
    End Function

    Private Sub ButtonDelZuord_Click(sender As Object, e As EventArgs) Handles ButtonDelZuord.Click
        m_DDDelZuord = True
        ' The caption comes from the pending source: "Name >>>" becomes "Name " plus a line break
        ' and "löschen".
        Me.ButtonDelZuord.Text = Me.ButtonDD.Text.Replace(">>>", "") & vbNewLine & "löschen"
    End Sub

    Private Sub ExecExcelImportLehrer()

        ' Only the SAX layout is handled; for other host programs the table stays empty.
        If InventoryBibliothek.ConfigurationDatabase.GetSVPrg = InventoryBibliothek.helpers.HostProgramm.SAX Then

            'SaxLehrerDaten
            For row As Integer = 1 To Me.m_maxRowImport - 1
                LehrerSaxExcelMapping(row)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Reads rows that carry an ISBN in column 26; this runs before the Schulkartei pass over the
    ''' same rows.
    ''' </summary>
    Private Sub ExecExcelImportBestandSax()

        If InventoryBibliothek.ConfigurationDatabase.GetSVPrg = InventoryBibliothek.helpers.HostProgramm.SAX Then

            For row As Integer = 1 To Me.m_maxRowImport - 1
                BestandSaxExcelMapping(row)
            Next

        End If
    End Sub

    Private Sub ExecExcelImportBestandSchulkartei()

        If InventoryBibliothek.ConfigurationDatabase.GetSVPrg = InventoryBibliothek.helpers.HostProgramm.SAX Then

            For row As Integer = 1 To Me.m_maxRowImport - 1
                BestandSchulkarteiExcelMapping(row)
            Next

        End If
    End Sub

    ''' <summary>
    ''' SchILD and SAX sheets use different column orders, so each host program has its own mapper.
    ''' </summary>
    Private Sub ExecExcelImport()

        If InventoryBibliothek.ConfigurationDatabase.GetSVPrg = InventoryBibliothek.helpers.HostProgramm.SchILD Then
            'SchildSchuelerDaten
            For row As Integer = 1 To Me.m_maxRowImport - 1
                SchuelerSchildExcelMapping(row)
            Next

        ElseIf InventoryBibliothek.ConfigurationDatabase.GetSVPrg = InventoryBibliothek.helpers.HostProgramm.SAX Then

            'SaxSchuelerDaten
            For row As Integer = 1 To Me.m_maxRowImport - 1
                SchuelerSaxExcelMapping(row)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Columns are read by fixed position, and m_arrZuord is not used. Rows with an empty first
    ''' column are skipped, and a row whose fields fail is dropped and reported.
    ''' </summary>
    Private Sub SchuelerSaxExcelMapping(ByVal row As Integer)
        Try
            If Not String.IsNullOrEmpty(Me.m_ExceldataField(row, 1)) Then
                Dim newRow As DataRow = m_dtImport.NewRow

                newRow("KlassenId") = Me.m_ExceldataField(row, 1)
                newRow("Id") = Me.m_ExceldataField(row, 2)
                newRow("Name") = Me.m_ExceldataField(row, 3)
                newRow("Vorname") = Me.m_ExceldataField(row, 4)
                newRow("Geburtsdatum") = Me.m_ExceldataField(row, 5)
                newRow("Geschlecht") = Me.m_ExceldataField(row, 6)

                newRow("Strasse") = Me.m_ExceldataField(row, 7)
                newRow("HausNr") = Me.m_ExceldataField(row, 8)
                newRow("PLZ") = Me.m_ExceldataField(row, 9)
                newRow("Wohnort") = Me.m_ExceldataField(row, 10)
                newRow("BibNr") = Me.m_ExceldataField(row, 11)
                newRow("KonfessHJ1Id") = Me.m_ExceldataField(row, 12)
                newRow("Telefon") = Me.m_ExceldataField(row, 13)
                newRow("email1") = Me.m_ExceldataField(row, 14)
                newRow("Sprache1") = Me.m_ExceldataField(row, 15)
                newRow("Sprache2") = Me.m_ExceldataField(row, 16)
                newRow("Sprache3") = Me.m_ExceldataField(row, 17)
                newRow("ErzVorname") = Me.m_ExceldataField(row, 18)
                newRow("ErzNachname") = Me.m_ExceldataField(row, 19)

                m_dtImport.Rows.Add(newRow)
            End If

        Catch ex As Exception
            ' With m_Plausi set to Nothing, the error is dropped without a report.
            m_Plausi?.EM.ErrorHandling(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the Schueler mappers, this adds the row before filling it, so a failure part way
    ''' through leaves a partly filled row in the table. The columns id, name and vorname must exist
    ''' in the schema; the other columns are set only if present.
    ''' </summary>
    Private Sub LehrerSaxExcelMapping(ByVal row As Integer)
        Try
            If Not String.IsNullOrEmpty(Me.m_ExceldataField(row, 1)) Then

                Dim newRow As DataRow = m_dtImport.NewRow
                m_dtImport.Rows.Add(newRow)
                newRow("id") = Me.m_ExceldataField(row, 1)
                If newRow.Table.Columns.Contains("geschlecht") Then newRow("geschlecht") = Me.m_ExceldataField(row, 2)
                newRow("name") = Me.m_ExceldataField(row, 3)
                newRow("vorname") = Me.m_ExceldataField(row, 4)
                If newRow.Table.Columns.Contains("strasse") Then newRow("strasse") = Me.m_ExceldataField(row, 8)
                If newRow.Table.Columns.Contains("ort") Then newRow("ort") = Me.m_ExceldataField(row, 7)
                If newRow.Table.Columns.Contains("gebdat") Then newRow("gebdat") = Me.m_ExceldataField(row, 5)
                If newRow.Table.Columns.Contains("telefon") Then newRow("telefon") = Me.m_ExceldataField(row, 6)

            End If
        Catch ex As Exception
            m_Plausi?.EM.ErrorHandling(ex, "")
        End Try

    End Sub

    'FSAX
    ' 1	ISBN-Nummer
    ' 3	Titel
    ' 4	Untertitel
    ' 5	Fach-Nr.
    ' 6	Verlagsabkürzung
    ' 7	Bruttopreis
    ' 9	Änderungsdatum
    Private Sub BestandSchulkarteiExcelMapping(ByVal row As Integer)
        Try
            If String.IsNullOrEmpty(Me.m_ExceldataField(row, 26)) Then
                If Not String.IsNullOrEmpty(Me.m_ExceldataField(row, 1)) Then

                    Dim newRow As DataRow = m_dtImport.NewRow
                    m_dtImport.Rows.Add(newRow)

                    ' An empty cell becomes "" before tabs and line breaks are removed, e.g.
                    ' "Mathe" + CR LF + "Band 1" gives "MatheBand 1".
                    newRow("Titel1") = System.Text.RegularExpressions.Regex.Replace(
                               If(Me.m_ExceldataField(row, 3)?.ToString(), ""), "[\t\n\r]", "")
                    newRow("ISBN") = Me.m_ExceldataField(row, 1)
                    newRow("Preis") = Me.m_ExceldataField(row, 7)
                    newRow("Titel2") = Me.m_ExceldataField(row, 21)
                    newRow("Id") = "0"
                    newRow("Fach") = Me.m_ExceldataField(row, 5)
                    newRow("Verlag") = Me.m_ExceldataField(row, 6)

                End If
            End If
        Catch ex As Exception
            m_Plausi?.EM.ErrorHandling(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Column 26 is the ISBN and gates the row. Title, price, count, id and remarks come from fixed
    ''' columns 20, 39, 56, 1 and 10.
    ''' </summary>
    Private Sub BestandSaxExcelMapping(ByVal row As Integer)
        Try
            If Not String.IsNullOrEmpty(Me.m_ExceldataField(row, 26)) Then

                Dim newRow As DataRow = m_dtImport.NewRow
                m_dtImport.Rows.Add(newRow)

                newRow("AnzahlExemplare") = Me.m_ExceldataField(row, 56)
                newRow("Titel1") = System.Text.RegularExpressions.Regex.Replace(
                           If(Me.m_ExceldataField(row, 20)?.ToString(), ""), "[\t\n\r]", "")
                newRow("ISBN") = Me.m_ExceldataField(row, 26)
                newRow("Preis") = Me.m_ExceldataField(row, 39)
                newRow("Titel2") = Me.m_ExceldataField(row, 21)
                newRow("Id") = Me.m_ExceldataField(row, 1)
                newRow("Bemerkungen") = Me.m_ExceldataField(row, 10)
            Else
                If String.IsNullOrEmpty(Me.m_ExceldataField(row, 1)) Then

                End If
            End If

        Catch ex As Exception
            m_Plausi?.EM.ErrorHandling(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' The row is added only after all fields are set, so a failing cell leaves the table
    ''' unchanged. m_Plausi is used without "?.", so this path needs it to be set.
    ''' </summary>
    Private Sub SchuelerSchildExcelMapping(ByVal row As Integer)
        'SCHILD   
        Try
            If Not String.IsNullOrEmpty(Me.m_ExceldataField(row, 1)) Then

                Dim newRow As DataRow = m_dtImport.NewRow
                newRow("HausNr") = Me.m_ExceldataField(row, 18)
                newRow("Telefon") = Me.m_ExceldataField(row, 17)
                newRow("email1") = Me.m_ExceldataField(row, 16)
                newRow("Wohnort") = Me.m_ExceldataField(row, 15)
                newRow("PLZ") = Me.m_ExceldataField(row, 14)
                newRow("Strasse") = Me.m_ExceldataField(row, 13)
                newRow("Geschlecht") = Me.m_ExceldataField(row, 12)
                newRow("Geburtsdatum") = Me.m_ExceldataField(row, 11)
                newRow("Name") = Me.m_ExceldataField(row, 2)
                newRow("Vorname") = Me.m_ExceldataField(row, 3)
                newRow("Id") = Me.m_ExceldataField(row, 1)
                newRow("KlassenId") = Me.m_ExceldataField(row, 4)
                newRow("KonfessHJ1Id") = Me.m_ExceldataField(row, 5)

                m_dtImport.Rows.Add(newRow)
            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' Starts a pairing: the caption shows the source text with " &gt;&gt;&gt;", and the number
    ''' after "lbl" becomes m_MerkerSource ("lbl7" gives 7).
    ''' </summary>
    Private Sub GetAHandleFromLBL(sender As Object, e As MouseEventArgs)
        m_DDMoveAction = True
        m_DDdragIT = True
        Me.Cursor = Cursors.Hand
        Me.ButtonDD.Text = sender.text.ToString() & " >>>"
        ' Because checkFirstRow numbers labels from 1 and stops at the first empty header, this
        ' number equals the sheet column.
        m_MerkerSource = sender.name.ToString().Replace("lbl", "")
    End Sub
    ''' <summary>
    ''' Completes a pairing started by GetAHandleFromLBL; clicks on a target without a pending
    ''' source only act in delete mode.
    ''' </summary>
    Private Sub GetAHandleFromTargetLBL(sender As Object, e As MouseEventArgs)
        If Me.m_DDdragIT Then
            Me.m_DDdragIT = False
            Me.Cursor = Cursors.Arrow
            ' Target names carry two digits ("lblTarget07" gives 7), so this parsing matches the
            ' "00" format for up to 99 columns.
            Dim intTarget As Integer = Strings.Right(sender.name.ToString(), 2)

            ' Each source can be mapped once; a target is not checked, so it can receive several
            ' sources.
            If Not m_arrZuord.ContainsKey(Me.m_MerkerSource) Then
                m_arrZuord.Add(Me.m_MerkerSource, intTarget)
                sender.Backcolor = Color.Green
                ' Any earlier " = ..." suffix is cut off before the new source name is appended.
                sender.text = getgleichweg(sender.text.ToString()) & " = " & Me.ButtonDD.Text.Replace(" >>>", "")
            Else
                If Me.m_DDDelZuord Then
                    Windows.Forms.MessageBox.Show("Die Zuordnung wird gelöscht!")
                Else
                    Windows.Forms.MessageBox.Show("Das Element wurde bereits zugeordnet!")
                End If
            End If
        End If

        ' Runs on any target click in delete mode, even without a pending drag, and removes the
        ' mapping of the last selected source label, whichever target was clicked.
        If Me.m_DDDelZuord Then
            Me.ButtonDD.Text = ""
            Me.m_DDDelZuord = False
            m_arrZuord.Remove(Me.m_MerkerSource)
            sender.text = IMPgetUrsprungswert(sender)
            sender.Backcolor = Color.Gray
        End If

    End Sub
    Private Sub ToolStripButtonHelp_Click(sender As Object, e As EventArgs) Handles ToolStripButtonHelp.Click
        Windows.Forms.MessageBox.Show("Der Import von Stammdaten wird auf Basis eines Excel Dokuments erzeugt." & vbNewLine &
                           "Ordnen Sie bitte die Felder der linken Spalte den Feldern der rechten Spalte zu." & vbNewLine &
                                      "Markieren Sie auf der linken Seite mittels klick ein Importfeld. Klicken Sie auf der rechten Seite in das entsprechende Zielfeld um diese beiden Felder zusammen zu führen.")
    End Sub

    ''' <summary>
    ''' Display texts, including the umlaut in "Schülerdaten", are translated into ImportDatenArt
    ''' values here.
    ''' </summary>
    Private Sub ToolStripComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ToolStripComboBoxImportArt.SelectedIndexChanged

        Select Case Me.ToolStripComboBoxImportArt.SelectedItem.ToString
            Case "Schülerdaten"
                SelectImportTarget(ImportDatenArt.Schuelerdaten)
            Case "Lehrerdaten"
                SelectImportTarget(ImportDatenArt.Lehrerdaten)
            Case "Lernmitteldaten"
                SelectImportTarget(ImportDatenArt.Lernmitteldaten)
            Case "Klassendaten"
                SelectImportTarget(ImportDatenArt.Klassendaten)
        End Select

    End Sub
    ''' <summary>
    ''' Rebuilds m_dtImport and the target labels for the chosen kind; the Else branch is reached
    ''' only by values outside the enum.
    ''' </summary>
    Public Sub SelectImportTarget(datenArt As ImportDatenArt)

        If datenArt = ImportDatenArt.Schuelerdaten Then
            MapTargetToSchuelerdaten()
        ElseIf datenArt = ImportDatenArt.Lernmitteldaten Then
            MapTargetToLernmitteldaten()
        ElseIf datenArt = ImportDatenArt.Lehrerdaten Then
            MapTargetToLehrerdaten()
        ElseIf datenArt = ImportDatenArt.Klassendaten Then
            MapTargetToKlassendaten()
        Else
            m_Plausi.EM.ErrorHandling(New Exception, "Fehler #092832475 not specified!")
        End If

    End Sub

    ''' <summary>
    ''' Shared by the MapTargetTo methods, the row mappers and StartImportExcel; it is replaced each
    ''' time a target kind is selected.
    ''' </summary>
    Dim m_dtImport As DataTable

    ''' <summary>
    ''' The structure comes from Tabellen\SCHUELER.xsd; the three columns are added if missing,
    ''' because the Schueler mappers write to them.
    ''' </summary>
    Private Sub MapTargetToSchuelerdaten()
        m_dtImport = New DataTable
        Dim ds As New DataSet
        ds.ReadXmlSchema(m_PfadMyDocs & "Tabellen\SCHUELER.xsd")
        ' Copy() detaches the table from ds, so it can later be added to the DataSet in
        ' StartImportExcel.
        m_dtImport = ds.Tables(0).Copy()

        If Not m_dtImport.Columns.Contains("EMail1") Then m_dtImport.Columns.Add("EMail1")
        If Not m_dtImport.Columns.Contains("Telefon") Then m_dtImport.Columns.Add("Telefon")
        If Not m_dtImport.Columns.Contains("HausNr") Then m_dtImport.Columns.Add("HausNr")
        GenerateTargetLabels(m_dtImport)
    End Sub

    Private Sub MapTargetToLernmitteldaten()
        m_dtImport = New DataTable
        Dim ds As New DataSet
        ds.ReadXmlSchema(m_PfadMyDocs & "Tabellen\Bestand.xml")
        m_dtImport = ds.Tables(0).Copy()
        ' Named BU_BESTA here as well, so the target labels and ToolStripButtonStartImport_Click
        ' see the same name as after StartImportExcel.
        m_dtImport.TableName = "BU_BESTA"
        GenerateTargetLabels(m_dtImport)

    End Sub

    Private Sub MapTargetToLehrerdaten()
        m_dtImport = New DataTable
        Dim ds As New DataSet
        ds.ReadXmlSchema(m_PfadMyDocs & "Tabellen\Lehrer.xml")
        m_dtImport = ds.Tables(0).Copy()
        GenerateTargetLabels(m_dtImport)

    End Sub

    Private Sub MapTargetToKlassendaten()
        m_dtImport = New DataTable
        Dim ds As New DataSet
        ds.ReadXmlSchema(m_PfadMyDocs & "Tabellen\Klassen.xml")
        m_dtImport = ds.Tables(0).Copy()
        GenerateTargetLabels(m_dtImport)
    End Sub

    ''' <summary>
    ''' Numbers the target labels from 01 in column order; GetAHandleFromTargetLBL reads that number
    ''' back from the last two characters of the name.
    ''' </summary>
    Private Function GenerateTargetLabels(tmpTable As DataTable) As Boolean
        Me.PanelInventoryFelder.Controls.Clear()
        Dim i As Integer = 0
        For Each col As DataColumn In tmpTable.Columns
            Try
                If col IsNot Nothing Then
                    i += 1
                    Dim lbl As New Label
                    lbl.Name = "lblTarget" & i.ToString("00")
                    lbl.Text = col.ToString
                    AddHandler lbl.MouseDown, AddressOf GetAHandleFromTargetLBL
                    lbl.Dock = DockStyle.Top
                    Me.PanelInventoryFelder.Controls.Add(lbl)
                End If
            Catch ex As Exception

            End Try

        Next

        Return True
    End Function

    ''' <summary>
    ''' Creates one label per header cell until the first empty cell or the first error, naming them
    ''' lbl1, lbl2 and so on in column order; it returns True in every case.
    ''' </summary>
    Private Function checkFirstRow(ByVal firstrow As Array) As Boolean
        Dim i As Integer = 0
        For Each col In firstrow
            Try
                If col IsNot Nothing Then
                    i += 1
                    Dim lbl As New Label
                    lbl.Visible = True
                    lbl.Name = "lbl" & i
                    lbl.Text = col.ToString
                    AddHandler lbl.MouseDown, AddressOf GetAHandleFromLBL
                    lbl.Dock = DockStyle.Top
                    Me.PanelImportFields.Controls.Add(lbl)
                Else
                    Exit For
                End If
            Catch ex As Exception
                Exit For
            End Try
        Next

        Return True
    End Function

    ''' <summary>
    ''' Only shows the usage hint; the caption set in GetAHandleFromLBL shows the pending source,
    ''' and pairing itself happens through the label handlers.
    ''' </summary>
    Private Sub ButtonDD_Click(sender As Object, e As EventArgs) Handles ButtonDD.Click
        Windows.Forms.MessageBox.Show("Wählen Sie links durch klicken ein Feld aus und ordnen Sie es einem Feld auf der rechten Seite durch erneutes klicken zu." & vbNewLine)
    End Sub

End Class
