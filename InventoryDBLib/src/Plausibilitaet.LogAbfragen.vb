' Reads the book log table bu_log, joined to the stock table bu_besta, for one student, one
' teacher, one stock title or one single copy, either for all time or for today only, and returns
' the rows as a DataTable. Each public method picks its SQL by m_HostAnwendung: SVP and ASV bind
' the id through an Npgsql named parameter built by BuLogIdParameter, while Standalone, SPlan,
' Schild and Atlantis splice the id into the text as a quoted literal with single quotes doubled.
' Most methods then copy the result and overwrite blo_vorgang, blo_zustand_alt and blo_zustand_neu
' in the copy with the values returned by helper.hlpEnumVorgangCharItem and GetZustandLM; two hand
' the raw table to MakeBULog_speaking instead. Errors are caught, passed to EM.ErrorHandlingSilent
' and answered with Nothing, except in getDBLogSchuelerHeute, which has no Try.
Imports InventoryBibliothek
Imports combit.ListLabel28
Imports Npgsql
Imports NpgsqlTypes

Partial Public Class Plausibilitaet
    ''' <summary>
    ''' Returns every log entry of one student, highest bu_log_id first, with title, ISBN and
    ''' authors from bu_besta. The LEFT OUTER JOIN keeps entries whose blo_bu_besta_id has no stock
    ''' row, leaving those book columns as DBNull. The result goes through MakeBULog_speaking rather
    ''' than through the copy-and-translate loop the other readers use.
    ''' </summary>
    Public Function getDB_BU_LOG_schueler(schid As String) As DataTable
        Try
            ' Doubling each single quote keeps the id inside the SQL literal on the non-Postgres
            ' hosts, so ab'c becomes 'ab''c'. The SVP/ASV branch does not use this value and binds
            ' the raw schid instead.
            Dim schidText As String = Replace(schid, "'", "''")
            Dim sql As String = ""

            ' SVP and ASV use the :blo_sch_id placeholder. The name later given to
            ' BuLogIdParameter must equal it without the colon, or the query has an unbound
            ' placeholder.
            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
                sql = "SELECT  bu_log.blo_datum,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.isbnnr,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id, bu_log.blo_bu_indi_id" &
                    " FROM bu_log bu_log " &
                    "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                     "WHERE	(bu_log.blo_sch_id = :blo_sch_id) order by bu_log.bu_log_id desc"
            ElseIf (m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild) Then
                ' The Standalone/SPlan/Schild text and the Atlantis text below differ only in
                ' whitespace, so a change to the column list or the filter has to be made in both.
                sql = "SELECT bu_log.blo_datum,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.isbnnr,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id, bu_log.blo_bu_indi_id" &
                    " FROM bu_log bu_log " &
                    "LEFT OUTER JOIN bu_besta bu_besta " &
                    "	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                    "WHERE	(bu_log.blo_sch_id = '" & schidText & "') order by bu_log.bu_log_id desc"
            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                sql = "SELECT  bu_log.blo_datum,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.isbnnr,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id, bu_log.blo_bu_indi_id" &
                    " FROM bu_log bu_log " &
                    "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                     "WHERE	(bu_log.blo_sch_id = '" & schidText & "') order by bu_log.bu_log_id desc"
            Else
                ' An unlisted host is reported through EM.ErrorHandling, but the method does not
                ' leave here; sql stays empty and execution continues to the query call below.
                EM.ErrorHandling(New Exception, "not implemented error#7378408")
            End If


            Dim dt As DataTable
            ' The host test is repeated because only the SVP/ASV text contains a placeholder, so
            ' only that branch may pass a parameter list.
            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
                dt = _ExecQuery.ExecQueryDTAdapter(sql, BuLogIdParameter("blo_sch_id", schid), 0)
            Else
                dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            End If

            Return MakeBULog_speaking(dt)
        Catch ex As Exception
            ' A new exception carrying the original message is logged, and the method falls
            ' through to return Nothing.
            EM.ErrorHandlingSilent(New Exception, "getDB_BU_LOG_schueler" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Teacher counterpart of getDB_BU_LOG_schueler, filtering on blo_leh_id. One SQL text serves
    ''' every host; only the filter operand differs.
    ''' </summary>
    Public Function getDB_BU_LOG_lehrer(lehid As String) As DataTable
        Try
            Dim isPostgres As Boolean = (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV)
            ' SVP/ASV get the placeholder :blo_leh_id, and every other host gets the quoted,
            ' quote-doubled id, so x'y gives 'x''y'. There is no error branch here, so an unlisted
            ' host also takes the literal path.
            Dim lehidFilter As String = If(isPostgres, ":blo_leh_id", "'" & Replace(lehid, "'", "''") & "'")
            Dim sql As String = "SELECT	bu_log.blo_datum,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.isbnnr,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_leh_id, bu_log.blo_bu_indi_id " &
                                "FROM bu_log bu_log " &
                                "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                                "WHERE	(bu_log.blo_leh_id = " & lehidFilter & ") order by bu_log.bu_log_id desc"
            Dim dt As DataTable
            If isPostgres Then
                dt = _ExecQuery.ExecQueryDTAdapter(sql, BuLogIdParameter("blo_leh_id", lehid), 0)
            Else
                dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            End If
            ' The loop reads codes from dt and writes the translations into the copy dt2, so each
            ' source value stays intact while it is read. Copy keeps the row order, so index x in
            ' dt2 is always the row dr of dt. The copy also keeps the original column types, so
            ' each helper result must be storable in its column.
            Dim dt2 = dt.Copy
            Dim x As Integer = 0
            For Each dr As DataRow In dt.Rows
                dt2.Rows(x)("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr("blo_vorgang").ToString())
                dt2.Rows(x)("blo_zustand_alt") = GetZustandLM(dr("blo_zustand_alt").ToString())
                dt2.Rows(x)("blo_zustand_neu") = GetZustandLM(dr("blo_zustand_neu").ToString())
                x = x + 1
            Next
            Return dt2
        Catch ex As Exception
            EM.ErrorHandlingSilent(New Exception, "getDB_BU_LOG_lehrer" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every log entry of one stock title (buchid) with all its bu_besta columns. The INNER
    ''' JOIN gives an empty table when the title has no log rows. There is no ORDER BY, so the row
    ''' order is whatever the database returns.
    ''' </summary>
    Public Function getDB_BU_LOG_LMDruck(bestaid As String) As DataTable
        Try
            Dim bestaidText As String = Replace(bestaid, "'", "''")
            Dim sql As String = ""
            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
                ' Only this SVP/ASV column list contains bu_besta.schuelerekpreis, while the
                ' Standalone/SPlan/Schild and Atlantis lists omit it, so code reading this table
                ' sees a different column set depending on the host.
                sql = "SELECT bu_besta.buchid,bu_besta.isbnnr,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.verlagsbestnr," _
                    & "bu_besta.fach,bu_besta.auflage,bu_besta.jahrgang,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_besta.schulartkz,bu_besta.anzahl," _
                    & "bu_log.bu_log_id,bu_log.blo_bu_indi_id,bu_log.blo_bu_besta_id,bu_log.blo_sch_id,bu_log.blo_leh_id,bu_log.blo_vorgang,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu,bu_log.blo_datum,bu_log.blo_time " &
                    "FROM bu_besta bu_besta INNER JOIN bu_log bu_log ON bu_besta.buchid = bu_log.blo_bu_besta_id WHERE (bu_besta.buchid = :buchid)"
            ElseIf (m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild) Then
                ' The nested parentheses and trailing semicolon are plain literal text. The
                ' Atlantis branch uses the identical string.
                sql = "SELECT bu_besta.buchid, bu_besta.isbnnr, bu_besta.buchtitel1, bu_besta.buchtitel2, bu_besta.autoren, bu_besta.herausgeber, bu_besta.verlagsbestnr, bu_besta.fach, bu_besta.auflage, bu_besta.jahrgang, bu_besta.listenpreis, bu_besta.schulekpreis, bu_besta.schulartkz, bu_besta.anzahl, bu_log.bu_log_id, bu_log.blo_bu_indi_id, bu_log.blo_bu_besta_id, bu_log.blo_sch_id, bu_log.blo_leh_id, bu_log.blo_vorgang, bu_log.blo_zustand_alt, bu_log.blo_zustand_neu, bu_log.blo_datum, bu_log.blo_time " &
                    "FROM bu_besta INNER JOIN bu_log ON bu_besta.buchid = bu_log.blo_bu_besta_id WHERE (((bu_besta.buchid)='" & bestaidText & "'));"
            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                    sql = "SELECT bu_besta.buchid, bu_besta.isbnnr, bu_besta.buchtitel1, bu_besta.buchtitel2, bu_besta.autoren, bu_besta.herausgeber, bu_besta.verlagsbestnr, bu_besta.fach, bu_besta.auflage, bu_besta.jahrgang, bu_besta.listenpreis, bu_besta.schulekpreis, bu_besta.schulartkz, bu_besta.anzahl, bu_log.bu_log_id, bu_log.blo_bu_indi_id, bu_log.blo_bu_besta_id, bu_log.blo_sch_id, bu_log.blo_leh_id, bu_log.blo_vorgang, bu_log.blo_zustand_alt, bu_log.blo_zustand_neu, bu_log.blo_datum, bu_log.blo_time " &
                    "FROM bu_besta INNER JOIN bu_log ON bu_besta.buchid = bu_log.blo_bu_besta_id WHERE (((bu_besta.buchid)='" & bestaidText & "'));"
            Else
                EM.ErrorHandling(New Exception, "not implemented error#6674")
            End If

            Dim dt As DataTable
            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
                ' The parameter name buchid must match the :buchid placeholder in the SVP/ASV
                ' text.
                dt = _ExecQuery.ExecQueryDTAdapter(sql, BuLogIdParameter("buchid", bestaid), 0)
            Else
                dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            End If

            Return MakeBULog_speaking(dt)
        Catch ex As Exception
            ' Unlike getDB_BU_LOG_schueler, the caught exception itself is handed on together with
            ' its message.
            EM.ErrorHandlingSilent(ex, "getDB_BU_LOG_LMDruck" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns only today's log entries of one student, latest date and time first, including the
    ''' student price column, with the code columns translated by the copy-and-translate loop.
    ''' </summary>
    Public Function getDB_BU_LOG_schuelerDruckAktuell(schid As String) As DataTable
        Try
            Dim schidText As String = Replace(schid, "'", "''")
            Dim sql As String = ""
            ' If no host branch assigns it, it stays Nothing, so the Copy below throws and the
            ' catch returns Nothing.
            Dim dtMakeZustaenderechtFromVorgang As DataTable = Nothing
            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
                sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id" &
                " FROM bu_log bu_log " &
                "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                 "WHERE	(bu_log.blo_sch_id = :blo_sch_id AND bu_log.blo_datum = :BLO_Date)  order by bu_log.blo_datum desc ,bu_log.blo_time desc"
                Dim p As New List(Of NpgsqlParameter)

                ' The parameter is typed Date, so only the calendar day of Now is sent and
                ' compared with blo_datum, not the time of day.
                Dim BlODate As New NpgsqlParameter("BLO_Date", NpgsqlTypes.NpgsqlDbType.Date)
                BlODate.Value = Now
                p.Add(BlODate)
                ' AddRange appends the single id parameter that BuLogIdParameter wraps in a list.
                ' The names BLO_Date and blo_sch_id must match the placeholders in the SQL text.
                p.AddRange(BuLogIdParameter("blo_sch_id", schid))


                dtMakeZustaenderechtFromVorgang = _ExecQuery.ExecQueryDTAdapter(sql, p, 0)
            Else

                If (m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.Schild) Then
                    sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id" &
                " FROM bu_log bu_log " &
                 "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                 "WHERE	(bu_log.blo_sch_id = '" & schidText & "' AND bu_log.blo_datum = #" & Now.Month & "/" & Now.Day & "/" & Now.Year & "#)  order by bu_log.blo_datum desc ,bu_log.blo_time desc"
                    dtMakeZustaenderechtFromVorgang = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                    sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id" &
                " FROM bu_log bu_log " &
                "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                 "WHERE	(bu_log.blo_sch_id = '" & schidText & "' AND bu_log.blo_datum = '" & Now.ToShortDateString & "')  order by bu_log.blo_datum desc ,bu_log.blo_time desc"
                    dtMakeZustaenderechtFromVorgang = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                Else
                    EM.ErrorHandling(New Exception, "not implemented error#45621244")
                End If
            End If


            ' The same copy-and-translate pass as in getDB_BU_LOG_lehrer: codes are read from the
            ' query result and their translations are written into the copy at the same row index.
            Dim dt = dtMakeZustaenderechtFromVorgang.Copy
            Dim x As Integer = 0
            For Each dr As DataRow In dtMakeZustaenderechtFromVorgang.Rows
                dt.Rows(x)("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr("blo_vorgang").ToString())
                dt.Rows(x)("blo_zustand_alt") = GetZustandLM(dr("blo_zustand_alt").ToString())
                dt.Rows(x)("blo_zustand_neu") = GetZustandLM(dr("blo_zustand_neu").ToString())
                x = x + 1
            Next

            Return dt
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "getDB_BU_LOG_schuelerDruckAktuell" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the full history of one single copy (blo_bu_indi_id), newest date and time first.
    ''' Both blo_sch_id and blo_leh_id are selected, so each entry carries either id.
    ''' </summary>
    Public Function getDB_BU_LOG_HistoryExemplar(indiid As String) As DataTable
        Try
            Dim indiidText As String = Replace(indiid, "'", "''")
            Dim sql As String = ""
            Dim dtMakeZustaenderechtFromVorgang As DataTable = Nothing
            If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
                ' The filter writes the column as BLO_BU_INDI_ID; PostgreSQL folds unquoted
                ' identifiers to lower case, so this matches blo_bu_indi_id.
                sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id , bu_log.blo_leh_id " & " FROM bu_log bu_log " &
                      "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                      "WHERE	(bu_log.BLO_BU_INDI_ID = :blo_bu_indi_id)  order by bu_log.blo_datum desc ,bu_log.blo_time desc"
                ' The list holds the single :blo_bu_indi_id parameter; unlike the daily queries,
                ' no date parameter is added.
                Dim p As List(Of NpgsqlParameter) = BuLogIdParameter("blo_bu_indi_id", indiid)


                dtMakeZustaenderechtFromVorgang = _ExecQuery.ExecQueryDTAdapter(sql, p, 0)
            ElseIf (m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.Schild) Then
                sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id, bu_log.blo_leh_id " & " FROM bu_log bu_log " &
                     "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                     "WHERE	(bu_log.BLO_BU_INDI_ID = '" + indiidText + "')  order by bu_log.blo_datum desc ,bu_log.blo_time desc"

                dtMakeZustaenderechtFromVorgang = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id, bu_log.blo_leh_id " & " FROM bu_log bu_log " &
                     "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                     "WHERE	(bu_log.BLO_BU_INDI_ID = '" + indiidText + "')  order by bu_log.blo_datum desc ,bu_log.blo_time desc"

                dtMakeZustaenderechtFromVorgang = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            Else
                EM.ErrorHandling(New Exception, "not implemented error#42341244")
            End If


            ' The translation loop runs only when a host branch has filled the table. Otherwise
            ' the Copy call throws and the catch below returns Nothing.
            Dim dt = dtMakeZustaenderechtFromVorgang.Copy
            Dim x As Integer = 0
            For Each dr As DataRow In dtMakeZustaenderechtFromVorgang.Rows
                dt.Rows(x)("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr("blo_vorgang").ToString())
                dt.Rows(x)("blo_zustand_alt") = GetZustandLM(dr("blo_zustand_alt").ToString())
                dt.Rows(x)("blo_zustand_neu") = GetZustandLM(dr("blo_zustand_neu").ToString())
                x = x + 1
            Next

            Return dt
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "getDB_BU_LOG_schuelerDruckAktuell" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns every log entry of one student, newest date and time first, with the code columns
    ''' translated. One SQL text serves every host, and only the filter operand changes.
    ''' </summary>
    Public Function getDB_BU_LOG_schuelerDruckGesamt(schid As String) As DataTable
        Try
            Dim isPostgres As Boolean = (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV)
            ' SVP/ASV get the :blo_sch_id placeholder, and every other host gets the quoted,
            ' quote-doubled id. With no error branch, an unlisted host also takes the literal
            ' path.
            Dim schidFilter As String = If(isPostgres, ":blo_sch_id", "'" & Replace(schid, "'", "''") & "'")
            Dim sql As String


            sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id" &
                " FROM bu_log bu_log " &
                 "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                 "WHERE	(bu_log.blo_sch_id = " & schidFilter & ")  order by bu_log.blo_datum desc ,bu_log.blo_time desc"

            Dim dt As DataTable
            If isPostgres Then
                dt = _ExecQuery.ExecQueryDTAdapter(sql, BuLogIdParameter("blo_sch_id", schid), 0)
            Else
                dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            End If
            ' The query result is kept unchanged, and the translated values go into dt2 at the
            ' matching row index.
            Dim dt2 = dt.Copy
            Dim x As Integer = 0
            For Each dr As DataRow In dt.Rows
                dt2.Rows(x)("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr("blo_vorgang").ToString())
                dt2.Rows(x)("blo_zustand_alt") = GetZustandLM(dr("blo_zustand_alt").ToString())
                dt2.Rows(x)("blo_zustand_neu") = GetZustandLM(dr("blo_zustand_neu").ToString())
                x = x + 1
            Next
            Return dt2
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "getDB_BU_LOG_schuelerDruckGesamt" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only today's log entries of one teacher, highest bu_log_id first. This differs from
    ''' the student daily read, which sorts by date and time. The code columns are translated inside
    ''' each branch.
    ''' </summary>
    Public Function getDB_BU_LOG_LehrerDruckAktuell(lehid As String) As DataTable
        Try
            Dim lehidText As String = Replace(lehid, "'", "''")
            Dim sql As String
            Dim dt As DataTable
            'Als Zustaender wurd e div.umgerechnet

            If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
                sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id" &
                    " FROM bu_log bu_log " &
                    " LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                     "WHERE	(bu_log.blo_leh_id = :blo_leh_id AND bu_log.blo_datum = :BLO_Date ) order by bu_log.bu_log_id desc"
                Dim p As New List(Of NpgsqlParameter)

                Dim BlODate As New NpgsqlParameter("BLO_Date", NpgsqlTypes.NpgsqlDbType.Date)
                ' As in the student version, the Date-typed parameter carries only the calendar
                ' day of Now.
                BlODate.Value = Now
                p.Add(BlODate)
                p.AddRange(BuLogIdParameter("blo_leh_id", lehid))

                ' dtA stays the untranslated source, and the translated values are written into
                ' its copy dt by row index.
                Dim dtA = _ExecQuery.ExecQueryDTAdapter(sql, p, 0)
                dt = dtA.Copy
                Dim x As Integer = 0
                For Each dr As DataRow In dtA.Rows
                    dt.Rows(x)("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr("blo_vorgang").ToString())
                    dt.Rows(x)("blo_zustand_alt") = GetZustandLM(dr("blo_zustand_alt").ToString())
                    dt.Rows(x)("blo_zustand_neu") = GetZustandLM(dr("blo_zustand_neu").ToString())
                    x = x + 1
                Next

            Else
                sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id" &
                " FROM bu_log bu_log " &
                "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid  " &
                 "WHERE	(bu_log.blo_leh_id = '" & lehidText & "' AND bu_log.blo_datum = " & If(m_HostAnwendung = helper.HostProgramm.Atlantis, "'" & Now.ToShortDateString & "'", "#" & Now.Month & "/" & Now.Day & "/" & Now.Year & "#") & ") order by bu_log.bu_log_id desc"
                Dim dtA = _ExecQuery.ExecQueryDTAdapter(sql, 0)
                dt = dtA.Copy
                Dim x As Integer = 0
                For Each dr As DataRow In dtA.Rows
                    dt.Rows(x)("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr("blo_vorgang").ToString())
                    dt.Rows(x)("blo_zustand_alt") = GetZustandLM(dr("blo_zustand_alt").ToString())
                    dt.Rows(x)("blo_zustand_neu") = GetZustandLM(dr("blo_zustand_neu").ToString())
                    x = x + 1
                Next

            End If

            Return dt
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "getDB_BU_LOG_LehrerDruckAktuell" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns every log entry of one teacher, highest bu_log_id first, with the code columns
    ''' translated. One SQL text serves every host.
    ''' </summary>
    Public Function getDB_BU_LOG_LehrerDruckGesamt(lehid As String) As DataTable
        Try
            Dim isPostgres As Boolean = (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV)
            ' SVP/ASV bind :blo_leh_id through BuLogIdParameter, and every other host gets the
            ' quoted id with single quotes doubled.
            Dim lehidFilter As String = If(isPostgres, ":blo_leh_id", "'" & Replace(lehid, "'", "''") & "'")
            Dim sql As String


            sql = "SELECT 	bu_log.blo_bu_besta_id,bu_log.blo_bu_indi_id,bu_log.blo_datum,bu_log.blo_time,bu_log.blo_vorgang,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.isbnnr,bu_besta.schuelerekpreis,bu_besta.autoren,bu_log.blo_zustand_alt,bu_log.blo_zustand_neu, bu_log.blo_sch_id " &
                   "FROM bu_log bu_log " &
                "LEFT OUTER JOIN bu_besta bu_besta 	ON bu_log.blo_bu_besta_id = bu_besta.buchid   " &
                "WHERE	(bu_log.blo_leh_id = " & lehidFilter & ") order by bu_log.bu_log_id desc"

            Dim dt As DataTable
            If isPostgres Then
                dt = _ExecQuery.ExecQueryDTAdapter(sql, BuLogIdParameter("blo_leh_id", lehid), 0)
            Else
                dt = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            End If
            Dim dt2 = dt.Copy
            Dim x As Integer = 0
            For Each dr As DataRow In dt.Rows
                dt2.Rows(x)("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr("blo_vorgang").ToString())
                dt2.Rows(x)("blo_zustand_alt") = GetZustandLM(dr("blo_zustand_alt").ToString())
                dt2.Rows(x)("blo_zustand_neu") = GetZustandLM(dr("blo_zustand_neu").ToString())
                x = x + 1
            Next
            Return dt2
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "getDB_BU_LOG_LehrerDruckGesamt" & vbNewLine & ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns today's raw bu_log rows of one student, all columns, latest blo_time first. No book
    ''' columns are joined and no codes are translated. Without a Try, database errors reach the
    ''' caller directly.
    ''' </summary>
    Public Function getDBLogSchuelerHeute(schid As String) As DataTable
        Dim schidText As String = Replace(schid, "'", "''")
        Dim sql As String = ""
        If (m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV) Then
            ' Both placeholders are bound below; blo_Datum is Date-typed, so only today's day is
            ' compared.
            sql = "select * from bu_log where blo_datum = :blo_Datum AND blo_sch_id = :blo_sch_id order by blo_time desc"
            Dim p As New List(Of NpgsqlParameter)


            Dim BlODatum As New NpgsqlParameter("blo_Datum", NpgsqlTypes.NpgsqlDbType.Date)
            BlODatum.Value = Now
            p.Add(BlODatum)
            p.AddRange(BuLogIdParameter("blo_sch_id", schid))

            Return _ExecQuery.ExecQueryDTAdapter(sql, p, 0)
        ElseIf (m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.Schild) Then
            ' For month 3 and day 5 the literal reads #3/5/ followed by the year and a closing #,
            ' and the id is quoted with single quotes doubled.
            sql = "select * from bu_log where blo_datum =#" & Now.Month & "/" & Now.Day & "/" & Now.Year & "# AND blo_sch_id ='" & schidText & "' order by blo_time desc"
            Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' The culture-dependent short date string is compared as a quoted literal, as in the
            ' other Atlantis daily queries.
            sql = "select * from bu_log where blo_datum ='" & Now.ToShortDateString & "' AND blo_sch_id ='" & schidText & "' order by blo_time desc"
            Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
        Else
            ' For an unlisted host the error is reported, and Nothing is returned explicitly.
            EM.ErrorHandling(New Exception, "not implemented error#687354")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Wraps one named Npgsql parameter in a list, so a caller can pass it directly or AddRange it
    ''' to a list that already holds a date parameter. A Nothing value is sent as String.Empty, not
    ''' as database NULL.
    ''' </summary>
    Private Shared Function BuLogIdParameter(name As String, value As String) As List(Of NpgsqlParameter)
        Dim p As New List(Of NpgsqlParameter)
        ' NpgsqlDbType.Unknown sends the value without a declared type, so PostgreSQL resolves its
        ' type from the column it is compared with. The same string id can thus be used for text
        ' or numeric id columns, provided the text converts.
        Dim id As New NpgsqlParameter(name, NpgsqlTypes.NpgsqlDbType.Unknown)
        id.Value = If(value, String.Empty)
        p.Add(id)
        Return p
    End Function

End Class
