' Imports class, student-to-class and teacher-to-class rows and reads school, school-year,
' supplier and photo-path data, with each branch chosen by m_HostAnwendung. Inserts work out a new
' id by reading max(id) from the target table and adding one, then build the SQL as text, doubling
' single quotes in strings and sending numeric ids through FormatSqlIdLiteral. The
' student-to-class inserts look the class up by its short name, create it when it is absent, and
' read it again to get its id before adding the link row. GetLernmittelSVP first adds any missing
' locations through ImpGetLernmittelSVPOrte, then reads Bu_Orte again so location names can be
' turned into ids, then copies into bu_besta each Lernmittel title it does not already hold.
Imports Microsoft.VisualBasic.FileIO
Imports Entities
Imports System.Data.SqlClient
Imports combit.ListLabel28
Imports combit.ListLabel28.DataProviders
Imports System.Linq.Expressions
Imports InventoryDBLib.helper

Partial Public Class Plausibilitaet

#Region " Import Daten SVP"


    ''' <summary>
    ''' FormatSqlIdLiteral runs before any query is built, so a non-numeric KlassenId throws
    ''' FormatException to the caller instead of reaching the database.
    ''' </summary>
    Public Function checkKlasseExistsVIAId(KlassenId As String) As DataTable
        Dim query As String = ""

        query = " Select * from klassen where id =" & FormatSqlIdLiteral(KlassenId)
        Return _ExecQuery.ExecQueryDTAdapter(query, 0)
    End Function

    ''' <summary>
    ''' The teacher short code is compared with the id column as a quoted text literal. The result
    ''' is the matching rows, or an empty table when none match.
    ''' </summary>
    Public Function checkLehrerExistsVIAKZ(LehrerKZ As String) As DataTable
        Dim query As String = ""

        query = " Select * from lehrer where id ='" & Replace(LehrerKZ, "'", "''") & "'"
        Return _ExecQuery.ExecQueryDTAdapter(query, 0)
    End Function

    ''' <summary>
    ''' Returns True only for the Standalone and SPlan hosts. It returns False for every other host,
    ''' and also on any error, which is reported through EM.ErrorHandling. The three
    ''' foreign-language columns are written as empty strings here.
    ''' </summary>
    Public Function insertDBKlassenExcelimport(row As DataRow, Optional ByVal klassenBezeich As String = "", Optional ByVal schid As String = "") As Boolean
        Try
            Dim query As String = ""
            ' An empty argument falls back to the row's KlassenKZ or schuelerid column, so callers
            ' can pass either the row alone or explicit values.
            If klassenBezeich = "" Then
                klassenBezeich = row.Item("KlassenKZ").ToString()
            End If
            If schid = "" Then
                ' The CInt round trip normalises the id, so "0042" becomes "42". Non-numeric text
                ' throws, and the outer catch then returns False.
                schid = CInt(row.Item("schuelerid").ToString()).ToString
            End If
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                Dim dtKla As DataTable = checkKlasseExistsVIAKZ(klassenBezeich)
                If dtKla.Rows.Count = 0 Then
                    query = "select max(id) from klassen"
                    dtKla = _ExecQuery.ExecQueryDTAdapter(query, 0)
                    Dim maxid As Integer = 0
                    Try
                        ' The unaliased max(id) is read from the column named Expr1000. On an
                        ' empty table the value is Null, CInt fails, and the catch starts the ids
                        ' at 1. If the largest id is 17, the new class gets 18.
                        maxid = CInt(dtKla.Rows(0).Item("Expr1000"))
                        maxid = maxid + 1
                    Catch ex As Exception
                        maxid = 1
                    End Try


                    query = "INSERT INTO klassen ( id, klassenart_id, schuljahr_id, bezeichnung, kurz_bezeichnung, jahrgangsstufe ) VALUES( " & maxid & ",1,1,'" & klassenBezeich.Replace("'", "''") & "','" & klassenBezeich.Replace("'", "''") & "','1')"
                    _ExecQuery.ExecQuery(query, 0)

                    ' The class is read again after the insert because the link row below needs
                    ' dtKla.Rows(0).Item("id"), and the max(id) table held no id column.
                    dtKla = checkKlasseExistsVIAKZ(klassenBezeich)
                End If

                query = "select max(id) from schueler_in_klassen"
                Dim dtSchKla As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
                Dim max As Integer = 0
                Try
                    max = CInt(dtSchKla.Rows(0).Item("Expr1000"))
                    max = max + 1
                Catch ex As Exception
                    ' An empty schueler_in_klassen table ends up here. The error is logged
                    ' silently and the first link gets id 1.
                    EM.ErrorHandlingSilent(ex, "id schueler in klassen =1")

                    max = 1
                End Try

                ' schueler_id is written as a quoted text literal, while klasse_id comes from the
                ' class row unquoted, as a number.
                query = "Insert Into schueler_in_klassen (id,schueler_id, klasse_id,fremdsprache1_id,fremdsprache2_id,fremdsprache3_id) VALUES (" & max & ",'" & schid.Replace("'", "''") & "'," & dtKla.Rows(0).Item("id").ToString & ",'','','') "
                _ExecQuery.ExecQuery(query, 0)

                insertDBKlassenExcelimport = True
                Exit Function
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Klassen Standalone#23432")

            insertDBKlassenExcelimport = False
            Exit Function
        End Try
        ' Reached only when the host is neither Standalone nor SPlan.
        insertDBKlassenExcelimport = False
    End Function

    ''' <summary>
    ''' Follows the same class lookup or creation as insertDBKlassenExcelimport, but also fills the
    ''' three foreign-language columns from the row's sprache1 to sprache3 columns.
    ''' </summary>
    Public Function insertDBKlassenSPLAN(row As DataRow, Optional ByVal klassenBezeich As String = "", Optional ByVal schid As String = "") As Boolean
        Try
            Dim query As String = ""
            If klassenBezeich = "" Then
                klassenBezeich = row.Item("KlassenKZ").ToString()
            End If
            If schid = "" Then
                schid = CInt(row.Item("schuelerid").ToString()).ToString
            End If
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                Dim dtKla As DataTable = checkKlasseExistsVIAKZ(klassenBezeich)
                If dtKla.Rows.Count = 0 Then
                    query = "select max(id) from klassen"
                    dtKla = _ExecQuery.ExecQueryDTAdapter(query, 0)
                    Dim maxid As Integer = 0
                    Try
                        maxid = CInt(dtKla.Rows(0).Item("Expr1000"))
                        maxid = maxid + 1
                    Catch ex As Exception
                        maxid = 1
                    End Try


                    query = "INSERT INTO klassen ( id, klassenart_id, schuljahr_id, bezeichnung, kurz_bezeichnung, jahrgangsstufe ) VALUES( " & maxid & ",1,1,'" & klassenBezeich.Replace("'", "''") & "','" & klassenBezeich.Replace("'", "''") & "','1')"
                    _ExecQuery.ExecQuery(query, 0)

                    dtKla = checkKlasseExistsVIAKZ(klassenBezeich)
                End If

                ' Each language code is matched with LIKE against uf_kuerzel. A match swaps the
                ' code for the subject id, so "E" with a matching id of 5 becomes "5". With no
                ' match the code itself is kept, and an empty code becomes "0". Lookup errors are
                ' swallowed and the value stays as it was.
                Dim sp1 As String = row.Item("sprache1").ToString
                Try
                    If sp1 <> "" Then
                        Dim query1 As String = " select uf_unterrichtsfach_id from svn_sd_unterrichtsfach where uf_kuerzel like '" & sp1.Replace("'", "''") & "'"
                        Dim dtSprache As DataTable = _ExecQuery.ExecQueryDTAdapter(query1, 0)
                        If dtSprache.Rows.Count > 0 Then
                            sp1 = dtSprache.Rows(0).Item("uf_unterrichtsfach_id").ToString
                        End If
                    Else
                        sp1 = "0"
                    End If
                Catch ex As Exception

                End Try

                ' Resolved the same way as sprache1.
                Dim sp2 As String = row.Item("sprache2").ToString
                Try
                    If sp2 <> "" Then
                        Dim query1 As String = " select uf_unterrichtsfach_id from svn_sd_unterrichtsfach where uf_kuerzel like '" & sp2.Replace("'", "''") & "'"
                        Dim dtSprache As DataTable = _ExecQuery.ExecQueryDTAdapter(query1, 0)
                        If dtSprache.Rows.Count > 0 Then
                            sp2 = dtSprache.Rows(0).Item("uf_unterrichtsfach_id").ToString
                        End If
                    Else
                        sp2 = "0"
                    End If
                Catch ex As Exception

                End Try

                ' Resolved the same way as sprache1.
                Dim sp3 As String = row.Item("sprache3").ToString
                Try
                    If sp3 <> "" Then
                        Dim query1 As String = " select uf_unterrichtsfach_id from svn_sd_unterrichtsfach where uf_kuerzel like '" & sp3.Replace("'", "''") & "'"
                        Dim dtSprache As DataTable = _ExecQuery.ExecQueryDTAdapter(query1, 0)
                        If dtSprache.Rows.Count > 0 Then
                            sp3 = dtSprache.Rows(0).Item("uf_unterrichtsfach_id").ToString
                        End If
                    Else
                        sp3 = "0"
                    End If
                Catch ex As Exception

                End Try

                ' The link id is computed after the language lookups, using the same max-plus-one
                ' rule with a fallback to 1.
                query = "select max(id) from schueler_in_klassen"
                Dim dtSchKla As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
                Dim max As Integer = 0
                Try
                    max = CInt(dtSchKla.Rows(0).Item("Expr1000"))
                    max = max + 1
                Catch ex As Exception
                    EM.ErrorHandlingSilent(ex, "id schueler in klassen =1")

                    max = 1
                End Try

                ' Unlike the Excel variant, the three resolved language values are written as
                ' quoted text.
                query = "Insert Into schueler_in_klassen (id,schueler_id, klasse_id,fremdsprache1_id,fremdsprache2_id,fremdsprache3_id) VALUES (" & max & ",'" & schid.Replace("'", "''") & "'," & dtKla.Rows(0).Item("id").ToString & ",'" & sp1.Replace("'", "''") & "','" & sp2.Replace("'", "''") & "','" & sp3.Replace("'", "''") & "') "
                _ExecQuery.ExecQuery(query, 0)

                insertDBKlassenSPLAN = True
                Exit Function
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Klassen Standalone#23432")

            insertDBKlassenSPLAN = False
            Exit Function
        End Try
        insertDBKlassenSPLAN = False
    End Function

    ''' <summary>
    ''' Creates a class from a row that holds id, bezeichnung and kurz_bezeichnung, but only when no
    ''' class with the same bezeichnung exists. The inserted id comes from the row's own id column.
    ''' Returns True for Standalone and SPlan whether or not a row was added.
    ''' </summary>
    Public Function insertDBKlassenSTANDALONE(row As DataRow) As Boolean
        Try
            Dim query As String = ""
            Dim checkQuery As String = ""
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                checkQuery = " Select * from klassen where bezeichnung ='" & row.Item("bezeichnung").ToString().Replace("'", "''") & "'"
                Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(checkQuery, 0)
                If dt.Rows.Count = 0 Then
                    query = "select max(id) from klassen"
                    dt = _ExecQuery.ExecQueryDTAdapter(query, 0)
                    Dim max As Integer = 0
                    Try
                        max = CInt(dt.Rows(0).Item("Expr1000"))
                        max = max + 1
                    Catch ex As Exception
                    End Try


                    ' A non-numeric row id makes FormatSqlIdLiteral throw. The catch then reports
                    ' error 33443 with the message and returns False.
                    query = "INSERT INTO klassen ( id, klassenart_id, schuljahr_id, bezeichnung, kurz_bezeichnung, jahrgangsstufe ) VALUES( " & FormatSqlIdLiteral(row.Item("id").ToString()) & ",1,1,'" & row.Item("bezeichnung").ToString().Replace("'", "''") & "','" & row.Item("kurz_bezeichnung").ToString().Replace("'", "''") & "','1')"
                    _ExecQuery.ExecQuery(query, 0)

                    dt = _ExecQuery.ExecQueryDTAdapter(checkQuery, 0)
                End If


                insertDBKlassenSTANDALONE = True
                Exit Function
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Klassen Standalone#33443" & vbNewLine & ex.Message)

            insertDBKlassenSTANDALONE = False
            Exit Function
        End Try
        insertDBKlassenSTANDALONE = False
    End Function

    ''' <summary>
    ''' Links a student to a class using the row's schueler_id and Klasse_id columns. There is no
    ''' host check and no catch, so a failed insert or a non-numeric Klasse_id goes to the caller as
    ''' an exception.
    ''' </summary>
    Public Function insertDBSCHINKLA_STANDALONE(row As DataRow) As Boolean
        Dim query As String = "select max(id) from schueler_in_klassen"
        Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
        Dim max As Integer = 0
        Try
            ' An empty table or a Null max falls into the catch, which starts at id 1.
            max = CInt(dt.Rows(0).Item("Expr1000"))
            max = max + 1
        Catch ex As Exception
            max = 1
        End Try

        query = "Insert Into schueler_in_klassen (id,schueler_id, klasse_id) VALUES (" & max & ",'" & row.Item("schueler_id").ToString.Replace("'", "''") & "'," & FormatSqlIdLiteral(row.Item("Klasse_id").ToString) & ") "
        _ExecQuery.ExecQuery(query, 0)

        Return True
    End Function

    ''' <summary>
    ''' Same insert as insertDBSCHINKLA_STANDALONE, but the student comes from the row's Id column
    ''' and the class from its Klassenid column.
    ''' </summary>
    Public Function insertDBSCHINKLA_STANDALONEExcel(row As DataRow) As Boolean
        Dim query As String = "select max(id) from schueler_in_klassen"
        Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
        Dim max As Integer = 0
        Try
            max = CInt(dt.Rows(0).Item("Expr1000"))
            max = max + 1
        Catch ex As Exception
            max = 1
        End Try

        query = "Insert Into schueler_in_klassen (id,schueler_id, klasse_id) VALUES (" & max & ",'" & row.Item("Id").ToString.Replace("'", "''") & "'," & FormatSqlIdLiteral(row.Item("Klassenid").ToString) & ") "
        _ExecQuery.ExecQuery(query, 0)

        Return True
    End Function

    ''' <summary>
    ''' Returns the students from schueler who have no schueler_in_klassen row. The full student
    ''' list is loaded, then one student is removed for each link row found.
    ''' </summary>
    Public Function checkExcelSyncSchuelerDieNichtMehrVorhanden() As DataTable
        ' The join returns two id columns, so the student's id is read below by its
        ' table-qualified name, schueler.id.
        Dim query As String = "   SELECT schueler.name, schueler.id, schueler.vorname, schueler_in_klassen.id FROM schueler_in_klassen INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id;"
        Dim dtKla As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)

        Dim query2 As String = "   SELECT schueler.name, schueler.id as schuelerid, schueler.vorname  from schueler;"
        Dim dtKla2 As DataTable = _ExecQuery.ExecQueryDTAdapter(query2, 0)


        For Each r As DataRow In dtKla.Rows
            Try
                ' The filter compares the id as a quoted string. A student with two link rows is
                ' removed on the first and not found on the second.
                Dim rowsSchueler() As DataRow = dtKla2.Select("schuelerid ='" + r.Item("schueler.id").ToString() + "'")

                If rowsSchueler.Length > 0 Then
                    dtKla2.Rows.Remove(rowsSchueler(0))
                End If
            Catch ex As Exception

            End Try
        Next

        Return dtKla2
    End Function

    ''' <summary>
    ''' Removes every student-to-class link, but only for Standalone and SPlan. It returns False for
    ''' other hosts or when the delete fails, and the failure is logged silently.
    ''' </summary>
    Public Function DeleteFromSchuelerInKlassen() As Boolean
        Try
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                Dim query3 = "Delete from schueler_in_klassen"
                _ExecQuery.ExecQuery(query3, 0)
                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes one student, matching the id as quoted text. The same host rule and return values
    ''' apply as in DeleteFromSchuelerInKlassen.
    ''' </summary>
    Public Function DeleteSchueler(schid As String) As Boolean
        Try
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                Dim query3 = "Delete from schueler where id ='" & Replace(schid, "'", "''") & "'"
                _ExecQuery.ExecQuery(query3, 0)
                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Assigns teacher klalehid to class klaid in zuord_klehrer_klassen, using a max-plus-one id.
    ''' lehrer_id is quoted text and klasse_id is a checked number.
    ''' </summary>
    Public Function insertDB_KLALehrer_STANDALONE(klaid As String, klalehid As String) As Boolean
        Dim query As String = "select max(id) from zuord_klehrer_klassen"
        Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
        Dim max As Integer = 0
        Try
            max = CInt(dt.Rows(0).Item("Expr1000"))
            max = max + 1
        Catch ex As Exception
            max = 1
        End Try

        query = "Insert Into zuord_klehrer_klassen (id,lehrer_id, klasse_id) VALUES (" & max & ",'" & Replace(klalehid, "'", "''") & "'," & FormatSqlIdLiteral(klaid) & ") "
        _ExecQuery.ExecQuery(query, 0)

        Return True
    End Function

    ''' <summary>
    ''' Parses the value as a signed whole number in the invariant culture and formats it back, so
    ''' only digits with an optional minus reach the SQL. " 12 " becomes "12" and "+7" becomes "7".
    ''' Text, decimals or values beyond the Long range throw FormatException or OverflowException.
    ''' </summary>
    Private Shared Function FormatSqlIdLiteral(value As String) As String
        Return Long.Parse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Contacts whose art is 'L', sorted by name.
    ''' </summary>
    Public Function getDB_LieferantenSVP() As DataTable
        Dim query As String = "select * from kontakte where art ='L'  order by name asc"
        Return _ExecQuery.ExecQueryDTAdapter(query, 0)
    End Function

    ''' <summary>
    ''' Only SVP reads a path, taken from wert2 of the WebcamImagePath setting. Atlantis, SPlan and
    ''' Standalone return "". ASV throws inside the Try, and like any other failure, including a
    ''' missing setting row, that ends in "".
    ''' </summary>
    Public Function getDBSVPPFADPicsPerson() As String
        Try
            Dim query As String = ""

            If m_HostAnwendung = HostProgramm.SVP Then
                query = "select * from allgemeine_angaben where schluessel = 'WebcamImagePath'"
                Return _ExecQuery.ExecQueryDTAdapter(query, 0).Rows(0).Item("wert2").ToString
            End If
            If m_HostAnwendung = HostProgramm.ASV Then
                Throw New Exception("ASV")
            End If
            If m_HostAnwendung = HostProgramm.Atlantis Then

                Return ""
            End If
            If m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Standalone Then

                Return ""
            End If

            ' Any other host gets a not-implemented report and an empty path.
            EM.ErrorHandling(New Exception(), "not implemented error#763732456")
            Return ""
        Catch ex As Exception

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' The query text depends on the host. The ASV exception is not caught here, so it reaches the
    ''' caller.
    ''' </summary>
    Public Function getDB_SchulDaten() As DataTable
        Dim query As String = ""
        If m_HostAnwendung = HostProgramm.SVP Then
            query = "Select * from schulen "
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then

            ' Atlantis columns are renamed to schule_kurz, fax, hausnr and telefon, and the query
            ' is limited to the own school (eigene_schule_jn = 'j').
            query = "select amtl_bez_1 as schule_kurz , telefax as fax, haus_nr as hausnr, plz,ort,  strasse, tel_1 as telefon,  email from schule,adresse where schule.id_hauptadresse = adresse.ad_id and eigene_schule_jn ='j'"
        ElseIf m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Standalone Then

        ElseIf m_HostAnwendung = HostProgramm.ASV Then
            Throw New Exception("ASV")
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#43787654")

        End If

        Return _ExecQuery.ExecQueryDTAdapter(query, 0)
    End Function


    ''' <summary>
    ''' Only ASV returns data. It reads the school master table through connection 1 with the
    ''' schemaASV prefix and leaves out the 'sys' row. Every other host gets Nothing.
    ''' </summary>
    Public Function getDB_SchulenASV() As DataTable

        If m_HostAnwendung = HostProgramm.ASV Then
            Dim query As String = ""
            query = "select id,schulart_kurzform,dienststellenname,schullogo from " & schemaASV & "svp_schule_stamm where id<>'sys'"

            Return _ExecQuery.ExecQueryDTAdapter(query, 1)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' SVP, ASV and Atlantis each give an id with a year label. Schild returns only the distinct
    ''' AktSchuljahr values. SPlan and Standalone get Nothing, and unknown hosts are reported and
    ''' also get Nothing.
    ''' </summary>
    Public Function getDB_Schuljahre() As DataTable
        Dim query As String = ""
        If m_HostAnwendung = HostProgramm.SVP Then
            query = "Select id, schuljahr from schuljahre  order by rangfolge desc"
            Return _ExecQuery.ExecQueryDTAdapter(query, 0)
        ElseIf m_HostAnwendung = HostProgramm.ASV Then
            query = " Select svp_wl_schuljahr.id,svp_schule_schuljahr.id as SSid,schule_stamm_id , schuljahr_id , kurzform   from " & schemaASV & "svp_schule_schuljahr  inner join    " & schemaASV & "svp_wl_schuljahr    on svp_schule_schuljahr.schuljahr_id = svp_wl_schuljahr.id "

            Return _ExecQuery.ExecQueryDTAdapter(query, 1)
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            ' Atlantis columns are renamed to id, schuljahr and rangfolge, matching the SVP
            ' result.
            query = "Select sj_id as id, schul_jahr as schuljahr, schul_jahr_akt_jn as rangfolge from schuljahr  order by schul_jahr_akt_jn ,schul_jahr desc"
            Return _ExecQuery.ExecQueryDTAdapter(query, 0)
        ElseIf m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Standalone Then
            Return Nothing
        ElseIf m_HostAnwendung = HostProgramm.Schild Then
            query = " SELECT distinct schueler.AktSchuljahr as schuljahr FROM schueler ORDER BY schueler.AktSchuljahr DESC;"
            Return _ExecQuery.ExecQueryDTAdapter(query, 1)
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#56732")
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the schuljahr of the first result row. For SVP, SPlan and Standalone the rows are
    ''' sorted by rangfolge descending, which gives the highest-ranked year among the student's
    ''' classes. If no row is found, the Rows(0) access throws to the caller.
    ''' </summary>
    Public Function getDB_SchuljahrViaSchid(schid As Integer) As String
        Dim query As String = ""

        If m_HostAnwendung = HostProgramm.SVP Then
            query = "SELECT schueler_in_klassen.schueler_id,klassen.schuljahr_id,schuljahre.rangfolge,schuljahre.schuljahr,schueler_in_klassen.id,schueler_in_klassen.klasse_id,klassen.id     FROM klassen klassen " & vbTab & "INNER JOIN schuljahre schuljahre " & vbTab & "ON klassen.schuljahr_id = schuljahre.id INNER JOIN schueler_in_klassen schueler_in_klassen" & vbTab & "ON schueler_in_klassen.klasse_id = klassen.id   WHERE(schueler_in_klassen.schueler_id =" & schid & ") ORDER BY rangfolge DESC"
        ElseIf m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Standalone Then
            ' Here the student id is compared as quoted text, while the SVP query uses it as an
            ' unquoted number.
            query = "SELECT schueler_in_klassen.*, klassen.*, schuljahre.*, schueler_in_klassen.schueler_id FROM schuljahre INNER JOIN (schueler_in_klassen INNER JOIN klassen ON schueler_in_klassen.klasse_id = klassen.id) ON schuljahre.id = klassen.schuljahr_id  WHERE ((schueler_in_klassen.schueler_id)='" & schid & "') ORDER BY rangfolge DESC;"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            query = "select akt_schuljahr as schuljahr from schueler where pu_id ='" & schid & "'"
        ElseIf m_HostAnwendung = HostProgramm.ASV Then
            Throw New Exception("ASV")
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#34342")
        End If

        Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
        Return dt.Rows(0).Item("schuljahr").ToString
    End Function

    ''' <summary>
    ''' Makes sure each bestimmung value from the Lernmittel rows exists in Bu_Orte. A name not yet
    ''' in the list is inserted through insertDB_bu_orte and added to liOrte, so many rows with the
    ''' same new location cause only one insert.
    ''' </summary>
    Private Sub ImpGetLernmittelSVPOrte(dtLernmittel As DataTable)
        Dim liOrte As New List(Of String)

        Dim query As String = "select * from Bu_Orte"
        Dim dtOrte As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
        For Each r As DataRow In dtOrte.Rows
            liOrte.Add(r.Item("OR_BEZEICHNUNG"))
        Next

        ' The maximum is set through Invoke without a Nothing check, while the per-row step below
        ' checks for Nothing first.
        m_SetProgressBarMaxValue.Invoke(dtLernmittel.Rows.Count)
        For Each r As DataRow In dtLernmittel.Rows
            If m_SetProgressBarValue IsNot Nothing Then m_SetProgressBarValue()
            Dim Ort As String = r.Item("bestimmung").ToString
            ' The match is exact and case-sensitive, and an empty bestimmung is handled like any
            ' other name.
            Dim foundInList = liOrte.Find(Function(x) x = Ort)
            If foundInList Is Nothing Then
                insertDB_bu_orte(Ort, "", "", "1")
                liOrte.Add(Ort)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Only runs for SVP, but the closing info message is shown for every host.
    ''' </summary>
    Public Sub GetLernmittelSVP()
        If m_HostAnwendung = HostProgramm.SVP Then
            Dim query As String = ""
            query = "select * from Lernmittel"
            Dim dtLernmittel As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)

            ImpGetLernmittelSVPOrte(dtLernmittel)

            ' Bu_Orte is read again after ImpGetLernmittelSVPOrte so that newly added locations
            ' have an or_id for the lookup below.
            query = "select * from Bu_Orte"
            Dim dtOrte As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)

            query = "select buchtitel1 from bu_besta"
            Dim dtBuchtitel As DataTable = _ExecQuery.ExecQueryDTAdapter(query, 0)
            Dim liBuchtitel As New List(Of String)
            For Each r As DataRow In dtBuchtitel.Rows
                liBuchtitel.Add(r.Item("buchtitel1"))
            Next

            Dim dtF As DataTable = _ExecQuery.ExecQueryDTAdapter("Select * from lernmittel_faecher", 0)

            m_SetProgressBarMaxValue.Invoke(dtLernmittel.Rows.Count)
            For Each r As DataRow In dtLernmittel.Rows
                If m_SetProgressBarValue IsNot Nothing Then m_SetProgressBarValue()
                Dim StandardLer As String = r.Item("titel").ToString
                ' A title counts as present only on an exact match with an existing buchtitel1.
                Dim foundInList = liBuchtitel.Find(Function(x) x = StandardLer)
                If String.IsNullOrEmpty(foundInList) Then
                    'insert
                    Dim Autor As String = r.Item("autor").ToString
                    Dim Verlag As String = r.Item("verlag").ToString
                    Dim Anzahl As String = r.Item("exemplare").ToString
                    Dim Preis As String = r.Item("anschaffungspreis").ToString
                    Dim Beschreibung = r.Item("beschreibung").ToString
                    Dim datum_der_registrierung = r.Item("datum_der_registrierung").ToString
                    Dim jahr_der_anschaffung = r.Item("jahr_der_anschaffung").ToString
                    Dim registriernummer = r.Item("registriernummer").ToString
                    Dim Ortid As String = r.Item("bestimmung").ToString

                    ' The location name is swapped for its or_id. If no row matches, the name
                    ' itself is passed on.
                    If Not (String.IsNullOrEmpty(Ortid)) Then
                        For Each row As DataRow In dtOrte.Rows
                            If Ortid = row.Item("or_bezeichnung").ToString Then
                                Ortid = row.Item("or_id").ToString
                                Exit For
                            End If
                        Next
                    End If

                    ' The subject goes the other way: the fach_id is swapped for the subject's
                    ' bezeichnung text. With no match, the id text stays.
                    Dim Fachid As String = r.Item("fach_id").ToString
                    If Not (String.IsNullOrEmpty(Fachid)) Then
                        For Each row As DataRow In dtF.Rows
                            If Fachid = row.Item("id").ToString Then
                                'id des fachs ist gefunden
                                Fachid = row.Item("bezeichnung").ToString
                                Exit For
                            End If
                        Next
                    End If

                    ' The arguments are positional. Preis fills three consecutive positions, and
                    ' the location id is passed third from last.
                    insertDB_BU_BESTA("", StandardLer, registriernummer, Verlag, Beschreibung, Fachid, "", jahr_der_anschaffung, Preis, Preis, Preis, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", datum_der_registrierung, Ortid, "", "")
                End If

            Next

        End If

        EM.InfoHandling("Vorgang abgeschlossen! Bitte App neu starten.")
    End Sub

#End Region

End Class
