' Builds SQL text for the location table and its type table, the ASV teacher and student id maps,
' the BU_MOBIL version rows and the language and religion lookups, and runs it through the shared
' _ExecQuery object. Most methods branch on m_HostAnwendung. For SVP and ASV, insert ids come from
' named sequences with nextval; Standalone, SPlan and, in some methods, Schild leave the id column
' out of the insert. Free text is embedded as quoted literals with single quotes doubled, and
' numeric inputs pass through AlsZahlLiteral, so unparsable values become SQL null. Two lookup
' tables, m_dtSVN_SD_Unterrichtsfach and m_dtSVP_Werteliste33, are loaded on first use and reused
' afterwards; convertSprachBezeichnungToId only reads the first, so getWertelisteSprache must have
' filled it or the input comes back unchanged.
Imports System.Xml
Imports Npgsql
Imports NpgsqlTypes
Imports Entities
Imports InventoryBibliothek.Entities
Imports InventoryBibliothek.Interfaces

Partial Public Class Plausibilitaet

#Region "Orte und Artikel"

#Region "Orte"

    ''' <summary>
    ''' Turns text into a signed whole-number SQL literal using invariant culture, with surrounding
    ''' blanks and a leading sign allowed, or into the word null when parsing fails. For example, "
    ''' 42" gives "42" and "-7" gives "-7", while "4.5", "12a" and any value beyond the Long range
    ''' all give "null".
    ''' </summary>
    Private Shared Function AlsZahlLiteral(ByVal wert As String) As String
        Dim zahl As Long
        If Long.TryParse(wert, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, zahl) Then
            Return zahl.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "null"
    End Function

    ''' <summary>
    ''' Inserts one location from a DataRow that must carry OR_ART, OR_BEZEICHNUNG, OR_BEMERKUNG and
    ''' OR_BARCODE columns. The result of ExecQuery is discarded, unlike in the overload below.
    ''' </summary>
    Public Sub insertDB_bu_orte(ByVal tmp As DataRow)
        Dim sqlStr As String = ""
        Dim art As String = ""
        ' A DBNull cell also yields an empty string from ToString, so both missing and blank types
        ' are stored as null; non-numeric text turns into null as well, through AlsZahlLiteral.
        If tmp("OR_ART").ToString() = String.Empty Then
            art = "null"
        Else
            art = AlsZahlLiteral(tmp("OR_ART").ToString())
        End If

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            ' Name and remark are cut to 254 characters before their quotes are doubled. The
            ' barcode is not cut.
            sqlStr = "INSERT INTO BU_ORTE (OR_ID,OR_BEZEICHNUNG,OR_BEMERKUNG,OR_BARCODE, OR_ART) VALUES(nextval('IDBU_ORTE_seq'),'" & Left(tmp("OR_BEZEICHNUNG").ToString, 254).Replace("'", "''") & "','" & Left(tmp("OR_BEMERKUNG").ToString, 254).Replace("'", "''") & "','" & tmp("OR_BARCODE").ToString().Replace("'", "''") & "'," & art & ")"

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
            ' Here OR_ID is not listed, so the database supplies the key itself instead of the
            ' IDBU_ORTE_seq sequence.
            sqlStr = "INSERT INTO BU_ORTE (OR_BEZEICHNUNG,OR_BEMERKUNG,OR_BARCODE, OR_ART) VALUES('" & Left(tmp("OR_BEZEICHNUNG").ToString, 254).Replace("'", "''") & "','" & Left(tmp("OR_BEMERKUNG").ToString, 254).Replace("'", "''") & "','" & tmp("OR_BARCODE").ToString().Replace("'", "''") & "'," & art & ")"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' Atlantis stops with an exception before any statement reaches the database.
            Throw New NotImplementedException
        Else
            EM.ErrorHandling(New Exception, "not implemented error#095887")
        End If

        _ExecQuery.ExecQuery(sqlStr, 0)
    End Sub

    ''' <summary>
    ''' Takes plain values instead of a DataRow and returns whatever ExecQuery reports for the
    ''' insert. Name and remark are cut to 254 characters before quotes are doubled, as in the
    ''' DataRow version.
    ''' </summary>
    Public Function insertDB_bu_orte(ByVal Bezeichnung As String, ByVal Bemerkung As String, ByVal Barcode As String, ByVal art As String) As Integer
        Dim sqlStr As String = ""
        ' Null or empty art stores null; otherwise the text is parsed, so "3" becomes 3 and "x"
        ' becomes null.
        If String.IsNullOrEmpty(art) Then
            art = "null"
        Else
            art = AlsZahlLiteral(art)
        End If

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            sqlStr = "INSERT INTO BU_ORTE (OR_ID,OR_BEZEICHNUNG,OR_BEMERKUNG,OR_BARCODE, OR_ART) VALUES(nextval('IDBU_ORTE_seq'),'" & Left(Bezeichnung, 254).Replace("'", "''") & "','" & Left(Bemerkung, 254).Replace("'", "''") & "','" & Replace(Barcode, "'", "''") & "'," & art & ")"

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
            sqlStr = "INSERT INTO BU_ORTE (OR_BEZEICHNUNG,OR_BEMERKUNG,OR_BARCODE, OR_ART) VALUES('" & Left(Bezeichnung, 254).Replace("'", "''") & "','" & Left(Bemerkung, 254).Replace("'", "''") & "','" & Replace(Barcode, "'", "''") & "'," & art & ")"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            Throw New NotImplementedException
        Else
            EM.ErrorHandling(New Exception, "not implemented error#0958987")
        End If

        Return _ExecQuery.ExecQuery(sqlStr, 0)
    End Function


    ''' <summary>
    ''' Adds a location type by name and returns the ExecQuery result; GetOrte_ArtId_viaBezeichnung
    ''' can later read the new ID back by the same name.
    ''' </summary>
    Public Function InsertBU_ORTE_ART(ByVal Bezeichnung As String) As Integer
        Dim sqlStr As String = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            sqlStr = "INSERT INTO BU_ORTE_ART (Id, OA_BEZEICHNUNG) VALUES(nextval('IDBU_ORTE_ART_seq'),'" & Replace(Bezeichnung, "'", "''") & "')"

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
            sqlStr = "INSERT INTO BU_ORTE_ART ( OA_BEZEICHNUNG) VALUES('" & Replace(Bezeichnung, "'", "''") & "')"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' nothing to do
        Else
            EM.ErrorHandling(New Exception, "not implemented error#0958987")
        End If

        Return _ExecQuery.ExecQuery(sqlStr, 0)
    End Function

    ''' <summary>
    ''' The id is parsed as a number; a non-numeric id becomes "OR_ID = null", which matches no row
    ''' in SQL, so nothing is deleted.
    ''' </summary>
    Public Function deleteDB_bu_Orte(ByVal id As String) As Integer
        Dim sqlStr As String = "DELETE FROM BU_ORTE  WHERE OR_ID = " & AlsZahlLiteral(id) & ""

        Return _ExecQuery.ExecQuery(sqlStr, 0)
    End Function

    ''' <summary>
    ''' Returns the ID of the first BU_ORTE_ART row whose name matches exactly. With duplicate
    ''' names, whichever row the query delivers first wins; with no match, Rows(0) throws, and this
    ''' method does not catch it.
    ''' </summary>
    Public Function GetOrte_ArtId_viaBezeichnung(ByVal bezeichnung As String) As Integer
        Dim sqlStr As String = "Select * from BU_ORTE_ART  WHERE OA_BEZEICHNUNG = '" & Replace(bezeichnung, "'", "''") & "'"

        Return CInt(_ExecQuery.ExecQueryDTAdapter(sqlStr, 0).Rows(0)("ID"))

    End Function

#End Region

#Region "ASV Lehrer Schueler Id Mapping"
    ''' <summary>
    ''' For ASV hosts only, copies id_inv and id_asv from the row into bu_leh_id_map as quoted text;
    ''' every other host returns without touching the database.
    ''' </summary>
    Public Sub ImportInsertToBu_leh_map_id(ByVal tmp As System.Data.DataRow)
        If m_HostAnwendung = helper.HostProgramm.ASV Then
            Dim sqlStr As String = "INSERT INTO bu_leh_id_map (id_inv,id_asv) VALUES('" & tmp("id_inv").ToString().Replace("'", "''") & "','" & tmp("id_asv").ToString().Replace("'", "''") & "')"
            _ExecQuery.ExecQuery(sqlStr, 0)
        End If

    End Sub

    ''' <summary>
    ''' Student counterpart of the teacher mapping insert: it writes into bu_sch_id_map and likewise
    ''' runs only for ASV.
    ''' </summary>
    Public Sub ImportInsertToBu_sch_map_id(ByVal tmp As System.Data.DataRow)
        If m_HostAnwendung = helper.HostProgramm.ASV Then
            Dim sqlStr As String = "INSERT INTO bu_sch_id_map (id_inv,id_asv) VALUES('" & tmp("id_inv").ToString().Replace("'", "''") & "','" & tmp("id_asv").ToString().Replace("'", "''") & "')"
            _ExecQuery.ExecQuery(sqlStr, 0)
        End If

    End Sub

    ''' <summary>
    ''' For ASV this returns the whole teacher id map. For any other host it returns the new, empty
    ''' DataTable with no columns, never Nothing, so callers can read Rows.Count without a null
    ''' check.
    ''' </summary>
    Public Function GetLehrer_ID_Map_ASV() As DataTable
        Dim tmp As New System.Data.DataTable
        If m_HostAnwendung = helper.HostProgramm.ASV Then
            Dim sqlStr As String = "select * from bu_leh_id_map"
            tmp = _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
        End If
        Return tmp
    End Function

    ''' <summary>
    ''' Same contract for the student id map: an empty DataTable outside ASV, the full table for
    ''' ASV.
    ''' </summary>
    Public Function GetSchueler_ID_Map_ASV() As DataTable
        Dim tmp As New System.Data.DataTable
        If m_HostAnwendung = helper.HostProgramm.ASV Then
            Dim sqlStr As String = "select * from bu_sch_id_map"
            tmp = _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
        End If
        Return tmp
    End Function
#End Region

#Region "BU_MOBIL"

    ''' <summary>
    ''' Adds a BU_MOBIL row stamped with the current time. An empty or missing user is stored as
    ''' "Kein Eintrag", and Version and Eingecheckt are written as plain numbers.
    ''' </summary>
    Public Function insertDB_BU_MOBIL(ByVal Benutzer As String, ByVal Version As Integer, ByVal Eingecheckt As Integer, ByVal Beschreibung As String) As Integer
        Dim sqlStr As String = ""

        If String.IsNullOrEmpty(Benutzer) Then
            Benutzer = "Kein Eintrag"
        End If

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then

            ' SVP and ASV bind Datum as a parameter instead of a literal; its Date type means only
            ' the calendar day of Now is stored.
            sqlStr = "INSERT INTO BU_MOBIL (ID,Benutzer,Datum,Beschreibung,Version, Eingecheckt) VALUES(nextval('IDBU_MOBIL_seq'),'" & Left(Benutzer, 254).Replace("'", "''") & "',  :Datum,'" & Left(Beschreibung, 254).Replace("'", "''") & "'," & Version & "," & Eingecheckt & ")"

            Dim params As New List(Of NpgsqlParameter)
            Dim p As NpgsqlParameter = New NpgsqlParameter("Datum", NpgsqlDbType.Date)

            p.Value = Now()
            params.Add(p)

            ' This branch returns at once through the parameter overload of ExecQuery, so the
            ' final ExecQuery call at the end of the method is not reached for SVP or ASV.
            Return _ExecQuery.ExecQuery(sqlStr, params, 0)

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
            ' Here Now.ToString() is embedded as text in the current culture's format, so the
            ' database has to accept that date format.
            sqlStr = "INSERT INTO BU_MOBIL (Benutzer,Datum,Beschreibung,Version, Eingecheckt) VALUES('" & Left(Benutzer, 254).Replace("'", "''") & "','" & Now.ToString() & "','" & Left(Beschreibung, 254).Replace("'", "''") & "'," & Version & "," & Eingecheckt & ")"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            Throw New NotImplementedException("insertDB_BU_MOBIL")
        Else
            EM.ErrorHandling(New Exception, "not implemented error#0958987")
        End If

        Return _ExecQuery.ExecQuery(sqlStr, 0)
    End Function

    ''' <summary>
    ''' Reads every BU_MOBIL row; both host branches build the same query, apart from a trailing
    ''' space.
    ''' </summary>
    Public Function getDBBU_MOBILAlle() As DataTable
        Dim sqlStr As String = "Select * from BU_Mobil"
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then

            sqlStr = "Select * from BU_Mobil "

        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.Schild Then

            sqlStr = "Select * from BU_Mobil"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            sqlStr = ""
            Throw New NotImplementedException("getDBBU_MOBILAlle")
        Else
            EM.ErrorHandling(New Exception, "Not implemented error#89685")
        End If

        Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
    End Function

    Public Function getDBBU_MOBILVersion(ByVal version As String) As DataTable
        ' A non-numeric version becomes "Version = null", which always returns an empty table.
        ' Rows come in ascending Eingecheckt, so the last one holds the highest count.
        Dim sqlStr As String = "Select * from BU_Mobil where Version = " & AlsZahlLiteral(version) & " order by Eingecheckt"
        Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
    End Function

    ''' <summary>
    ''' Rewrites all columns of the rows whose Version equals bm.Version, setting Version to that
    ''' same value. It returns True whenever no exception occurs, including for Schild and any
    ''' unlisted host where no statement runs; any exception goes to EM.ErrorHandling and yields
    ''' False.
    ''' </summary>
    Public Function updateDB_BU_MOBIL(ByVal bm As Entities.BU_MOBIL) As Boolean
        Try
            Dim sqlStr As String
            If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
                ' All values are bound as parameters, with Datum as Date and Version and
                ' Eingecheckt as Bigint. A Nothing Beschreibung throws in ToString, and the Catch
                ' turns that into False.
                sqlStr = "UPDATE  BU_Mobil SET  Benutzer = :Benutzer, Datum = :Datum, Beschreibung = :Beschreibung, Version = :Version, Eingecheckt =  :Eingecheckt Where Version = " & bm.Version
                Dim params As New List(Of NpgsqlParameter)
                Dim p As NpgsqlParameter
                p = New NpgsqlParameter("Benutzer", NpgsqlDbType.Text)

                p.Value = bm.Benutzer
                params.Add(p)
                p = New NpgsqlParameter("Datum", NpgsqlDbType.Date)
                p.Value = bm.Datum
                params.Add(p)
                p = New NpgsqlParameter("Beschreibung", NpgsqlDbType.Text)
                p.Value = bm.Beschreibung.ToString()
                params.Add(p)
                p = New NpgsqlParameter("Version", NpgsqlDbType.Bigint)
                p.Value = bm.Version
                params.Add(p)
                p = New NpgsqlParameter("Eingecheckt", NpgsqlDbType.Bigint)

                p.Value = bm.Eingecheckt
                params.Add(p)
                _ExecQuery.ExecQuery(sqlStr, params, 0)
            ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
                ' Standalone and SPlan embed bm.Datum through its default string conversion, and
                ' double the quotes in the user and description texts.
                sqlStr = "UPDATE  BU_Mobil SET Benutzer='" & Replace(bm.Benutzer, "'", "''") & "',Version=" & bm.Version & ",Eingecheckt=" & bm.Eingecheckt & ",Beschreibung='" & Replace(bm.Beschreibung, "'", "''") & "',Datum='" & bm.Datum & "' Where Version =" & bm.Version
                _ExecQuery.ExecQuery(sqlStr, 0)
            ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
                'return noch nicht möglich

            End If
            Return True
        Catch ex As Exception
            EM.ErrorHandling(ex, "update bu_mobil")

        End Try
        Return False
    End Function

#End Region

#Region "Bedingte Formartierung Fehlerrückmeldungsliste Inventur"



    ''' <summary>
    ''' Loads the foreign-language subject list once into m_dtSVN_SD_Unterrichtsfach, and later
    ''' calls return that cached table without a query. If loading throws or the host is unknown,
    ''' the field stays as it was, which on a first call is Nothing.
    ''' </summary>
    Public Function getWertelisteSprache() As DataTable
        Try
            If m_dtSVN_SD_Unterrichtsfach Is Nothing Then
                If m_HostAnwendung = helper.HostProgramm.SVP Then
                    m_dtSVN_SD_Unterrichtsfach = _ExecQuery.ExecQueryDTAdapter("Select * From SVN_SD_UNTERRICHTSFACH where uf_ist_fremdsprache = '1'  order by uf_kurz_bezeichnung;", 0)
                ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
                    ' Standalone and SPlan also drop rows remarked 'Platzhalter-Begriff'; SVP
                    ' keeps every foreign-language subject.
                    m_dtSVN_SD_Unterrichtsfach = _ExecQuery.ExecQueryDTAdapter("Select * From SVN_SD_UNTERRICHTSFACH where uf_ist_fremdsprache = '1' and uf_bemerkung <> 'Platzhalter-Begriff' order by uf_kurz_bezeichnung;", 0)

                ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
                    ' The aliases rename ASV columns to the uf_ names used by the SVP tables. The
                    ' XML file read next then replaces this result, so for ASV, Atlantis and
                    ' Schild the cache ends up holding the first table of wl_Unterrichtsfach.xml.
                    m_dtSVN_SD_Unterrichtsfach = _ExecQuery.ExecQueryDTAdapter("Select kurzform as uf_kuerzel,anzeigeform as uf_kurz_bezeichnung, langform as uf_lang_bezeichnung,schluessel as uf_schluessel From " & schemaASV & "svp_wl_UNTERRICHTSFACH where ist_fremdsprache = 1 and bemerkung is null  order by uf_kurz_bezeichnung;", 1)

                    Dim dsDaten As New DataSet
                    dsDaten.ReadXml(m_AppInstallPath & "\Listen\wl_Unterrichtsfach.xml")
                    m_dtSVN_SD_Unterrichtsfach = dsDaten.Tables(0)
                ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then

                    Dim dsDaten As New DataSet
                    dsDaten.ReadXml(m_AppInstallPath & "\Listen\wl_Unterrichtsfach.xml")
                    m_dtSVN_SD_Unterrichtsfach = dsDaten.Tables(0)
                ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then

                    Dim dsDaten As New DataSet
                    dsDaten.ReadXml(m_AppInstallPath & "\Listen\wl_Unterrichtsfach.xml")
                    m_dtSVN_SD_Unterrichtsfach = dsDaten.Tables(0)
                Else
                    EM.InfoHandling("not implemented")
                End If
            End If


        Catch ex As Exception
            EM.ErrorHandling(ex, "#976114643")
        End Try
        Return m_dtSVN_SD_Unterrichtsfach
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of short codes for up to four foreign languages of one student
    ''' in one class. For example, fremdsprache1_id 5 with uf_kuerzel "E" and fremdsprache2_id "F"
    ''' give "E,F"; if the first is empty and only the second is "F", the result is ",F", because
    ''' later slots always prefix a comma. ASV, Schild and Atlantis return "keine Daten" without
    ''' querying, and any exception is swallowed, keeping the text built so far.
    ''' </summary>
    Public Function getDB_SprachfolgeViaSchuelerID(ByVal SchID As String, ByVal KLAid As String) As String
        Dim tmp As String = ""

        Try

            Dim sqlst As String = ""
            Dim dtTmp As DataTable = Nothing
            If m_HostAnwendung = helper.HostProgramm.SVP Then
                ' SVP compares klasse_id as quoted text; the Standalone and SPlan branch below
                ' parses it as a number instead.
                sqlst = "select * from schueler_in_klassen where schueler_id ='" & Replace(SchID, "'", "''") & "' AND klasse_id ='" & Replace(KLAid, "'", "''") & "'"
                dtTmp = _ExecQuery.ExecQueryDTAdapter(sqlst, 0)

            ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
                sqlst = "select * from schueler_in_klassen where schueler_id ='" & Replace(SchID, "'", "''") & "' AND klasse_id =" & AlsZahlLiteral(KLAid) & ""
                dtTmp = _ExecQuery.ExecQueryDTAdapter(sqlst, 0)

            ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
                Return "keine Daten"
            ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
                Return "keine Daten"
            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                Return "keine Daten"
            Else
                EM.ErrorHandling(New Exception, "not implemented error#9764643")
            End If

            dtTmp = _ExecQuery.ExecQueryDTAdapter(sqlst, 0)
            '/// Fremdsprache 1
            If dtTmp.Rows(0)("fremdsprache1_id").ToString <> "" Then

                ' A numeric slot is looked up as a subject id and contributes its uf_kuerzel, or
                ' nothing if no subject has that id; a non-numeric slot is used directly as the
                ' code.
                If IsNumeric(dtTmp.Rows(0)("fremdsprache1_id")) Then
                    Dim tmpstr As String = " select uf_kuerzel,uf_kurz_bezeichnung,uf_lang_bezeichnung from svn_sd_unterrichtsfach where uf_unterrichtsfach_id  = " & dtTmp.Rows(0)("fremdsprache1_id").ToString & ""
                    Dim dt As DataTable
                    dt = _ExecQuery.ExecQueryDTAdapter(tmpstr, 0)
                    If dt.Rows.Count > 0 Then
                        tmp = tmp & dt.Rows(0)("uf_kuerzel").ToString
                    End If
                Else
                    tmp = tmp & dtTmp.Rows(0)("fremdsprache1_id").ToString
                End If
            End If
            '/// Fremdsprache 2
            If dtTmp.Rows(0)("fremdsprache2_id").ToString <> "" Then

                If IsNumeric(dtTmp.Rows(0)("fremdsprache2_id")) Then
                    Dim tmpstr As String = " select uf_kuerzel,uf_kurz_bezeichnung,uf_lang_bezeichnung from svn_sd_unterrichtsfach where uf_unterrichtsfach_id  = " & dtTmp.Rows(0)("fremdsprache2_id").ToString & ""
                    Dim dt As DataTable
                    dt = _ExecQuery.ExecQueryDTAdapter(tmpstr, 0)
                    If dt.Rows.Count > 0 Then
                        ' The comma is added only when a code was found, so an unknown id leaves
                        ' no empty entry between commas.
                        tmp = tmp & "," & dt.Rows(0)("uf_kuerzel").ToString
                    End If
                Else
                    tmp = tmp & "," & dtTmp.Rows(0)("fremdsprache2_id").ToString
                End If
            End If
            '/// Fremdsprache 3
            If dtTmp.Rows(0)("fremdsprache3_id").ToString <> "" Then
                If IsNumeric(dtTmp.Rows(0)("fremdsprache3_id")) Then
                    Dim tmpstr As String = " select uf_kuerzel,uf_kurz_bezeichnung,uf_lang_bezeichnung from svn_sd_unterrichtsfach where uf_unterrichtsfach_id  = " & dtTmp.Rows(0)("fremdsprache3_id").ToString & ""
                    Dim dt As DataTable
                    dt = _ExecQuery.ExecQueryDTAdapter(tmpstr, 0)
                    If dt.Rows.Count > 0 Then
                        tmp = tmp & "," & dt.Rows(0)("uf_kuerzel").ToString
                    End If
                Else
                    tmp = tmp & "," & dtTmp.Rows(0)("fremdsprache3_id").ToString
                End If
            End If
            '/// Fremdsprache 4
            If dtTmp.Rows(0)("fremdsprache4_id").ToString <> "" Then
                If IsNumeric(dtTmp.Rows(0)("fremdsprache4_id")) Then
                    Dim tmpstr As String = " select uf_kuerzel,uf_kurz_bezeichnung,uf_lang_bezeichnung from svn_sd_unterrichtsfach where uf_unterrichtsfach_id  = " & dtTmp.Rows(0)("fremdsprache4_id").ToString & ""
                    Dim dt As DataTable
                    dt = _ExecQuery.ExecQueryDTAdapter(tmpstr, 0)
                    If dt.Rows.Count > 0 Then
                        tmp = tmp & "," & dt.Rows(0)("uf_kuerzel").ToString
                    End If
                Else
                    tmp = tmp & "," & dtTmp.Rows(0)("fremdsprache4_id").ToString
                End If
            End If

        Catch ex As Exception


        End Try

        ' "--" covers both a student with no languages and a failure before any code was appended.
        If tmp = "" Then tmp = "--"
        Return tmp
    End Function

    ''' <summary>
    ''' Reverse lookup in the cached subject table: the first row whose uf_kurz_bezeichnung equals
    ''' the input gives its uf_unterrichtsfach_Id. With the cache still Nothing, no match, or an
    ''' error such as a missing column, the input comes back unchanged.
    ''' </summary>
    Public Function convertSprachBezeichnungToId(ByVal bezeichnung As String) As String
        Try

            If Not m_dtSVN_SD_Unterrichtsfach Is Nothing Then
                For Each tmpItemDR As DataRow In m_dtSVN_SD_Unterrichtsfach.Rows
                    If tmpItemDR("uf_kurz_bezeichnung") = bezeichnung Then
                        Return tmpItemDR("uf_unterrichtsfach_Id")
                    End If
                Next
            End If


        Catch ex As Exception

        End Try

        Return bezeichnung
    End Function

    ''' <summary>
    ''' Returns the long name of a religion by its svp_werteliste id. An empty id returns "keine" at
    ''' once; a non-numeric id such as "abc" becomes "id = null", the empty result makes Rows(0)
    ''' throw, and the Catch also yields "keine".
    ''' </summary>
    Public Function getdb_ReligionViaSCHRelId(ByVal religions_id As String) As String
        Try
            If religions_id = "" Then
                Return "keine"
            End If
            Dim tmpstr As String = " select wl_schluessel,wl_kuerzel,wl_lang_bezeichnung,wl_kurz_bezeichnung from svp_werteliste where id = " & AlsZahlLiteral(religions_id) & ""
            Dim dt As DataTable
            dt = _ExecQuery.ExecQueryDTAdapter(tmpstr, 0)


            Return dt.Rows(0)("wl_lang_bezeichnung").ToString
        Catch ex As Exception
            Return "keine"
        End Try
    End Function

    ''' <summary>
    ''' Maps a religion id to its short code through value-list type 33, which is cached in
    ''' m_dtSVP_Werteliste33 on first use: from the XML file for Atlantis, from the database
    ''' otherwise. With no match or any error the id itself comes back as text, so 17 gives "17".
    ''' </summary>
    Public Function getDB_ReliuntBezeichnungViaID(ByVal ReliID As Integer) As String
        Try
            If m_dtSVP_Werteliste33 Is Nothing Then
                If m_HostAnwendung = helper.HostProgramm.Atlantis Then

                    Dim dsDaten As New DataSet
                    dsDaten.ReadXml(m_AppInstallPath & "\Listen\wl_Nummer33.xml")
                    m_dtSVP_Werteliste33 = dsDaten.Tables(0)
                Else
                    m_dtSVP_Werteliste33 = _ExecQuery.ExecQueryDTAdapter("Select * From SVP_werteliste where wl_wt_werte_typ_id = 33", 0)
                End If
            End If

            For Each tmpItemDR As DataRow In m_dtSVP_Werteliste33.Rows
                If CInt(tmpItemDR("id")) = ReliID Then
                    Return tmpItemDR("wl_kuerzel").ToString()
                End If
            Next


        Catch ex As Exception

        End Try
        Return CStr(ReliID)
    End Function

    ''' <summary>
    ''' Turns a one-letter condition code, in either case, into a word; F stands for sehr_gut and R
    ''' for sehr_schlecht. Unknown letters give "unbekannt" just as "U" does, and a Nothing item
    ''' throws in ToUpper.
    ''' </summary>
    Public Function GetZustandLM(ByVal item As String) As String

        Select Case item.ToUpper
            Case "N"
                Return "neu"
            Case "F"
                Return "sehr_gut"
            Case "G"
                Return "gut"
            Case "M"
                Return "mittel"
            Case "R"
                Return "sehr_schlecht"
            Case "S"
                Return "schlecht"
            Case "Z"
                Return "unzureichend"
            Case "U"
                Return "unbekannt"
            Case Else
        End Select

        Return "unbekannt"
    End Function

    ''' <summary>
    ''' Inverse of GetZustandLM, also case-insensitive, with one extra entry: "aktuellen zustand
    ''' behalten" gives 'A'. GetZustandLM has no case for 'A', so that value reads back as
    ''' "unbekannt"; unknown words also give 'U'.
    ''' </summary>
    Public Function SetZustandLM(ByVal item As String) As Char

        Select Case item.ToLower
            Case "neu"
                Return "N"c
            Case "sehr_gut"
                Return "F"c
            Case "gut"
                Return "G"c
            Case "mittel"
                Return "M"c
            Case "sehr_schlecht"
                Return "R"c
            Case "schlecht"
                Return "S"c
            Case "aktuellen zustand behalten"
                Return "A"c
            Case "unbekannt"
                Return "U"c
            Case "unzureichend"
                Return "Z"c

            Case Else
        End Select

        Return "U"c
    End Function

#End Region

#End Region

End Class
