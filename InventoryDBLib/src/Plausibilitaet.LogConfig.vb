' Records book state changes in BU_LOG, deletes log rows, reads loan rows shaped like log rows,
' maintains the bu_config settings table and finds overdue loans, all through the shared
' _ExecQuery helper. Each method builds SQL text as a string. Where the SQL dialect differs,
' m_HostAnwendung picks the branch: SVP and ASV use sequences, to_date and Npgsql parameters;
' Standalone, SPlan and Schild use # date literals and CDate; Atlantis uses CONVERT style 104.
' Text values are placed inside single-quoted literals with their quotes doubled, and numeric keys
' go through Long.Parse. Unhandled hosts and caught exceptions are reported through
' EM.ErrorHandling, and integer results report the outcome.
Option Strict Off
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Data
Imports System
Imports Npgsql
Imports System.Linq
Imports System.Collections.Generic
Imports NpgsqlTypes

Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Führt einen Vorgang welcher ein Buchstatus ändert aus. Der bisherige Status wird aus BU_INDI gelesen
    ''' und zusammen mit dem neuen Status in BU_LOG eingetragen.
    ''' </summary>
    ''' <param name="PERSONENID">Entweder die SchülerID oder LehrerID oder auch eine FremdPersonID. ID ist vom jeweiligen Host abhängig</param>
    ''' <returns>1: Eintrag in Log gemacht, 2: BU_INDI.ID ist leer/nicht gefunden. => Es wurde kein Eintrag in Log gemacht!</returns>
    Public Function insertDB_BU_LOG_BU_INDI(ByVal BLO_BU_BESTA_ID As String, _
                                        ByRef BLO_ZUSTAND_NEU As Char, _
                                        ByVal PERSONENID As String, _
                                        ByVal m_isPerson As Integer, _
                                        ByVal Vorgang As InventoryBibliothek.VorgangLMVergabe) _
                                      As Integer
        Dim m_dt As DataTable
        Dim m_strsql As String
        Dim BLO_ZUSTAND_ALT As Char
        Dim BU_INDI_ID As String

        ' Only the person id is trimmed. Both ids get single quotes doubled so they can sit inside
        ' the quoted SQL literals below.
        PERSONENID = Trim(PERSONENID)
        PERSONENID = Replace(PERSONENID, "'", "''")
        BLO_BU_BESTA_ID = Replace(BLO_BU_BESTA_ID, "'", "''")
        ' m_isPerson 2 looks up the copy by the lending teacher column. Every other value looks it
        ' up by leihschuelerid, which the code also uses for outside persons.
        If m_isPerson = 2 Then
            ''lehrer
            m_strsql = "Select * from Bu_INDI where Buchid = '" & BLO_BU_BESTA_ID & "' And leihlehrerid = '" & PERSONENID & "'"
        Else
            'Schueler, auch fremdperson
            m_strsql = "Select * from Bu_INDI where Buchid = '" & BLO_BU_BESTA_ID & "' And leihschuelerid = '" & PERSONENID & "'"
        End If

        ''Logdaten hinzufügen
        m_dt = _ExecQuery.ExecQueryDTAdapter(m_strsql, 0)
        BU_INDI_ID = ""
        ' Only the first matching BU_INDI row is used. With no match the method returns 2 before
        ' anything is written.
        If m_dt.Rows.Count > 0 Then
            'Buch gefunden
            ''Neuen Status eintragen, und Alt anfügen

            'neuer Zustand muess vom aussehen kommen!
            BLO_ZUSTAND_ALT = Trim(m_dt.Rows(0).Item("Zustand").ToString)
            ' 'A' means keep the current state, so the new state becomes the old one. Because the
            ' parameter is ByRef, the caller's variable receives it too. Example: Zustand '3 '
            ' trims to '3', so the log gets alt 3 and neu 3, and the caller's 'A' becomes '3'.
            If BLO_ZUSTAND_NEU = "A" Then BLO_ZUSTAND_NEU = BLO_ZUSTAND_ALT
            ' The BU_INDI id is read from the same first row and links the log entry to that copy.
            BU_INDI_ID = Trim(m_dt.Rows(0).Item("id").ToString)
        Else
            'kein Ergebnis => kein Log!
            Return 2
        End If

        ' Quotes are doubled again for the values read back from the row, since they also end up
        ' inside string literals.
        Dim m_indiId As String = Replace(BU_INDI_ID, "'", "''")
        Dim m_zustandAlt As String = Replace(CStr(BLO_ZUSTAND_ALT), "'", "''")
        Dim m_zustandNeu As String = Replace(CStr(BLO_ZUSTAND_NEU), "'", "''")

        ''wann welches Buch aktion => ins Log einfügen
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            'Achtung in Java sind Konstanten/Enums Großgeschrieben!!
            If m_isPerson = 2 Then
                ' This is a positional insert: the values follow BU_LOG's column order of sequence
                ' id, copy id, book id, student id, teacher id, action, old state, new state, date
                ' and time. For a teacher the student slot is '' and the id fills the teacher
                ' slot.
                m_strsql = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" & m_indiId & "','" & BLO_BU_BESTA_ID & "','','" & PERSONENID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "',:BLO_Date,:BLO_Time)"
            ElseIf m_isPerson = 1 Then
                ' Types 1, 3 and 4 put the id in the student slot and leave the teacher slot
                ' empty. Any other m_isPerson value builds no INSERT in this branch.
                m_strsql = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "',:BLO_Date,:BLO_Time)"
            ElseIf m_isPerson = 3 Or m_isPerson = 4 Then
                m_strsql = "INSERT INTO BU_LOG VALUES(nextval('IDBU_LOG_seq'),'" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "',:BLO_Date,:BLO_Time)"
            End If


            ' Date and time are bound as Npgsql parameters instead of being written into the text;
            ' their names match the :BLO_Date and :BLO_Time placeholders in the INSERT.
            Dim m_params As New List(Of NpgsqlParameter)
            Dim p As NpgsqlParameter

            ' The Date type keeps only the date part of Now; the Time type takes its time of day.
            p = New NpgsqlParameter("BLO_Date", NpgsqlDbType.Date)
            p.Value = Now
            m_params.Add(p)

            p = New NpgsqlParameter("BLO_Time", NpgsqlDbType.Time)
            p.Value = Now.TimeOfDay
            m_params.Add(p)

            ' This uses the ExecQuery overload that takes the parameter list; the branches below
            ' call the overload without it.
            _ExecQuery.ExecQuery(m_strsql, m_params, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then

            If m_isPerson = 2 Then
                ' Columns are named here: blo_leh_id for teachers and blo_sch_id for the others,
                ' and no key value is given. The date is built month/day/year between # signs, so
                ' it does not follow the machine's date format, while the time is the
                ' culture-dependent short time string.
                m_strsql = "INSERT INTO BU_LOG (blo_bu_indi_id,  blo_bu_besta_id, blo_leh_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "',#" & Now.Month & "/" & Now.Day & "/" & Now.Year & "#,'" & Now.ToShortTimeString & "')"
            ElseIf m_isPerson = 1 Then
                m_strsql = "INSERT INTO BU_LOG (blo_bu_indi_id,  blo_bu_besta_id, blo_sch_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "',#" & Now.Month & "/" & Now.Day & "/" & Now.Year & "#,'" & Now.ToShortTimeString & "')"
            ElseIf m_isPerson = 3 Or m_isPerson = 4 Then
                m_strsql = "INSERT INTO BU_LOG (blo_bu_indi_id,  blo_bu_besta_id, blo_sch_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "',#" & Now.Month & "/" & Now.Day & "/" & Now.Year & "#,'" & Now.ToShortTimeString & "')"
            End If

            ' ExecQuery's return value is not read, so the result of the insert does not affect
            ' the return code.
            _ExecQuery.ExecQuery(m_strsql, 0)

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then

            If m_isPerson = 2 Then
                ' These are the same columns as above, but date and time are both quoted strings
                ' in the current culture's short format, so the stored text depends on that
                ' culture.
                m_strsql = "INSERT INTO BU_LOG (blo_bu_indi_id,  blo_bu_besta_id, blo_leh_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            ElseIf m_isPerson = 1 Then
                m_strsql = "INSERT INTO BU_LOG (blo_bu_indi_id,  blo_bu_besta_id, blo_sch_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            ElseIf m_isPerson = 3 Or m_isPerson = 4 Then
                m_strsql = "INSERT INTO BU_LOG (blo_bu_indi_id,  blo_bu_besta_id, blo_sch_id, blo_vorgang, blo_zustand_alt, blo_zustand_neu, blo_datum, blo_time ) VALUES('" & m_indiId & "','" & BLO_BU_BESTA_ID & "','" & PERSONENID & "','" & helper.hlpEnumVorgang(Vorgang) & "','" & m_zustandAlt & "','" & m_zustandNeu & "','" & Now.ToShortDateString & "','" & Now.ToShortTimeString & "')"
            End If
            _ExecQuery.ExecQuery(m_strsql, 0)
        Else
            ' Any other host is only reported and gets no INSERT; execution still reaches Return
            ' 1.
            EM.ErrorHandling(New Exception, "not implemented error#76432")

        End If

        ' 1 means the copy was found in BU_INDI. It is returned whatever the INSERT did.
        Return 1

    End Function

    ''' <summary>
    ''' Deletes one log row by its numeric id and returns 1 on success and 0 after a reported
    ''' exception. Long.Parse with the invariant culture accepts only an integer (surrounding spaces
    ''' are allowed), so '42' gives '... where BU_LOG_ID = 42' while '4a' throws.
    ''' </summary>
    Public Function deleteDB_BU_LOG(ByVal BU_LOG_ID As String) As Integer
        Dim m_strSQL, m_ErrMsg As String
        Try
            m_strSQL = "Delete from bu_LOG where BU_LOG_ID = " & Long.Parse(BU_LOG_ID, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
            _ExecQuery.ExecQuery(m_strSQL, 0)
        Catch ex As Exception
            m_ErrMsg = ex.Message

            ' If parsing failed, m_strSQL is still Nothing and concatenates as empty, so the
            ' report then holds only the exception message.
            EM.ErrorHandling(ex, m_strSQL & vbCrLf & m_ErrMsg)
            Return 0
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Removes every BU_LOG row with no condition. It returns 1 on success and 0 after a reported
    ''' exception.
    ''' </summary>
    Public Function deleteDB_BU_LOGAllData() As Integer
        Dim m_strSQL, m_ErrMsg As String
        m_strSQL = "Delete from bu_LOG  "
        Try
            _ExecQuery.ExecQuery(m_strSQL, 0)
        Catch ex As Exception
            m_ErrMsg = ex.Message

            EM.ErrorHandling(ex, m_strSQL)
            Return 0
        End Try
        Return 1
    End Function
    ''' <summary>
    ''' Builds a log-shaped table from current loans: BU_INDI columns are renamed to BU_LOG column
    ''' names so callers can read the result like log rows. Both state columns carry the present
    ''' Zustand, and bu_log_id and blo_bu_indi_id both carry the BU_INDI id.
    ''' </summary>
    Public Function getDB_BUlogInfoVIABU_INDI(ByVal Schid As String) As DataTable
        Dim m_dt As DataTable
        Dim m_strsql As String
        m_strsql = "Select id as bu_log_id,zustand as blo_zustand_alt,zustand as blo_zustand_neu, buchid as blo_bu_besta_id ,id as blo_bu_indi_id from BU_INDI WHERE LeihSchuelerId = '" & Replace(Trim(Schid), "'", "''") & "'"

        m_dt = _ExecQuery.ExecQueryDTAdapter(m_strsql, 0)


        Return m_dt
    End Function
    ''' <summary>
    ''' Teacher counterpart of the method above, filtered on LeihLehrerId. The id is trimmed and its
    ''' quotes doubled the same way.
    ''' </summary>
    Public Function getDB_BUlogInfoVIABU_INDI_Lehrer(ByVal LEHid As String) As DataTable
        Dim m_dt As DataTable
        Dim m_strsql As String
        m_strsql = "Select id as bu_log_id,zustand as blo_zustand_alt,zustand as blo_zustand_neu, buchid as blo_bu_besta_id ,id as blo_bu_indi_id from BU_INDI WHERE LeihLehrerId = '" & Replace(Trim(LEHid), "'", "''") & "'"

        m_dt = _ExecQuery.ExecQueryDTAdapter(m_strsql, 0)


        Return m_dt
    End Function
    ''' <summary>
    ''' Returns every bu_config row ordered by config_id. The SQL is the same for every host.
    ''' </summary>
    Public Function GetAllBu_config() As DataTable
        Dim strSQL As String = ""

        strSQL = "SELECT * from bu_config order by config_id"

        Return _ExecQuery.ExecQueryDTAdapter(strSQL, 0)

    End Function
    ''' <summary>
    ''' Overwrites all settings columns of the bu_config row given by bu_configID and returns the
    ''' value ExecQuery returns.
    ''' </summary>
    Public Function UpdateBu_config(ByVal bu_configID As String, ByVal id As String, ByVal ODBC As String, ByVal individuelleBuecher As String, ByVal LostBooks As String, _
    ByVal Lizenz As String, ByVal MSM1 As String, ByVal MSM2 As String, ByVal MSM3 As String, ByVal MSM4 As String, _
    ByVal MSaktiv1 As String, ByVal MSaktiv2 As String, ByVal MSaktiv3 As String, ByVal MSaktiv4 As String, _
    ByVal PfadDListe As String, ByVal PfadBilderSchueler As String, ByVal PfadBilderLernmittel As String, ByVal PfadSoundOK As String, _
    ByVal PfadSoundErr As String, ByVal schulname As String, ByVal schstr As String, ByVal schplz As String, ByVal schort As String, _
    ByVal schtel As String, ByVal schfax As String, ByVal schmail As String) As Integer
        Dim m_strSQL As String
        m_strSQL = ""

        ' SVP and ASV use unqualified column names and compare config_id as a quoted string.
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            m_strSQL = "UPDATE bu_config  SET id = '" & _
                Replace(id, "'", "''") & "', ODBC = '" & Replace(ODBC, "'", "''") & "', individuelleBuecher = '" & _
                Replace(individuelleBuecher, "'", "''") & "', LostBooks = '" & Replace(LostBooks, "'", "''") & "', Lizenz = '" & Replace(Lizenz, "'", "''") & _
                "', MSM1 = '" & Replace(MSM1, "'", "''") & "', MSM2 = '" & Replace(MSM2, "'", "''") & "', MSM3 = '" & Replace(MSM3, "'", "''") & _
                "', MSM4 = '" & Replace(MSM4, "'", "''") & "', MSMaktiv1 = '" & Replace(MSaktiv1, "'", "''") & "', MSMaktiv2 = '" & _
                Replace(MSaktiv2, "'", "''") & "', MSMaktiv3 = '" & Replace(MSaktiv3, "'", "''") & "', MSMaktiv4 = '" & Replace(MSaktiv4, "'", "''") & _
                "', PfadDListe = '" & Replace(PfadDListe, "'", "''") & "', PfadBilderSchueler = '" & _
                Replace(PfadBilderSchueler, "'", "''") & "', PfadBilderLernmittel = '" & _
                Replace(PfadBilderLernmittel, "'", "''") & "', PfadSoundOK = '" & Replace(PfadSoundOK, "'", "''") & _
                "', PfadSoundErr = '" & Replace(PfadSoundErr, "'", "''") & "', Schulname ='" & _
                Replace(schulname, "'", "''") & "', Schstr ='" & Replace(schstr, "'", "''") & "',Schplz ='" & Replace(schplz, "'", "''") & _
                "',SchOrt='" & Replace(schort, "'", "''") & "',SchTel='" & Replace(schtel, "'", "''") & _
                "',SchFax = '" & Replace(schfax, "'", "''") & "', SchMail ='" & Replace(schmail, "'", "''") & "'  where config_id = '" & Replace(bu_configID, "'", "''") & "';"
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.Schild Then
            ' Standalone, SPlan and Schild qualify each column with bu_config. and place config_id
            ' as a number. A non-numeric bu_configID makes Long.Parse throw, and this method does
            ' not catch it.
            m_strSQL = "UPDATE bu_config SET bu_config.id = '" & _
                Replace(id, "'", "''") & "', bu_config.ODBC = '" & Replace(ODBC, "'", "''") & "', bu_config.individuelleBuecher = '" & _
                Replace(individuelleBuecher, "'", "''") & "', bu_config.LostBooks = '" & Replace(LostBooks, "'", "''") & "', bu_config.Lizenz = '" & Replace(Lizenz, "'", "''") & _
                "', bu_config.MSM1 = '" & Replace(MSM1, "'", "''") & "', bu_config.MSM2 = '" & Replace(MSM2, "'", "''") & "', bu_config.MSM3 = '" & Replace(MSM3, "'", "''") & _
                "', bu_config.MSM4 = '" & Replace(MSM4, "'", "''") & "', bu_config.MSMaktiv1 = '" & Replace(MSaktiv1, "'", "''") & "', bu_config.MSMaktiv2 = '" & _
                Replace(MSaktiv2, "'", "''") & "', bu_config.MSMaktiv3 = '" & Replace(MSaktiv3, "'", "''") & "', bu_config.MSMaktiv4 = '" & Replace(MSaktiv4, "'", "''") & _
                "', bu_config.PfadDListe = '" & Replace(PfadDListe, "'", "''") & "', bu_config.PfadBilderSchueler = '" & _
                Replace(PfadBilderSchueler, "'", "''") & "', bu_config.PfadBilderLernmittel = '" & _
                Replace(PfadBilderLernmittel, "'", "''") & "', bu_config.PfadSoundOK = '" & Replace(PfadSoundOK, "'", "''") & _
                "', bu_config.PfadSoundErr = '" & Replace(PfadSoundErr, "'", "''") & "', bu_config.Schulname ='" & _
                Replace(schulname, "'", "''") & "', bu_config.Schstr ='" & Replace(schstr, "'", "''") & "',bu_config.Schplz ='" & Replace(schplz, "'", "''") & _
                "',bu_config.SchOrt='" & Replace(schort, "'", "''") & "',bu_config.SchTel='" & Replace(schtel, "'", "''") & _
                "',bu_config.SchFax = '" & Replace(schfax, "'", "''") & "', bu_config.SchMail ='" & Replace(schmail, "'", "''") & "'  where bu_config.config_id = " & Long.Parse(bu_configID, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) & ";"
        Else
            ' Atlantis and any other host are reported here, and no UPDATE text is built for them.
            EM.ErrorHandling(New Exception, "not implemented error#8125")
        End If

        Return _ExecQuery.ExecQuery(m_strSQL, 0)


    End Function


    ''' <summary>
    ''' Inserts a settings row whose config_id comes from nextval on IDBU_CONFIG_seq. It returns the
    ''' id argument, not the new config_id.
    ''' </summary>
    Public Function InsertDB_bu_config(ByVal id As String, ByVal ODBC As String, ByVal individuelleBuecher As String, ByVal LostBooks As String, _
    ByVal Lizenz As String, ByVal MSM1 As String, ByVal MSM2 As String, ByVal MSM3 As String, ByVal MSM4 As String, _
    ByVal MSaktiv1 As String, ByVal MSaktiv2 As String, ByVal MSaktiv3 As String, ByVal MSaktiv4 As String, _
    ByVal PfadDListe As String, ByVal PfadBilderSchueler As String, ByVal PfadBilderLernmittel As String, ByVal PfadSoundOK As String, _
    ByVal PfadSoundErr As String, ByVal schulname As String, ByVal schstr As String, ByVal schplz As String, ByVal schort As String, _
    ByVal schtel As String, ByVal schfax As String, ByVal schmail As String) As String
        ' Only schulname is replaced when it is Nothing. Every other text argument except id is
        ' used with .Replace below, so it must not be Nothing; id goes through the Replace
        ' function instead.
        If schulname Is Nothing Then schulname = ""

        Dim m_strSQL As String
        ' Each value first has its quotes doubled and is then cut by Left to at most 254
        ' characters. Shorter strings pass unchanged.
        m_strSQL = "INSERT INTO bu_config (config_id,id, ODBC, individuelleBuecher, LostBooks, Lizenz, MSM1, MSM2, MSM3, MSM4,  MSMaktiv1, MSMaktiv2, MSMaktiv3, MSMaktiv4, PfadDListe, PfadBilderSchueler, PfadBilderLernmittel, PfadSoundOK, PfadSoundErr,Schulname,Schstr,Schplz,Schort,SchTel,SchFax,SchMail) VALUES(" & _
                    "nextval('IDBU_CONFIG_seq'),'" & Replace(id, "'", "''") & "','" & Left(ODBC.Replace("'", "''"), 254) & "','" & Left(individuelleBuecher.Replace("'", "''"), 254) & "','" & Left(LostBooks.Replace("'", "''"), 254) & _
                    "','" & Left(Lizenz.Replace("'", "''"), 254) & "','" & Left(MSM1.Replace("'", "''"), 254) & "','" & Left(MSM2.Replace("'", "''"), 254) & "','" & _
                    Left(MSM3.Replace("'", "''"), 254) & "','" & Left(MSM4.Replace("'", "''"), 254) & "','" & Left(MSaktiv1.Replace("'", "''"), 254) & _
                    "','" & Left(MSaktiv2.Replace("'", "''"), 254) & "','" & Left(MSaktiv3.Replace("'", "''"), 254) & "','" & Left(MSaktiv4.Replace("'", "''"), 254) & "','" & _
                    Left(PfadDListe.Replace("'", "''"), 254) & "','" & Left(PfadBilderSchueler.Replace("'", "''"), 254) & "','" & Left(PfadBilderLernmittel.Replace("'", "''"), 254) & "','" & _
                    Left(PfadSoundOK.Replace("'", "''"), 254) & "','" & Left(PfadSoundErr.Replace("'", "''"), 254) & "','" & Left(schulname.Replace("'", "''"), 254) & "','" & _
                    Left(schstr.Replace("'", "''"), 254) & "','" & Left(schplz.Replace("'", "''"), 254) & "','" & Left(schort.Replace("'", "''"), 254) & "','" & _
                    Left(schtel.Replace("'", "''"), 254) & "','" & Left(schfax.Replace("'", "''"), 254) & "','" & Left(schmail.Replace("'", "''"), 254) & "')"


        ' ExecQuery's return value is not read, and the method returns the id argument either way.
        _ExecQuery.ExecQuery(m_strSQL, 0)

        Return id
    End Function
    ''' <summary>
    ''' This variant leaves config_id out of the column list, so no sequence is used and the key is
    ''' left to the table. schulname goes through ?., so Nothing stays Nothing and Left turns it
    ''' into ''. The other arguments must not be Nothing.
    ''' </summary>
    Public Function InsertDB_bu_configStandalone(ByVal id As String, ByVal ODBC As String, ByVal individuelleBuecher As String, ByVal LostBooks As String, _
    ByVal Lizenz As String, ByVal MSM1 As String, ByVal MSM2 As String, ByVal MSM3 As String, ByVal MSM4 As String, _
    ByVal MSaktiv1 As String, ByVal MSaktiv2 As String, ByVal MSaktiv3 As String, ByVal MSaktiv4 As String, _
    ByVal PfadDListe As String, ByVal PfadBilderSchueler As String, ByVal PfadBilderLernmittel As String, ByVal PfadSoundOK As String, _
    ByVal PfadSoundErr As String, ByVal schulname As String, ByVal schstr As String, ByVal schplz As String, ByVal schort As String, _
    ByVal schtel As String, ByVal schfax As String, ByVal schmail As String) As String
        Dim m_strSQL As String

        m_strSQL = "INSERT INTO bu_config (id, ODBC, individuelleBuecher, LostBooks, Lizenz, MSM1, MSM2, MSM3, MSM4,  MSMaktiv1, MSMaktiv2, MSMaktiv3, MSMaktiv4, PfadDListe, PfadBilderSchueler, PfadBilderLernmittel, PfadSoundOK, PfadSoundErr,Schulname,Schstr,Schplz,Schort,SchTel,SchFax,SchMail) VALUES(" & _
               "'" & Replace(id, "'", "''") & "','" & Left(ODBC.Replace("'", "''"), 254) & "','" & Left(individuelleBuecher.Replace("'", "''"), 254) & "','" & Left(LostBooks.Replace("'", "''"), 254) & "','" & Left(Lizenz.Replace("'", "''"), 254) & "','" & Left(MSM1.Replace("'", "''"), 254) & "','" & Left(MSM2.Replace("'", "''"), 254) & "','" & Left(MSM3.Replace("'", "''"), 254) & "','" & Left(MSM4.Replace("'", "''"), 254) & "','" & Left(MSaktiv1.Replace("'", "''"), 254) & "','" & Left(MSaktiv2.Replace("'", "''"), 254) & "','" & Left(MSaktiv3.Replace("'", "''"), 254) & "','" & Left(MSaktiv4.Replace("'", "''"), 254) & "','" & Left(PfadDListe.Replace("'", "''"), 254) & "','" & Left(PfadBilderSchueler.Replace("'", "''"), 254) & "','" & Left(PfadBilderLernmittel.Replace("'", "''"), 254) & "','" & Left(PfadSoundOK.Replace("'", "''"), 254) & "','" & Left(PfadSoundErr.Replace("'", "''"), 254) & "','" & Left(schulname?.Replace("'", "''"), 254) & "','" & Left(schstr.Replace("'", "''"), 254) & "','" & Left(schplz.Replace("'", "''"), 254) & "','" & Left(schort.Replace("'", "''"), 254) & "','" & Left(schtel.Replace("'", "''"), 254) & "','" & Left(schfax.Replace("'", "''"), 254) & "','" & Left(schmail.Replace("'", "''"), 254) & "')"


        _ExecQuery.ExecQuery(m_strSQL, 0)

        Return id
    End Function
    ''' <summary>Gibt alle Schüler aus welche ein Mahnproblem haben, aufgrund eines Date (vermutlich heute) ohne Terminierung nach oben </summary>
    ''' <param name="Pruefdatum">Gibt Datum an welches geprüft werden soll. Vermutlich heute </param>
    ''' <returns>DataTable</returns>
    Public Function getDB_schuelerMitMahnProblem(ByVal Pruefdatum As Date) As DataTable
        Dim m_strsql As String
        m_strsql = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            ' leihschuelerid is compared as text, so schueler.id is cast with Text(). Pruefdatum
            ' is written with ToShortDateString and read back by to_date with the pattern 'DD mm
            ' yyyy', so the result depends on the current short date format fitting that pattern.
            m_strsql = "SELECT schueler.id, schueler.name, schueler.vorname, bu_indi.id, bu_indi.buchid, bu_indi.leihschuelerid, bu_indi.rueckdatum" & _
                       " FROM bu_indi INNER JOIN schueler ON bu_indi.leihschuelerid = Text(schueler.id)" & _
                       " WHERE (bu_indi.rueckdatum <= to_date('" & Pruefdatum.ToShortDateString & "','DD mm yyyy'));"


        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            ' CDate converts both sides, and Pruefdatum goes in as a dd.MM.yyyy literal in double
            ' quotes.
            m_strsql = "SELECT schueler.id, schueler.name, schueler.vorname, bu_indi.id, bu_indi.buchid, bu_indi.leihschuelerid, bu_indi.rueckdatum" & _
                       " FROM bu_indi INNER JOIN schueler ON bu_indi.leihschuelerid = schueler.id" & _
                       " WHERE (CDate(bu_indi.rueckdatum) <= CDate(""" & Pruefdatum.ToString("dd.MM.yyyy") & """));"
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' CONVERT style 104 reads dd.mm.yyyy text, so the stored rueckdatum and Pruefdatum are
            ' both compared as datetimes. schueler.pu_id is returned as id, and no name columns
            ' come back in this branch.
            m_strsql = "SELECT schueler.pu_id as id,  bu_indi.id, bu_indi.buchid, bu_indi.leihschuelerid, bu_indi.rueckdatum" & _
                     " FROM bu_indi INNER JOIN schueler ON bu_indi.leihschuelerid = schueler.pu_id" & _
                     " WHERE ( convert(datetime,bu_indi.rueckdatum,104) <= convert (datetime, '" & Pruefdatum.ToString("dd.MM.yyyy") & "',104));"

        Else
            ' Unsupported hosts are reported, and an empty SQL string is still passed to
            ' ExecQueryDTAdapter.
            EM.ErrorHandling(New Exception, "not implemented error#89857685")
            m_strsql = ""
        End If
        Return _ExecQuery.ExecQueryDTAdapter(m_strsql, 0)
    End Function
    ''' <summary> Gibt alle Schüler aus welche ein Mahnproblem haben, aufgrund eines Date (vermutlich heute) MIT Terminierung auf Schülerid nach oben </summary>
    ''' <param name="Pruefdatum">Gibt Datum an welches geprüft werden soll. Vermutlich heute </param>
    ''' <returns>DataTable</returns>
    Public Function getDB_schuelerMitMahnProblem(ByVal Pruefdatum As Date, schid As String) As DataTable
        Dim m_strsql As String
        m_strsql = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            ' schid is compared to schueler.id as a quoted literal with its single quotes doubled.
            m_strsql = "SELECT schueler.id, schueler.name, schueler.vorname, bu_indi.id, bu_indi.buchid, bu_indi.leihschuelerid, bu_indi.rueckdatum" & _
                       " FROM bu_indi INNER JOIN schueler ON  (bu_indi.leihschuelerid) = Text(schueler.id)" & _
                       " WHERE (bu_indi.rueckdatum <= to_date('" & Pruefdatum.ToShortDateString & "','DD mm yyyy') And schueler.id = '" & Replace(schid, "'", "''") & "');"

        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            ' bu_indi.id is renamed id1 here so it does not clash with schueler.id in the result.
            ' schid sits inside double quotes, so double quotes are doubled instead of single
            ' ones.
            m_strsql = "SELECT schueler.id, schueler.name, schueler.vorname, bu_indi.id as id1 , bu_indi.buchid, bu_indi.leihschuelerid, bu_indi.rueckdatum" & _
                   " FROM bu_indi INNER JOIN schueler ON bu_indi.leihschuelerid = schueler.id" & _
                   " WHERE (CDate(bu_indi.rueckdatum) <= CDate(""" & Pruefdatum.ToString("dd.MM.yyyy") & """) And schueler.id = """ & Replace(schid, """", """""") & """);"
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' Filters on schueler.pu_id, the same key the join uses, and returns it as id.
            m_strsql = "SELECT schueler.pu_id as id,  bu_indi.id, bu_indi.buchid, bu_indi.leihschuelerid, bu_indi.rueckdatum" & _
                       " FROM bu_indi INNER JOIN schueler ON bu_indi.leihschuelerid = schueler.pu_id" & _
                       " WHERE ( convert(datetime,bu_indi.rueckdatum,104) <= convert (datetime, '" & Pruefdatum.ToString("dd.MM.yyyy") & "',104) And schueler.pu_id = '" & Replace(schid, "'", "''") & "');"

        Else
            EM.ErrorHandling(New Exception, "not implemented error#89857685")
            m_strsql = ""
        End If
        ' The unsupported-host case again reaches this call with an empty string.
        Return _ExecQuery.ExecQueryDTAdapter(m_strsql, 0)
    End Function


End Class
