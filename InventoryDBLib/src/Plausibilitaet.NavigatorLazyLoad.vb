' Checks and upgrades the database schema, and loads the data behind the class and student
' navigator, running all SQL through the shared _ExecQuery helper and reporting through EM. The
' Check and Create functions go in pairs by table and column: CheckExistsBU_BestaORTID probes the
' column that CreateDBColumnBuBestaOrt adds, and CheckExistsBU_BestaProfil probes the first column
' that CreateDBColumnBuBestaProfil adds. The navigator functions choose their SQL by
' m_HostAnwendung, so each host program is queried in its own schema. They load classes per school
' year, students per class, leaving classes, bracketed classes merged into a caller's class list,
' and ASV address data. Errors are logged and mostly become False or an empty DataTable instead of
' propagating.
Imports System.Data.OleDb
Imports System.Threading.Thread
Imports Entities.Enums

Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class Plausibilitaet
#Region "Properties"

#End Region

#Region "Funct"
    ''' <summary>
    ''' Probes for the est_lizenzen table and its email column by selecting it. The Boolean from
    ''' ExecQuerySilent is returned as it is. An exception is logged silently with the failing SQL
    ''' as context and also yields False.
    ''' </summary>
    Public Function CheckExistsEst_lizenzen() As Boolean

        Try
            If _ExecQuery.ExecQuerySilent("select email from est_lizenzen", 0) Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "select email from est_lizenzen")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same probe for the Version column of BU_MOBIL. False only says the select failed; it does
    ''' not tell whether the table or just the column is absent.
    ''' </summary>
    Public Function CheckExistsBU_MOBIL() As Boolean

        Try
            If _ExecQuery.ExecQuerySilent("select Version from BU_MOBIL", 0) Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "select Version from BU_MOBIL")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Probes for the ORT_ID column that CreateDBColumnBuBestaOrt adds to bu_besta.
    ''' </summary>
    Public Function CheckExistsBU_BestaORTID() As Boolean

        Try
            If _ExecQuery.ExecQuerySilent("select ORT_ID from BU_BESTA", 0) Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "select ORT_ID from BU_BESTA")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Declared without a return type, so the Boolean comes back as Object. True only means no
    ''' exception was raised, because the result of the ALTER TABLE call is discarded. A thrown
    ''' failure is not logged.
    ''' </summary>
    Public Function CreateDBColumnBuBestaOrt()

        Dim SQL As String

        Try
            SQL = "ALTER TABLE bu_besta ADD COLUMN ORT_ID int NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Probes for PROFIL_ID, the first of the three columns CreateDBColumnBuBestaProfil adds.
    ''' </summary>
    Public Function CheckExistsBU_BestaProfil() As Boolean

        Try
            If _ExecQuery.ExecQuerySilent("select PROFIL_ID from BU_BESTA", 0) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "select PROFIL_ID from BU_BESTA")
            Return False
        End Try

    End Function

    Public Function CreateDBColumnBuBestaProfil()

        Dim SQL As String

        ' The three ALTERs run in this order. An exception in one skips the later ones and returns
        ' False without logging. As in the other Create functions, the Boolean results of the
        ' ALTERs are not checked.
        Try
            SQL = "ALTER TABLE bu_besta ADD COLUMN PROFIL_ID int NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

            SQL = "ALTER TABLE bu_besta ADD COLUMN LongLast int NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

            SQL = "ALTER TABLE bu_indi ADD COLUMN LongLast int NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Fills every null rueckdatum in bu_indi with m_defaultRueckdate and returns the update's
    ''' Boolean result. Atlantis, SVP and ASV get the value as a single-quoted SQL literal, while
    ''' Standalone and SPlan get it as a double-quoted one. Any other host runs no update and falls
    ''' through to True.
    ''' </summary>
    Public Function CheckExists_Mahnwesen_NoNullValInRuecklDatum() As Boolean

        Try
            If (m_HostAnwendung = helper.HostProgramm.Atlantis) Then
                Return _ExecQuery.ExecQuerySilent("UPDATE bu_indi SET  rueckdatum = '" + m_defaultRueckdate + "' where bu_indi.rueckdatum is null;", 0)
            ElseIf (m_HostAnwendung = helper.HostProgramm.SVP) Or (m_HostAnwendung = helper.HostProgramm.ASV) Then
                Return _ExecQuery.ExecQuerySilent("UPDATE bu_indi SET  rueckdatum = '" + m_defaultRueckdate + "' where bu_indi.rueckdatum is null;", 0)
            ElseIf (m_HostAnwendung = helper.HostProgramm.Standalone) Or (m_HostAnwendung = helper.HostProgramm.SPlan) Then
                ' Each """ inside the VB string yields one double-quote character, so the value is
                ' wrapped in double quotes in the SQL text.
                Return _ExecQuery.ExecQuerySilent("UPDATE bu_indi SET bu_indi.rueckdatum = """ + m_defaultRueckdate + """ where bu_indi.rueckdatum is null;", 0)
            End If
        Catch ex As Exception
            Return False
        End Try

        ' Reached only when no host branch matched, since each branch returns directly.
        Return True

    End Function

    ''' <summary>
    ''' Adds InventurJN and BeschDat to both bu_besta and bu_indi, in that order. A thrown exception
    ''' stops the sequence, is logged when EM is set, and gives False. An ALTER that fails without
    ''' throwing still leaves the result True.
    ''' </summary>
    Public Function CreateDBColumnsInventur() As Boolean

        Dim SQL As String

        Try
            SQL = "ALTER TABLE bu_besta ADD COLUMN InventurJN varchar(1) NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

            SQL = "ALTER TABLE bu_indi ADD COLUMN InventurJN varchar(1) NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

            SQL = "ALTER TABLE bu_besta ADD COLUMN BeschDat varchar(250) NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

            SQL = "ALTER TABLE bu_indi ADD COLUMN BeschDat varchar(250) NULL;"
            Call _ExecQuery.ExecQuerySilent(SQL, 0)

            Return True

        Catch ex As Exception
            If EM IsNot Nothing Then EM.ErrorHandlingSilent(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gibt alle Klassen eines Schuljahres zurück. 
    ''' </summary>
    Public Function NavigLazyLoadGetStructureKlassen(ByVal schuljahr_id As InventoryBibliothek.Schuljahr) As System.Data.DataTable
        ' Created up front so that the Atlantis branch, the fallback branch and the catch all
        ' return an empty table rather than Nothing.
        Dim datentabelle As New DataTable
        Try
            Dim SQL As String = "" 'SQL Anweisung (= Rückgabe Datenbankabfrage)
            Select Case m_HostAnwendung
                Case helper.HostProgramm.Schild

                    ' Schild has no separate class table here: the distinct Klasse values serve as
                    ' both id and bezeichnung. The year is compared against Bezeichnung inserted
                    ' without quotes, so that text must be a literal the database accepts in the
                    ' comparison.
                    SQL = "SELECT distinct Klasse as bezeichnung,Klasse as id from schueler where aktschuljahr=" & schuljahr_id.Bezeichnung & " order by Klasse"
                    datentabelle = _ExecQuery.ExecQueryDTAdapter(SQL, 1)

                Case helper.HostProgramm.ASV
                    ' ASV compares its school-year id with Bezeichnung as a quoted string. Each
                    ' single quote is doubled so that a quote in the value cannot end the literal.
                    SQL = "SELECT id,klassenname as bezeichnung FROM " & schemaASV & "svp_klasse  " &
                                          " Where svp_klasse.schule_schuljahr_id = '" & Replace(schuljahr_id.Bezeichnung, "'", "''") & "'" &
                                          "   ORDER BY svp_klasse.klassenname"
                    datentabelle = _ExecQuery.ExecQueryDTAdapter(SQL, 1)

                Case helper.HostProgramm.SVP
                    ' SVP filters by the numeric Id and drops class kinds 25 through 31 inclusive.
                    ' A class with klassenart_id 24 or 32 is listed, one with 29 is not; kind 29
                    ' is loaded separately by NavigInitAbgangsKlassen.
                    SQL = "SELECT klassen.id,klassen.klassenart_id,klassen.schuljahr_id,klassen.bezeichnung,klassen.kurz_bezeichnung" &
                                       " FROM klassen  " &
                                          " Where klassen.schuljahr_id = " & schuljahr_id.Id & " and (klassenart_id < 25 or klassenart_id > 31)" &
                                          " ORDER BY klassen.bezeichnung"

                    datentabelle = _ExecQuery.ExecQueryDTAdapter(SQL, 1)
                Case helper.HostProgramm.Standalone
                    ' Standalone and SPlan return every class with all its columns, with no
                    ' school-year filter.
                    SQL = "SELECT   * FROM klassen order by klassen.bezeichnung"
                    datentabelle = _ExecQuery.ExecQueryDTAdapter(SQL, 0)
                Case helper.HostProgramm.SPlan
                    SQL = "SELECT   * FROM klassen order by klassen.bezeichnung"
                    datentabelle = _ExecQuery.ExecQueryDTAdapter(SQL, 0)

                Case helper.HostProgramm.Atlantis

                Case Else
                    ' An unknown host is reported as an error and gets the empty table.
                    EM.ErrorHandling(New Exception, "Init_NavigatorDB NavigLazyLoadGetStructureKlassen:nichts implementiert Fehler")
            End Select

            Return datentabelle

        Catch ex As Exception
            ' On failure the empty table from the start is returned, because a failed query leaves
            ' datentabelle unassigned.
            EM.ErrorHandling(ex, "Ihr Schulverwaltungsprogramm ist wahrscheinlich nicht auf dem aktuellsten Stand." & "NavigLazyLoadGetStructureKlassen #dth56")
            Return datentabelle
        End Try
    End Function

    ''' <summary>
    ''' Handles SVP only. It loads every student of the year's kind-29 classes joined with the
    ''' class, one row per student and class membership, ordered by class name and then student
    ''' name. Other hosts get an empty table.
    ''' </summary>
    Public Function NavigInitAbgangsKlassen(ByVal u_schuljahr_id As InventoryBibliothek.Schuljahr, ByVal dtReligionen As DataTable) As DataTable

        Dim tableAbgangsKlassen As New DataTable

        Try
            Select Case m_HostAnwendung

                Case helper.HostProgramm.SVP

                    Dim SQLcmd As String

                    SQLcmd = "SELECT klassen.id,klassen.klassenart_id,klassen.schuljahr_id,klassen.bezeichnung,klassen.kurz_bezeichnung,schueler.id,schueler.name," &
                             "schueler.vorname,schueler.hausnr,schueler.geburtstag,schueler.ort,schueler.plz,schueler.strasse," &
                             "schueler.telefon1,schueler.geschlecht,schueler.religion_id,schueler_in_klassen.fremdsprache4_id," &
                             "schueler_in_klassen.fremdsprache3_id,schueler_in_klassen.fremdsprache2_id," &
                             "schueler_in_klassen.fremdsprache1_id,schueler_in_klassen.teilnahme_ru_hj_1," &
                             "schueler_in_klassen.teilnahme_ru_hj_2,schueler_in_klassen.schueler_id,schueler_in_klassen.klasse_id" &
                             " FROM public.schueler_in_klassen schueler_in_klassen INNER JOIN" &
                             " public.schueler schueler ON schueler_in_klassen.schueler_id = schueler.id INNER JOIN" &
                             " public.klassen klassen ON klassen.id = schueler_in_klassen.klasse_id" &
                             " Where klassen.schuljahr_id = " & u_schuljahr_id.Id & " and (klassenart_id = 29 )" &
                             " ORDER BY klassen.bezeichnung,schueler.name"

                    ' A failing query is logged with its message and leaves the empty table. Exit
                    ' Select then jumps straight to the return.
                    Try
                        tableAbgangsKlassen = _ExecQuery.ExecQueryDTAdapter(SQLcmd, 0)
                    Catch ex As Exception
                        If EM IsNot Nothing Then EM.ErrorHandling(ex, "Globaler Fehler Init Abgangsklassen" & ex.Message)
                        Exit Select
                    End Try

            End Select


        Catch ex As Exception
            If EM IsNot Nothing Then EM.ErrorHandling(ex, "Ihr SVP ist wahrscheinlich nicht auf dem aktuellsten Stand." & vbCrLf & ex.Message)

        End Try

        Return tableAbgangsKlassen

    End Function
    ''' <summary>
    ''' Gibt die Klammerklassen
    ''' zusammmen mit den Schüler aus.
    ''' Die Klammerklassen sind als MetaKlassen implementiert
    ''' und besitzen in der Bezeichnung schon enthalten
    ''' z.B. A{Mathe} !
    ''' </summary>
    ''' <returns>Wird zurückgegeben
    ''' an die Gui-Schicht(Form) </returns>
    ''' <remarks>Wird eine Klammerklasse
    ''' aufgelöst wenn sie z.B 
    ''' 2 Klassen miteinander enthält.
    '''  z.B 02a->ma(aN) un 02b->ma(b_h) </remarks>
    Public Function NavigInitKlammerKlassen(klassenliste As List(Of Entities.MetaKlasse), ByVal u_schuljahr_id As InventoryBibliothek.Schuljahr) As System.Data.DataTable

        ' Works by changing klassenliste in place; the returned DataTable is always new and empty.
        ' Under SVP, each class of the year that appears as stat_klasse_id in klassen_klammerungen
        ' gets its list entry renamed to prefix{name}. One new entry per student of each bracketed
        ' class is inserted before it. ASV and other hosts leave the list unchanged.
        Select Case m_HostAnwendung

            Case helper.HostProgramm.SVP

                Try
                    Dim akt_Klasse_id As String = "" 'Schalter ob die KlassenId gewechselt
                    Dim neue_klasse_id As String = ""
                    ' wurde. z.B. durch Update da ja zu jeder  
                    ' Klasse mehrere Schueler gehöre


                    Dim listKlassen As ArrayList = New ArrayList 'Muß ich machen da es einige Klassen doppelt gibt.
                    ' Uses the same class-kind filter as the SVP branch of
                    ' NavigLazyLoadGetStructureKlassen, excluding kinds 25 to 31.
                    Dim SQLcmd As String = "SELECT klassen.id,klassen.klassenart_id,klassen.schuljahr_id,klassen.bezeichnung,klassen.kurz_bezeichnung" &
                                            " FROM  public.klassen " &
                                            " Where klassen.schuljahr_id = " & u_schuljahr_id.Id & " and (klassenart_id < 25 or klassenart_id > 31)" &
                                            " ORDER BY klassen.bezeichnung "

                    For Each row As System.Data.DataRow In _ExecQuery.ExecQueryDTAdapter(SQLcmd, 0).Rows  'Alle Klassen durchlaufen


                        'Haben wir eine Klammerklasse gefunden
                        neue_klasse_id = row.Item("id").ToString

                        'Sind wir noch in der gleichen Klasse
                        If akt_Klasse_id <> neue_klasse_id Then

                            ' A row whose id equals the previous row's is skipped. Rows are
                            ' ordered by bezeichnung, so a repeated id is skipped here only when
                            ' its copies are adjacent; listKlassen below stops a second rename in
                            ' the other cases.
                            akt_Klasse_id = neue_klasse_id

                            ' Each bracket row links the static class to a klasse_id whose
                            ' students are loaded. Its kla_bezeichnung is the prefix written
                            ' before the braces.
                            Dim SQLcmdKla As String = "select * from klassen_klammerungen where stat_klasse_id = " & akt_Klasse_id
                            Dim dtKla As System.Data.DataTable = _ExecQuery.ExecQueryDTAdapter(SQLcmdKla, 0)

                            For Each rowKla As System.Data.DataRow In dtKla.Rows


                                Dim KlammerKla As String = rowKla("kla_bezeichnung").ToString
                                Dim SQLcmdSch As String = "SELECT klassen.id,klassen.klassenart_id,klassen.schuljahr_id,klassen.bezeichnung,klassen.kurz_bezeichnung,schueler.id,schueler.name," &
                                "schueler.vorname,schueler.hausnr,schueler.geburtstag,schueler.ort,schueler.plz,schueler.strasse," &
                                "schueler.telefon1,schueler.geschlecht,schueler.religion_id,schueler_in_klassen.fremdsprache4_id," &
                                "schueler_in_klassen.fremdsprache3_id,schueler_in_klassen.fremdsprache2_id," &
                                "schueler_in_klassen.fremdsprache1_id,schueler_in_klassen.teilnahme_ru_hj_1," &
                                "schueler_in_klassen.teilnahme_ru_hj_2,schueler_in_klassen.schueler_id,schueler_in_klassen.klasse_id, schueler.email1" &
                                " FROM public.schueler_in_klassen schueler_in_klassen INNER JOIN" &
                                " public.schueler schueler ON schueler_in_klassen.schueler_id = schueler.id INNER JOIN" &
                                " public.klassen klassen ON klassen.id = schueler_in_klassen.klasse_id" &
                                " Where klassen.schuljahr_id = " & u_schuljahr_id.Id & " and (klassen.id =" & rowKla("klasse_id").ToString & ")" &
                                " ORDER BY klassen.bezeichnung,schueler.name"


                                Dim dtSchuelerInKlassen As System.Data.DataTable

                                dtSchuelerInKlassen = _ExecQuery.ExecQueryDTAdapter(SQLcmdSch, 0)

                                ' Finds the position of the entry with this id; when none matches,
                                ' i ends at the list's count and the new entries go to the end. It
                                ' is recomputed for each bracket row because earlier inserts push
                                ' the class further back.
                                Dim i As Integer = 0
                                For Each item As Entities.MetaKlasse In klassenliste
                                    If (item.Id = akt_Klasse_id) Then
                                        Exit For
                                    End If
                                    i += 1
                                Next

                                ' listKlassen limits renaming to the first bracket row of a class
                                ' id. With bracket rows "ma" and then "de" on class B, the entry
                                ' becomes ma{B}, not de{ma{B}}, while the students of both rows
                                ' are still inserted. Every entry carrying this id is renamed, not
                                ' only the one at i.
                                If (listKlassen.Contains(akt_Klasse_id)) Then

                                Else
                                    listKlassen.Add(akt_Klasse_id)
                                    For Each item As Entities.MetaKlasse In klassenliste

                                        If (akt_Klasse_id = item.Id) Then
                                            item.Bezeichnung = KlammerKla & "{" & item.Bezeichnung & "}" 'Schreib die Klamerklasse auf die Bezeichnung
                                        End If

                                    Next

                                End If

                                Dim pos As Integer = i

                                Try

                                    For Each rowInsert As System.Data.DataRow In dtSchuelerInKlassen.Rows
                                        Dim newMetaKlasse As Entities.MetaKlasse
                                        newMetaKlasse = New Entities.Klasse
                                        ' The name uses the joined class's bezeichnung from the
                                        ' database, so it carries no earlier prefix. The student
                                        ' gets the same text as KlassenKZ.
                                        newMetaKlasse.Bezeichnung = KlammerKla & "{" & rowInsert("bezeichnung").ToString & "}"
                                        newMetaKlasse.Personen.Add(New Entities.Schueler With {.Id = rowInsert("schueler_id").ToString, .Name = rowInsert("name").ToString, .Vorname = rowInsert("vorname").ToString, .KlassenKZ = newMetaKlasse.Bezeichnung})


                                        ' Each student row becomes its own entry, named after the
                                        ' bracket and the row's class and holding that student,
                                        ' inserted at pos, so the new entries land just before the
                                        ' bracketed class and pos moves past each one. Example:
                                        ' with list A(id 5), B(id 7) and class 7 bracketed as "ma"
                                        ' with two students, i is 1, the inserts go to 1 and 2,
                                        ' and the list becomes A, two new entries, then B renamed
                                        ' to ma{B}.
                                        klassenliste.Insert(pos, newMetaKlasse)
                                        pos += 1

                                    Next

                                Catch ex As Exception
                                    ' An insert failure is logged and the loop goes on with the
                                    ' next bracket row; entries already inserted stay in the list.
                                    EM.ErrorHandling(ex, "Init Klassen und Schüler InsertKlammerKlassen" & vbCrLf & ex.Message)
                                End Try   'Neue Klammer Klasse einsetzen

                            Next

                        End If 'Klammerklasse

                    Next

                Catch ex As Exception
                    ' Any other error stops work on the remaining classes, and changes already
                    ' made to klassenliste remain.
                    EM.ErrorHandling(ex, "Globaler Fehler Init Klassen und Schüler InsertKlammerKlassen" & vbCrLf & ex.Message)
                End Try

            Case helper.HostProgramm.ASV

            Case Else

        End Select

        Return New DataTable

    End Function
    ''' <summary>
    ''' Normalises a class id before it is placed unquoted in SQL. Long.Parse with Integer style and
    ''' invariant culture accepts surrounding whitespace and a leading sign, so " 042" becomes "42".
    ''' Text like "5a" throws FormatException and a value beyond Long throws OverflowException, both
    ''' caught by the caller.
    ''' </summary>
    Private Shared Function NavigKlassenIdAlsZahl(ByVal klassen_id As String) As String
        Return Long.Parse(klassen_id, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Copies values by column index for as many columns as the destination table has, so the
    ''' source needs at least that many columns in matching order. An error is logged and leaves the
    ''' columns already copied in place.
    ''' </summary>
    Private Sub NavigcopyDataRow(ByRef destRow As DataRow, sourceRow As System.Data.DataRow)
        Try
            Dim i As Integer

            For i = 0 To destRow.Table.Columns.Count - 1
                destRow(i) = sourceRow(i)
            Next i
        Catch ex As Exception
            EM.ErrorHandling(ex, "Private Sub copyDataRow InsertKlammerKlassen" & vbCrLf & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Es werden jetzt bei ASV alle Schueler eines Schuljahres geholt, ohne Klassen geht das alles nicht mehr.
    ''' </summary>
    Public Function NavigLazyLoadGetStructureSchueler(ByVal klassen_id As String, Optional Schuljahr As String = "") As System.Data.DataTable

        Dim SQL As String = ""

        Try

            ' An empty or Nothing id skips every query, and the empty table at the end is
            ' returned.
            If Not String.IsNullOrEmpty(klassen_id) Then
                Select Case m_HostAnwendung
                    Case helper.HostProgramm.SVP

                        ' SVP, Standalone and SPlan take a numeric class id through
                        ' NavigKlassenIdAlsZahl, so only a formatted number reaches the SQL. A
                        ' non-numeric id ends in the outer catch with an empty table.
                        SQL = "SELECT  schueler.id,schueler.name,schueler.vorname,schueler.hausnr,schueler.geburtstag,schueler.ort,schueler.plz,schueler.strasse" &
                            ",schueler.telefon1,schueler.geschlecht,schueler.religion_id,schueler_in_klassen.fremdsprache4_id,schueler_in_klassen.fremdsprache3_id" &
                            ",schueler_in_klassen.fremdsprache2_id,schueler_in_klassen.fremdsprache1_id" &
                            ",schueler_in_klassen.teilnahme_ru_hj_1,schueler_in_klassen.teilnahme_ru_hj_2,schueler_in_klassen.schueler_id,schueler_in_klassen.klasse_id ,schueler.email1" &
                             " FROM public.schueler_in_klassen schueler_in_klassen INNER JOIN" &
                             " public.schueler schueler ON schueler_in_klassen.schueler_id = schueler.id " &
                             "  Where  schueler_in_klassen.klasse_id=" & NavigKlassenIdAlsZahl(klassen_id) & "  " &
                             " ORDER BY  schueler.name,schueler.vorname"

                        Return _ExecQuery.ExecQueryDTAdapter(SQL, 0)

                    Case helper.HostProgramm.Standalone
                        SQL = "SELECT schueler.*, schueler_in_klassen.*  " &
                              " FROM (schueler_in_klassen  " &
                              " INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id)where" & _
                              " schueler_in_klassen.klasse_id=" & NavigKlassenIdAlsZahl(klassen_id) & " order by schueler.name,schueler.vorname;"

                        Return _ExecQuery.ExecQueryDTAdapter(SQL, 0)

                    Case helper.HostProgramm.SPlan
                        SQL = "SELECT schueler.*, schueler_in_klassen.*  " &
                              " FROM (schueler_in_klassen  " &
                              " INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id)where" & _
                              " schueler_in_klassen.klasse_id=" & NavigKlassenIdAlsZahl(klassen_id) & " order by schueler.name,schueler.vorname;"

                        Return _ExecQuery.ExecQueryDTAdapter(SQL, 0)

                    Case helper.HostProgramm.Schild

                        'Bleibt einmal so !!!
                        SQL = "  Select * from schueler where Klasse ='" & Replace(klassen_id, "'", "''") & "' " &
                              " AND (Status<>8 And Status<>9)" & "    order by schueler.name,schueler.vorname;"


                        Return _ExecQuery.ExecQueryDTAdapter(SQL, 1)

                    Case helper.HostProgramm.Atlantis
                        ' Thrown inside the Try, so the outer catch logs it and the caller gets an
                        ' empty table.
                        Throw New NotImplementedException("#45645Exception Occured")
                    Case helper.HostProgramm.ASV
                        ' ASV goes from class to class group to the per-year student record to the
                        ' master record. It renames familienname and vornamen to name and vorname,
                        ' so callers read the same column names as for the other hosts.
                        SQL = "select   svp_klassengruppe.id as klagrpID,svp_schueler_schuljahr.schueler_stamm_id     ,svp_schueler_stamm.familienname as name,svp_schueler_stamm.vornamen as vorname  ,svp_schueler_stamm.wl_geschlecht_id,svp_schueler_stamm.wl_staatsangehoerigkeit_id,svp_schueler_stamm.wl_religionszugehoerigkeit_id,svp_schueler_stamm.geburtsdatum,svp_schueler_stamm.bild" &
                        " from " & schemaASV & "svp_klassengruppe inner join      " &
                         " " & schemaASV & "svp_schueler_schuljahr    on svp_klassengruppe.id=svp_schueler_schuljahr.klassengruppe_id        " &
                         " inner join   " & schemaASV & "svp_schueler_stamm on svp_schueler_schuljahr.schueler_stamm_id = svp_schueler_stamm.id      " &
                        " where svp_klassengruppe.klasse_id='" & Replace(klassen_id, "'", "''") & "'  " &
                        " ORDER BY  svp_schueler_stamm.familienname,svp_schueler_stamm.vornamen  "

                        Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(SQL, 1)

                        ' id_inv starts empty and is filled for each row from bu_sch_id_map, which
                        ' maps id_asv to id_inv and is queried with 0 where the ASV query used 1.
                        dt.Columns.Add("id_inv", GetType(String))

                        For Each Datenreihe As DataRow In dt.Rows
                            Try
                                SQL = "Select * from bu_sch_id_map where id_asv ='" + Replace(Datenreihe("schueler_stamm_id").ToString, "'", "''") + "'"
                                Dim dta As DataTable = _ExecQuery.ExecQueryDTAdapter(SQL, 0)
                                ' Only the first mapping row is used. With no match, id_inv stays
                                ' DBNull and an info entry is written; a failed lookup is logged
                                ' for that row and the loop continues.
                                If dta.Rows.Count > 0 Then
                                    Datenreihe("id_inv") = dta.Rows(0)("id_inv").ToString
                                Else
                                    EM.InfoHandlingSilent("Init_NavigatorDB:Schueler Inv ASV Id empty Data")
                                End If

                            Catch ex As Exception
                                EM.ErrorHandling(ex, "Init_NavigatorDB:Schueler Inv ASV Id Mismatch !!! Fatal#23df8342")

                            End Try
                        Next

                        Return dt

                    Case Else
                        EM.ErrorHandling(New Exception, "Init_NavigatorDB:nichts implementiert Fehler")
                        Return _ExecQuery.ExecQueryDTAdapter(SQL, 0)
                End Select

            End If


        Catch ex As Exception

            EM.ErrorHandling(ex, "Fehler init schueler.")
        End Try

        Return New DataTable

    End Function

    ''' <summary>
    ''' Under ASV, returns a student's address rows. Each row pairs one linked address with one of
    ''' its communication entries, so two entries at one address give two rows repeating street,
    ''' house number, town and postcode, told apart by wl_kommunikationstyp_id. Errors are logged
    ''' and give an empty table.
    ''' </summary>
    Public Function NavigLazyLoadGetSchuelerASVProps(ByVal schueler_stamm_id As String) As System.Data.DataTable
        Dim SQL As String = ""

        Try

            Select Case m_HostAnwendung
                Case helper.HostProgramm.ASV
                    SQL = " select wl_kommunikationstyp_id, kommunikationsadresse , strasse,nummer as hausnr ,ortsbezeichnung as ort,postleitzahl as plz from " &
                             " " & schemaASV & "svp_anschrift  " &
                             " INNER JOIN   " & schemaASV & "svp_schueler_anschrift " &
                             " ON svp_schueler_anschrift.anschrift_id=  svp_anschrift.id  " &
                            " INNER JOIN   " & schemaASV & "svp_kommunikation " &
                             " ON svp_schueler_anschrift.anschrift_id =  svp_kommunikation.anschrift_id " &
                             " where svp_schueler_anschrift.schueler_stamm_id = '" & Replace(schueler_stamm_id, "'", "''") & "'"

                    Return _ExecQuery.ExecQueryDTAdapter(SQL, 1)

                Case Else
                    Return _ExecQuery.ExecQueryDTAdapter(SQL, 0)

            End Select

        Catch ex As Exception

            EM.ErrorHandling(ex, "Fehler init schueler.")
            Return New DataTable
        End Try

    End Function

#End Region
End Class
