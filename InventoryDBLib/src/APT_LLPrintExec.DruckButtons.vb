' Print handlers for the inventory reports. Most of them build an empty DataSet with
' CreatePrintTableSubUeap, CreatePrintTableKlaSubUeap or CreatePrintTableSubUeapLogBuch, fill it
' through a GetDataForPrint… routine, and pass it to OneStarterForAll with a list file under
' "\Listen\" and the table to bind. Where the matching m_Plausi.m_DListe… string is non-empty, it
' goes in as the last argument; otherwise an empty string is passed. The logbook handlers and the
' per-student class print drop the first row of their main table when more than one row exists.
' Failures are caught inside each handler and shown in a message box, and some are also logged
' through m_Plausi.EM.
Imports System.Data
Imports System.Data.SqlClient
Imports combit.Reporting
Imports System.IO
Imports System.Windows.Forms
Imports Entities
Imports InventoryBibliothek

Partial Public Class APT_LLPrintExec

    ''' <summary>
    ''' Fills a new print set with GetDataForPrintLernmittelVerkauft and prints
    ''' alleLernmittelVerkauft.lst bound to SubjDaten; no configurable override list is consulted,
    ''' so the last argument is always empty.
    ''' </summary>
    Public Sub btnDLLMVerkauft_Click()
        Try


            Dim DS2 As DataSet = CreatePrintTableSubUeap()

            GetDataForPrintLernmittelVerkauft(DS2)
            OneStarterForAll(DS2, "\Listen\alleLernmittelVerkauft.lst", LlProject.List, "SubjDaten", "")
        Catch ex As Exception
            MessageBox.Show("btnDLLMVerkauft_Click" & ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Same flow as btnDLLMVerkauft_Click, using GetDataForPrintLernmittelVerschwunden and its own
    ''' list file.
    ''' </summary>
    Public Sub btnDLLMVerschwunden_Click()
        Try

            Dim DS2 As DataSet = CreatePrintTableSubUeap()

            GetDataForPrintLernmittelVerschwunden(DS2)
            OneStarterForAll(DS2, "\Listen\alleLernmittelVerschwunden.lst", LlProject.List, "SubjDaten", "")
        Catch ex As Exception
            MessageBox.Show("btnDLLMVerschwunden_Click" & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' GetDataForPrintSchueler needs an objKlasse, so the InvBase is converted first; a failed
    ''' conversion, for example when nothing is selected, lands in the catch and shows the
    ''' class-selection hint.
    ''' </summary>
    Public Sub btnDLSchueler_Click(aktKla As InvBase)

        Try
            Dim kla As New objKlasse
            kla.ConvertFromEntitiesKlasse(aktKla)
            Dim DS As DataSet = CreatePrintTableSubUeap()
            GetDataForPrintSchueler(DS, kla)
            ' A non-empty m_DListe6 is handed to OneStarterForAll as the override; the Boolean it
            ' returns leads to no further action in either branch.
            If m_Plausi.m_DListe6 <> "" Then
                If OneStarterForAll(DS, "\Listen\Schueler.lst", LlProject.List, "SubjDaten", m_Plausi.m_DListe6) Then

                End If
            Else
                OneStarterForAll(DS, "\Listen\Schueler.lst", LlProject.List, "SubjDaten", "")
            End If
        Catch ex As Exception
            ' Any failure here is shown together with its message and logged silently.
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")
            Return

        End Try
    End Sub


    ''' <summary>
    ''' Prints one report per student of the class straight to the default printer, after a Yes/No
    ''' confirmation; answering No returns before any data is read.
    ''' </summary>
    Public Sub btnDLAllLMdSchdKla_ClickVersOld(KlaGruppe As InvBase)

        Try


            If MessageBox.Show("Wollen Sie wirklich für alle Schüler der Klasse Daten ausdrucken ?" + vbCrLf + "Bei 'Ja' wird der Druck unmittelbar weitergeleitet.", "Achtung!", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = DialogResult.No Then
                Return
            End If

            ' cnt counts students whose print set held no more than one UEAP row, and cntkla2
            ' counts every student visited; both feed the closing info message.
            Dim cnt As Integer = 0
            Dim cntkla2 As Integer = 0
            Dim objAktKlasse As Entities.MetaKlasse = KlaGruppe
            For Each aktPerson In objAktKlasse.Personen
                cntkla2 += 1

                ' A fresh DataSet per student keeps one student's rows out of the next student's
                ' printout.
                Dim DS As DataSet = CreatePrintTableSubUeap()

                ' Both index arguments are 0 because every student gets a separate DataSet here.
                GetDataForPrintLernmittelDesSchueler(DS, objAktKlasse, 0, 0, aktPerson)
                ' A table with exactly one row is treated as empty and the student is counted in
                ' cnt; with more rows, row 0 is removed before binding, so 4 rows yield 3 printed
                ' rows.
                If DS.Tables("UEAP").Rows.Count > 1 Then

                    DS.Tables("UEAP").Rows.RemoveAt(0)
                    ' The data binding and AutoMasterMode are set on m_ListLabel before Print so
                    ' the direct Print calls below use this student's set.
                    m_ListLabel.SetDataBinding(DS, DS.Tables(0).TableName)
                    m_ListLabel.AutoMasterMode = LlAutoMasterMode.AsFields
                    Try
                        ' Order of choice: a configured m_DListe3 path, then
                        ' alleLernmitteldesSchuelers.lst under m_USERAppPath plus
                        ' "Inventory\Listen\", and only if that file is missing the
                        ' OneStarterForAll route; the progress box title is class name plus
                        ' person.
                        If m_Plausi.m_DListe3 <> "" Then
                            m_ListLabel.Print(LlProject.List, m_Plausi.m_DListe3, False, LlPrintMode.UseDefaultPrinter, LlBoxType.BridgeMeter, objAktKlasse.Bezeichnung + " " + aktPerson.ToString, False, m_USERAppPath)

                        Else
                            If IO.File.Exists(m_USERAppPath & "Inventory\Listen\" & "alleLernmitteldesSchuelers.lst") Then
                                m_ListLabel.Print(LlProject.List, m_USERAppPath & "Inventory\Listen\" & "alleLernmitteldesSchuelers.lst", False, LlPrintMode.UseDefaultPrinter, LlBoxType.BridgeMeter, objAktKlasse.Bezeichnung + " " + aktPerson.ToString, False, m_USERAppPath)
                            Else

                                OneStarterForAll(DS, "\Listen\alleLernmitteldesSchuelers.lst", LlProject.List, DS.Tables(0).TableName, "")
                            End If
                        End If

                    Catch ex As Exception
                        ' A failure for one student is reported and the loop continues with the
                        ' next one.
                        m_Plausi.EM.ErrorHandling(ex, " #5675234234")
                    End Try

                Else

                    cnt += 1
                End If

            Next aktPerson
            ' Example: 25 students of whom 3 had no rows gives "3 von 25 Schülern…"; no message
            ' appears when every student was printed.
            If cnt > 0 Then

                m_Plausi.EM.InfoHandling(cnt.ToString + " von " + cntkla2.ToString + " Schülern hatten keine Lernmittel verbucht und wurden nicht an den Drucker weitergeleitet.")

            End If
        Catch ex As Exception

            m_Plausi.EM.ErrorHandling(ex, "")

        End Try

    End Sub
    ''' <summary>
    ''' Answering Yes delegates to the one-report-per-student variant and returns; otherwise all
    ''' students go into a single DataSet and one report.
    ''' </summary>
    Public Sub btnDLAllLMdSchdKla_Click(KlaGruppe As Entities.MetaKlasse)

        Try


            If MessageBox.Show("Wollen Sie für jeden Schüler einen einzelnen Druckbericht ?", "Drucklistenauswahl",
                System.Windows.Forms.MessageBoxButtons.YesNo) = DialogResult.Yes Then
                btnDLAllLMdSchdKla_ClickVersOld(KlaGruppe)
                Return
            End If

            Dim countPerson = 0
            Dim countKLa = 0
            Dim objAktKlasse As Entities.MetaKlasse = KlaGruppe
            ' One Klassen row is written with KLA_ID set to countKLa, which stays 0, and the same
            ' 0 is passed to every fill call below.
            Dim DS1 As DataSet = CreatePrintTableKlaSubUeap()
            Dim aktZeile1 As DataRow = DS1.Tables("Klassen").NewRow()
            aktZeile1.Item("Klassenname") = objAktKlasse.Bezeichnung
            aktZeile1.Item("KLA_ID") = countKLa
            DS1.Tables("Klassen").Rows.Add(aktZeile1)
            For Each aktPerson In objAktKlasse.Personen

                ' countPerson is incremented after each call, so the first student is filled with
                ' index 0, the second with 1 and so on.
                GetDataForPrintLernmittelDesSchueler(DS1, objAktKlasse, countPerson, countKLa, aktPerson)
                countPerson += 1
            Next aktPerson
            ' The combined report binds to the Klassen table instead of SubjDaten.
            OneStarterForAll(DS1, "\Listen\alleLernmitteldesSchuelers2.lst", LlProject.List, "Klassen", "")
        Catch ex As Exception
            ' The user sees the selection hint with the error, which is also logged silently.
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")
            Return

        End Try
    End Sub

    ''' <summary>
    ''' Builds an Entities.Klasse from the student's KlassenKZ and looks up its id with
    ''' getDB_klasseById; if several rows come back the last id wins, and with none the Id keeps its
    ''' constructed value.
    ''' </summary>
    Public Sub btnDLLERNdSCh_Click(pers As Entities.Person)

        Try


            Dim DS3 As DataSet = CreatePrintTableSubUeap()
            Dim klassObj As Entities.Klasse
            klassObj = New Entities.Klasse
            ' The inner Try swallows every failure here, including a pers that is not a Schueler,
            ' so printing still proceeds with whatever the class object holds.
            Try
                Dim schueler As Entities.Schueler = pers
                klassObj.Bezeichnung = schueler.KlassenKZ


                Dim dtKL As DataTable = m_Plausi.getDB_klasseById(schueler.KlassenKZ)

                For Each klaRow As DataRow In dtKL.Rows
                    klassObj.Id = klaRow.Item("id").ToString
                Next
            Catch ex As Exception

            End Try

            ' A False result means no rows, so the user is told the student has nothing borrowed
            ' and nothing is printed.
            Dim cntRows As Boolean = GetDataForPrintLernmittelDesSchueler(DS3, klassObj, 0, 0, pers)
            If cntRows Then
                OneStarterForAll(DS3, "\Listen\alleLernmitteldesSchuelers.lst", LlProject.List, "SubjDaten", "")

            Else
                MessageBox.Show("Der Schüler hat nichts ausgeliehen.")

            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "")

        End Try
    End Sub
    ''' <summary>
    ''' The objKlasse is built with the two-argument constructor and then filled from klagrup; when
    ''' GetDataForPrintLernmittelDerKlasse returns False, nothing is printed and no message is
    ''' shown.
    ''' </summary>
    Public Sub btnDLLERNdKLA_Click(klagrup As Entities.MetaKlasse)

        Try

            Dim klassObj As objKlasse
            klassObj = New objKlasse("not mapped###", "0")
            klassObj.ConvertFromEntitiesKlasse(klagrup)
            Dim DS3 As DataSet = CreatePrintTableSubUeap()
            Dim cntRows As Boolean = GetDataForPrintLernmittelDerKlasse(DS3, klassObj)
            If cntRows Then
                If m_Plausi.m_DListe4 <> "" Then
                    If OneStarterForAll(DS3, "\Listen\alleLernmittelderKlasse.lst", LlProject.List, "SubjDaten", m_Plausi.m_DListe4) Then

                    End If
                Else
                    OneStarterForAll(DS3, "\Listen\alleLernmittelderKlasse.lst", LlProject.List, "SubjDaten", "")
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("Bitte wählen Sie im Navigator eine Klasse aus." & vbCrLf & ex.Message)
            m_Plausi.EM.ErrorHandlingSilent(ex, "")

        End Try
    End Sub
    ''' <summary>
    ''' The selected teachers and the school year id are passed straight to GetDataForPrintLehrer;
    ''' the catch shows a fixed selection hint without the exception text and logs nothing.
    ''' </summary>
    Public Sub btnDLLehrer_Click(ByVal liLehrer As List(Of Entities.Lehrer), aktuellesSchuljahrId As String)


        Try


            Dim DS3 As DataSet = CreatePrintTableSubUeap()
            GetDataForPrintLehrer(DS3, liLehrer, aktuellesSchuljahrId)
            If m_Plausi.m_DListe7 <> "" Then
                OneStarterForAll(DS3, "\Listen\Lehrer.lst", LlProject.List, "SubjDaten", m_Plausi.m_DListe7)

            Else
                OneStarterForAll(DS3, "\Listen\Lehrer.lst", LlProject.List, "SubjDaten", "")
            End If
        Catch ex As Exception
            MessageBox.Show("Bitte wählen Sie im Navigator einen Lehrer aus." + vbCrLf + "Der Wurzelknoten Lehrer wählt alle Lehrer aus.")

        End Try

    End Sub
    ''' <summary>
    ''' Prints the selected materials issued within the given class; m_DListe8 overrides the list
    ''' when set, and a False fill result ends silently.
    ''' </summary>
    Public Sub BtnverlieheneLMKlassen_Click(AuswahlLernmittel As List(Of Entities.Lernmittel), klagrup As Entities.MetaKlasse)

        Try

            Dim DS3 As DataSet = CreatePrintTableSubUeap()
            Dim cntRows As Boolean = GetDataForPrintAusgegebeneLernmittelKlasse(DS3, AuswahlLernmittel, klagrup)
            If cntRows Then
                If m_Plausi.m_DListe8 <> "" Then
                    OneStarterForAll(DS3, "\Listen\AusgegebenesLManSchuelerKlasse.lst", LlProject.List, "SubjDaten", m_Plausi.m_DListe8)

                Else
                    OneStarterForAll(DS3, "\Listen\AusgegebenesLManSchuelerKlasse.lst", LlProject.List, "SubjDaten", "")
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("BtnverlieheneLMKlassen_Click" & vbCrLf & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' After GetDataForPrintMahnliste succeeds, the first SubjDaten row is overwritten with the
    ''' person's data; DirectCast requires _aktPerson to be a Schueler, otherwise the
    ''' InvalidCastException reaches the message box.
    ''' </summary>
    Public Sub btnPrintMahnstufe(tmpList As List(Of Entities.MahnwesenObj), _aktPerson As Entities.Person, Filename As String)


        Try

            Dim DS3 As DataSet = CreatePrintTableSubUeap()

            Dim cntRows As Boolean = GetDataForPrintMahnliste(DS3, tmpList, 0)
            If cntRows Then

                mapPersondataToPrintDS(DS3, DirectCast(_aktPerson, Entities.Schueler))
                ' An empty Filename selects MahnungSchueler.lst; any other value is appended to
                ' "\Listen\" as given.
                If Filename = "" Then
                    OneStarterForAll(DS3, "\Listen\MahnungSchueler.lst", LlProject.List, "SubjDaten", "")

                Else

                    OneStarterForAll(DS3, "\Listen\" + Filename, LlProject.List, "SubjDaten", "")
                End If

            End If
        Catch ex As Exception
            MessageBox.Show("btnPrintMahnstufe" & vbCrLf & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Writes class, names, barcode and address into row 0 of SubjDaten, so that row must already
    ''' exist or indexing throws.
    ''' </summary>
    Public Sub mapPersondataToPrintDS(ByRef ds As DataSet, aktschueler As Entities.Schueler)

        ds.Tables("SubjDaten").Rows(0).Item("Klassenbezeichnung") = aktschueler.KlassenKZ
        ds.Tables("SubjDaten").Rows(0).Item("SubjVorname") = aktschueler.Vorname
        ds.Tables("SubjDaten").Rows(0).Item("SubjNachname") = aktschueler.Name
        ' The barcode is "S" followed by the id passed through helper.hlpMake10Null.
        ds.Tables("SubjDaten").Rows(0).Item("SubjBarcode") = "S" + helper.hlpMake10Null(aktschueler.Id.ToString)
        'Adresse festlegen
        Dim adr As String = aktschueler.Strasse
        ' The house number is joined with a dot only when present; "Hauptstr" and "5" give
        ' "Hauptstr.5", and an empty HausNr leaves the street alone.
        If String.IsNullOrEmpty(aktschueler.HausNr) = False Then
            adr = adr + "." + aktschueler.HausNr
        End If
        ds.Tables("SubjDaten").Rows(0).Item("SubjStrasse") = adr
        ds.Tables("SubjDaten").Rows(0).Item("SubjPLZ") = aktschueler.PLZ
        ds.Tables("SubjDaten").Rows(0).Item("SubjOrt") = aktschueler.Ort


    End Sub

    ''' <summary>
    ''' Overload for teachers: same columns, but the class column gets "-" and the barcode prefix is
    ''' "L"; overload resolution uses the static argument type, so btnPrintMahnstufe always reaches
    ''' the Schueler version.
    ''' </summary>
    Public Sub mapPersondataToPrintDS(ByRef ds As DataSet, aktschueler As Entities.Lehrer)

        ds.Tables("SubjDaten").Rows(0).Item("Klassenbezeichnung") = "-"
        ds.Tables("SubjDaten").Rows(0).Item("SubjVorname") = aktschueler.Vorname
        ds.Tables("SubjDaten").Rows(0).Item("SubjNachname") = aktschueler.Name
        ds.Tables("SubjDaten").Rows(0).Item("SubjBarcode") = "L" + helper.hlpMake10Null(aktschueler.Id.ToString)
        'Adresse festlegen
        Dim adr As String = aktschueler.Strasse
        If String.IsNullOrEmpty(aktschueler.HausNr) = False Then
            adr = adr + "." + aktschueler.HausNr
        End If
        ds.Tables("SubjDaten").Rows(0).Item("SubjStrasse") = adr
        ds.Tables("SubjDaten").Rows(0).Item("SubjPLZ") = aktschueler.PLZ
        ds.Tables("SubjDaten").Rows(0).Item("SubjOrt") = aktschueler.Ort


    End Sub
    ''' <summary>
    ''' Rows of UEAP are sorted by Schulart, Fach and Buchtitel1 before printing; m_DListe2
    ''' overrides the list when set.
    ''' </summary>
    Public Sub btnLernmittel_Click(AuswahlLernmittel As List(Of Entities.Lernmittel))

        Try

            Dim DS3 As DataSet = CreatePrintTableSubUeap()
            Dim cntRows As Boolean = GetDataForPrintBuecher(DS3, AuswahlLernmittel)
            If cntRows Then
                SortTable("Schulart ASC, Fach ASC, Buchtitel1 ASC", DS3, "UEAP")
                If m_Plausi.m_DListe2 <> "" Then
                    OneStarterForAll(DS3, "\Listen\Lernmittel.lst", LlProject.List, "SubjDaten", m_Plausi.m_DListe2)
                Else
                    OneStarterForAll(DS3, "\Listen\Lernmittel.lst", LlProject.List, "SubjDaten", "")
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("btnLernmittel_Click" & vbCrLf & ex.Message)

        End Try
    End Sub

    Public Sub btnDLStatistik_Click(AuswahlLernmittel As List(Of Entities.Lernmittel))

        Try


            Dim DS3 As DataSet = CreatePrintTableSubUeap()
            ' The inner Try separates fill errors (label "2") from print errors; an empty result
            ' returns without any message.
            Try
                Dim cntRows As Boolean = GetDataForPrintLMStatistik(DS3, AuswahlLernmittel)
                If Not cntRows Then
                    Return
                End If
            Catch ex As Exception
                MessageBox.Show("btnDLStatistik_Click 2" & vbCrLf & ex.Message)
                Return
            End Try
            OneStarterForAll(DS3, "\Listen\alleLernmittelStatistik.lst", LlProject.List, "SubjDaten", "")

        Catch ex As Exception
            MessageBox.Show("btnDLStatistik_Click" & vbCrLf & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Logbook print for the given materials: the first Daten row is dropped when more exist, the
    ''' rest sorted by LMBarcodeExemplar, and m_DListe10 overrides the list when set.
    ''' </summary>
    Public Sub btnDLLogBuchLM_Click(ByVal dtBuchAusleihenForm As List(Of Entities.Lernmittel))

        Try

            Dim DS1 As DataSet = CreatePrintTableSubUeapLogBuch()
            Try

                Dim cntRows As Boolean = GetDataForPrintLogBuchLernmittel(DS1, dtBuchAusleihenForm)
                If Not cntRows Then
                    Return
                End If
            Catch ex As Exception
                MessageBox.Show("btnDLLogBuch_Click 2" & vbCrLf & ex.Message)
                Return

            End Try

            ' With a single row, that row is kept and printed as it stands.
            If DS1.Tables("Daten").Rows.Count > 1 Then
                DS1.Tables("Daten").Rows.RemoveAt(0)

            End If
            SortTable("LMBarcodeExemplar ASC", DS1, "Daten")

            If m_Plausi.m_DListe10 <> "" Then
                OneStarterForAll(DS1, "\Listen\LogBuchLM.lst", LlProject.List, "Daten", m_Plausi.m_DListe10)
            Else
                OneStarterForAll(DS1, "\Listen\LogBuchLM.lst", LlProject.List, "Daten", "")
            End If
        Catch ex As Exception
            MessageBox.Show("btnDLLogBuchLM_Click 1" & vbCrLf & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Prints the history of one copy, taking the ExemplarID from the selected logbook entry; a
    ''' missing entry or an empty result stops with a message.
    ''' </summary>
    Public Sub btnDLLogBuchExemplarHistory(le As Entities.LogbuchEintrag)

        Try

            Dim DS1 As DataSet = CreatePrintTableSubUeapLogBuch()
            Try

                If le Is Nothing Then
                    MessageBox.Show("Wählen Sie ein Eintrag aus.")
                    Return
                End If
                Dim cntRows As Boolean = GetDataForPrintLogBuchExemplarHistory(DS1, le.ExemplarID)
                If Not cntRows Then
                    MessageBox.Show("Keine Druckdaten vorhanden.")
                    Return
                End If
            Catch ex As Exception
                MessageBox.Show("btnDLLogBuchExemplarHistory 2" & vbCrLf & ex.Message)
                Return

            End Try

            ' With only one row the user is told no data exists, yet that row is still printed
            ' with LogBuch.lst.
            If DS1.Tables("Daten").Rows.Count > 1 Then
                DS1.Tables("Daten").Rows.RemoveAt(0)
            Else
                MessageBox.Show("Keine Druckdaten vorhanden." + vbCrLf + "Generiere Dummy.")

            End If
            OneStarterForAll(DS1, "\Listen\LogBuchLM.lst", LlProject.List, "Daten", "")

        Catch ex As Exception
            MessageBox.Show("btnDLLogBuchExemplarHistory 1" & vbCrLf & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Current logbook of one student; list precedence is m_DListe9, then the drucklist argument
    ''' taken relative to "\Listen\", then LogBuch.lst.
    ''' </summary>
    Public Sub btnDLLogBuch_Click(schueler As objSchueler, Optional drucklist As String = "")

        Try

            Dim DS1 As DataSet = CreatePrintTableSubUeapLogBuch()
            Try
                If schueler Is Nothing Then
                    MessageBox.Show("Wählen Sie eine Person aus.")
                    Return
                End If
                Dim cntRows As Boolean = GetDataForPrintLogBuchSchAktuell(DS1, schueler)
                If Not cntRows Then
                    MessageBox.Show("Keine Druckdaten vorhanden.")
                    Return
                End If
            Catch ex As Exception
                MessageBox.Show("btnDLLogBuch_Click 2" & vbCrLf & ex.Message)
                Return

            End Try

            If DS1.Tables("Daten").Rows.Count > 1 Then
                DS1.Tables("Daten").Rows.RemoveAt(0)
            Else
                MessageBox.Show("Keine Druckdaten vorhanden." + vbCrLf + "Generiere Dummy.")

            End If
            If m_Plausi.m_DListe9 <> "" Then
                OneStarterForAll(DS1, "\Listen\LogBuch.lst", LlProject.List, "Daten", m_Plausi.m_DListe9)
            ElseIf drucklist <> "" Then
                OneStarterForAll(DS1, "\Listen\" + drucklist, LlProject.List, "Daten", "")
            Else
                OneStarterForAll(DS1, "\Listen\LogBuch.lst", LlProject.List, "Daten", "")
            End If
        Catch ex As Exception
            MessageBox.Show("btnDLLogBuch_Click 1" & vbCrLf & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Same flow as btnDLLogBuch_Click using GetDataForPrintLogBuchSchGesamt and without a
    ''' drucklist option; its inner catch reuses the "btnDLLogBuch_Click 2" label.
    ''' </summary>
    Public Sub btnDLLogBuchGesamt(schueler As objSchueler)

        Try


            Dim DS1 As DataSet = CreatePrintTableSubUeapLogBuch()
            Try
                If schueler Is Nothing Then
                    MessageBox.Show("Wählen Sie eine Person aus.")
                    Return
                End If
                Dim cntRows As Boolean = GetDataForPrintLogBuchSchGesamt(DS1, schueler)
                If Not cntRows Then
                    MessageBox.Show("Keine Druckdaten vorhanden.")
                    Return
                End If
            Catch ex As Exception
                MessageBox.Show("btnDLLogBuch_Click 2" & vbCrLf & ex.Message)
                Return

            End Try

            If DS1.Tables("Daten").Rows.Count > 1 Then
                DS1.Tables("Daten").Rows.RemoveAt(0)
            Else
                MessageBox.Show("Keine Druckdaten vorhanden." + vbCrLf + "Generiere Dummy.")

            End If
            If m_Plausi.m_DListe9 <> "" Then
                OneStarterForAll(DS1, "\Listen\LogBuch.lst", LlProject.List, "Daten", m_Plausi.m_DListe9)
            Else
                OneStarterForAll(DS1, "\Listen\LogBuch.lst", LlProject.List, "Daten", "")
            End If
        Catch ex As Exception
            MessageBox.Show("btnDLLogBuchGesamt" & vbCrLf & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' The exact type check rejects anything that is not precisely Entities.Lehrer, subclasses
    ''' included; a Nothing argument throws and ends in the same hint via the catch.
    ''' </summary>
    Public Sub btnDLLERNdLEH_Click(lehObj As InvBase)

        Try
            If lehObj.GetType IsNot GetType(Entities.Lehrer) Then
                MessageBox.Show("Bitte wählen Sie im Navigator einen Lehrer aus.")
                Return
            End If

            Dim DS3 As DataSet = CreatePrintTableSubUeap()

            ' A False fill result returns without a message.
            If Not GetDataForPrintLernmittelDesLehrers(DS3, lehObj) Then Return
            If m_Plausi.m_DListe3 <> "" Then

                If OneStarterForAll(DS3, "\Listen\alleLernmitteldesLehrers.lst", LlProject.List, "SubjDaten", m_Plausi.m_DListe3) Then

                End If
            Else
                ' Without an override, more than one row in the first table selects
                ' alleLernmitteldesLehrers2.lst and otherwise alleLernmitteldesLehrers.lst; 3 rows
                ' pick the "2" list.
                If DS3.Tables(0).Rows.Count > 1 Then
                    OneStarterForAll(DS3, "\Listen\alleLernmitteldesLehrers2.lst", LlProject.List, "SubjDaten", "")

                Else
                    OneStarterForAll(DS3, "\Listen\alleLernmitteldesLehrers.lst", LlProject.List, "SubjDaten", "")

                End If

            End If
        Catch ex As Exception
            MessageBox.Show("Bitte wählen Sie im Navigator einen Lehrer aus.")
            Return

        End Try
    End Sub
End Class
