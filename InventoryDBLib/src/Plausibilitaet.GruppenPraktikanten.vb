' Reads and writes groups (bu_gruppe), their members (bu_gruppe_person) and person records in
' bu_praktikanten, with the SQL for each call chosen by the host held in m_HostAnwendung. Every
' method builds one SQL string, doubles single quotes in the text values, and passes it to
' _ExecQuery: ExecQueryDTAdapter for reads, ExecQuery for writes and ExecQuerySilent for probes.
' How new ids are made depends on the host: a nextval sequence on SVP/ASV, a value computed from
' max(pr_id) on Standalone/SPlan/Schild, and an id the database assigns on Atlantis.
' getDB_bu_gruppe_ID returns a free ten-digit id in the form that insertDB_bu_gruppe takes as its
' id. Both insert methods for bu_praktikanten name the PR_AnlageDatum column, so they need the
' column that CheckPraktikantenDatumAnlageExists adds.
Partial Public Class Plausibilitaet

    Public Function getDB_bu_gruppe_personInclPersData(ByVal Gruppe_ID As String) As System.Data.DataTable
        Dim MyString As String = ""
        ' The new empty table is the result whenever no host branch runs a query, so callers get
        ' zero rows instead of Nothing.
        Dim MyDataTable As System.Data.DataTable = New DataTable

        ' SVP compares ids through Text() casts on both joins, so a text group id can match
        ' numeric id columns. Rows come back sorted by student surname.
        If m_HostAnwendung = helper.HostProgramm.SVP Then
            MyString = " SELECT *  FROM bu_gruppe_person bu_gruppe_person INNER JOIN bu_gruppe bu_gruppe 	ON bu_gruppe_person.gruppe_id = bu_gruppe.id	INNER JOIN schueler schueler ON Text(schueler.id) = bu_gruppe_person.schueler_id where Text(bu_gruppe_person.gruppe_id) ='" & Replace(Gruppe_ID, "'", "''") & "' order by schueler.name"
            MyDataTable = _ExecQuery.ExecQueryDTAdapter(MyString, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            ' ASV joins only the member rows with their group and does not join the student table,
            ' so no person columns come back. The rows are in no set order.
            MyString = " SELECT *  FROM bu_gruppe_person bu_gruppe_person INNER JOIN bu_gruppe bu_gruppe 	ON bu_gruppe_person.gruppe_id = bu_gruppe.id	 where Text(bu_gruppe_person.gruppe_id) ='" & Replace(Gruppe_ID, "'", "''") & "'  "
            MyDataTable = _ExecQuery.ExecQueryDTAdapter(MyString, 0)

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
            ' The column list is written out and includes the student's class and four foreign
            ' language ids from schueler_in_klassen. Because that table is joined with INNER JOIN,
            ' a group member with no schueler_in_klassen row does not appear in the result.
            MyString = "SELECT schueler.name, schueler.vorname, schueler.geschlecht, schueler.strasse, schueler.hausnr, " &
                "schueler.geburtstag, schueler.plz, schueler.ort, schueler.email1, schueler.telefon1, schueler.telefon2, schueler.LernmittLeiheJN, " &
                "schueler.TeilnReligionIn, schueler.TeilnAmReligUnt, schueler.TeilnAmEthikUnt, schueler.religion_id, bu_gruppe_person.gruppe_id, bu_gruppe_person.schueler_id, " &
                "schueler_in_klassen.klasse_id, schueler_in_klassen.fremdsprache4_id, schueler_in_klassen.fremdsprache3_id, " &
                "schueler_in_klassen.fremdsprache2_id, schueler_in_klassen.fremdsprache1_id " &
                "FROM schueler_in_klassen INNER JOIN (bu_gruppe_person INNER JOIN schueler ON bu_gruppe_person.schueler_id = schueler.id) ON schueler_in_klassen.schueler_id = schueler.id " &
                "WHERE (((bu_gruppe_person.gruppe_id)='" & Replace(Gruppe_ID, "'", "''") & "')) ORDER BY schueler.name;"
            MyDataTable = _ExecQuery.ExecQueryDTAdapter(MyString, 0)

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' Atlantis stores names in name_1, name_2 and s_geschl, and the aliases expose them as
            ' Name, vorname and geschlecht, the names the other hosts return. The student is
            ' matched on pu_id, not id.
            MyString = " SELECT *, name_1 as Name, name_2 as vorname, s_geschl as geschlecht " &
                " FROM  bu_gruppe_person INNER JOIN  bu_gruppe" &
                " 	ON bu_gruppe_person.gruppe_id = bu_gruppe.id" &
                "	INNER JOIN  schueler ON  (schueler.pu_id) = bu_gruppe_person.schueler_id" &
                " where  (bu_gruppe_person.gruppe_id) ='" & Replace(Gruppe_ID, "'", "''") & "' order by schueler.name_1"
            MyDataTable = _ExecQuery.ExecQueryDTAdapter(MyString, 0)


        Else
            EM.ErrorHandling(New Exception, "not implemented error#412")
        End If
        Return MyDataTable
    End Function

    ''' <summary>
    ''' Adds one person to a group. isSchueler decides whether person_id goes into schueler_id or
    ''' into lehrer_id, and the other column is left out. Both ids are trimmed before their quotes
    ''' are doubled.
    ''' </summary>
    Public Sub insertDB_bu_gruppe_person(ByVal gruppe_id As String, ByVal person_id As String, ByVal isSchueler As Boolean)
        Dim MyString As String = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            If isSchueler = True Then
                ' On SVP and ASV the row id is drawn with nextval from the IDBU_GRUPPE_PERSON_seq
                ' sequence.
                MyString = "INSERT INTO bu_gruppe_person (ID,gruppe_id ,schueler_id) VALUES(nextval('IDBU_GRUPPE_PERSON_seq'),'" & Trim(gruppe_id).Replace("'", "''") & "','" & Trim(person_id).Replace("'", "''") & "')"
            Else
                MyString = "INSERT INTO bu_gruppe_person (ID,gruppe_id ,lehrer_id) VALUES(nextval('IDBU_GRUPPE_PERSON_seq'),'" & Trim(gruppe_id).Replace("'", "''") & "','" & Trim(person_id).Replace("'", "''") & "')"
            End If

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Atlantis Or m_HostAnwendung = helper.HostProgramm.Schild Then
            If isSchueler = True Then
                ' These hosts leave the ID column out of the insert, so the database has to fill
                ' it itself.
                MyString = "INSERT INTO bu_gruppe_person ( gruppe_id ,schueler_id) VALUES('" & Trim(gruppe_id).Replace("'", "''") & "','" & Trim(person_id).Replace("'", "''") & "')"
            Else
                MyString = "INSERT INTO bu_gruppe_person ( gruppe_id ,lehrer_id) VALUES('" & Trim(gruppe_id).Replace("'", "''") & "','" & Trim(person_id).Replace("'", "''") & "')"
            End If

        Else
            EM.ErrorHandling(New Exception, "insertDB_bu_gruppe_person: nichts implementiert")
        End If

        _ExecQuery.ExecQuery(MyString, 0)

    End Sub

    ''' <summary>
    ''' Removes one student from one group. It matches only schueler_id, so rows that hold a
    ''' lehrer_id are never removed here. The result is True only when ExecQuery returns 1: a return
    ''' of 0, or of 2 for duplicate membership rows, gives False.
    ''' </summary>
    Public Function deleteDB_bu_gruppe_person(ByVal Gruppe_ID As String, ByVal Sch_id As String) As Boolean
        Dim MyString As String
        Dim Recordreturn As Integer
        MyString = "DELETE FROM BU_gruppe_person WHERE gruppe_Id = '" & Replace(Gruppe_ID, "'", "''") & "' AND schueler_id = '" & Replace(Sch_id, "'", "''") & "'"
        Recordreturn = _ExecQuery.ExecQuery(MyString, 0)

        If Recordreturn = 1 Then
            deleteDB_bu_gruppe_person = True
        Else
            deleteDB_bu_gruppe_person = False
        End If
    End Function

    ''' <summary>
    ''' Empties a group by deleting all of its member rows, student and teacher alike. The bu_gruppe
    ''' row stays.
    ''' </summary>
    Public Sub deleteDB_bu_gruppe_personALL(ByVal Gruppe_ID As String)
        Dim MyString As String
        MyString = "DELETE FROM BU_gruppe_person WHERE gruppe_Id = '" & Replace(Gruppe_ID, "'", "''") & "' "
        _ExecQuery.ExecQuery(MyString, 0)

    End Sub

    ''' <summary>
    ''' Deletes the member rows first and then the group row, so no bu_gruppe_person row is left
    ''' pointing at a removed group. The two statements are not wrapped in a transaction, so if the
    ''' second one throws, the members are already gone and the result is False.
    ''' </summary>
    Public Function deleteDB_bu_gruppe(ByVal Gruppe_ID As String) As Boolean
        Dim MyString As String
        Try
            MyString = "DELETE FROM BU_gruppe_person WHERE gruppe_id = '" & Replace(Gruppe_ID, "'", "''") & "'"
            _ExecQuery.ExecQuery(MyString, 0)

            MyString = "DELETE FROM BU_gruppe WHERE Id = '" & Replace(Gruppe_ID, "'", "''") & "'"
            _ExecQuery.ExecQuery(MyString, 0)
            Return True
        Catch ex As Exception
            EM.ErrorHandling(ex, "")
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Stores a new group under the id the caller passes in, for example one from
    ''' getDB_bu_gruppe_ID, and returns that same id. The text values are not shortened here, unlike
    ''' in updateDB_bu_gruppe.
    ''' </summary>
    Public Function insertDB_bu_gruppe(ByVal id As String, ByVal gruppe_bez As String, ByVal schulart As String, ByVal fach As String, ByVal jahrgang As String) As String
        Dim MyString As String

        MyString = "INSERT INTO bu_gruppe (ID,gruppe_bez ,schulart ,fach ,jahrgang) VALUES('" & Replace(id, "'", "''") & "','" & Replace(gruppe_bez, "'", "''") & "','" & Replace(schulart, "'", "''") & "','" & Replace(fach, "'", "''") & "','" & Replace(jahrgang, "'", "''") & "')"
        _ExecQuery.ExecQuery(MyString, 0)
        Return id
    End Function

    Public Function updateDB_bu_gruppe(ByVal id As String, ByVal gruppe_bez As String, ByVal schulart As String, ByVal fach As String, ByVal jahrgang As String) As Integer
        Dim MyString As String

        ' Each text value is cut to 254 characters before its quotes are doubled. The id is not
        ' cut.
        MyString = "UPDATE  bu_gruppe SET  gruppe_bez =  '" & Left(gruppe_bez, 254).Replace("'", "''") & "', schulart =  '" & Left(schulart, 254).Replace("'", "''") & "', fach =  '" & Left(fach, 254).Replace("'", "''") & "', jahrgang =  '" & Left(jahrgang, 254).Replace("'", "''") & "' WHERE ID = '" & Replace(id, "'", "''") & "'"
        ' The Integer that ExecQuery returns is passed straight back to the caller.
        Return _ExecQuery.ExecQuery(MyString, 0)

    End Function

    ''' <summary>
    ''' Looks for a group id that is not yet in use. It starts at the row count plus one and probes
    ''' upward, formatting each candidate as a ten-digit string with leading zeros.
    ''' </summary>
    Public Function getDB_bu_gruppe_ID() As String
        Dim MyDatatable As DataTable
        Dim MyString As String
        Dim myint As Integer
        Dim DTLen As Integer
        Dim Counter = 0
        Try
            MyString = "select count(id) from bu_gruppe"

            MyDatatable = _ExecQuery.ExecQueryDTAdapter(MyString, 0)
            ' The count(id) value is read from the first cell of the first row. For 5 groups the
            ' first candidate is 6, written as 0000000006.
            myint = CInt((Trim(MyDatatable.Rows(0).Item(0).ToString)))
            myint = myint + 1
            Do
                Counter = Counter + 1
                ' Each pass looks for a group row that already has the candidate id. The loop ends
                ' at the first candidate that matches no row.
                MyDatatable = _ExecQuery.ExecQueryDTAdapter("select * from bu_gruppe where id ='" & myint.ToString("0000000000") & "'", 0)
                DTLen = MyDatatable.Rows.Count
                If DTLen > 0 Then
                    ' The first ten probes that find a taken id step by 1. From the eleventh on
                    ' they step by 10. With count 5, if ids 6 to 15 are taken (probes 1 to 10),
                    ' probe 11 tries 16, and if that is taken too the next try is 26.
                    If Counter > 10 Then
                        myint = myint + 10
                        Continue Do
                    End If
                    myint = myint + 1
                    Continue Do
                End If
                Exit Do
            Loop
            getDB_bu_gruppe_ID = myint.ToString("0000000000")
        Catch ex As Exception
            ' If the count query or the conversion throws, the result is the bare "1" without the
            ' ten-digit padding, and whether it is free is not checked.
            getDB_bu_gruppe_ID = "1"
        End Try
    End Function
    ''' <summary>
    ''' Detects whether PR_AnlageDatum exists by running a select on it through ExecQuerySilent. A
    ''' False result (the query failed) counts as the column missing.
    ''' </summary>
    Public Sub CheckPraktikantenDatumAnlageExists()
        Dim MyString As String
        Dim isMissing As Nullable(Of Boolean)
        MyString = "select PR_AnlageDatum from BU_PRAKTIKANTEN"
        isMissing = Not _ExecQuery.ExecQuerySilent(MyString, 0)

        If isMissing = True Then
            ' The new column is a nullable varchar(25), so a row can hold the creation date only
            ' as text.
            MyString = "alter table BU_PRAKTIKANTEN add Column PR_AnlageDatum varchar(25) Null"
            _ExecQuery.ExecQuerySilent(MyString, 0)
            ' The four BU_CONFIG columns are added only on the run that first adds PR_AnlageDatum.
            ' On SVP/ASV they are text columns in one ALTER with repeated add Column clauses. On
            ' Standalone/SPlan they are Memo columns in a single comma-separated list.
            If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
                MyString = "alter table BU_CONFIG add Column  confBestaBesta text NULL, add Column confBestaExempl text NULL, add Column confPaketExempl text NULL, add Column confPaketSelNewExempl text NULL"
            ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
                MyString = "alter table BU_CONFIG add Column  confBestaBesta Memo NULL,confBestaExempl Memo NULL,confPaketExempl Memo NULL,confPaketSelNewExempl Memo NULL"
            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                'nichts tun
            Else
                EM.ErrorHandling(New Exception, "error#47231467")
            End If
            _ExecQuery.ExecQuerySilent(MyString, 0)
        End If
    End Sub

    Public Function GetDB_BU_Praktikanten_ALLE() As System.Data.DataTable
        Dim MyString As String
        ' Returns every row, sorted by surname and then first name.
        MyString = "SELECT * from bu_praktikanten order by pr_name,pr_vorname"
        Return _ExecQuery.ExecQueryDTAdapter(MyString, 0)
    End Function

    ''' <summary>
    ''' Copies an existing DataRow into bu_praktikanten and keeps its pr_id. That value is written
    ''' without quotes, so it has to be numeric text.
    ''' </summary>
    Public Sub insert_DB_PRAKTIKANTEN(row As System.Data.DataRow)
        Dim MyString As String = ""
        ' "-" is written when the row's table has no PR_AnlageDatum column or the value is DBNull.
        Dim pr_anlagedat As String = "-"
        If row.Table.Columns.Contains("PR_AnlageDatum") AndAlso Not IsDBNull(row.Item("PR_AnlageDatum")) Then pr_anlagedat = CType(row.Item("PR_AnlageDatum"), String)
        ' All three host branches build the same statement. Schild is not among the hosts handled
        ' in this overload.
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            MyString = "INSERT INTO  bu_praktikanten( pr_id, pr_name, pr_vorname, pr_geschlecht, pr_strasse, pr_hausnr, pr_plz, " &
                "pr_ort, pr_email, pr_telefon_1, pr_telefon_2, pr_religion_1_id, pr_religion_2_id, pr_sprache_1, " &
                "pr_sprache_2, pr_sprache_3,PR_Konfession,PR_GEBURTSTAG,PR_AnlageDatum)" &
                "   VALUES(" & row.Item("pr_id").ToString & ",'" & row.Item("pr_name").ToString.Replace("'", "''") & "', '" & row.Item("pr_vorname").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_geschlecht").ToString.Replace("'", "''") & "', '" & row.Item("pr_strasse").ToString.Replace("'", "''") & "', '" & row.Item("pr_hausnr").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_plz").ToString.Replace("'", "''") & "', '" & row.Item("pr_ort").ToString.Replace("'", "''") & "', '" & row.Item("pr_email").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_telefon_1").ToString.Replace("'", "''") & "', '" & row.Item("pr_telefon_2").ToString.Replace("'", "''") & "', '" & row.Item("pr_religion_1_id").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_religion_2_id").ToString.Replace("'", "''") & "', '" & row.Item("pr_sprache_1").ToString.Replace("'", "''") & "', '" & row.Item("pr_sprache_2").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_sprache_3").ToString.Replace("'", "''") & "','" & row.Item("pr_konfession").ToString.Replace("'", "''") & "','" & CDate(row.Item("pr_geburtstag")).ToShortDateString & "','" & Replace(pr_anlagedat, "'", "''") & "')"

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
            MyString = "INSERT INTO  bu_praktikanten( pr_id, pr_name, pr_vorname, pr_geschlecht, pr_strasse, pr_hausnr, pr_plz, " &
                "pr_ort, pr_email, pr_telefon_1, pr_telefon_2, pr_religion_1_id, pr_religion_2_id, pr_sprache_1, " &
                "pr_sprache_2, pr_sprache_3,PR_Konfession,PR_GEBURTSTAG,PR_AnlageDatum)" &
                "   VALUES(" & row.Item("pr_id").ToString & ",'" & row.Item("pr_name").ToString.Replace("'", "''") & "', '" & row.Item("pr_vorname").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_geschlecht").ToString.Replace("'", "''") & "', '" & row.Item("pr_strasse").ToString.Replace("'", "''") & "', '" & row.Item("pr_hausnr").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_plz").ToString.Replace("'", "''") & "', '" & row.Item("pr_ort").ToString.Replace("'", "''") & "', '" & row.Item("pr_email").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_telefon_1").ToString.Replace("'", "''") & "', '" & row.Item("pr_telefon_2").ToString.Replace("'", "''") & "', '" & row.Item("pr_religion_1_id").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_religion_2_id").ToString.Replace("'", "''") & "', '" & row.Item("pr_sprache_1").ToString.Replace("'", "''") & "', '" & row.Item("pr_sprache_2").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_sprache_3").ToString.Replace("'", "''") & "','" & row.Item("pr_konfession").ToString.Replace("'", "''") & "','" & CDate(row.Item("pr_geburtstag")).ToShortDateString & "','" & Replace(pr_anlagedat, "'", "''") & "')"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            MyString = "INSERT INTO  bu_praktikanten( pr_id, pr_name, pr_vorname, pr_geschlecht, pr_strasse, pr_hausnr, pr_plz, " &
                "pr_ort, pr_email, pr_telefon_1, pr_telefon_2, pr_religion_1_id, pr_religion_2_id, pr_sprache_1, " &
                "pr_sprache_2, pr_sprache_3,PR_Konfession,PR_GEBURTSTAG,PR_AnlageDatum)" &
                "   VALUES(" & row.Item("pr_id").ToString & ",'" & row.Item("pr_name").ToString.Replace("'", "''") & "', '" & row.Item("pr_vorname").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_geschlecht").ToString.Replace("'", "''") & "', '" & row.Item("pr_strasse").ToString.Replace("'", "''") & "', '" & row.Item("pr_hausnr").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_plz").ToString.Replace("'", "''") & "', '" & row.Item("pr_ort").ToString.Replace("'", "''") & "', '" & row.Item("pr_email").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_telefon_1").ToString.Replace("'", "''") & "', '" & row.Item("pr_telefon_2").ToString.Replace("'", "''") & "', '" & row.Item("pr_religion_1_id").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_religion_2_id").ToString.Replace("'", "''") & "', '" & row.Item("pr_sprache_1").ToString.Replace("'", "''") & "', '" & row.Item("pr_sprache_2").ToString.Replace("'", "''") & "', '" &
                row.Item("pr_sprache_3").ToString.Replace("'", "''") & "','" & row.Item("pr_konfession").ToString.Replace("'", "''") & "','" & CDate(row.Item("pr_geburtstag")).ToShortDateString & "','" & Replace(pr_anlagedat, "'", "''") & "')"
        Else
            EM.ErrorHandling(New Exception, "not implemented error#464467")
        End If
        _ExecQuery.ExecQuery(MyString, 0)
    End Sub

    ''' <summary>
    ''' Creates a new record from single values and returns the id it was stored under, or
    ''' "000000000" for a host that is not handled.
    ''' </summary>
    Public Function insert_DB_PRAKTIKANTEN(ByVal PR_GEBdat As Date, ByVal PR_Konfession As String, ByVal PR_Name As String, ByVal PR_Ort As String,
    ByVal PR_Sprache1 As String, ByVal PR_Sprache2 As String, ByVal PR_Sprache3 As String, ByVal PR_Strasse As String, ByVal PR_Vorname As String, ByVal PR_geschlecht As String,
     ByVal pr_hausnr As String,
     ByVal pr_plz As String,
     ByVal pr_email As String,
     ByVal pr_telefon1 As String,
     ByVal pr_telefon2 As String,
     ByVal PR_religion_ID As String,
     ByVal PR_religionID2 As String,
     ByVal PR_Anlagedatum As String) As String
        Dim MyString As String = ""
        Dim pr_id As String = ""
        Dim myDatatable As System.Data.DataTable
        ' The religion values are handed to MapReliUnterrichtDatalistIDBezeichnung first. The sex
        ' value and the three language values are replaced by what their mapping helpers return,
        ' so those returned forms are what gets stored.
        MapReliUnterrichtDatalistIDBezeichnung(PR_religion_ID, PR_religionID2)
        PR_geschlecht = MapGeschlechtWeiblichAufW(PR_geschlecht)
        PR_Sprache1 = convertSprachBezeichnungToId(PR_Sprache1)
        PR_Sprache2 = convertSprachBezeichnungToId(PR_Sprache2)
        PR_Sprache3 = convertSprachBezeichnungToId(PR_Sprache3)


        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            MyString = "INSERT INTO  bu_praktikanten( pr_id, pr_name, pr_vorname, pr_geschlecht, pr_strasse, pr_hausnr, pr_plz, " &
                "pr_ort, pr_email, pr_telefon_1, pr_telefon_2, pr_religion_1_id, pr_religion_2_id, pr_sprache_1, " &
                "pr_sprache_2, pr_sprache_3,PR_Konfession,PR_GEBURTSTAG,PR_AnlageDatum)" &
                "   VALUES(nextval('IDBU_PRAKTIKANTEN_seq'),'" & PR_Name.Replace("'", "''") & "', '" & PR_Vorname.Replace("'", "''") & "', '" &
                PR_geschlecht.Replace("'", "''") & "', '" & PR_Strasse.Replace("'", "''") & "', '" & pr_hausnr.Replace("'", "''") & "', '" &
                pr_plz.Replace("'", "''") & "', '" & PR_Ort.Replace("'", "''") & "', '" & pr_email.Replace("'", "''") & "', '" &
                pr_telefon1.Replace("'", "''") & "', '" & pr_telefon2.Replace("'", "''") & "', '" & PR_religion_ID.Replace("'", "''") & "', '" & PR_religionID2.Replace("'", "''") & "', '" &
                PR_Sprache1.Replace("'", "''") & "', '" & PR_Sprache2.Replace("'", "''") & "', '" & PR_Sprache3.Replace("'", "''") & "','" & PR_Konfession.Replace("'", "''") & "','" & PR_GEBdat.ToShortDateString.Replace("'", "''") & "','" & Replace(PR_Anlagedatum, "'", "''") & "')"

        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
            ' The id is computed here from the current largest pr_id, read by the column name
            ' Expr1000.
            myDatatable = _ExecQuery.ExecQueryDTAdapter("SELECT max(pr_id) FROM bu_praktikanten", 0)
            Try
                ' A maximum below 900000000 is lifted into the 900000000 range: max 42 gives
                ' 900000043. A maximum already in that range just goes up by one: 900000005 gives
                ' 900000006.
                If CDbl(myDatatable.Rows(0).Item("Expr1000")) < 900000000 Then
                    pr_id = CStr(CDbl(myDatatable.Rows(0).Item("Expr1000")) + 900000000 + 1)
                Else
                    pr_id = CDbl(myDatatable.Rows(0).Item("Expr1000").ToString) + 1
                End If


            Catch ex As Exception
                ' Any failure falls back to 900000001. That includes an empty table, where max is
                ' DBNull and CDbl throws.
                pr_id = 900000001
            End Try

            MyString = "INSERT INTO  bu_praktikanten(pr_id,  pr_name, pr_vorname, pr_geschlecht, pr_strasse, pr_hausnr, pr_plz, " &
                "pr_ort, pr_email, pr_telefon_1, pr_telefon_2, pr_religion_1_id, pr_religion_2_id, pr_sprache_1, " &
                "pr_sprache_2, pr_sprache_3,PR_Konfession,PR_GEBURTSTAG,PR_AnlageDatum)" &
                "   VALUES('" & pr_id & "','" & PR_Name.Replace("'", "''") & "', '" & PR_Vorname.Replace("'", "''") & "', '" &
                PR_geschlecht.Replace("'", "''") & "', '" & PR_Strasse.Replace("'", "''") & "', '" & pr_hausnr.Replace("'", "''") & "', '" &
                pr_plz.Replace("'", "''") & "', '" & PR_Ort.Replace("'", "''") & "', '" & pr_email.Replace("'", "''") & "', '" &
                pr_telefon1.Replace("'", "''") & "', '" & pr_telefon2.Replace("'", "''") & "', '" & PR_religion_ID.Replace("'", "''") & "', '" & PR_religionID2.Replace("'", "''") & "', '" &
                PR_Sprache1.Replace("'", "''") & "', '" & PR_Sprache2.Replace("'", "''") & "', '" & PR_Sprache3.Replace("'", "''") & "','" & PR_Konfession.Replace("'", "''") & "','" & PR_GEBdat.ToShortDateString.Replace("'", "''") & "','" & Replace(PR_Anlagedatum, "'", "''") & "')"


        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' Atlantis leaves pr_id out of the column list, so the database assigns it.
            MyString = "INSERT INTO  bu_praktikanten(  pr_name, pr_vorname, pr_geschlecht, pr_strasse, pr_hausnr, pr_plz, " &
                "pr_ort, pr_email, pr_telefon_1, pr_telefon_2, pr_religion_1_id, pr_religion_2_id, pr_sprache_1, " &
                "pr_sprache_2, pr_sprache_3,PR_Konfession,PR_GEBURTSTAG,PR_AnlageDatum)" &
                "   VALUES('" & PR_Name.Replace("'", "''") & "', '" & PR_Vorname.Replace("'", "''") & "', '" &
                PR_geschlecht.Replace("'", "''") & "', '" & PR_Strasse.Replace("'", "''") & "', '" & pr_hausnr.Replace("'", "''") & "', '" &
                pr_plz.Replace("'", "''") & "', '" & PR_Ort.Replace("'", "''") & "', '" & pr_email.Replace("'", "''") & "', '" &
                pr_telefon1.Replace("'", "''") & "', '" & pr_telefon2.Replace("'", "''") & "', '" & PR_religion_ID.Replace("'", "''") & "', '" & PR_religionID2.Replace("'", "''") & "', '" &
                PR_Sprache1.Replace("'", "''") & "', '" & PR_Sprache2.Replace("'", "''") & "', '" & PR_Sprache3.Replace("'", "''") & "','" & PR_Konfession.Replace("'", "''") & "','" & PR_GEBdat.ToShortDateString.Replace("'", "''") & "','" & Replace(PR_Anlagedatum, "'", "''") & "')"

        Else
            EM.ErrorHandling(New Exception, "not implemented error#464467")
        End If
        _ExecQuery.ExecQuery(MyString, 0)

        ' After the insert, max(pr_id) is read again. SVP/ASV take it from the column named max,
        ' and Atlantis takes the first column. Both treat the largest id as the row just written.
        ' Standalone/SPlan/Schild return the id computed above and ignore this query.
        myDatatable = _ExecQuery.ExecQueryDTAdapter("SELECT max(pr_id) FROM bu_praktikanten", 0)
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            insert_DB_PRAKTIKANTEN = myDatatable.Rows(0).Item("max").ToString
        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
            insert_DB_PRAKTIKANTEN = pr_id
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            insert_DB_PRAKTIKANTEN = myDatatable.Rows(0).Item(0).ToString
        Else
            EM.ErrorHandling(New Exception, "not implemented error#0978987")
            Return "000000000"
        End If
    End Function

    ''' <summary>
    ''' Overwrites every stored field of the record whose pr_id matches, and returns what ExecQuery
    ''' returns. PR_AnlageDatum is not in the SET list, so the creation date from the insert is
    ''' kept.
    ''' </summary>
    Public Function update_DB_PRAKTIKANTEN(ByVal pr_id As String, ByVal PR_GEBdat As Date, ByVal PR_Konfession As String, ByVal PR_Name As String, ByVal PR_Ort As String,
ByVal PR_Reli_HJ1 As String, ByVal PR_Reli_HJ2 As String, ByVal PR_Sprache1 As String, ByVal PR_Sprache2 As String, ByVal PR_Sprache3 As String,
ByVal PR_Strasse As String, ByVal PR_Vorname As String, ByVal PR_geschlecht As String,
                                        ByVal pr_hausnr As String,
ByVal pr_plz As String,
ByVal pr_email As String,
ByVal pr_telefon1 As String,
ByVal pr_telefon2 As String,
ByVal PR_religion_ID As String,
ByVal PR_religionID2 As String
) As Integer
        Dim MyString As String
        ' The same mappings as on insert are applied, but here the religion pair passed is
        ' PR_Reli_HJ1/PR_Reli_HJ2, and those two values fill pr_religion_1_id and
        ' pr_religion_2_id.
        MapReliUnterrichtDatalistIDBezeichnung(PR_Reli_HJ1, PR_Reli_HJ2)
        PR_geschlecht = MapGeschlechtWeiblichAufW(PR_geschlecht)
        PR_Sprache1 = convertSprachBezeichnungToId(PR_Sprache1)
        PR_Sprache2 = convertSprachBezeichnungToId(PR_Sprache2)
        PR_Sprache3 = convertSprachBezeichnungToId(PR_Sprache3)
        MyString = ""

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            ' The three host branches build the same statement text.
            MyString = "UPDATE bu_praktikanten set  pr_name='" & PR_Name.Replace("'", "''") & "', pr_vorname='" & PR_Vorname.Replace("'", "''") & "', pr_geschlecht='" & PR_geschlecht.Replace("'", "''") & "', " &
                "pr_strasse='" & PR_Strasse.Replace("'", "''") & "', pr_hausnr='" & pr_hausnr.Replace("'", "''") & "', pr_plz='" & pr_plz.Replace("'", "''") & "', pr_ort='" & PR_Ort.Replace("'", "''") & "', " &
                "pr_email='" & pr_email.Replace("'", "''") & "', pr_telefon_1='" & pr_telefon1.Replace("'", "''") & "', pr_telefon_2 ='" & pr_telefon2.Replace("'", "''") & "', " &
                "pr_religion_1_id='" & PR_Reli_HJ1.Replace("'", "''") & "', pr_religion_2_id='" & PR_Reli_HJ2.Replace("'", "''") & "', pr_sprache_1='" &
                PR_Sprache1.Replace("'", "''") & "', pr_sprache_2='" & PR_Sprache2.Replace("'", "''") & "', pr_sprache_3='" & PR_Sprache3.Replace("'", "''") & "',PR_Konfession='" & PR_Konfession.Replace("'", "''") & "', PR_GEBURTSTAG='" & PR_GEBdat.ToShortDateString.Replace("'", "''") & "' where pr_id='" & Replace(pr_id, "'", "''") & "'"
        ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
            MyString = "UPDATE bu_praktikanten set  pr_name='" & PR_Name.Replace("'", "''") & "', pr_vorname='" & PR_Vorname.Replace("'", "''") & "', pr_geschlecht='" & PR_geschlecht.Replace("'", "''") & "', " &
                "pr_strasse='" & PR_Strasse.Replace("'", "''") & "', pr_hausnr='" & pr_hausnr.Replace("'", "''") & "', pr_plz='" & pr_plz.Replace("'", "''") & "', pr_ort='" & PR_Ort.Replace("'", "''") & "', " &
                "pr_email='" & pr_email.Replace("'", "''") & "', pr_telefon_1='" & pr_telefon1.Replace("'", "''") & "', pr_telefon_2 ='" & pr_telefon2.Replace("'", "''") & "', " &
                "pr_religion_1_id='" & PR_Reli_HJ1.Replace("'", "''") & "', pr_religion_2_id='" & PR_Reli_HJ2.Replace("'", "''") & "', pr_sprache_1='" &
                PR_Sprache1.Replace("'", "''") & "', pr_sprache_2='" & PR_Sprache2.Replace("'", "''") & "', pr_sprache_3='" & PR_Sprache3.Replace("'", "''") & "',PR_Konfession='" & PR_Konfession.Replace("'", "''") & "', PR_GEBURTSTAG='" & PR_GEBdat.ToShortDateString.Replace("'", "''") & "' where pr_id='" & Replace(pr_id, "'", "''") & "'"
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            MyString = "UPDATE bu_praktikanten set  pr_name='" & PR_Name.Replace("'", "''") & "', pr_vorname='" & PR_Vorname.Replace("'", "''") & "', pr_geschlecht='" & PR_geschlecht.Replace("'", "''") & "', " &
                "pr_strasse='" & PR_Strasse.Replace("'", "''") & "', pr_hausnr='" & pr_hausnr.Replace("'", "''") & "', pr_plz='" & pr_plz.Replace("'", "''") & "', pr_ort='" & PR_Ort.Replace("'", "''") & "', " &
                "pr_email='" & pr_email.Replace("'", "''") & "', pr_telefon_1='" & pr_telefon1.Replace("'", "''") & "', pr_telefon_2 ='" & pr_telefon2.Replace("'", "''") & "', " &
                "pr_religion_1_id='" & PR_Reli_HJ1.Replace("'", "''") & "', pr_religion_2_id='" & PR_Reli_HJ2.Replace("'", "''") & "', pr_sprache_1='" &
                PR_Sprache1.Replace("'", "''") & "', pr_sprache_2='" & PR_Sprache2.Replace("'", "''") & "', pr_sprache_3='" & PR_Sprache3.Replace("'", "''") & "',PR_Konfession='" & PR_Konfession.Replace("'", "''") & "', PR_GEBURTSTAG='" & PR_GEBdat.ToShortDateString.Replace("'", "''") & "' where pr_id='" & Replace(pr_id, "'", "''") & "'"

        Else
            EM.ErrorHandling(New Exception, "not implemented error#438765")
        End If

        Return _ExecQuery.ExecQuery(MyString, 0)

    End Function

    ''' <summary>
    ''' Deletes one record inside a transaction, together with the update and log entry that go with
    ''' it. It returns 1 on success, or 0 when any step throws and the whole transaction is rolled
    ''' back.
    ''' </summary>
    Public Function deleteDB_PRAKTIKANTEN(ByVal pr_id As String) As Integer
        Dim MyString As String
        Try
            _ExecQuery.TransactionBegin()
            ' The INDI update with the characters N and U runs before the delete, in the same
            ' transaction, so it is undone as well if the delete or the log write fails.
            Call Me.updateDB_BU_INDIRueckgabePauschalSchueler(pr_id, CType("N", Char), CType("U", Char))

            MyString = "Delete from bu_praktikanten where PR_ID = '" & Replace(pr_id, "'", "''") & "'"
            _ExecQuery.ExecQuery(MyString, 0)
            ' The log entry uses the fixed id 0000000000 and the Praktikant_geloescht event for
            ' the removed pr_id. It is written before the commit, so the removal and its log entry
            ' are committed together or not at all.
            Me.insertDB_BU_LOG_BU_INDI("0000000000", CType("U", Char), pr_id, InventoryBibliothek.VorgangLMVergabe.Praktikant_geloescht, True)

            _ExecQuery.TransactionCommit()
        Catch ex As Exception
            _ExecQuery.TransactionRollBack()
            EM.ErrorHandling(ex, "deleteDB_PRAKTIKANTEN")
            Return 0
        End Try
        Return 1
    End Function


End Class
