' Imports classes, pupils and teachers from DataRows into the klassen, schueler and lehrer tables
' by building SQL text and running it through _ExecQuery. Separate Excel, SPlan and standalone
' variants exist because each expects a different set of source column names. Every insert or
' update acts only when m_HostAnwendung is Standalone or SPlan, and otherwise returns False
' without touching the database. Text values have each single quote doubled before being placed
' inside quoted literals, and numeric values pass through SqlZahl. Where a new id is generated,
' the current maximum is read first and the insert follows, so those two calls must stay in that
' order against the same table.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Globalization
Imports helper
Imports EvaluateObjects
Imports Data_Access_Class
Imports Execute_Query_Class


Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Adds a class row only if checkKlasseExistsVIAId finds no row for the source Id. It returns
    ''' True in host mode even when nothing was inserted, and False on error or outside host mode.
    ''' </summary>
    Public Function insertDBKlassenExcel(ByVal row As DataRow) As Boolean
        Try
            Dim SQL As String = ""

            ' Or does not short-circuit in VB, but both sides only compare enum values, so
            ' evaluating both has no side effect.
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                ' The row's Id is used only for the existence check; the stored id comes from the
                ' max(id) query below, not from the source row.
                If row("Id").ToString <> "" Then
                    Dim dt As DataTable = checkKlasseExistsVIAId(row("Id").ToString)
                    If dt.Rows.Count = 0 Then
                        ' The unnamed max(id) result is read below through the column name
                        ' Expr1000, so changing this query, for example by adding an alias,
                        ' changes the name that must be read.
                        SQL = "select max(id) from klassen"
                        dt = _ExecQuery.ExecQueryDTAdapter(SQL, 0)
                        Dim idKlasse As Integer = 0
                        Try
                            ' If klassen is empty, max returns a null value, CInt throws and the
                            ' catch falls back to 1. A current maximum of 41 gives 42.
                            idKlasse = CInt(dt.Rows(0)("Expr1000")) + 1
                        Catch ex As Exception
                            idKlasse = 1
                        End Try

                        ' Only KlassenBezeichnung comes from the source and fills both bezeichnung
                        ' and kurz_bezeichnung; klassenart_id, schuljahr_id and jahrgangsstufe are
                        ' fixed at 1.
                        SQL = "INSERT INTO klassen ( id, klassenart_id, schuljahr_id, bezeichnung, kurz_bezeichnung, jahrgangsstufe ) VALUES( " & idKlasse & "," & 1 & "," & 1 & ",'" & row("KlassenBezeichnung").ToString.Replace("'", "''") & "','" & row("KlassenBezeichnung").ToString.Replace("'", "''") & "','" & "1" & "')"

                        _ExecQuery.ExecQuery(SQL, 0)
                    End If

                End If

                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Klassen Standalone#234" & vbCrLf & ex.Message)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inserts one pupil from an Excel row, using the row's own id rather than a generated one. The
    ''' street and house number are merged into the strasse column.
    ''' </summary>
    Public Function insertDBSchuelerExcel(ByVal row As DataRow) As Boolean
        Try
            Dim SQL As String = ""
            ' An empty id rejects the row before the host mode is checked.
            If String.IsNullOrEmpty(row("id").ToString) Then
                Return False
            End If

            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                Dim konfessNr As String = "3007"
                Dim txt As String

                    Try
                        txt = row("KonfessHJ1Id").ToString.ToUpper()

                        ' The text is upper-cased first, so "ev" and "Evangelisch" both give 3001.
                        ' Any value not listed, including an empty cell, falls to Case Else and
                        ' gives 3009.
                        Select Case txt
                            Case "EV", "EVANGELISCH"
                                konfessNr = "3001"
                            Case "RK", "RÖMISCH-KATHOLISCH"
                                konfessNr = "3002"
                            Case "OK"
                                konfessNr = "3006"
                            Case "KEINE RELIGIONSZUGEHÖRIGKEIT", "ETH"
                                konfessNr = "3006"
                            Case "KE"
                                konfessNr = "3006"
                            Case "IS", "ISLAMISCH"
                                konfessNr = "3003"
                            Case "SO", "SONSTIGE RELIGIONSZUGEHÖRIGKEIT"
                                konfessNr = "3009"
                            Case Else
                                konfessNr = "3009"
                        End Select
                    Catch ex As Exception
                        konfessNr = row("KonfessHJ1Id").ToString.ToUpper
                    End Try

                ' Telefon
                Dim telefon As String = String.Empty
                ' Telefon is optional; if the column is missing, telefon1 is stored as an empty
                ' string.
                If row.Table.Columns.Contains("Telefon") Then
                    telefon = row("Telefon").ToString.Replace("'", "''")
                End If

                Dim hausnr As String = String.Empty
                ' A non-empty house number is appended to the street with a dot, so Strasse
                ' "Hauptweg" and HausNr "5" store "Hauptweg.5". The hausnr column itself is always
                ' written as an empty string.
                If row.Table.Columns.Contains("HausNr") Then
                    hausnr = row("HausNr").ToString.Replace("'", "''")
                    If Not hausnr = String.Empty Then
                        hausnr = "." & hausnr
                    End If
                End If
                ' IdOld is optional. The two statements differ only in whether the IdOld column
                ' and value are included, so a change to the column list must be made in both.
                If row.Table.Columns.Contains("IdOld") Then
                    ' religion_id is written unquoted after SqlZahl, while Geburtsdatum is stored
                    ' as its text form and the four Lernmittel and Teiln fields are left empty.
                    SQL = "INSERT INTO schueler ( id, name, vorname, geschlecht, strasse, hausnr, geburtstag, plz, ort, email1, telefon1,LernmittLeiheJN,TeilnReligionIn,TeilnAmReligUnt,TeilnAmEthikUnt,religion_id, IdOld )" & _
                   " VALUES( '" & remove10Null(row("id").ToString).Replace("'", "''") & "','" & row("Name").ToString.Replace("'", "''") & "','" & row("Vorname").ToString.Replace("'", "''") & "','" & row("Geschlecht").ToString.Replace("'", "''") & "','" & row("Strasse").ToString.Replace("'", "''") & hausnr & "','" & "" & "','" & row("Geburtsdatum").ToString.Replace("'", "''") & _
                   "','" & row("PLZ").ToString.Replace("'", "''") & "','" & row("Wohnort").ToString.Replace("'", "''") & "','" & row("email1").ToString.Replace("'", "''") & "','" & telefon & "','" & "" & "','" & "" & "','" & "" & "','" & "" & "'," & SqlZahl(konfessNr) & ",'" & row("IdOld").ToString.Replace("'", "''") & "')"
                Else
                    SQL = "INSERT INTO schueler ( id, name, vorname, geschlecht, strasse, hausnr, geburtstag, plz, ort, email1, telefon1,LernmittLeiheJN,TeilnReligionIn,TeilnAmReligUnt,TeilnAmEthikUnt,religion_id  )" &
                   " VALUES( '" & remove10Null(row("id").ToString).Replace("'", "''") & "','" & row("Name").ToString.Replace("'", "''") & "','" & row("Vorname").ToString.Replace("'", "''") & "','" & row("Geschlecht").ToString.Replace("'", "''") & "','" & row("Strasse").ToString.Replace("'", "''") & hausnr & "','" & "" & "','" & row("Geburtsdatum").ToString.Replace("'", "''") &
                   "','" & row("PLZ").ToString.Replace("'", "''") & "','" & row("Wohnort").ToString.Replace("'", "''") & "','" & row("email1").ToString.Replace("'", "''") & "','" & telefon & "','" & "" & "','" & "" & "','" & "" & "','" & "" & "'," & SqlZahl(konfessNr) & ")"

                End If


                ' True means only that the statement ran without an exception; no affected row
                ' count is checked.
                _ExecQuery.ExecQuery(SQL, 0)
                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Schueler" & vbCrLf & ex.Message)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Overwrites an existing pupil's personal fields with values from newDataSch, matching the
    ''' record by oldDataSch's id. The id column itself is never changed.
    ''' </summary>
    Public Function updateDBSchuelerExcel(ByVal newDataSch As DataRow, ByVal oldDataSch As DataRow) As Boolean
        Try
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                Dim konfessNr As String = "3007"
                Dim txt As String

                Try
                    txt = newDataSch("KonfessHJ1Id").ToString.ToUpper()
                    Select Case txt
                        Case "EV", "EVANGELISCH"
                            konfessNr = "3001"
                        Case "RK", "RÖMISCH-KATHOLISCH"
                            konfessNr = "3002"
                        Case "OK"
                            konfessNr = "3006"
                        ' As in the insert mapping, "ETH" and "KE" map to 3006.
                        Case "KEINE RELIGIONSZUGEHÖRIGKEIT", "ETH", "KE"
                            konfessNr = "3006"
                        Case "IS", "ISLAMISCH"
                            konfessNr = "3003"
                        Case "SO", "SONSTIGE RELIGIONSZUGEHÖRIGKEIT"
                            konfessNr = "3009"
                        Case Else
                            konfessNr = "3009"
                    End Select
                Catch ex As Exception
                    konfessNr = newDataSch("KonfessHJ1Id").ToString.ToUpper
                End Try
                Dim hsnr As String
                Dim str As String
                Dim gesch As String
                Dim plz As String
                Dim ort As String
                Dim vn As String
                Dim nachn As String
                Try
                    ' Each optional column is read under its own guard, so a missing column blanks
                    ' only that field instead of aborting the update. Note that a missing column
                    ' stores an empty value rather than keeping the old one.
                    If newDataSch.Table.Columns.Contains("hausnr") Then
                        hsnr = newDataSch("hausnr").ToString
                    Else
                        hsnr = String.Empty
                    End If
                Catch ex As Exception
                    hsnr = String.Empty
                End Try
                Try
                    If newDataSch.Table.Columns.Contains("strasse") Then
                        str = newDataSch("strasse").ToString
                    Else
                        str = String.Empty
                    End If
                Catch ex As Exception
                    str = String.Empty
                End Try
                Try
                    ' A missing geschlecht column defaults to "W" instead of an empty string,
                    ' unlike the other fields.
                    If newDataSch.Table.Columns.Contains("geschlecht") Then
                        gesch = newDataSch("geschlecht").ToString
                    Else
                        gesch = "W"
                    End If
                Catch ex As Exception
                    gesch = "W"
                End Try

                Try
                    If newDataSch.Table.Columns.Contains("plz") Then
                        plz = newDataSch("plz").ToString
                    Else
                        plz = String.Empty
                    End If
                Catch ex As Exception
                    plz = String.Empty
                End Try
                Try
                    If newDataSch.Table.Columns.Contains("wohnort") Then
                        ort = newDataSch("wohnort").ToString
                    Else
                        ort = String.Empty
                    End If
                Catch ex As Exception
                    ort = String.Empty
                End Try
                Try
                    If newDataSch.Table.Columns.Contains("name") Then
                        nachn = newDataSch("name").ToString
                    Else
                        nachn = String.Empty
                    End If
                Catch ex As Exception
                    nachn = String.Empty
                End Try
                Try
                    If newDataSch.Table.Columns.Contains("vorname") Then
                        vn = newDataSch("vorname").ToString
                    Else
                        vn = String.Empty
                    End If
                Catch ex As Exception
                    vn = String.Empty
                End Try
                Dim SQL As String
                ' Unlike the inserts, religion_id is written here as a quoted literal. email1 and
                ' oldDataSch's id are not guarded, so a missing column throws and the method
                ' returns False. With old id "17", only the row with id '17' is changed.
                SQL = "UPDATE  schueler" & _
              " SET " & _
              " geschlecht =  '" & gesch.Replace("'", "''") & "'," & _
              " religion_id =  '" & konfessNr.ToString.Replace("'", "''") & "'," & _
              " strasse =  '" & str.Replace("'", "''") & "'," & _
              " hausnr =  '" & hsnr.Replace("'", "''") & "'," & _
              " plz =  '" & plz.Replace("'", "''") & "'," & _
              " ort =  '" & ort.Replace("'", "''") & "'," & _
              " name =  '" & nachn.Replace("'", "''") & "'," & _
              " vorname =  '" & vn.Replace("'", "''") & "'," & _
              " email1 =  '" & newDataSch("email1").ToString.Replace("'", "''") & "' where id='" & oldDataSch("id").ToString.Replace("'", "''") & "'"
                _ExecQuery.ExecQuery(SQL, 0)
                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Schueler" & vbCrLf & ex.Message)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Computes the next pupil id as the numeric maximum of all schueler ids plus one, returned as
    ''' text. It returns an empty string outside host mode or when an error occurs.
    ''' </summary>
    Public Function GetSchuelerIdStandalone() As String

        Dim Id As String = ""
        Try
            Dim SQL As String = "select  (id) from schueler"

            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then

                Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(SQL, 0)
                Dim dICnewId As Double = 0
                Dim dICnewIdNew As Double = 0

                ' Every id is loaded and compared in memory as Double, so the numeric order is
                ' used even if the column holds text. For example, "9" and "12" give a maximum of
                ' 12.
                For Each row As System.Data.DataRow In dt.Rows

                    ' A null or non-numeric id makes CDbl throw. The loop is abandoned, and the
                    ' method returns the empty string it started with.
                    dICnewId = CDbl(row("id"))


                    If dICnewId > dICnewIdNew Then
                        dICnewIdNew = dICnewId
                    End If

                Next
                ' With ids 3, 12 and 7 the result is "13". An empty table, or only ids at or below
                ' zero, gives "1" because the running maximum starts at 0.
                dICnewIdNew += 1
                Id = dICnewIdNew.ToString
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "GetSchuelerIdStandalone" & vbCrLf & ex.Message)

        End Try
        Return Id
    End Function

    ''' <summary>
    ''' Inserts a teacher from an Excel row with a new id of max(id)+1. It returns False when the
    ''' source Id is empty, since True is returned only inside that check.
    ''' </summary>
    Public Function insertDBLehrerSTANDALONEExcel(ByVal row As DataRow) As Boolean
        Try
            Dim SQL As String = ""

            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                If row("Id").ToString <> "" Then
                    SQL = "Select max(id) from lehrer"
                    Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(SQL, 0)
                    Dim idLehrer As Integer = 0
                    Try
                        ' The new id is the highest id plus one. An empty table gives 1.
                        idLehrer = CInt(dt.Rows(0)("Expr1000").ToString) + 1
                    Catch ex As Exception
                        idLehrer = 1
                    End Try

                    ' The source Id is stored as lehrerkz, not as the key. namenskuerzel and
                    ' personalnummer are left empty, and the generated id is written as a quoted
                    ' literal.
                    SQL = "INSERT INTO lehrer ( id,lehrerkz, namenskuerzel,personalnummer, name, vorname, strasse, hausnr, plz, ort, email1, telefon1 ) VALUES( '" & idLehrer & "','" & row("Id").ToString.Replace("'", "''") & "','" & "" _
                            & "','" & "" _
                            & "','" & row("Name").ToString.Replace("'", "''") _
                            & "','" & row("Vorname").ToString.Replace("'", "''") &
                            "','" & row("Strasse").ToString.Replace("'", "''") & "','" & row("HausNr").ToString.Replace("'", "''") &
                            "','" & row("PLZ").ToString.Replace("'", "''") & "','" & row("Wohnort").ToString.Replace("'", "''") & "','" & row("email1").ToString.Replace("'", "''") & "','" & row("Telefon").ToString.Replace("'", "''") & "')"

                    _ExecQuery.ExecQuery(SQL, 0)

                    Return True
                End If
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Lehrer STANDALONE#67676734" & vbCrLf & ex.Message)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inserts a pupil from an SPlan row, taking the pupil id from the schuelerid column instead of
    ''' generating one.
    ''' </summary>
    Public Function insertDBSchuelerSPLAN(ByVal row As DataRow) As Boolean
        Try

            Dim SQL As String = ""

            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                Dim konfessNr As String = "3007"

                Try
                    ' Only short codes are recognised here, and unmatched codes, including empty
                    ' ones, give 3007 rather than the 3009 used by the Excel import.
                    Select Case row("KonfessKnz").ToString.ToUpper()
                        Case "EV"
                            konfessNr = "3001"
                        Case "RK"
                            konfessNr = "3002"
                        Case "OK"
                            konfessNr = "3006"
                        Case "IS"
                            konfessNr = "3003"
                        Case "SO"
                            konfessNr = "3009"
                        Case Else
                            konfessNr = "3007"
                    End Select
                Catch ex As Exception
                    ' This is reached only if reading or upper-casing KonfessKnz throws; the raw
                    ' religion_id text is then used and must still be numeric for SqlZahl below.
                    konfessNr = row("religion_id").ToString.ToUpper()
                End Try


                Dim lm As String = ""
                Try
                    ' An empty LernmittLeiheJN value becomes "J". If the column is missing, the
                    ' empty catch leaves lm as an empty string.
                    lm = row("LernmittLeiheJN").ToString
                    If lm = "" Then
                        lm = "J"
                    End If
                Catch ex As Exception

                End Try

                ' schuelerid goes through SqlZahl, so it must parse as a number. The source
                ' Bundland value is written into the hausnr column, and privatemail into email1.
                SQL = "INSERT INTO schueler ( id, name, vorname, geschlecht, strasse, hausnr, geburtstag, plz, ort, email1, telefon1,LernmittLeiheJN,TeilnReligionIn,TeilnAmReligUnt,TeilnAmEthikUnt,religion_id )" & _
               " VALUES( " & SqlZahl(remove10Null(row("schuelerid").ToString)) & ",'" & row("SchuelerName").ToString.Replace("'", "''") & "','" & row("Vorname").ToString.Replace("'", "''") & "','" & row("Geschlecht").ToString.Replace("'", "''") & "','" & row("Strasse").ToString.Replace("'", "''") & "','" & row("Bundland").ToString.Replace("'", "''") & "','" & row("Geburtsdatum").ToString.Replace("'", "''") & _
               "','" & row("PLZ").ToString.Replace("'", "''") & "','" & row("Wohnort").ToString.Replace("'", "''") & "','" & row("privatemail").ToString.Replace("'", "''") & "','" & row("Telefon").ToString.Replace("'", "''") & "','" & lm.Replace("'", "''") & "','" & row("TeilnReligionIn").ToString.Replace("'", "''") & "','" & row("TeilnAmReligUnt").ToString.Replace("'", "''") & "','" & row("TeilnAmEthikUnt").ToString.Replace("'", "''") & "'," & SqlZahl(konfessNr) & ")"

                _ExecQuery.ExecQuery(SQL, 0)
                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Schueler" & vbCrLf & ex.Message)


        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inserts a pupil from a row whose column names already match the schueler table, keeping the
    ''' row's own id and religion_id.
    ''' </summary>
    Public Function insertDBSchuelerSTANDALONE(ByVal row As DataRow) As Boolean
        Try

            Dim SQL As String = ""

            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then

                ' This writes 0 into the caller's DataRow, so the change is visible after the call
                ' and gives SqlZahl a parseable value.
                If String.IsNullOrEmpty(row("religion_id").ToString) Then
                    row("religion_id") = 0
                End If


                ' The id goes through SqlZahl, so an empty or non-numeric id throws and the method
                ' returns False. Unlike the other pupil inserts, the Teiln columns are not
                ' written.
                SQL = "INSERT INTO schueler ( id, name, vorname, geschlecht, strasse, hausnr, geburtstag, plz, ort, email1, telefon1,LernmittLeiheJN,religion_id )" &
               " VALUES( " & SqlZahl(row("id").ToString) & ",'" & row("name").ToString.Replace("'", "''") & "','" & row("Vorname").ToString.Replace("'", "''") & "','" & row("geschlecht").ToString.Replace("'", "''") & "','" & row("strasse").ToString.Replace("'", "''") & "','" & row("hausnr").ToString.Replace("'", "''") & "','" & row("geburtstag").ToString.Replace("'", "''") &
               "','" & row("plz").ToString.Replace("'", "''") & "','" & row("ort").ToString.Replace("'", "''") & "','" & row("email1").ToString.Replace("'", "''") & "','" & row("Telefon1").ToString.Replace("'", "''") & "','" & row("LernmittLeiheJN").ToString.Replace("'", "''") & "'," & SqlZahl(row("religion_id").ToString) & ")"

                _ExecQuery.ExecQuery(SQL, 0)
                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Schueler#345245" & vbCrLf & ex.Message)


        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inserts a teacher from an SPlan row with a new id of max(id)+1, read through the same
    ''' Expr1000 column as the Excel variant.
    ''' </summary>
    Public Function insertDBLehrerSPLAN(ByVal row As DataRow) As Boolean
        Try
            Dim SQL As String = ""

            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                SQL = "Select max(id) from lehrer"
                Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(SQL, 0)
                Dim idLehrer As Integer = 0
                Try
                    ' Same highest-id-plus-one rule as the Excel teacher import: a highest id of 5
                    ' gives id 6.
                    idLehrer = CInt(dt.Rows(0)("Expr1000").ToString) + 1
                Catch ex As Exception
                    idLehrer = 1
                End Try

                ' LehrerKZ fills both lehrerkz and namenskuerzel, and hausnr is always empty. The
                ' address and contact values come from the source's Privat columns.
                SQL = "INSERT INTO lehrer ( id,lehrerkz, namenskuerzel,personalnummer, name, vorname, strasse, hausnr, plz, ort, email1, telefon1 ) VALUES( '" & idLehrer & "','" & row("LehrerKZ").ToString.Replace("'", "''") & "','" & row("LehrerKZ").ToString.Replace("'", "''") _
                        & "','" & row("Personalnummer").ToString.Replace("'", "''") _
                        & "','" & row("LehrerName").ToString.Replace("'", "''") _
                        & "','" & row("LehrerVorname").ToString.Replace("'", "''") &
                        "','" & row("PrivatStrasse").ToString.Replace("'", "''") & "','" & "" & "','" & row("PrivatPLZ").ToString.Replace("'", "''") & "','" _
                        & row("privatOrt").ToString.Replace("'", "''") & "','" _
                        & row("PrivateEMail").ToString.Replace("'", "''") & "','" & row("PrivatTelefon").ToString.Replace("'", "''") & "')"

                _ExecQuery.ExecQuery(SQL, 0)
                Return True
            End If
        Catch ex As Exception
            EM.ErrorHandling(ex, "Fehler bei insert Lehrer" & vbCrLf & ex.Message)


        End Try
        Return False
    End Function

    ''' <summary>
    ''' Inserts a teacher whose id is taken from the row rather than from max(id)+1, so the caller
    ''' must supply an id that is not already used.
    ''' </summary>
    Public Function insertDBLehrerSTANDALONE(ByVal row As DataRow) As Boolean

        Try
            Dim SQL As String = ""
            If m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                ' CInt throws on an empty or non-numeric id, and the catch then reports the error
                ' and returns False.
                Dim idLehrer As Integer = CInt(row("id"))

                SQL = "INSERT INTO lehrer ( id,lehrerkz, namenskuerzel,personalnummer, name, vorname, strasse, hausnr, plz, ort, email1, telefon1 ) VALUES( '" & idLehrer & "','" & row("LehrerKZ").ToString.Replace("'", "''") & "','" & row("namenskuerzel").ToString.Replace("'", "''") _
                        & "','" & row("Personalnummer").ToString.Replace("'", "''") _
                        & "','" & row("name").ToString.Replace("'", "''") _
                        & "','" & row("vorname").ToString.Replace("'", "''") &
                        "','" & row("strasse").ToString.Replace("'", "''") & "','" & row("hausnr").ToString.Replace("'", "''") & "','" & row("plz").ToString.Replace("'", "''") & "','" _
                        & row("ort").ToString.Replace("'", "''") & "','" _
                        & row("email1").ToString.Replace("'", "''") & "','" & row("telefon1").ToString.Replace("'", "''") & "')"

                _ExecQuery.ExecQuery(SQL, 0)
                Return True
            End If
        Catch ex As Exception

            EM.ErrorHandling(ex, "Fehler bei insert Lehrer STANDALONE#67676734" & vbCrLf & ex.Message)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Looks up classes by their full bezeichnung, not by kurz_bezeichnung, and returns every
    ''' matching row. An empty table means no match.
    ''' </summary>
    Public Function checkKlasseExistsVIAKZ(ByVal KlassenKZ As String) As DataTable
        Dim SQL As String = ""

        SQL = " Select * from klassen where bezeichnung ='" & KlassenKZ.Replace("'", "''") & "'"
        Return _ExecQuery.ExecQueryDTAdapter(SQL, 0)
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Float, so a decimal point, surrounding
    ''' spaces and an exponent are accepted. For example, " 1e3 " gives "1000" and "3001" stays
    ''' "3001". An empty or non-numeric string throws FormatException, which the calling insert
    ''' reports and returns False.
    ''' </summary>
    Private Shared Function SqlZahl(ByVal wert As String) As String
        Return Decimal.Parse(wert, NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
