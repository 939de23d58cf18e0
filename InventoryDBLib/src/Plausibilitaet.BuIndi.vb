' Inserts, creates, deletes and looks up rows of the BU_INDI table, which holds individual copies
' that each carry a BuchID, plus a few helpers for the est_lizenzen table. Inserts branch on
' m_HostAnwendung. SVP and ASV hosts get named Npgsql parameters passed to _ExecQuery.ExecQuery.
' Other hosts get a literal SQL string whose text values go through EscapeSqlLiteral. Placeholder
' copies are made in two ways: added to the cached dataset m_dsBU_INDI and then written with the
' DataRow insert, or written straight to the database with fixed defaults. Each single-row delete
' writes a log entry through insertDB_BU_LOG_BU_INDI before the DELETE runs.
Imports InventoryBibliothek
Imports helper
Imports Npgsql
Imports NpgsqlTypes


Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Writes one cached DataRow into BU_INDI, reading every column by name, so the row must
    ''' contain all the columns read below. Missing dates and a missing or non-numeric LongLast fall
    ''' back to defaults rather than failing.
    ''' </summary>
    Public Sub insertDB_BU_INDI(ByVal tmp As DataRow)
        Dim mySQLStr As String

        ' Both dates start at m_DateInitValue, so an empty or unconvertible value still gives a
        ' Date for the Date parameters and for ToShortDateString.
        Dim tmpAusleihDatum As Date = m_DateInitValue
        Dim tmpRueckgabedatum As Date = m_DateInitValue

        ' The two string-to-Date assignments use implicit conversion, and any failure is
        ' swallowed. Order matters: if RueckDatum converts but AusleihDatum throws, the return
        ' date keeps its converted value and the loan date stays m_DateInitValue. If RueckDatum
        ' throws, AusleihDatum is never tried.
        Try
            ' An empty RueckDatum skips the conversion, so the return date stays at
            ' m_DateInitValue and no exception is raised for it.
            If tmp("RueckDatum").ToString <> "" Then
                tmpRueckgabedatum = tmp("RueckDatum").ToString
            End If
            tmpAusleihDatum = tmp("AusleihDatum").ToString
        Catch ex As Exception

        End Try
        ' LongLast becomes 0 when the column is DBNull or not numeric, because CInt throws and the
        ' exception is caught. For example "3" gives 3, and DBNull gives 0.
        Dim lLong As Integer = 0
        Try
            lLong = CInt(tmp("LongLast"))
        Catch exK As Exception

        End Try

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            mySQLStr = "INSERT INTO BU_INDI (id,BuchID ,Zustand ,ausgeliehen,Bemerkungen ,verkauft ,verschwunden ,Auflage ,BCDruckJN,PaketJN,LeihSchuelerID,LeihLehrerID,InventurJN,BeschDat,AusleihDatum,rueckdatum,LongLast) VALUES(:id,:BuchID,:Zustand,:ausgeliehen,:Bemerkungen,:verkauft,:verschwunden,:Auflage,:BCDruckJN,:PaketJN,:LSID,:LLID,:InventurJN,:BeschDat,:AusLDat,:rueckdatum,:longLast)"

            Dim myParList As New List(Of NpgsqlParameter)
            Dim tmpP As NpgsqlParameter


            ' Each parameter name must match a placeholder in mySQLStr. Note the short names
            ' :LSID, :LLID and :AusLDat for LeihSchuelerID, LeihLehrerID and AusleihDatum.
            tmpP = New NpgsqlParameter("id", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = tmp("ID").ToString
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("BuchID", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = tmp("BuchID").ToString
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("Zustand", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = tmp("Zustand").ToString
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("ausgeliehen", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = tmp("ausgeliehen").ToString
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("Bemerkungen", NpgsqlTypes.NpgsqlDbType.Text)
            ' Left returns at most the first 255 characters, and a shorter string is returned
            ' whole, so free text longer than that is cut rather than rejected.
            tmpP.Value = Left(tmp("Bemerkungen").ToString, 255)
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("verkauft", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Left(tmp("verkauft").ToString, 255)
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("verschwunden", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Left(tmp("verschwunden").ToString, 255)
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("Auflage", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Left(tmp("Auflage").ToString, 255)
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("BCDruckJN", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Left(tmp("BCDruckJN").ToString, 255)
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("PaketJN", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Left(tmp("PaketJN").ToString, 255)
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("LSID", NpgsqlTypes.NpgsqlDbType.Text)
            ' Borrower IDs pass through remove10Null and then Trim. An empty result marks a copy
            ' with no borrower, which is what the queries below test with ='' and <>''.
            tmpP.Value = Trim(remove10Null(tmp("LeihSchuelerID").ToString)).ToString
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("LLID", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Trim(remove10Null(tmp("LeihLehrerID").ToString)).ToString
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("InventurJN", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Left(tmp("InventurJN").ToString, 255)
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("BeschDat", NpgsqlTypes.NpgsqlDbType.Text)
            ' BeschDat is bound as the raw column value, not its ToString, even though the
            ' parameter is typed Text.
            tmpP.Value = tmp("BeschDat")
            myParList.Add(tmpP)
            ' Both dates are bound as Date values, so no culture-dependent text formatting takes
            ' part in this branch.
            tmpP = New NpgsqlParameter("AusLDat", NpgsqlTypes.NpgsqlDbType.Date)
            tmpP.Value = tmpAusleihDatum
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("rueckdatum", NpgsqlTypes.NpgsqlDbType.Date)
            tmpP.Value = tmpRueckgabedatum
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("longLast", NpgsqlTypes.NpgsqlDbType.Integer)
            tmpP.Value = lLong
            myParList.Add(tmpP)

            _ExecQuery.ExecQuery(mySQLStr, myParList, 0)

        Else
            ' In the literal branch every text value sits inside single quotes, with embedded
            ' quotes doubled. It truncates differently from the parameter branch: only Bemerkungen
            ' is cut to 255 characters, BeschDat is trimmed and cut to 49, and Zustand is trimmed
            ' and escaped inline. Dates are written with ToShortDateString, so their text follows
            ' the current culture. LongLast is appended unquoted as integer text.
            mySQLStr = "INSERT INTO BU_INDI (ID,BuchID ,Zustand ,ausgeliehen,Bemerkungen ,verkauft ,verschwunden ,Auflage ,BCDruckJN,PaketJN,LeihSchuelerID,LeihLehrerID,InventurJN,BeschDat,AusleihDatum, rueckdatum,LongLast) VALUES('" & EscapeSqlLiteral(tmp("ID").ToString) &
                    "','" & EscapeSqlLiteral(tmp("BuchID").ToString) &
                    "','" & Trim(tmp("Zustand").ToString.Replace("'", "''")) &
                    "','" & EscapeSqlLiteral(tmp("ausgeliehen").ToString) &
                    "','" & EscapeSqlLiteral(Left(tmp("Bemerkungen").ToString, 255)) &
                    "','" & EscapeSqlLiteral(tmp("verkauft").ToString) &
                    "','" & EscapeSqlLiteral(tmp("verschwunden").ToString) &
                    "','" & EscapeSqlLiteral(Trim(tmp("Auflage").ToString)) &
                    "','" & EscapeSqlLiteral(tmp("BCDruckJN").ToString) &
                    "','" & EscapeSqlLiteral(tmp("PaketJN").ToString) &
                    "','" & EscapeSqlLiteral(Trim(remove10Null(tmp("LeihSchuelerID").ToString))) &
                    "','" & EscapeSqlLiteral(Trim(remove10Null(tmp("LeihLehrerID").ToString))) &
                    "','" & EscapeSqlLiteral(Trim(tmp("InventurJN").ToString)) &
                    "','" & EscapeSqlLiteral(Left(Trim(tmp("BeschDat").ToString), 49)) &
                    "','" & tmpAusleihDatum.ToShortDateString &
                    "','" & tmpRueckgabedatum.ToShortDateString &
                    "'," & lLong.ToString &
                    ")"

            _ExecQuery.ExecQuery(mySQLStr, 0)
        End If

    End Sub

    ''' <summary>
    ''' Inserts a brand-new copy with fixed defaults. Only Id and BuchId come from the caller. All
    ''' J/N flags are "N", Auflage is "1", remarks and borrowers are empty, BeschDat is today, and
    ''' both dates are m_DateInitValue. LongLast is not in the column list, so the database decides
    ''' its value.
    ''' </summary>
    Public Sub insertDB_BU_INDI(ByVal BuchId As String, ByVal Id As String)
        Dim mySQLStr As String

        Dim tmpAusleihDatum As Date = m_DateInitValue
        Dim tmpRueckgabedatum As Date = m_DateInitValue

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            mySQLStr = "INSERT INTO BU_INDI (id,BuchID ,Zustand ,ausgeliehen,Bemerkungen ,verkauft ,verschwunden ,Auflage ,BCDruckJN,PaketJN,LeihSchuelerID,LeihLehrerID,InventurJN,BeschDat,AusleihDatum,rueckdatum) VALUES(:id,:BuchID,:Zustand,:ausgeliehen,:Bemerkungen,:verkauft,:verschwunden,:Auflage,:BCDruckJN,:PaketJN,:LSID,:LLID,:InventurJN,:BeschDat,:AusLDat,:rueckdatum)"

            Dim myParList As New List(Of NpgsqlParameter)
            Dim tmpP As NpgsqlParameter


            tmpP = New NpgsqlParameter("id", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = Id
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("BuchID", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = BuchId
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("Zustand", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "N"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("ausgeliehen", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "N"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("Bemerkungen", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = String.Empty
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("verkauft", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "N"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("verschwunden", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "N"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("Auflage", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "1"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("BCDruckJN", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "N"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("PaketJN", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "N"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("LSID", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = String.Empty
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("LLID", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = String.Empty
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("InventurJN", NpgsqlTypes.NpgsqlDbType.Text)
            tmpP.Value = "N"
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("BeschDat", NpgsqlTypes.NpgsqlDbType.Text)
            ' BeschDat is a text column here, so today's date is stored as a culture-dependent
            ' short date string.
            tmpP.Value = Now.ToShortDateString
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("AusLDat", NpgsqlTypes.NpgsqlDbType.Date)
            tmpP.Value = tmpAusleihDatum
            myParList.Add(tmpP)
            tmpP = New NpgsqlParameter("rueckdatum", NpgsqlTypes.NpgsqlDbType.Date)
            tmpP.Value = tmpRueckgabedatum
            myParList.Add(tmpP)


            _ExecQuery.ExecQuery(mySQLStr, myParList, 0)

        Else
            ' The values match the parameter branch. Only Id and BuchId come from outside, so only
            ' they pass through EscapeSqlLiteral; the constants contain no quotes.
            mySQLStr =
                    "INSERT INTO BU_INDI (ID,BuchID ,Zustand ,ausgeliehen,Bemerkungen ,verkauft ,verschwunden ,Auflage ,BCDruckJN,PaketJN,LeihSchuelerID,LeihLehrerID,InventurJN,BeschDat,AusleihDatum, rueckdatum) VALUES('" & EscapeSqlLiteral(Id) &
                    "','" & EscapeSqlLiteral(BuchId) &
                    "','" & "N" &
                    "','" & "N" &
                    "','" & String.Empty &
                    "','" & "N" &
                    "','" & "N" &
                    "','" & "1" &
                    "','" & "N" &
                    "','" & "N" &
                    "','" & String.Empty &
                    "','" & String.Empty &
                    "','" & "N" &
                    "','" & Now.ToShortDateString &
                    "','" & tmpAusleihDatum.ToShortDateString &
                    "','" & tmpRueckgabedatum.ToShortDateString & "')"
            _ExecQuery.ExecQuery(mySQLStr, 0)
        End If


    End Sub

    ''' <summary>
    ''' Prepares a placeholder row by reserving a new ID through getNewBU_INDI_ID_DB and setting the
    ''' default column values. Auflage, PaketJN and LongLast are left at the new row's defaults, and
    ''' insertDB_BU_INDI then handles them through its ToString and caught-CInt fallbacks.
    ''' </summary>
    Private Sub BU_Indi_MapProperties(ByRef tmpRow As DataRow, ByVal Besta_BuchID As String)
        tmpRow("ID") = getNewBU_INDI_ID_DB()
        tmpRow("BuchID") = Besta_BuchID
        tmpRow("LeihSchuelerID") = ""
        tmpRow("LeihLehrerID") = ""
        tmpRow("AusleihDatum") = m_DateInitValue
        tmpRow("rueckDatum") = m_DateInitValue
        tmpRow("Zustand") = "N"
        tmpRow("ausgeliehen") = "N"
        tmpRow("verkauft") = "N"
        tmpRow("BCDruckJN") = "N"
        tmpRow("verschwunden") = "N"
        tmpRow("Bemerkungen") = ""
        tmpRow("InventurJN") = "N"
        tmpRow("BeschDat") = Now().ToShortDateString
    End Sub

    ''' <summary>
    ''' Adds sollAnzahl minus istAnzahl placeholder copies. For example, istAnzahl 3 and sollAnzahl
    ''' 5 gives two rows. When sollAnzahl is not larger than istAnzahl, the loop runs zero times.
    ''' Each row is added to m_dsBU_INDI and then written to the database.
    ''' </summary>
    Public Sub CreateNewBU_IndiDummy(ByVal istAnzahl As Integer, ByVal Besta_BuchID As String, ByVal sollAnzahl As Integer)
        Dim tmpRow As DataRow
        Dim anzahl As Integer = sollAnzahl - istAnzahl
        For i As Integer = 1 To anzahl
            ' Checked on every pass. The loop relies on GetBuIndiAlles leaving m_dsBU_INDI set
            ' before NewRow is called on its first table.
            If m_dsBU_INDI Is Nothing Then
                GetBuIndiAlles()
            End If
            tmpRow = m_dsBU_INDI.Tables(0).NewRow

            BU_Indi_MapProperties(tmpRow, Besta_BuchID)

            ' The row joins the cached table before the database insert runs, so the cache already
            ' holds it if insertDB_BU_INDI throws.
            m_dsBU_INDI.Tables(0).Rows.Add(tmpRow)
            insertDB_BU_INDI(tmpRow)
        Next

    End Sub

    ''' <summary>
    ''' Reserves a new ID, writes a default copy straight to the database, and returns the ID.
    ''' m_dsBU_INDI is not touched, so a cached dataset will not show this copy.
    ''' </summary>
    Public Function CreateNewBU_IndiDummy(ByVal Besta_BuchID As String) As String
        Dim NeueIndiID As String = getNewBU_INDI_ID_DB()
        insertDB_BU_INDI(Besta_BuchID, NeueIndiID)
        Return NeueIndiID
    End Function

    ''' <summary>
    ''' The string ID is converted to Integer at the call, so a non-numeric value throws here,
    ''' before the callee's Try. The check looks up the ten-digit zero-padded form, while the insert
    ''' writes BU_INDI_ID as passed. A caller passing "0000000042" therefore gets the same ID
    ''' checked and inserted.
    ''' </summary>
    Public Function CreateNewBU_IndiDummy(ByVal Besta_BuchID As String, ByVal BU_INDI_ID As String) As Boolean
        If getCheckNewBU_INDI_ID_DB_Individuell(BU_INDI_ID) Then
            insertDB_BU_INDI(Besta_BuchID, BU_INDI_ID)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes up to AnzahlDummyZuviel copies of the book from the database. For example, if 5 are
    ''' requested but only 3 qualify, 3 are deleted, zaehler is 3, and the shortfall is reported.
    ''' The function still returns True in that case; it returns False only when an exception
    ''' escapes the block.
    ''' </summary>
    Public Function DeleteBU_IndiDummyDB(ByVal AnzahlDummyZuviel As Integer, ByVal Besta_BuchID As String) As Boolean
        Try
            Dim mySQL As String
            ' Candidates are copies with no student or teacher borrower and BCDruckJN 'N', so
            ' copies with a printed label are kept. There is no ORDER BY, so which rows go first
            ' is whatever order the database returns.
            mySQL = "Select id from BU_INDI where buchid ='" & EscapeSqlLiteral(Besta_BuchID) & "' AND leihschuelerid='' AND     leihlehrerid='' AND BCDruckJN = 'N'"
            Dim tmpDatTab As DataTable = _ExecQuery.ExecQueryDTAdapter(mySQL, 0)
            Dim zaehler As Integer = 0
            If tmpDatTab.Rows.Count > 0 Then
                For i As Integer = 0 To AnzahlDummyZuviel - 1
                    ' Stops early once the result runs out, which is why zaehler can end below
                    ' AnzahlDummyZuviel.
                    If tmpDatTab.Rows.Count <= i Then Exit For
                    deleteDB_BU_INDI_Dummy(tmpDatTab.Rows(i)("id").ToString)
                    zaehler = zaehler + 1
                Next
            End If

            If zaehler <> AnzahlDummyZuviel Then
                EM.ErrorHandling(New Exception, "Es konnten nicht alle Exemplare gelöscht werden, da schon gedruckte Labels im Umlauf sind.")
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Works only on the cached m_dsBU_INDI, across all books, with no BuchID filter. It removes
    ''' the last AnzahlDummyZuviel rows that have no borrower. For example, 7 such rows and 3 too
    ''' many gives start 4, so indices 4, 5 and 6 are removed.
    ''' </summary>
    Public Sub DeleteBU_IndiDummy(ByVal AnzahlDummyZuviel As Integer)
        Dim row As DataRow
        Dim alleDummys As New ArrayList
        For Each row In m_dsBU_INDI.Tables(0).Rows
            If row("LeihSchuelerID").ToString = "" And row("LeihLehrerID").ToString = "" Then
                alleDummys.Add(row)
            End If
        Next

        'Der Array-Index beginnt bei 0 ->
        'Optimistisch soll die akzeptierte Antwort sein, es wird auch 0 als Antwort akzeptiert,
        'so gehen wir vom Maxvalue um ein 1 herunter

        Dim anzahlAll As Integer = alleDummys.Count
        Dim start As Integer = anzahlAll - AnzahlDummyZuviel
        ' Asking for more rows than exist clamps start to 0, so every row without a borrower is
        ' removed instead of indexing below zero.
        If start < 0 Then start = 0
        For i As Integer = start To anzahlAll - 1
            m_dsBU_INDI.Tables(0).Rows.Remove(alleDummys(i))
        Next
        ' AcceptChanges commits all pending changes in the dataset, not only these removals, so
        ' later change tracking starts from this state.
        m_dsBU_INDI.AcceptChanges()
    End Sub

    ''' <summary>
    ''' The delete is logged silently and a log entry with '-' and LMgeloescht is written before the
    ''' DELETE runs. The log entry therefore exists even if the DELETE then fails.
    ''' </summary>
    Public Sub deleteDB_BU_INDI(ByVal tmp As DataRow)
        Dim mySQLStr As String

        mySQLStr = "DELETE FROM BU_INDI WHERE ID = '" & EscapeSqlLiteral(tmp("ID").ToString) & "'"
        EM.InfoHandlingSilent(mySQLStr)
        insertDB_BU_LOG_BU_INDI(tmp("ID").ToString, "-"c, VorgangLMVergabe.LMgeloescht)
        _ExecQuery.ExecQuery(mySQLStr, 0)
    End Sub

    Public Sub deleteDB_BU_INDI_Dummy(ByVal ID As String)
        Dim mySQLStr As String

        mySQLStr = "DELETE FROM BU_INDI WHERE ID = '" & EscapeSqlLiteral(ID) & "'"
        EM.InfoHandlingSilent(mySQLStr)
        insertDB_BU_LOG_BU_INDI(ID, "-"c, VorgangLMVergabe.LMgeloescht)
        _ExecQuery.ExecQuery(mySQLStr, 0)


    End Sub

    ''' <summary>
    ''' Same as the single-ID overload, but passes PersonenID on to the log entry.
    ''' </summary>
    Public Sub deleteDB_BU_INDI_Dummy(ByVal ID As String, ByVal PersonenID As String)
        Dim mySQLStr As String
        mySQLStr = "DELETE FROM BU_INDI WHERE ID = '" & EscapeSqlLiteral(ID) & "'"
        EM.InfoHandlingSilent(mySQLStr)
        insertDB_BU_LOG_BU_INDI(ID, "-"c, VorgangLMVergabe.LMgeloescht, PersonenID)
        _ExecQuery.ExecQuery(mySQLStr, 0)

    End Sub

    ''' <summary>
    ''' Empties the whole table. Unlike the single-row deletes, it writes no per-copy log entries.
    ''' </summary>
    Public Sub deleteDB_BU_INDI_AllData()
        Dim mySQLStr As String

        mySQLStr = "DELETE FROM BU_INDI "
        EM.InfoHandlingSilent(mySQLStr)
        _ExecQuery.ExecQuery(mySQLStr, 0)
    End Sub

    ''' <summary>
    ''' Only the SVP host runs the query. It returns copies lent to teachers whose school-year
    ''' assignment rows have a schuljahr_id other than the given one, ordered by name. The text()
    ''' casts let the IDs compare as text whatever their column types.
    ''' </summary>
    Public Function GetDB_BU_INDI_Ex_LehrermitAusleihe(ByVal schuljahrID As String) As DataTable
        Dim mySQLStr As String = ""

        If m_HostAnwendung = helper.HostProgramm.SVP Then
            mySQLStr = "SELECT bu_indi.leihlehrerid,lehrer_in_schuljahren.lehrer_id,lehrer.id,lehrer.name,lehrer.vorname,bu_indi.buchid, lehrer_in_schuljahren.schuljahr_id  FROM lehrer_in_schuljahren lehrer_in_schuljahren " & _
                          vbTab & "INNER JOIN bu_indi bu_indi " & _
                          vbTab & "ON text(lehrer_in_schuljahren.lehrer_id) =text( bu_indi.leihlehrerid )" & _
                          vbTab & "INNER JOIN lehrer lehrer " & _
                          "ON text(lehrer_in_schuljahren.lehrer_id ) =text( lehrer.id )   WHERE(lehrer_in_schuljahren.schuljahr_id <> '" & EscapeSqlLiteral(schuljahrID) & "') order by lehrer.name"
            Return _ExecQuery.ExecQueryDTAdapter(mySQLStr, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis OrElse m_HostAnwendung = helper.HostProgramm.ASV _
                                        OrElse m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then

        Else
            EM.ErrorHandling(New Exception, "GetDB_BU_INDI_Ex_LehrermitAusleihe not implemented error")
        End If

        Return New DataTable
    End Function

    ''' <summary>
    ''' Only the SVP host runs the query. It returns copies lent to students who appear in a class
    ''' whose schuljahr_id differs from the given one. A student in several classes can yield
    ''' several rows for the same copy.
    ''' </summary>
    Public Function GetDB_BU_INDI_Ex_SchuelermitAusleihe(ByVal schuljahrID As String) As DataTable

        Dim mySQLStr As String = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Then
            mySQLStr = "SELECT  bu_indi.id,bu_indi.leihschuelerid,schueler_in_klassen.klasse_id,klassen.id,klassen.schuljahr_id,schueler_in_klassen.schueler_id,bu_indi.buchid,schueler.id,schueler.name,schueler.vorname FROM  bu_indi bu_indi INNER JOIN schueler_in_klassen schueler_in_klassen " & _
                       "ON text(bu_indi.leihschuelerid) = text(schueler_in_klassen.schueler_id) INNER JOIN schueler schueler " &
                       "ON text(schueler.id) =text( bu_indi.leihschuelerid) INNER JOIN klassen klassen ON schueler_in_klassen.klasse_id = klassen.id " &
                       "WHERE (klassen.schuljahr_id <>'" & EscapeSqlLiteral(schuljahrID) & "')"

            Return _ExecQuery.ExecQueryDTAdapter(mySQLStr, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            ' ASV throws here instead of returning an empty table like the other unsupported
            ' hosts.
            Throw New Exception("ASV")
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis _
                                        OrElse m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then

        Else
            EM.ErrorHandling(New Exception, "GetDB_BU_INDI_Ex_SchuelermitAusleihe not implemented error")
        End If
        Return New DataTable
    End Function

    ''' <summary>
    ''' Lists copies whose student or teacher borrower ID begins with '0', joined with the book's
    ''' title data and sorted by the first title line.
    ''' </summary>
    Public Function GetDB_BU_INDI_Importfehler() As DataTable
        Dim mySQLstr As String = "SELECT" & vbTab & "bu_indi.buchid," & vbTab & "bu_indi.id," & vbTab & "bu_besta.isbnnr," & vbTab & "bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.leihschuelerid," & vbTab & "bu_indi.leihlehrerid,bu_indi.bemerkungen FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid WHERE" & vbTab & "(bu_indi.leihschuelerid LIKE '0%') OR" & vbTab & "(bu_indi.leihlehrerid LIKE '0%')  ORDER BY bu_besta.buchtitel1"
        Return _ExecQuery.ExecQueryDTAdapter(mySQLstr, 0)
    End Function

    Public Function GetDB_BU_INDI_viaSCHIDBuchid(ByVal schid As String, ByVal buchid As String) As DataTable
        ' buchid goes through Add10Null before matching, while schid is used as given. The teacher
        ' variant below matches buchid without Add10Null.
        Dim mySQLstr As String = "SELECT" & vbTab & "* from bu_indi where buchid= '" & EscapeSqlLiteral(Add10Null(buchid)) & "' and leihschuelerid = '" & EscapeSqlLiteral(schid) & "'"
        Return _ExecQuery.ExecQueryDTAdapter(mySQLstr, 0)
    End Function

    Public Function GetDB_BU_INDI_viaLEHIDBuchid(ByVal lehid As String, ByVal buchid As String) As DataTable
        Dim mySQLstr As String = "SELECT" & vbTab & "* from bu_indi where buchid= '" & EscapeSqlLiteral(buchid) & "' and leihlehrerid = '" & EscapeSqlLiteral(lehid) & "'"
        Return _ExecQuery.ExecQueryDTAdapter(mySQLstr, 0)
    End Function

    Public Function GetDB_BU_INDI_viaId(ByVal Id As String) As DataTable
        Dim mySQLstr As String = "SELECT" & vbTab & "* from bu_indi where Id= '" & EscapeSqlLiteral(Id) & "'"
        Return _ExecQuery.ExecQueryDTAdapter(mySQLstr, 0)
    End Function

    ''' <summary>
    ''' Expects exactly one row for the ID. With zero or several rows it reports through
    ''' EM.ErrorHandling and returns the new object without calling InitFromDatarow.
    ''' </summary>
    Public Function GetDB_BU_INDI_viaIdObj(ByVal Id As String) As objBu_indi
        Dim tmpObjBuIndi As New objBu_indi
        Dim tmpDS As DataTable = GetDB_BU_INDI_viaId(Id)
        If tmpDS.Rows.Count = 1 Then
            tmpObjBuIndi.InitFromDatarow(tmpDS.Rows(0))
        ElseIf tmpDS.Rows.Count = 0 Then
            EM.ErrorHandling(New Exception, "Die ID ist unbekannt:" & Id)
        Else
            EM.ErrorHandling(New Exception, "Mehrere Exemplare für eine ID vorhanden:" & Id)
        End If
        Return tmpObjBuIndi
    End Function

    ''' <summary>
    ''' Returns True only when no row has this ID. It returns False when a row exists, and also when
    ''' the query throws (the exception is logged silently). The format pads to ten digits, so 123
    ''' is looked up as "0000000123".
    ''' </summary>
    Public Function getCheckNewBU_INDI_ID_DB_Individuell(ByVal wunschID As Integer) As Boolean
        Try
            Dim mySQL As String
            mySQL = "Select buchid from BU_INDI where id ='" & wunschID.ToString("0000000000") & "'"
            Dim tmpDatTab As DataTable = _ExecQuery.ExecQueryDTAdapter(mySQL, 0)
            If tmpDatTab.Rows.Count = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            EM.InfoHandlingSilent("Keine Zeile in Bu_Indi vorhanden.#934562")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns copies of this book that have a student or teacher borrower and whose verkauft is
    ''' not 'J'. An empty table means no such copy exists.
    ''' </summary>
    Public Function getDB_BU_INDIisBookverliehen(ByVal BuchID As String) As DataTable
        Dim tmpDatTab As DataTable
        Dim mySQL As String
        mySQL = "Select * from BU_INDI WHERE BUCHID = '" & EscapeSqlLiteral(Trim(BuchID)) &
                "' AND (LeihSchuelerID <>'' OR LeihLehrerID <>'') AND verkauft<>'J'"
        tmpDatTab = _ExecQuery.ExecQueryDTAdapter(mySQL, 0)
        Return tmpDatTab
    End Function

    ''' <summary>
    ''' Returns every column of the row with this ID, with no lending condition in the query; the
    ''' caller judges availability from the row.
    ''' </summary>
    Public Function getDB_BU_INDIisItemAusleihbar(ByVal Indi_ID As String) As DataTable
        Dim tmpDatTab As DataTable
        Dim mySQL As String
        mySQL = "Select * from BU_INDI WHERE ID = '" & EscapeSqlLiteral(Trim(Indi_ID)) &
                "' "
        tmpDatTab = _ExecQuery.ExecQueryDTAdapter(mySQL, 0)
        Return tmpDatTab
    End Function

    ''' <summary>
    ''' Returns copies of this book that have no borrower and whose verkauft and verschwunden are
    ''' both not 'J'.
    ''' </summary>
    Public Function getDB_BU_INDIfreeBook(ByVal BuchID As String) As DataTable
        Dim mySQL As String
        mySQL = "Select * from BU_INDI WHERE BUCHID = '" & EscapeSqlLiteral(Trim(BuchID)) &
                "' AND LeihSchuelerID ='' AND LeihLehrerID ='' AND verkauft <> 'J' AND verschwunden <>'J'"
        Return _ExecQuery.ExecQueryDTAdapter(mySQL, 0)
    End Function

    ''' <summary>
    ''' Returns True only when the first matching row's InventurJN is exactly "J". An unknown ID
    ''' gives False.
    ''' </summary>
    Public Function getDBBu_IndiIsInventurTrue(ByVal buindiID As String) As Boolean
        Dim mySQL As String
        mySQL = "SELECT bu_indi.InventurJN, bu_indi.id  FROM bu_indi  WHERE (bu_indi.id ='" & EscapeSqlLiteral(buindiID) & "'); "
        Dim tmpDatTab As DataTable = _ExecQuery.ExecQueryDTAdapter(mySQL, 0)

        If tmpDatTab.Rows.Count = 0 Then
            Return False
        ElseIf tmpDatTab.Rows.Count > 0 Then
            If tmpDatTab.Rows(0)("InventurJN").ToString = "J" Then
                Return True
            Else
                Return False
            End If
        End If
        Return True

    End Function

    Public Function getDB_BU_INDIExemplar(ByVal BuIndi_ID As String) As DataTable

        Dim tmpDatTab As DataTable
        Dim mySQL As String
        mySQL = "Select * from BU_INDI WHERE ID = '" & EscapeSqlLiteral(Trim(BuIndi_ID)) &
                "'"
        tmpDatTab = _ExecQuery.ExecQueryDTAdapter(mySQL, 0)
        Return tmpDatTab

    End Function

    ''' <summary>
    ''' Appends each row's email value followed by " ----------- ". For example, rows "A" and "B"
    ''' give "A ----------- B ----------- ". The Atlantis host skips the query and gets an empty
    ''' string.
    ''' </summary>
    Public Function getDB_ALLRegisteredUsers() As String
        Dim mySQL As String
        Dim returnval As String = ""
        If m_HostAnwendung <> helper.HostProgramm.Atlantis Then
            mySQL = "SELECT *  FROM est_lizenzen "
            Dim tmpAllRegUsers As DataTable
            tmpAllRegUsers = _ExecQuery.ExecQueryDTAdapter(mySQL, 0)
            For Each row As DataRow In tmpAllRegUsers.Rows
                returnval = returnval & row("email").ToString & " ----------- "
            Next
        End If
        Return returnval
    End Function

    ''' <summary>
    ''' Single quotes are removed from the inputs, not doubled, so a value containing one is stored
    ''' without it. The result is True whatever the silent execution does.
    ''' </summary>
    Public Function InsertKeyToDBest_lizenzenRueckSich(ByVal email As String, ByVal programm As String, ByVal key As String) As Boolean

        Dim lize As New LizenzVerifier
        Dim MySQL As String
        MySQL = "INSERT INTO est_lizenzen (email,programm ,lizenzschluessel) VALUES('" & email.Replace("'", "") &
                "','" & programm.Replace("'", "") &
                "','" & key.Replace("'", "") & "')"

        _ExecQuery.ExecQueryDTAdapterSilent(MySQL, 0)
        Return True
    End Function

    ''' <summary>
    ''' The email column receives today's short date in place of the passed email. The programm
    ''' column receives pincode, and lizenzschluessel receives the key LizenzVerifier.GenerateKey
    ''' derives from pincode.
    ''' </summary>
    Public Function InsertKeyToDBest_lizenzen(ByVal email As String, ByVal programm As String, ByVal pincode As String) As Boolean
        Dim lize As New LizenzVerifier
        email = Now.ToShortDateString
        If programm = String.Empty Then
            programm = "Inventory2020-4"
        End If
        Dim akey As String = lize.GenerateKey(pincode)
        Dim MySQL As String
        MySQL = "INSERT INTO est_lizenzen (email,programm ,lizenzschluessel) VALUES('" & email.Replace("'", "") &
                "','" & pincode.Replace("'", "") &
                "','" & akey.Replace("'", "") & "')"
        _ExecQuery.ExecQueryDTAdapterSilent(MySQL, 0)
        Return True
    End Function

    ''' <summary>
    ''' Delegates the check of key against email to LizenzVerifier.VerifyKey.
    ''' </summary>
    Private Function VerrifyKey(ByVal key As String, ByVal email As String) As Boolean
        Dim verify As New LizenzVerifier
        Return verify.VerifyKey(key, email)
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' SQL literal; for example it's
    ''' becomes it''s. Nothing becomes an empty string, so callers never concatenate Nothing.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        Return value.Replace("'", "''")
    End Function

End Class
