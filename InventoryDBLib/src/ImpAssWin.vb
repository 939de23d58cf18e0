' Runs a dialog that imports Schueler, Lehrer and Bestand data from Excel in one of three modes
' chosen by the caller: basic import, synchronisation or migration. Each data button reads a
' column mapping file from the Tabellen folder beside the executable and runs the Excel import
' through ImportZuordnung. It then records success in a flag and a tick or cross icon, and
' checkReadyToImport enables the execute button once any flag is set. The execute button loads the
' Schueler and BU_BESTA XML data sets from the same folder. It writes them through the
' Plausibilitaet object, inserting, renumbering, updating or removing students and merging stock
' rows by ISBN.
Imports combit.ListLabel28
Imports System.Data.OleDb
Imports System.IO
Imports System.Drawing.Point
Imports System.Drawing.Size
Imports System.Security.Cryptography

Public Class ImpAssWin


    ''' <summary>
    ''' The mode decides the header text, which controls are visible and which write path the
    ''' execute button takes for each data set.
    ''' </summary>
    Private m_enumImpAssWin As helper.enumImpAssWin
    Private m_plausi As Plausibilitaet
    ''' <summary>
    ''' Each flag is set by the matching button handler and read by checkReadyToImport and
    ''' ButtonExecImport_Click, so only data sets whose Excel import succeeded are written.
    ''' </summary>
    Public m_impLehrer As Boolean = False
    Public m_impSchueler As Boolean = False
    Public m_impBestand As Boolean = False
    ''' <summary>
    ''' Folder of the executable with a trailing backslash, so file names are appended by plain
    ''' concatenation, e.g. folder &amp; "Tabellen\" &amp; "AssLehrer.inv".
    ''' </summary>
    Public m_USERAppPath As String

    Public Sub New(enmImpAssWin As helper.enumImpAssWin, _Plausi As Plausibilitaet)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_enumImpAssWin = enmImpAssWin
        m_plausi = _Plausi
        m_USERAppPath = Path.GetDirectoryName(Application.ExecutablePath) + "\"
        ' The Lehrer controls are shown in every mode; only the Bestand controls depend on the
        ' mode.
        PictureBoxLehrer.Visible = True
        ToolStripProgressBarLehrer.Visible = True
        Lehrer.Visible = True
        ToolStrip4.Visible = True
        If m_enumImpAssWin = helper.enumImpAssWin.BasisImport Then
            LabelHeader.Text = " Basis Import(Excel)"

            ToolStrip3.Visible = True
            Label4.Visible = True


            PictureBoxBestand.Visible = True

        ElseIf m_enumImpAssWin = helper.enumImpAssWin.MigrationSVP Then
            LabelHeader.Text = " Migration nach SVP"

        ElseIf m_enumImpAssWin = helper.enumImpAssWin.Synchronize Then
            LabelHeader.Text = " Synchronisation (Excel)"
            ' In Synchronize mode the Bestand toolbar and status icon are hidden, while the
            ' Bestand data is still processed by the execute button if its flag is set.
            ToolStrip3.Visible = False
            Label4.Visible = False
            Label3.Visible = True
            PictureBoxBestand.Visible = False
        End If




    End Sub

    Private Sub Schueler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Schueler.Click
        Try
            Dim impzureg As ImportZuordnung = New ImportZuordnung(m_plausi, m_USERAppPath)

            ' The mapping file must exist before any Excel import starts; without it the flag is
            ' cleared and only an info message is logged.
            If File.Exists(m_USERAppPath & "Tabellen\" & "AssSchueler.inv") Then

                ' The mapping file is turned into an Integer-to-Integer dictionary that is passed
                ' to StartImportExcel with the target table name.
                Dim dicImpAssSchul As Dictionary(Of Integer, Integer) = helper.hlpDictionaryIntIntGet(m_USERAppPath & "Tabellen\" & "AssSchueler.inv")
                If impzureg.ExcelImportieren("Schueler") Then
                    impzureg.StartImportExcel("Schuelerdaten", dicImpAssSchul)
                    PictureBoxSchueler.BackgroundImage = My.Resources.accept
                    m_impSchueler = True
                Else
                    PictureBoxSchueler.BackgroundImage = My.Resources.delete
                    m_impSchueler = False
                End If
            Else
                PictureBoxSchueler.BackgroundImage = My.Resources.delete
                m_impSchueler = False
                m_plausi?.EM.InfoHandling("Die Datendatei ist nicht vorhanden:" & m_USERAppPath & "Tabellen\" & "AssSchueler.inv")
            End If
        Catch ex As Exception
            PictureBoxSchueler.BackgroundImage = My.Resources.delete
            m_plausi.EM.ErrorHandling(ex, NameOf(Schueler_Click))
            m_impSchueler = False
        End Try
        ' Runs on success, failure and exception alike, so the execute button state is re-checked
        ' after every attempt.
        checkReadyToImport()
    End Sub

    Private Sub Bestand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bestand.Click

        Try
            Dim DatenDatei As String = m_USERAppPath & "Tabellen\" & "AssBU_BESTA.inv"

            Dim impzureg As ImportZuordnung = New ImportZuordnung(m_plausi, m_USERAppPath)

            If File.Exists(DatenDatei) Then

                Dim dicImpAssBesta As Dictionary(Of Integer, Integer) = helper.hlpDictionaryIntIntGet(DatenDatei)
                ' Same sequence as the Schueler handler, with the BU_BESTA mapping file and the
                ' Lernmitteldaten target.
                If impzureg.ExcelImportieren("Bestand") Then
                    impzureg.StartImportExcel("Lernmitteldaten", dicImpAssBesta)
                    PictureBoxBestand.BackgroundImage = My.Resources.accept
                    m_impBestand = True
                Else
                    PictureBoxBestand.BackgroundImage = My.Resources.delete
                    m_impBestand = False
                End If

            Else
                m_impBestand = False
                PictureBoxBestand.BackgroundImage = My.Resources.delete
                m_plausi?.EM.InfoHandling("Die Datendatei ist nicht vorhanden:" & DatenDatei)

            End If

        Catch ex As Exception
            PictureBoxBestand.BackgroundImage = My.Resources.delete
            m_plausi.EM.ErrorHandling(ex, NameOf(Schueler_Click))
            m_impBestand = False

        End Try
        ' The button is only ever enabled here, never disabled, so a later failed attempt leaves
        ' an earlier success usable.
        checkReadyToImport()

    End Sub
    Private Sub Lehrer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lehrer.Click
        Try
            Dim DatenDatei As String = m_USERAppPath & "Tabellen\" & "AssLehrer.inv"

            Dim impzureg As ImportZuordnung = New ImportZuordnung(m_plausi, m_USERAppPath)

            If File.Exists(DatenDatei) Then

                Dim dicImpAssLehrer As Dictionary(Of Integer, Integer) = helper.hlpDictionaryIntIntGet(DatenDatei)
                ' Same sequence as the other two handlers, with the Lehrer mapping file and the
                ' Lehrerdaten target.
                If impzureg.ExcelImportieren("Lehrer") Then
                    impzureg.StartImportExcel("Lehrerdaten", dicImpAssLehrer)
                    PictureBoxLehrer.BackgroundImage = My.Resources.accept
                    m_impLehrer = True
                Else
                    PictureBoxLehrer.BackgroundImage = My.Resources.delete
                    m_impLehrer = False
                End If

            Else
                m_impLehrer = False
                PictureBoxLehrer.BackgroundImage = My.Resources.delete
                m_plausi?.EM.InfoHandling("Die Datendatei ist nicht vorhanden:" & DatenDatei)

            End If

        Catch ex As Exception
            PictureBoxLehrer.BackgroundImage = My.Resources.delete
            m_plausi.EM.ErrorHandling(ex, NameOf(Schueler_Click))
            m_impLehrer = False

        End Try
        checkReadyToImport()
    End Sub
    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click

        Me.Close()
    End Sub

    Private Sub ButtonExecImport_Click(sender As Object, e As EventArgs) Handles ButtonExecImport.Click
        ' The action group stays disabled while the import runs, so the data buttons cannot change
        ' the flags mid-import.
        GroupBoxAction.Enabled = False

        ' The configured host program selects the branch; the data-writing steps below sit inside
        ' the EF branch, while the ASV branch only asks for confirmation in a basic import.
        If InventoryBibliothek.ConfigurationDatabase.GetSVPrg = InventoryBibliothek.helpers.HostProgramm.ASV Then
            If m_enumImpAssWin = helper.enumImpAssWin.BasisImport Then
                If MessageBox.Show("Die Daten werden jetzt importiert." & vbNewLine & "Alle Schülerdaten werden hierzu gelöscht und neu hergestellt.", "Wollen Sie fortfahren?", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then
                    MessageBox.Show("Der Importvorgang wurde abgebrochen.")
                    ' Setting DialogResult ends a modal dialog with Cancel; the method leaves
                    ' before any data is written.
                    Me.DialogResult = DialogResult.Cancel
                    Exit Sub
                End If
            End If
        ElseIf InventoryBibliothek.ConfigurationDatabase.GetSVPrg = InventoryBibliothek.helpers.HostProgramm.EF Then

            If m_enumImpAssWin = helper.enumImpAssWin.BasisImport Then


                If MessageBox.Show("Die Daten werden jetzt importiert." & vbNewLine & "Alle Daten der Datenbank werden hierzu gelöscht.", "Wollen Sie fortfahren?", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) = DialogResult.OK Then
                    ' In a basic import the database tables are recreated after confirmation and
                    ' before any rows are loaded, which matches the warning that all data is
                    ' deleted.
                    m_plausi.CreateDBTables()


                Else
                    MessageBox.Show("Der Importvorgang wurde abgebrochen.")
                    Me.DialogResult = DialogResult.Cancel
                    Exit Sub
                End If
            End If

            ' Schueler.xsd is read first so Schueler.xml loads into the declared columns rather
            ' than inferred ones.
            If m_impSchueler Then
                Try
                    Dim dtmp As New DataSet
                    dtmp.ReadXmlSchema(m_USERAppPath & "Tabellen\" & "Schueler.xsd")
                    dtmp.ReadXml(m_USERAppPath & "Tabellen\" & "Schueler.xml")
                    ' Basic import inserts all rows, renumbering ids first when the Plausibilitaet
                    ' host is ASV; Synchronize matches rows to existing students instead.
                    If m_enumImpAssWin = helper.enumImpAssWin.BasisImport Then
                        If m_plausi.m_HostAnwendung = helper.HostProgramm.ASV Then
                            ChangeIdOfSchueler(dtmp)
                        End If
                        KickSchueler(dtmp)
                    ElseIf m_enumImpAssWin = helper.enumImpAssWin.Synchronize Then
                        ' Students are updated and departures handled only when the deletion from
                        ' class assignments reports success; UpdateSchueler must run before
                        ' CheckSchuelerLeave.
                        If m_plausi.DeleteFromSchuelerInKlassen Then
                            UpdateSchueler(dtmp)
                            CheckSchuelerLeave()
                        End If

                    End If

                Catch ex As Exception
                    m_plausi.EM.ErrorHandling(ex, "Globaler Fehler bei Schüler-Import")
                End Try
            End If
            ' Basic import and synchronisation merge stock the same way through KickBestand;
            ' migration throws, and the catch below reports it.
            If m_impBestand Then
                Try
                    If m_enumImpAssWin = helper.enumImpAssWin.BasisImport Then
                        Dim dstmp As New DataSet
                        dstmp.ReadXmlSchema(m_USERAppPath & "Tabellen\" & "BU_BESTA.xsd")
                        dstmp.ReadXml(m_USERAppPath & "Tabellen\" & "BU_BESTA.xml")
                        KickBestand(dstmp)
                    ElseIf m_enumImpAssWin = helper.enumImpAssWin.Synchronize Then
                        Dim dstmp As New DataSet
                        dstmp.ReadXmlSchema(m_USERAppPath & "Tabellen\" & "BU_BESTA.xsd")
                        dstmp.ReadXml(m_USERAppPath & "Tabellen\" & "BU_BESTA.xml")
                        KickBestand(dstmp)
                    ElseIf m_enumImpAssWin = helper.enumImpAssWin.MigrationSVP Then
                        Throw New ApplicationException("nicht implementiert!")
                    End If
                Catch ex As Exception
                    m_plausi.EM.ErrorHandling(ex, "Globaler Fehler bei Bestand-Import")

                End Try
            End If

            If m_impLehrer Then

            End If
            ' Errors in each data set are reported separately above, so this message appears even
            ' if a set failed.
            MessageBox.Show("Der Importvorgang wurde abgeschlossen.")
        End If
        GroupBoxAction.Enabled = True
        ' The dialog closes with OK on every path that reaches here, whatever the individual
        ' results were.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Inserts each row with a non-empty id as a Lehrer record, only for Standalone or SPlan hosts;
    ''' any exception ends the loop silently.
    ''' </summary>
    Private Sub KickLehrer(ByVal dstemp As DataSet)
        Try
            If m_plausi.m_HostAnwendung = helper.HostProgramm.Standalone Or m_plausi.m_HostAnwendung = helper.HostProgramm.SPlan Then
                ToolStripProgressBarLehrer.Minimum = 0
                ToolStripProgressBarLehrer.Maximum = dstemp.Tables(0).Rows.Count
                ToolStripProgressBarLehrer.Value = 0

                For Each drow As DataRow In dstemp.Tables(0).Rows
                    If drow("id").ToString <> "" Then
                        m_plausi.insertDBLehrerSTANDALONEExcel(drow)
                    End If
                    ToolStripProgressBarLehrer.PerformStep()
                    Application.DoEvents()
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only prepares the Schueler progress bar range; failures in that setup are ignored.
    ''' </summary>
    Private Sub KickSchuelerEF(ByVal dstemp As DataSet)

        Try


            ToolStripProgressBarSchueler.Maximum = dstemp.Tables(0).Rows.Count
            ToolStripProgressBarSchueler.Step = 1
            ToolStripProgressBarSchueler.Minimum = 1
            ToolStripProgressBarSchueler.Value = 1

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Inserts every row with a non-empty Id and links it to its class; the progress bar setup is
    ''' guarded separately so a failing setup cannot stop the insert loop.
    ''' </summary>
    Private Sub KickSchueler(ByVal dstemp As DataSet)

        Try

            ToolStripProgressBarSchueler.Maximum = dstemp.Tables(0).Rows.Count
            ToolStripProgressBarSchueler.Step = 1
            ToolStripProgressBarSchueler.Minimum = 1
            ToolStripProgressBarSchueler.Value = 1
        Catch ex As Exception

        End Try

        For Each drow As DataRow In dstemp.Tables(0).Rows
            Try
                ' DoEvents lets the form repaint the progress bar during the long loop.
                ToolStripProgressBarSchueler.PerformStep()
                Application.DoEvents()
            Catch ex As Exception

            End Try

            If drow("Id").ToString <> "" Then
                m_plausi.insertDBSchuelerExcel(drow)

                ' The class link uses the row's current Id, which after ChangeIdOfSchueler is the
                ' renumbered one.
                If drow("klassenId").ToString <> "" Then
                    ''klasse und schueler anlegen
                    m_plausi.insertDBKlassenSPLAN(drow, drow("klassenId").ToString, drow("Id").ToString)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the optional columns as String columns when the source file lacks them, so reads of
    ''' those column names on each row find a column holding DBNull instead of failing.
    ''' </summary>
    Private Sub PrepareTable(ds As DataSet)

        If ds.Tables(0).Columns.Contains("Fach") = False Then
            ds.Tables(0).Columns.Add("Fach")
        End If
        If ds.Tables(0).Columns.Contains("Auflage") = False Then
            ds.Tables(0).Columns.Add("Auflage")
        End If
        If ds.Tables(0).Columns.Contains("Jahrgang") = False Then
            ds.Tables(0).Columns.Add("Jahrgang")
        End If
        If ds.Tables(0).Columns.Contains("BeschDat") = False Then
            ds.Tables(0).Columns.Add("BeschDat")
        End If
        If ds.Tables(0).Columns.Contains("InventurJN") = False Then
            ds.Tables(0).Columns.Add("InventurJN")
        End If
    End Sub
    ''' <summary>
    ''' Sets the Bestand progress bar to run from 0 to the row count in steps of 1.
    ''' </summary>
    Private Sub KickBestand2(ds As DataSet)


        ToolStripProgressBarBestand.Minimum = 0
        ToolStripProgressBarBestand.Maximum = ds.Tables(0).Rows.Count
        ToolStripProgressBarBestand.Value = 0
        ToolStripProgressBarBestand.Step = 1

    End Sub

    ''' <summary>
    ''' Merges each stock row by ISBN: no match inserts a new record, one match with the same title
    ''' updates it, and any other case only informs the user.
    ''' </summary>
    Private Sub KickBestand(ByVal ds As DataSet)

        Try

            PrepareTable(ds)
            KickBestand2(ds)

            For Each drow As DataRow In ds.Tables(0).Rows
                Try
                    ' Rows without ISBN still advance the progress bar so it reaches its maximum.
                    If String.Empty = drow("isbn").ToString Then
                        ' do nothing, 
                        ToolStripProgressBarBestand.PerformStep()
                    Else

                        ToolStripProgressBarBestand.PerformStep()
                        Dim dr As DataTable = m_plausi.CheckIfISBNExistsReturnResults(drow("isbn").ToString)
                        ' New ISBN: the row gets a fresh BU_BESTA id, is inserted with its price,
                        ' and anzahlexemplare copies are created from a starting count of 0.
                        If dr.Rows.Count = 0 Then
                            Try
                                drow("Id") = m_plausi.GetNewBu_Besta_ID
                                Dim BuBestaId As String = m_plausi.insertDB_BU_BESTAExcel(drow, drow("preis").ToString)
                                Dim anzahlex_int As Integer = CInt(drow("anzahlexemplare"))
                                ' CInt on anzahlexemplare throws for non-numeric text; the inner
                                ' catch then reports it under impass2 and the loop continues.
                                m_plausi.CreateNewBU_IndiDummy(0, BuBestaId, anzahlex_int)
                            Catch ex As Exception
                                m_plausi.EM.ErrorHandling(ex, "ImportInsertToBu_Besta impass2")
                            End Try
                        Else
                            If dr.Rows.Count = 1 Then
                                Try
                                    ' The existing record's title must equal the file's Titel1 for
                                    ' the row to count as the same book.
                                    If dr.Rows(0).Item("BuchTitel1").ToString = drow("Titel1").ToString Then
                                        dr.Rows(0).Item("schulekpreis") = drow("preis").ToString
                                        m_plausi.updateDB_BU_BESTA(dr.Rows(0))
                                        Dim lngChangeAnzahl As Integer = 0
                                        ' A negative count in the file adds no copies: "3" gives
                                        ' 3, while "-2" gives 0.
                                        If drow("anzahlexemplare").ToString.Contains("-") = False Then
                                            lngChangeAnzahl = CInt(drow("anzahlexemplare"))
                                        End If
                                        Dim LngAnzahl As Integer
                                        ' A missing or non-numeric stored Anzahl counts as 0, so
                                        ' e.g. stored 5 and file 3 call CreateNewBU_IndiDummy(5,
                                        ' buchid, 3).
                                        Try
                                            LngAnzahl = CType(dr.Rows(0).Item("Anzahl"), Integer)
                                        Catch ex As Exception
                                            LngAnzahl = 0
                                        End Try

                                        m_plausi.CreateNewBU_IndiDummy(LngAnzahl, dr.Rows(0).Item("buchid").ToString, lngChangeAnzahl)
                                    Else
                                        ' Same ISBN but a different title: after the message, the
                                        ' file's title is stored as BuchTitel2 of the existing
                                        ' record.
                                        If MessageBox.Show("Die ISBN " & drow("isbn").ToString & " ist mehrdeutig!" & vbNewLine & drow("Titel1").ToString & vbNewLine & dr.Rows(0).Item("BuchTitel1").ToString, "Die ISBN ist mehrdeutig!", MessageBoxButtons.OK, MessageBoxIcon.Information) Then
                                            'code für ok geht hier rein 
                                            dr.Rows(0).Item("BuchTitel2") = drow("Titel1").ToString
                                            m_plausi.updateDB_BU_BESTA(dr.Rows(0))
                                        End If

                                    End If
                                Catch ex As Exception
                                    m_plausi.EM.ErrorHandling(ex, "ImportInsertToBu_Besta impass1")
                                End Try
                            Else
                                ' Two or more records share the ISBN: only the first two titles
                                ' are shown and nothing is written.
                                If MessageBox.Show("Die ISBN " & drow("isbn").ToString & " ist mehrdeutig!" & vbNewLine & dr.Rows(0).Item("BuchTitel1").ToString & vbNewLine & dr.Rows(1).Item("BuchTitel1").ToString, "Die ISBN ist mehrdeutig!", MessageBoxButtons.OK, MessageBoxIcon.Information) Then

                                End If
                            End If
                        End If
                    End If




                Catch ex As Exception
                    m_plausi.EM.ErrorHandling(ex, "ImportInsertToBu_Besta")
                End Try
                ' Runs once per row, including failed rows, so the window stays responsive.
                Application.DoEvents()
            Next

        Catch ex As Exception
            m_plausi.EM.ErrorHandling(ex, "ImportInsertToBu_Besta" & vbNewLine & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Synchronises students: rows without Name are dropped, each remaining row is matched to an
    ''' existing student and updated, or inserted with a fresh id when no match exists.
    ''' </summary>
    Private Sub UpdateSchueler(dsNewData As DataSet)
        If dsNewData.Tables(0).Columns.Contains("IdOld") = False Then
            dsNewData.Tables(0).Columns.Add("IdOld", GetType(String))
        End If
        Dim LContainer As List(Of DataRow) = New List(Of DataRow)
        ' Rows to drop are collected first and removed afterwards, because removing rows while
        ' enumerating the same Rows collection would break the For Each.
        For Each drow As DataRow In dsNewData.Tables(0).Rows
            If drow("Name").ToString = "" Then
                LContainer.Add(drow)
            End If
        Next

        For Each drow As DataRow In LContainer
            dsNewData.Tables(0).Rows.Remove(drow)
        Next
        Try

            ToolStripProgressBarSchueler.Maximum = dsNewData.Tables(0).Rows.Count
            ToolStripProgressBarSchueler.Step = 1
            ToolStripProgressBarSchueler.Minimum = 1
            ToolStripProgressBarSchueler.Value = 1
        Catch ex As Exception

        End Try


        For Each drow As DataRow In dsNewData.Tables(0).Rows
            Application.DoEvents()
            Try
                If drow("name").ToString <> String.Empty Then
                    ToolStripProgressBarSchueler.PerformStep()
                    ' A non-Nothing result is the stored student row; its Id is used for the class
                    ' link below.
                    Dim dr As DataRow = getSchuelerWithOldId(drow)
                    If Not dr Is Nothing Then
                        m_plausi.updateDBSchuelerExcel(drow, dr)
                    Else
                        ' The file's id is kept in IdOld before a new standalone id replaces it,
                        ' e.g. file id "17" becomes IdOld "17" with Id taken from
                        ' GetSchuelerIdStandalone.
                        drow("IdOld") = drow("Id").ToString
                        Dim strId As String = m_plausi.GetSchuelerIdStandalone
                        drow("Id") = strId
                        If strId <> "" Then
                            m_plausi.insertDBSchuelerExcel(drow)

                        Else
                            MessageBox.Show("keine neue schuelerid verfügbar.")
                            ' Without a new id the row is skipped entirely, including its class
                            ' link.
                            Continue For
                        End If
                        ' For a new student dr points at the file row itself, so the class link
                        ' uses the freshly assigned Id.
                        dr = drow

                    End If

                    If drow("klassenId").ToString <> "" Then
                        ''klasse und schueler anlegen
                        m_plausi.insertDBKlassenSPLAN(drow, drow("klassenId").ToString, dr("Id").ToString)
                    End If

                End If

            Catch ex As Exception
                ' An error on one student is reported and the loop moves on to the next.
                m_plausi.EM.ErrorHandling(ex, "Fehler bei einer Person.")
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Handles students no longer present in the synchronised data: those still holding lent items
    ''' move to _Abgangsklasse, all others are deleted.
    ''' </summary>
    Private Sub CheckSchuelerLeave()
        Try
            Dim dt As DataTable = m_plausi.checkExcelSyncSchuelerDieNichtMehrVorhanden()
            For Each drow As DataRow In dt.Rows
                ' Deletion is only safe when no lent items are recorded for the student, so the
                ' check comes before DeleteSchueler.
                If hatSchuelerNochLernmittel(drow("schuelerid").ToString) Then
                    'Schüler kann nur gelöscht werden wenn er keine ausgeliehenen Bücher mehr hat
                    m_plausi.insertDBKlassenExcelimport(drow, "_Abgangsklasse", "")
                Else
                    m_plausi.DeleteSchueler(drow("schuelerid").ToString)
                End If
            Next
        Catch ex As Exception
            m_plausi.EM.ErrorHandling(ex, "Fehler bei Schülern ohne Klassen!")
        End Try


    End Sub


    ''' <summary>
    ''' Finds the stored student for a file row: by name alone when the row has no id, otherwise by
    ''' id and name, with a second lookup by id when the first finds nothing.
    ''' </summary>
    Private Function getSchuelerWithOldId(newSch As DataRow) As DataRow
        Dim id As String = newSch("id").ToString
        Dim name As String = newSch("Name").ToString
        Dim vorname As String = newSch("Vorname").ToString

        Dim dtTmp As DataTable
        If id = String.Empty And name <> String.Empty And vorname <> String.Empty Then
            dtTmp = m_plausi.getDBSchuelerStandaloneOldId(vorname, name)
        Else
            dtTmp = m_plausi.getDBSchuelerStandaloneOldId(id, vorname, name)
        End If

        If dtTmp.Rows.Count = 1 Then
            Return dtTmp.Rows(0)
        ElseIf dtTmp.Rows.Count > 1 Then

            ' Several matches are logged as an ambiguity and the first match is still used, so the
            ' row is updated rather than inserted.
            m_plausi.EM.ErrorHandling(New Exception("Es wurde beim Import von WinAss eine Mehrdeutigkeit(keine Id vorhanden) entdeckt für:(name,vorname)" & name & ", " & vorname),
                              "")

            Return dtTmp.Rows(0)

        Else
            ' Second lookup; Nothing here makes the caller insert a new student.
            dtTmp = m_plausi.getDBSchuelerStandaloneId(id, vorname, name)
            If Not dtTmp Is Nothing Then
                Return dtTmp.Rows(0)
            Else
                Return Nothing
            End If

        End If

    End Function
    ''' <summary>
    ''' True when the lent-items lookup for the student returns at least one row.
    ''' </summary>
    Private Function hatSchuelerNochLernmittel(schid As String) As Boolean
        'wenn es irgendeinen indibook gibt, das mit bestaid =0
        If m_plausi.getDB_BU_INDIBooksGeliehenMitBesta(schid).Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Renumbers students 1, 2, 3 in Excel row order and keeps the previous id in IdOld; rows
    ''' without Name are removed and do not consume a number.
    ''' </summary>
    Private Sub ChangeIdOfSchueler(ByRef dstmp As DataSet) 'Konvertiert die Schüler-Id´s auf 1-aufsteigend(Grund-> der Zuweisung zum Stammdatensatz im AssWin siehe ASSWin-Doku)
        'durch diese Konvertierung erhalten die Schüler die Sortierung des EXCEL´s(Annahme AssWin-Defizit)
        Dim icId As Integer = 0
        If dstmp.Tables(0).Columns.Contains("IdOld") = False Then
            dstmp.Tables(0).Columns.Add("IdOld", GetType(String))
        End If
        Dim LContainer As List(Of DataRow) = New List(Of DataRow)
        For Each drow As DataRow In dstmp.Tables(0).Rows
            If drow("Name").ToString <> "" Then
                ' The counter only rises for kept rows, e.g. rows A, (no name), B get ids 1 and 2.
                icId += 1
                ' A missing id is replaced by "Inv" plus the new number before being saved, so B
                ' with empty Id ends with IdOld "Inv2" and Id "2".
                If drow("Id").ToString = String.Empty Then
                    drow("Id") = "Inv" & icId.ToString
                End If
                drow("IdOld") = drow("Id").ToString
                drow("Id") = icId.ToString

            Else
                LContainer.Add(drow)
            End If
        Next
        ' Removal happens after the loop for the same reason as in UpdateSchueler: the Rows
        ' collection cannot change during its own For Each.
        For Each drow As DataRow In LContainer
            dstmp.Tables(0).Rows.Remove(drow)
        Next
    End Sub


    ''' <summary>
    ''' Enables execution as soon as at least one of the three imports succeeded; it never disables
    ''' the button again.
    ''' </summary>
    Private Sub checkReadyToImport()
        If m_impSchueler Or m_impBestand Or m_impLehrer Then
            ButtonExecImport.Enabled = True
        End If
    End Sub
End Class
