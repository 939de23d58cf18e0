' Handles the return side of lending in the BU_INDI table: it resets exemplars that come back,
' moves loans from one borrower ID to another, and runs one transactional workflow for a mixed-up
' return. Every update chooses its statement style from m_HostAnwendung. For SVP or ASV it sends
' named Npgsql parameters, built by NewTextParameter or as typed Char/Date parameters. For any
' other host it builds string literals escaped by QuoteSqlText. Returned exemplars get both loan
' columns emptied and both date columns set to m_DateInitValue. All statements run through the
' shared _ExecQuery, and only update_BU_INDILMVerwechseltRueckgabeUmbuchung opens its own
' transaction.
Imports helper
Imports Entities
Imports Npgsql
Imports NpgsqlTypes
Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Handles a mix-up where schidBringer handed in exemplar obj.ID, which is lent to someone
    ''' else. The method returns obj.ID, then reassigns the bringer's own exemplar of the same
    ''' obj.BuchId to obj.SchuelerId. It returns True only when both steps went through and the
    ''' commit happened; any exception rolls back and returns False.
    ''' </summary>
    Public Function update_BU_INDILMVerwechseltRueckgabeUmbuchung(ByVal schidBringer As String, ByVal obj As objBu_indi) As Boolean
        Try
            ' The log insert and both updates run between this begin and the commit or rollback
            ' below, so they form one unit on _ExecQuery.
            _ExecQuery.TransactionBegin()
            'Buchhistorie
            insertDB_BU_LOG_BU_INDI(obj.ID, obj.Zustand, InventoryBibliothek.VorgangLMVergabe.Rueckgabe, schidBringer)
            'Lernmittelexemplar zurückgeben
            updateDB_BU_INDIRueckgabe(obj.ID, obj.Verkauft, "N"c, obj.Zustand, "N")
            ' The transfer must hit exactly one row. If the bringer holds no exemplar of this
            ' BuchId, or holds more than one, it returns False and control goes to the throw.
            If (updateDB_BU_INDIUmbuchungVonBringeraufLeiher(obj.SchuelerId, schidBringer, obj.BuchId)) Then
                _ExecQuery.TransactionCommit()
            Else
                ' This throw is caught by the Catch of the same Try. That Catch rolls back the
                ' return that was already written, which matches the message saying nothing was
                ' taken back.
                Throw New Exception("Das Umbuchen auf den Originalleihnehmer ist fehlgeschlagen. Kein Lernmittel wurde zurückgenommen!")
            End If
        Catch ex As Exception
            ' The rollback comes before error reporting, so a failure inside ErrorHandling cannot
            ' leave the transaction open.
            _ExecQuery.TransactionRollBack()
            ' Chr(13) & Chr(10) is CR LF, so the context label and the exception message land on
            ' separate lines.
            EM.ErrorHandling(ex, "ScanRueckgabeItemLogic" & Chr(13) & Chr(10) & ex.Message)
            Return False
        End Try
        ' Reached only after TransactionCommit, because every failure path returns False inside
        ' the Catch.
        Return True
    End Function


    ''' <summary>
    ''' Umbuchen von Bringer auf den Leihnehmer. 
    ''' </summary>
    Public Function updateDB_BU_INDIUmbuchungVonBringeraufLeiher(ByVal LeiherID As String, ByVal BringerID As String, ByVal Bu_Besta_ID As String) As Boolean
        ' Reassigns the BU_INDI row of title Bu_Besta_ID that is lent to student BringerID so it
        ' is lent to student LeiherID, and empties LeihLehrerID. Success means exactly one
        ' affected row. For example, if the bringer has two copies of that title, affected is 2
        ' and the result is False, even though both rows were already changed. The only
        ' transactional caller undoes that change by rolling back.
        Dim sql As String
        Dim affected As Integer
        ' Uses the same host switch as every method here: SVP or ASV get bound parameters, and any
        ' other host gets escaped literals. Both branches must keep the same SET and WHERE logic.
        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            sql = "UPDATE  BU_INDI SET " _
                & " LeihSchuelerID =  :leiherid," _
                & " LeihLehrerID =  ''  " _
                & " WHERE BUCHID = :buchid AND LeihSchuelerID =  :bringerid"

            Dim params As New List(Of NpgsqlParameter)
            params.Add(NewTextParameter("leiherid", LeiherID))
            params.Add(NewTextParameter("buchid", Bu_Besta_ID))
            params.Add(NewTextParameter("bringerid", BringerID))

            affected = Me._ExecQuery.ExecQuery(sql, params, 0)
        Else
            ' Each user value passes through QuoteSqlText before it is placed inside single
            ' quotes, so an apostrophe in an ID is doubled rather than ending the literal.
            sql = "UPDATE  BU_INDI SET " _
                & " LeihSchuelerID =  '" & QuoteSqlText(LeiherID) & "'," _
                & " LeihLehrerID =  ''  " _
                & " WHERE BUCHID = '" & QuoteSqlText(Bu_Besta_ID) & "' AND LeihSchuelerID =  '" & QuoteSqlText(BringerID) & "'"

            affected = Me._ExecQuery.ExecQuery(sql, 0)
        End If
        ' ExecQuery's result is treated as the number of affected rows, so only the value 1 counts
        ' as success.
        If affected = 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' wir tragen neues datum ein wenn buch wieder ausgeliehen wird und oder zurückgegeben
    ''' </summary>
    ''' <param name="BU_INDI_ID">Id von BU_INDI</param>
    ''' <param name="verkauft">verkauft?</param>
    ''' <param name="ausgeliehen">ausgeliehen?</param>
    ''' <param name="Zustand">Zustand?</param>
    Public Function updateDB_BU_INDI(ByVal BU_INDI_ID As String, ByVal verkauft As Char, ByVal ausgeliehen As Char, ByVal Zustand As Char, ByVal ausleihdate As Nullable(Of DateTime), ByVal rueckgabeDate As Nullable(Of Date), ByVal InventurJN As Char, BCdruckJN As Char, Optional LehrerId As String = "", Optional SchuelerId As String = "", Optional verschwunden As Char = "N"c) As Integer
        ' Writes a full loan state for one exemplar by ID and returns ExecQuery's result. A log
        ' entry of type Ausgabe is written first, whether or not the update later matches a row.
        Dim sql As String = ""
        Dim strID As String = ""

        ' The log names the student when SchuelerId is non-empty and falls back to the teacher
        ' otherwise. For example, SchuelerId "" and LehrerId "T1" log "T1". Both IDs are still
        ' written to their own columns below.
        If (String.IsNullOrEmpty(SchuelerId)) Then
            strID = LehrerId
        Else
            strID = SchuelerId
        End If

        'Eine Protokolleinrichtung für Umbuchungen usw.
        insertDB_BU_LOG_BU_INDI(BU_INDI_ID, Zustand, InventoryBibliothek.VorgangLMVergabe.Ausgabe, strID)

        ' The parameterised statement also forces PaketJN to 'N', and it is the only statement in
        ' this method that does so.
        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            sql = "UPDATE  BU_INDI SET " _
            & " Zustand = :Zustand," _
            & " ausgeliehen = :ausgeliehen," _
            & " verkauft = :verkauft," _
            & " PaketJN =  'N'," _
            & " verschwunden =  :verschwunden," _
            & " LeihSchuelerID =  :schuelerid," _
            & " LeihLehrerID =  :lehrerid," _
            & " InventurJN =  :Inventurjn," _
            & " BCdruckJN =  :BCdruckjn," _
            & " AusleihDatum = :AusLDat," _
            & " rueckdatum = :rueckDat" _
            & " WHERE ID = :indiid"

            Dim params As New List(Of NpgsqlParameter)
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("ausgeliehen", NpgsqlDbType.Char)
            p.Value = ausgeliehen
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            p.Value = verkauft
            params.Add(p)
            p = New NpgsqlParameter("verschwunden", NpgsqlDbType.Char)
            p.Value = verschwunden
            params.Add(p)
            p = New NpgsqlParameter("schuelerid", NpgsqlDbType.Text)
            p.Value = SchuelerId
            params.Add(p)
            p = New NpgsqlParameter("lehrerid", NpgsqlDbType.Text)
            p.Value = LehrerId
            params.Add(p)
            p = New NpgsqlParameter("Inventurjn", NpgsqlDbType.Char)
            p.Value = InventurJN
            params.Add(p)
            p = New NpgsqlParameter("BCdruckjn", NpgsqlDbType.Char)
            p.Value = BCdruckJN
            params.Add(p)
            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            ' A missing date is bound as DBNull, so the column becomes NULL rather than receiving
            ' a default date.
            p.Value = If(ausleihdate.HasValue, CObj(ausleihdate.Value), DBNull.Value)
            params.Add(p)
            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = If(rueckgabeDate.HasValue, CObj(rueckgabeDate.Value), DBNull.Value)
            params.Add(p)
            params.Add(NewTextParameter("indiid", BU_INDI_ID))

            ' With bound parameters, a Nothing LehrerId or SchuelerId is passed to Npgsql as is.
            ' Only values that go through NewTextParameter are turned into empty strings.
            Return _ExecQuery.ExecQuery(sql, params, 0)
        Else

            ' In the literal branch a missing date makes the ?. expression return Nothing, which
            ' concatenates as an empty quoted literal ''. A present date is written with
            ' ToShortDateString, so its text follows the current culture's short date pattern.
            sql = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  '" & ausgeliehen & "'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  '" & verschwunden & "'," _
            & " LeihSchuelerID =  '" & QuoteSqlText(SchuelerId) & "'," _
            & " LeihLehrerID =  '" & QuoteSqlText(LehrerId) & "'," _
            & " InventurJN =  '" & InventurJN & "'," _
            & " BCdruckJN =  '" & BCdruckJN & "'," _
            & " rueckdatum =  '" & rueckgabeDate?.ToShortDateString & "'," _
            & " AusleihDatum =  '" & ausleihdate?.ToShortDateString & "'" _
            & " WHERE ID = '" & QuoteSqlText(BU_INDI_ID) & "'"

            Return _ExecQuery.ExecQuery(sql, 0)

        End If

    End Function

    ''' <summary>
    ''' Marks one exemplar, found by its BU_INDI ID, as returned. It sets the given state flags,
    ''' empties both lender columns and resets both dates to m_DateInitValue, and returns
    ''' ExecQuery's result. This method writes no log entry, so callers such as
    ''' update_BU_INDILMVerwechseltRueckgabeUmbuchung log beforehand.
    ''' </summary>
    Public Function updateDB_BU_INDIRueckgabe(ByVal BU_INDI_ID As String, ByVal verkauft As Char, ByVal ausgeliehen As Char, ByVal Zustand As Char, Optional verschwunden As String = "N") As Integer
        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " Zustand = :Zustand," _
                & " ausgeliehen = :ausgeliehen," _
                & " verkauft = :verkauft," _
                & " PaketJN =  'N'," _
                & " verschwunden =  :verschwunden," _
                & " LeihSchuelerID =  ''," _
                & " LeihLehrerID =  ''," _
                & " AusleihDatum = :AusLDat," _
                & " rueckdatum = :rueckDat" _
                & " WHERE ID = :indiid"

            Dim params As New List(Of NpgsqlParameter)
            ' verschwunden is a String here, so it is bound as Text rather than Char. Names are
            ' used for binding, so the order in which parameters are added does not matter.
            params.Add(NewTextParameter("verschwunden", verschwunden))
            params.Add(NewTextParameter("indiid", BU_INDI_ID))
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("ausgeliehen", NpgsqlDbType.Char)
            p.Value = ausgeliehen
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            ' The Char is turned into a one-character string before it is bound to the Char-typed
            ' parameter.
            p.Value = verkauft.ToString
            params.Add(p)
            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            ' m_DateInitValue serves as the "no loan" date for both columns, in place of NULL.
            p.Value = m_DateInitValue
            params.Add(p)
            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)

            Return _ExecQuery.ExecQuery(sql, params, 0)

        Else

            ' m_DateInitValue is written through ToShortDateString, so the stored literal depends
            ' on the culture of the running process.
            Dim sql As String = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  '" & ausgeliehen & "'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  '" & QuoteSqlText(verschwunden) & "'," _
            & " LeihSchuelerID =  ''," _
            & " LeihLehrerID =  ''," _
            & " rueckdatum =  '" & m_DateInitValue.ToShortDateString & "'," _
            & " AusleihDatum =  '" & m_DateInitValue.ToShortDateString & "'" _
            & " WHERE ID = '" & QuoteSqlText(BU_INDI_ID) & "'"

            Return _ExecQuery.ExecQuery(sql, 0)

        End If

    End Function

    ''' <summary>
    ''' Returns every exemplar of title BU_besta_ID that is lent to student Schid. Several copies
    ''' can match, and all of them receive the same Zustand and flags. verschwunden is forced to 'N'
    ''' and the result of ExecQuery is discarded.
    ''' </summary>
    Public Sub updateDB_BU_INDIRueckgabeWithBuchIDSCH(ByVal Schid As String, ByVal BU_besta_ID As String, ByVal verkauft As Char, ByVal ausgeliehen As Char, ByVal Zustand As Char)

        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            ' This statement empties only LeihSchuelerID and sets PaketJN, while the literal
            ' version empties both lender columns and leaves PaketJN unchanged.
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " Zustand = :Zustand," _
                & " ausgeliehen = :ausgeliehen," _
                & " verkauft = :verkauft," _
                & " verschwunden =  'N'," _
                & " PaketJN =  'N'," _
                & " LeihSchuelerID =  ''," _
                & " rueckdatum =  :rueckDat," _
                & " AusleihDatum = :AusLDat" _
                & " WHERE BUCHID = :buchid AND leihschuelerid = :schid"

            Dim params As New List(Of NpgsqlParameter)
            params.Add(NewTextParameter("buchid", BU_besta_ID))
            params.Add(NewTextParameter("schid", Schid))
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("ausgeliehen", NpgsqlDbType.Char)
            p.Value = ausgeliehen
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            p.Value = verkauft.ToString
            params.Add(p)
            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)
            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)

            _ExecQuery.ExecQuery(sql, params, 0)

        Else

            Dim sql As String = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  '" & ausgeliehen & "'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  'N'," _
            & " LeihSchuelerID =  ''," _
            & " LeihLehrerID =  ''," _
            & " rueckdatum =  '" & m_DateInitValue.ToShortDateString & "'," _
            & " AusleihDatum =  '" & m_DateInitValue.ToShortDateString & "'" _
            & " WHERE buchid = '" & QuoteSqlText(BU_besta_ID) & "' AND leihschuelerid = '" & QuoteSqlText(Schid) & "'"

            _ExecQuery.ExecQuery(sql, 0)

        End If

    End Sub

    ''' <summary>
    ''' Teacher counterpart of updateDB_BU_INDIRueckgabeWithBuchIDSCH: it matches rows by title and
    ''' leihlehrerid instead of leihschuelerid. Every matching copy is reset, and the row count is
    ''' not reported back.
    ''' </summary>
    Public Sub updateDB_BU_INDIRueckgabeWithBuchIDLEH(ByVal Lehrerid As String, ByVal BU_besta_ID As String, ByVal verkauft As Char, ByVal ausgeliehen As Char, ByVal Zustand As Char)

        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " Zustand = :Zustand," _
                & " ausgeliehen = :ausgeliehen," _
                & " verkauft = :verkauft," _
                & " verschwunden =  'N'," _
                & " PaketJN =  'N'," _
                & " LeihLehrerID =  ''," _
                & " rueckdatum =  :rueckDat," _
                & " AusleihDatum = :AusLDat" _
                & " WHERE BUCHID = :buchid AND leihlehrerid = :lehrerid"

            Dim params As New List(Of NpgsqlParameter)
            params.Add(NewTextParameter("buchid", BU_besta_ID))
            params.Add(NewTextParameter("lehrerid", Lehrerid))
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("ausgeliehen", NpgsqlDbType.Char)
            p.Value = ausgeliehen
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            p.Value = verkauft.ToString
            params.Add(p)
            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)
            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)

            _ExecQuery.ExecQuery(sql, params, 0)

        Else

            Dim sql As String = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  '" & ausgeliehen & "'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  'N'," _
            & " LeihSchuelerID =  ''," _
            & " LeihLehrerID =  ''," _
            & " rueckdatum ='" & m_DateInitValue.ToShortDateString & "'," _
            & " AusleihDatum ='" & m_DateInitValue.ToShortDateString & "'" _
            & " WHERE buchid = '" & QuoteSqlText(BU_besta_ID) & "' AND leihlehrerid = '" & QuoteSqlText(Lehrerid) & "'"

            _ExecQuery.ExecQuery(sql, 0)

        End If

    End Sub

    ''' <summary>
    ''' Returns the copies of one title that a student holds as part of a package. The parameterised
    ''' statement sets PaketJN to 'J' where the other return methods use 'N'. Rows are found by
    ''' title plus LeihSchuelerID, so all such copies of that student are affected.
    ''' </summary>
    Public Sub updateDB_BU_INDIRueckgabePaket(ByVal BU_BESTA_ID As String, ByVal SchuelerID As String, ByVal verkauft As Char, ByVal ausgeliehen As Char, ByVal Zustand As Char)

        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " Zustand = :Zustand," _
                & " ausgeliehen = :ausgeliehen," _
                & " verkauft = :verkauft," _
                & " verschwunden =  'N'," _
                & " PaketJN =  'J'," _
                & " LeihSchuelerID =  ''," _
                & " rueckdatum =  :rueckDat," _
                & " AusleihDatum = :AusLDat" _
                & " WHERE BUCHID = :buchid AND LeihSchuelerID = :schuelerid"

            Dim params As New List(Of NpgsqlParameter)
            params.Add(NewTextParameter("buchid", BU_BESTA_ID))
            params.Add(NewTextParameter("schuelerid", SchuelerID))
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("ausgeliehen", NpgsqlDbType.Char)
            p.Value = ausgeliehen
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            p.Value = verkauft.ToString
            params.Add(p)
            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)
            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)

            _ExecQuery.ExecQuery(sql, params, 0)

        Else

            Dim sql As String = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  '" & ausgeliehen & "'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  'N'," _
            & " LeihSchuelerID =  ''," _
            & " LeihLehrerID =  ''," _
            & " rueckdatum =  '" & m_DateInitValue.ToShortDateString & "'," _
            & " AusleihDatum =  '" & m_DateInitValue.ToShortDateString & "'" _
            & " WHERE LeihSchuelerID = '" & QuoteSqlText(SchuelerID) & "' AND BuchID = '" & QuoteSqlText(BU_BESTA_ID) & "'"

            _ExecQuery.ExecQuery(sql, 0)

        End If

    End Sub

    ''' <summary>
    ''' Returns everything lent to one student in a single statement, with no title filter.
    ''' ausgeliehen is always 'N' and every row gets the same Zustand and verkauft. An empty or
    ''' Nothing SchuelerID matches every row whose LeihSchuelerID is already empty.
    ''' </summary>
    Public Sub updateDB_BU_INDIRueckgabePauschalSchueler(ByVal SchuelerID As String, ByVal verkauft As Char, ByVal Zustand As Char)

        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " Zustand = :Zustand," _
                & " ausgeliehen = 'N'," _
                & " verkauft = :verkauft," _
                & " verschwunden =  'N'," _
                & " PaketJN =  'N'," _
                & " LeihSchuelerID =  ''," _
                & " AusleihDatum = :AusLDat," _
                & " rueckdatum = :rueckDat" _
                & " WHERE leihschuelerid = :schuelerid"

            Dim params As New List(Of NpgsqlParameter)
            params.Add(NewTextParameter("schuelerid", SchuelerID))
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            p.Value = verkauft.ToString
            params.Add(p)
            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)
            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)

            _ExecQuery.ExecQuery(sql, params, 0)

        Else

            Dim sql As String = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  'N'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  'N'," _
            & " LeihSchuelerID =  ''," _
            & " LeihLehrerID =  ''," _
            & " rueckdatum =  '" & m_DateInitValue.ToShortDateString & "'," _
            & " AusleihDatum =  '" & m_DateInitValue.ToShortDateString & "'" _
            & " WHERE LeihSchuelerID = '" & QuoteSqlText(SchuelerID) & "' "

            _ExecQuery.ExecQuery(sql, 0)

        End If

    End Sub

    ''' <summary>
    ''' Moves every BU_INDI row lent under GastID to SchuelerID and empties LeihLehrerID. No log
    ''' entry is written and the row count is not checked, so zero rows or many rows both pass
    ''' without notice.
    ''' </summary>
    Public Sub updateDB_BU_INDIUmbuchungVonGastaufSchueler(ByVal SchuelerID As String, ByVal GastID As String)

        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " LeihSchuelerID =  :schuelerid," _
                & " LeihLehrerID =  ''  " _
                & " WHERE LeihSchuelerID = :gastid"

            Dim params As New List(Of NpgsqlParameter)
            params.Add(NewTextParameter("schuelerid", SchuelerID))
            params.Add(NewTextParameter("gastid", GastID))

            _ExecQuery.ExecQuery(sql, params, 0)

        Else

            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " LeihSchuelerID =  '" & QuoteSqlText(SchuelerID) & "'," _
                & " LeihLehrerID =  ''  " _
                & " WHERE LeihSchuelerID = '" & QuoteSqlText(GastID) & "' "

            _ExecQuery.ExecQuery(sql, 0)

        End If

    End Sub

    ''' <summary>
    ''' Returns everything lent to one teacher in a single statement. ausgeliehen is always 'N', and
    ''' one log entry covers the whole batch instead of one entry per exemplar.
    ''' </summary>
    Public Sub updateDB_BU_INDIRueckgabePauschalLehrer(ByVal LehrerID As String, ByVal verkauft As Char, ByVal Zustand As Char)

        ' Calls a five-argument overload of insertDB_BU_LOG_BU_INDI with a fixed ID string and the
        ' constant 2, and tags the entry as RueckgabePauschal. The entry is written before the
        ' update runs.
        insertDB_BU_LOG_BU_INDI("0000000000", Zustand, LehrerID, 2, InventoryBibliothek.VorgangLMVergabe.RueckgabePauschal)

        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " Zustand = :Zustand," _
                & " ausgeliehen =  'N'," _
                & " verkauft = :verkauft," _
                & " verschwunden =  'N'," _
                & " LeihLehrerID =  ''," _
                & " AusleihDatum = :AusLDat," _
                & " rueckdatum = :rueckDat" _
                & " WHERE LeihLehrerID = :lehrerid"

            Dim params As New List(Of NpgsqlParameter)
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            p.Value = verkauft.ToString
            params.Add(p)
            params.Add(NewTextParameter("lehrerid", LehrerID))

            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)
            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)

            _ExecQuery.ExecQuery(sql, params, 0)

        Else

            Dim sql As String = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  'N'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  'N'," _
            & " LeihSchuelerID =  ''," _
            & " LeihLehrerID =  ''," _
            & " rueckdatum =  '" & m_DateInitValue.ToShortDateString & "'," _
            & " AusleihDatum =  '" & m_DateInitValue.ToShortDateString & "'" _
            & " WHERE LeihLehrerID = '" & QuoteSqlText(LehrerID) & "' "

            _ExecQuery.ExecQuery(sql, 0)

        End If

    End Sub

    ''' <summary>
    ''' Teacher counterpart of updateDB_BU_INDIRueckgabePaket: it matches by LeihLehrerID and
    ''' BuchID, and the parameterised statement marks matching rows with PaketJN 'J'.
    ''' </summary>
    Public Sub updateDB_BU_INDIRueckgabePaketLehrer(ByVal BuchID As String, ByVal LehrerID As String, ByVal verkauft As Char, ByVal ausgeliehen As Char, ByVal Zustand As Char)

        If (m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV) Then
            Dim sql As String = "UPDATE  BU_INDI SET " _
                & " Zustand = :Zustand," _
                & " ausgeliehen = :ausgeliehen," _
                & " verkauft = :verkauft," _
                & " verschwunden =  'N'," _
                & " PaketJN =  'J'," _
                & " LeihLehrerID =  ''," _
                & " rueckdatum =  :rueckDat," _
                & " AusleihDatum = :AusLDat" _
                & " WHERE LeihLehrerID = :lehrerid AND BuchID = :buchid"

            Dim params As New List(Of NpgsqlParameter)
            Dim p As NpgsqlParameter

            p = New NpgsqlParameter("Zustand", NpgsqlDbType.Char)
            p.Value = Zustand
            params.Add(p)
            p = New NpgsqlParameter("ausgeliehen", NpgsqlDbType.Char)
            p.Value = ausgeliehen
            params.Add(p)
            p = New NpgsqlParameter("verkauft", NpgsqlDbType.Char)
            p.Value = verkauft.ToString
            params.Add(p)
            params.Add(NewTextParameter("lehrerid", LehrerID))
            params.Add(NewTextParameter("buchid", BuchID))

            p = New NpgsqlParameter("rueckDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)
            p = New NpgsqlParameter("AusLDat", NpgsqlDbType.Date)
            p.Value = m_DateInitValue
            params.Add(p)

            _ExecQuery.ExecQuery(sql, params, 0)

        Else

            Dim sql As String = "UPDATE  BU_INDI SET " _
            & " Zustand =  '" & Zustand & "'," _
            & " ausgeliehen =  '" & ausgeliehen & "'," _
            & " verkauft =  '" & verkauft & "'," _
            & " verschwunden =  'N'," _
            & " LeihSchuelerID =  ''," _
            & " LeihLehrerID =  ''," _
            & " rueckdatum =  '" & m_DateInitValue.ToShortDateString & "'," _
            & " AusleihDatum =  '" & m_DateInitValue.ToShortDateString & "'" _
            & " WHERE LeihLehrerID = '" & QuoteSqlText(LehrerID) & "' AND BuchID = '" & QuoteSqlText(BuchID) & "'"

            _ExecQuery.ExecQuery(sql, 0)

        End If

    End Sub

    ''' <summary>
    ''' Builds a Text parameter and turns Nothing into an empty string, so the database receives ''
    ''' instead of NULL. For example, NewTextParameter("schid", Nothing) binds ''. Because of this,
    ''' a Nothing ID in a WHERE clause matches rows with an empty ID column.
    ''' </summary>
    Private Shared Function NewTextParameter(ByVal name As String, ByVal value As String) As NpgsqlParameter
        Dim p As New NpgsqlParameter(name, NpgsqlDbType.Text)
        p.Value = If(value, String.Empty)
        Return p
    End Function

    ''' <summary>
    ''' Prepares a value for use inside a single-quoted SQL literal. Nothing becomes an empty
    ''' string, which matches how NewTextParameter treats Nothing.
    ''' </summary>
    Private Shared Function QuoteSqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If
        ' Each apostrophe is doubled, so "a'b" becomes "a''b" and the database reads it back as
        ' a'b. The surrounding quotes are added by the caller.
        Return value.Replace("'", "''")
    End Function

End Class
