Imports Npgsql

Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Returns today's BU_LOG rows for one teacher id, newest time first. The SQL dialect depends
    ''' on m_HostAnwendung. SVP and ASV bind the date through Npgsql and return at once. The other
    ''' hosts build a literal date and reach the final Return with no parameters.
    ''' </summary>
    Function getDBLogLehrerHeute(lehid As String) As DataTable
        Dim tmp As String = ""
        ' Quotes are doubled so the id can sit inside a quoted literal, e.g. O'Neil becomes
        ' O''Neil.
        lehid = Replace(lehid, "'", "''")
        If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
            tmp = "select * from bu_log where blo_datum = :blo_Datum AND blo_leh_id ='" & lehid & "' order by blo_time desc"
            Dim paramList As New List(Of NpgsqlParameter)
            Dim param As NpgsqlParameter
            ' NpgsqlDbType.Date keeps only the day of Now, so every row dated today matches,
            ' whatever its blo_time.
            param = New NpgsqlParameter("blo_Datum", NpgsqlTypes.NpgsqlDbType.Date)
            param.Value = Now
            paramList.Add(param)
            Return _ExecQuery.ExecQueryDTAdapter(tmp, paramList, 0)
        ElseIf (m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone) Then
            ' The literal is assembled from Now's parts as #month/day/year# without zero padding,
            ' e.g. 5 March 2024 gives #3/5/2024#. This does not depend on the thread culture.
            tmp = "select * from bu_log where blo_datum =#" & Now.Month & "/" & Now.Day & "/" & Now.Year & "# AND blo_leh_id ='" & lehid & "' order by blo_time desc"
        ElseIf (m_HostAnwendung = helper.HostProgramm.Atlantis) Then
            ' ToShortDateString follows the current thread culture, so the text compared with
            ' blo_datum changes with regional settings.
            tmp = "select * from bu_log where blo_datum ='" & Now.ToShortDateString & "' AND blo_leh_id ='" & lehid & "' order by blo_time desc"
        Else
            ' After ErrorHandling, tmp is still empty when control reaches the Return below.
            EM.ErrorHandling(New Exception, "not implemented error#46547")
        End If
        Return _ExecQuery.ExecQueryDTAdapter(tmp, 0)
    End Function

    ''' <summary>
    ''' Logs one state change of a stored copy and returns its previous state as a one-character
    ''' string. The borrower ids, the BuchID and the old state come from the copy's current BU_INDI
    ''' row, not from the caller. Because BLO_ZUSTAND_NEU is ByRef, the caller sees the value that
    ''' was actually logged.
    ''' </summary>
    Function insertDB_BU_LOG_BU_INDI(ByVal BLO_BU_INDI_ID As String, ByRef BLO_ZUSTAND_NEU As Char, ByVal Vorgang As InventoryBibliothek.VorgangLMVergabe) As String
        ' select bli.ZUSTAND from bu_indi bli where bli.id='BLO_BU_INDI_ID
        Dim tmp As String = ""
        ' The escaped id is used unchanged in both the lookup and every INSERT below. It must not
        ' be passed through QuoteEscape again, or its quotes would be doubled twice.
        BLO_BU_INDI_ID = Replace(BLO_BU_INDI_ID, "'", "''")
        tmp = "Select zustand,buchid,LeihSchuelerID,LeihLehrerID from Bu_INDI where id = '" & BLO_BU_INDI_ID & "'"
        Dim dtalt As DataTable = _ExecQuery.ExecQueryDTAdapter(tmp, 0)
        ' A copy that is not stored has nothing to log.
        If dtalt.Rows.Count = 0 Then Return ""
        Dim ZustandAlt As Char
        ' Only the first character of the trimmed Zustand text is kept, e.g. "GB" is stored as
        ' 'G'.
        ZustandAlt = Trim(dtalt.Rows(0).Item("Zustand").ToString)

        ' An incoming "A" is replaced by the stored state, so the log records no change. For
        ' example, an old state 'G' with "A" logs G to G and writes 'G' back to the caller's
        ' variable.
        If BLO_ZUSTAND_NEU = "A" Then
            BLO_ZUSTAND_NEU = ZustandAlt
        End If

        If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
            ' The INSERT has no column list, so it relies on BU_LOG's column order. That order is
            ' id, copy id, BuchID, student id, teacher id, Vorgang, old state, new state, date,
            ' time, matching the named lists used for the other hosts. The id comes from
            ' IDBU_LOG_seq.
            tmp = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" & _
                    BLO_BU_INDI_ID & "','" & QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & QuoteEscape(Trim(dtalt.Rows(0).Item("LeihSchuelerID").ToString)) & "','" & QuoteEscape(Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString)) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "',:BLO_Date,:BLO_Time)"

            Dim paramList As New List(Of NpgsqlParameter)
            Dim param As NpgsqlParameter
            param = New NpgsqlParameter("BLO_Date", NpgsqlTypes.NpgsqlDbType.Date)
            param.Value = Now
            paramList.Add(param)
            ' The time is bound separately as a TimeSpan from Now.TimeOfDay and fills blo_time
            ' next to the date-only blo_datum.
            param = New NpgsqlParameter("BLO_Time", NpgsqlTypes.NpgsqlDbType.Time)
            param.Value = Now.TimeOfDay
            paramList.Add(param)

            _ExecQuery.ExecQuery(tmp, paramList, 0)
        ElseIf (m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild) Then
            ' Only one borrower column is filled. An empty LeihLehrerID sends the row to
            ' blo_sch_id; otherwise the teacher id goes to blo_leh_id.
            If Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString) = "" Then

                ' This statement omits the id column, leaving it to the database. Date and time
                ' are quoted culture-dependent strings, with the precision of the culture's short
                ' time pattern.
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_sch_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" &
                            BLO_BU_INDI_ID & "','" & QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & QuoteEscape(Trim(dtalt.Rows(0).Item("LeihSchuelerID").ToString)) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"

            Else
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_leh_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & BLO_BU_INDI_ID &
                    "','" & QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & QuoteEscape(Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString)) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            End If

            _ExecQuery.ExecQuery(tmp, 0)
        ElseIf (m_HostAnwendung = helper.HostProgramm.Atlantis) Then
            If Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString) = "" Then

                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_sch_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" &
                            BLO_BU_INDI_ID & "','" & QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & QuoteEscape(Trim(dtalt.Rows(0).Item("LeihSchuelerID").ToString)) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"

            Else
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_leh_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & BLO_BU_INDI_ID &
                    "','" & QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & QuoteEscape(Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString)) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            End If

            _ExecQuery.ExecQuery(tmp, 0)
        Else
            ' When the host is not handled, nothing is written, yet the old state is still
            ' returned below.
            EM.ErrorHandling(New Exception, "not implemented error#642234")
        End If
        ' An empty string comes only from the early return for a missing copy. Otherwise the Char
        ' becomes a one-character string.
        Return ZustandAlt
    End Function

    ''' <summary>
    ''' Like the ByRef overload, the copy's row supplies the BuchID and the old state. The logged
    ''' person, however, is personenid. The stored LeihLehrerID only decides whether that id lands
    ''' in the student or the teacher column. BLO_ZUSTAND_NEU is ByVal here, so the "A" substitution
    ''' stays local.
    ''' </summary>
    Function insertDB_BU_LOG_BU_INDI(ByVal BLO_BU_INDI_ID As String, ByVal BLO_ZUSTAND_NEU As Char, ByVal Vorgang As InventoryBibliothek.VorgangLMVergabe, ByVal personenid As String) As String
        ' select bli.ZUSTAND from bu_indi bli where bli.id='BLO_BU_INDI_ID
        Dim tmp As String = ""
        BLO_BU_INDI_ID = Replace(BLO_BU_INDI_ID, "'", "''")
        ' personenid is escaped once here and only trimmed at its uses below, so its quotes are
        ' not doubled a second time.
        personenid = Replace(personenid, "'", "''")
        tmp = "Select zustand,buchid,LeihSchuelerID,LeihLehrerID from Bu_INDI where id = '" & BLO_BU_INDI_ID & "'"
        Dim dtalt As DataTable = _ExecQuery.ExecQueryDTAdapter(tmp, 0)
        ' A copy that is not stored has nothing to log.
        If dtalt.Rows.Count = 0 Then Return ""
        Dim ZustandAlt As Char
        ZustandAlt = Trim(dtalt.Rows(0).Item("Zustand").ToString)
        If BLO_ZUSTAND_NEU = "A" Then
            BLO_ZUSTAND_NEU = ZustandAlt
        End If

        If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
            If Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString) = "" Then
                ' The "','" & "','" pair places an empty literal in the teacher slot. For example,
                ' student 17 yields ...,'17','','<Vorgang>',... in positional order.
                tmp = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" &
                BLO_BU_INDI_ID & "','" & QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & Trim(personenid) & "','" & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "',:BLO_Date,:BLO_Time)"
            Else
                ' Mirror of the student case: the empty literal fills the student slot, and
                ' personenid goes to the teacher slot.
                tmp = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" &
                BLO_BU_INDI_ID & "','" & QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & "','" & Trim(personenid) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "',:BLO_Date,:BLO_Time)"
            End If
            Dim paramList As New List(Of NpgsqlParameter)
            Dim param As NpgsqlParameter
            param = New NpgsqlParameter("BLO_Date", NpgsqlTypes.NpgsqlDbType.Date)
            param.Value = Now
            paramList.Add(param)
            param = New NpgsqlParameter("BLO_Time", NpgsqlTypes.NpgsqlDbType.Time)
            param.Value = Now.TimeOfDay
            paramList.Add(param)

            _ExecQuery.ExecQuery(tmp, paramList, 0)

        ElseIf (m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild) Then
            If Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString) = "" Then
                ' Schüler
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_sch_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & BLO_BU_INDI_ID & "','" &
                        QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & Trim(personenid) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            Else
                ' Lehrer
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_leh_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & BLO_BU_INDI_ID & "','" &
                    QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & Trim(personenid) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            End If
            _ExecQuery.ExecQuery(tmp, 0)

        ElseIf (m_HostAnwendung = helper.HostProgramm.Atlantis) Then
            If Trim(dtalt.Rows(0).Item("LeihLehrerID").ToString) = "" Then
                ' Schüler
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_sch_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & BLO_BU_INDI_ID & "','" &
                        QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & Trim(personenid) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            Else
                ' Lehrer
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id, blo_leh_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & BLO_BU_INDI_ID & "','" &
                    QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString) & "','" & Trim(personenid) & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            End If
            _ExecQuery.ExecQuery(tmp, 0)

        Else
            EM.ErrorHandling(New Exception, "not implemented error#642234")
        End If
        Return ZustandAlt
    End Function

    ''' <summary>
    ''' Re-inserts an existing log row under its own bu_log_id instead of a new sequence value. A
    ''' row whose bu_log_id is blank or whitespace is skipped without any message.
    ''' </summary>
    Sub insertDB_BU_LOG_BU_INDI(ByVal tmp As DataRow)

        ' CLng parses the trimmed id, so a non-numeric bu_log_id throws here rather than reaching
        ' the SQL text.
        If Trim(tmp("bu_log_id").ToString) <> String.Empty Then
            ' ID vorhanden
            Dim sql As String = "INSERT INTO BU_LOG VALUES(" &
                CLng(Trim(tmp("bu_log_id").ToString)).ToString & ",'" &
                QuoteEscape(tmp("blo_bu_indi_id").ToString) & "','" &
                QuoteEscape(tmp("blo_bu_besta_id").ToString) & "','" &
                QuoteEscape(Trim(tmp("blo_sch_id").ToString)) & "','" &
                QuoteEscape(Trim(tmp("blo_leh_id").ToString)) & "','" &
                QuoteEscape(tmp("blo_vorgang").ToString) & "','" &
                QuoteEscape(tmp("blo_zustand_alt").ToString) & "','" &
                QuoteEscape(tmp("blo_zustand_neu").ToString) & "','" &
                CDate(tmp("blo_datum")).ToShortDateString & "','" &
                CDate(tmp("blo_time")).ToShortTimeString & "')"

            ' For SVP and ASV, the literal-date statement built above is replaced by one that
            ' binds date and time as parameters. The other hosts run the literal version.
            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then

                Dim paramList As New List(Of NpgsqlParameter)
                Dim param As NpgsqlParameter
                sql = "INSERT INTO BU_LOG VALUES(" &
                CLng(Trim(tmp("bu_log_id").ToString)).ToString & ",'" &
                QuoteEscape(tmp("blo_bu_indi_id").ToString) & "','" &
                QuoteEscape(tmp("blo_bu_besta_id").ToString) & "','" &
                QuoteEscape(Trim(tmp("blo_sch_id").ToString)) & "','" &
                QuoteEscape(Trim(tmp("blo_leh_id").ToString)) & "','" &
                QuoteEscape(tmp("blo_vorgang").ToString) & "','" &
                QuoteEscape(tmp("blo_zustand_alt").ToString) & "','" &
                QuoteEscape(tmp("blo_zustand_neu").ToString) & "',:BLO_Date,:BLO_Time)"

                param = New NpgsqlParameter("BLO_Date", NpgsqlTypes.NpgsqlDbType.Date)
                param.Value = CDate(tmp("blo_datum"))
                paramList.Add(param)
                param = New NpgsqlParameter("BLO_Time", NpgsqlTypes.NpgsqlDbType.Time)
                ' Only the time of day is taken from blo_time. For example, a stored value of
                ' 30.12.1899 14:05 becomes 14:05:00 and its date part is ignored.
                Dim Time1 As DateTime = CDate(tmp("blo_time"))
                Dim ts As TimeSpan
                ts = Time1.TimeOfDay
                param.Value = ts
                paramList.Add(param)

                _ExecQuery.ExecQuery(sql, paramList, 0)

            ElseIf (m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild) Then
                ' Standalone, SPlan and Schild run the same text as Atlantis, with
                ' culture-formatted date and time literals.
                _ExecQuery.ExecQuery(sql, 0)
            ElseIf (m_HostAnwendung = helper.HostProgramm.Atlantis) Then
                _ExecQuery.ExecQuery(sql, 0)
            Else
                EM.ErrorHandling(New Exception, "not implemented error#642234")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets an SVP or ASV sequence to one above the largest value in a counter column, e.g. stored
    ''' ids 3, 7 and 5 restart it at 8, and an empty table restarts it at 1. Other hosts do nothing.
    ''' All three names are pasted into the SQL unquoted, so they must be valid identifiers.
    ''' </summary>
    Sub RefreshNextValSVP(ByVal SequenceName As String, ByVal Tablename As String, ByVal counterField As String)
        Try
            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then

                ' Every row is read and scanned in code for the maximum. The ORDER BY does not
                ' affect the result.
                Dim tmp As String = "SELECT  (" & counterField & ") FROM " & Tablename & " order by " & counterField
                Dim dt = _ExecQuery.ExecQueryDTAdapter(tmp, 0)

                Dim max As Double
                max = 0
                For Each dr As DataRow In dt.Rows
                    ' A NULL counter value makes CDbl throw. The Catch then reports it, and the
                    ' sequence is left unchanged.
                    If CDbl(dr(counterField)) > max Then max = CDbl(dr(counterField))
                Next
                max = max + 1
                tmp = "ALTER SEQUENCE " & SequenceName & " RESTART WITH " & max.ToString & ";"
                _ExecQuery.ExecQuery(tmp, 0)
            End If
        Catch ex As Exception
            ' Failures are reported through EM and not rethrown, so the caller continues as if the
            ' sequence had been reset.
            EM.ErrorHandling(ex, "RefreshNextValSVP: Die Sequenz konnte nicht initialisiert werden.")
        End Try
    End Sub

    ''' <summary>
    ''' Logs a change for an explicitly given person. m_isSchueler, not the stored borrower columns,
    ''' picks the student or teacher slot. Unlike the other overloads, a copy missing from BU_INDI
    ''' is still logged, with states "U" and BuchID "-". Every path that reaches the end returns 1.
    ''' </summary>
    Public Function insertDB_BU_LOG_BU_INDI(ByVal BLO_BU_INDI_ID As String, ByVal BLO_ZUSTAND_NEU As Char, ByVal PersonenID As String, ByVal Vorgang As InventoryBibliothek.VorgangLMVergabe, m_isSchueler As Boolean) As Integer
        PersonenID = Trim(PersonenID)
        ' The id is trimmed before escaping, so blanks around it never reach the stored value.
        PersonenID = PersonenID.Replace("'", "''")
        BLO_BU_INDI_ID = Replace(BLO_BU_INDI_ID, "'", "''")
        Dim tmp As String = ""
        ' Check that the book exists
        Dim dtalt As DataTable
        Dim ZustandAlt As Char
        Dim buchid As String
        tmp = "Select * from Bu_INDI where id = '" & BLO_BU_INDI_ID & "'"
        dtalt = _ExecQuery.ExecQueryDTAdapter(tmp, 0)
        If dtalt.Rows.Count > 0 Then
            ' Buch vorhanden
            ZustandAlt = Trim(dtalt.Rows(0).Item("Zustand").ToString)
            ' buchid is escaped once here and is concatenated without further escaping in every
            ' branch below.
            buchid = QuoteEscape(dtalt.Rows(0).Item("BuchID").ToString)
            If BLO_ZUSTAND_NEU = "A" Then
                BLO_ZUSTAND_NEU = ZustandAlt
            End If
        Else
            ' neu: bei Kommissionierung - nicht richtig
            ZustandAlt = "U"
            ' For a missing copy, the caller's new state is overridden, so both logged states are
            ' "U".
            BLO_ZUSTAND_NEU = "U"
            buchid = "-"
        End If
        ' Check if ZustandAlt = leer
        If ZustandAlt = " " Or ZustandAlt = "" Then ZustandAlt = "U"

        If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
            Dim paramList As New List(Of NpgsqlParameter)
            Dim param As NpgsqlParameter
            ' Both branches bind the same date and time. They differ only in which positional slot
            ' receives PersonenID and which gets the empty literal.
            If m_isSchueler Then
                tmp = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" &
                BLO_BU_INDI_ID & "','" & buchid & "','" & PersonenID.ToString & "','" & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "',:BLO_Date,:BLO_Time)"
                param = New NpgsqlParameter("BLO_Date", NpgsqlTypes.NpgsqlDbType.Date)
                param.Value = Now
                paramList.Add(param)
                param = New NpgsqlParameter("BLO_Time", NpgsqlTypes.NpgsqlDbType.Time)
                param.Value = Now.TimeOfDay
                paramList.Add(param)
            Else
                tmp = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" &
                BLO_BU_INDI_ID & "','" & buchid & "','" & "','" & PersonenID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "',:BLO_Date,:BLO_Time)"
                param = New NpgsqlParameter("BLO_Date", NpgsqlTypes.NpgsqlDbType.Date)
                param.Value = Now
                paramList.Add(param)
                param = New NpgsqlParameter("BLO_Time", NpgsqlTypes.NpgsqlDbType.Time)
                param.Value = Now.TimeOfDay
                paramList.Add(param)
            End If
            _ExecQuery.ExecQuery(tmp, paramList, 0)
        ElseIf (m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild) Then
            If m_isSchueler Then
                tmp = "INSERT INTO BU_LOG( blo_bu_indi_id, blo_bu_besta_id, blo_sch_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" &
                BLO_BU_INDI_ID & "','" & buchid & "','" & PersonenID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            Else
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id,  blo_leh_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" &
                BLO_BU_INDI_ID & "','" & buchid & "','" & PersonenID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            End If
            _ExecQuery.ExecQuery(tmp, 0)
        ElseIf (m_HostAnwendung = helper.HostProgramm.Atlantis) Then
            If m_isSchueler Then
                tmp = "INSERT INTO BU_LOG( blo_bu_indi_id, blo_bu_besta_id, blo_sch_id,  blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" &
                BLO_BU_INDI_ID & "','" & buchid & "','" & PersonenID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            Else
                tmp = "INSERT INTO BU_LOG ( blo_bu_indi_id, blo_bu_besta_id,  blo_leh_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" &
                BLO_BU_INDI_ID & "','" & buchid & "','" & PersonenID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & ZustandAlt & "','" & BLO_ZUSTAND_NEU & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            End If
            _ExecQuery.ExecQuery(tmp, 0)

        Else
            ' With an unhandled host, nothing is logged and the function still falls through to
            ' Return 1.
            EM.ErrorHandling(New Exception, "not implemented error#24232")
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. D'Arc
    ''' becomes D''Arc. Applying it twice would double the quotes again, so callers escape each
    ''' value exactly once.
    ''' </summary>
    Private Shared Function QuoteEscape(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class
