' Supports a school library inventory with helpers for trimming and padding IDs, cleaning ISBNs,
' checking loan status, looking up teachers, pupils, subjects and publishers, bulk-returning all
' loans, generating copy IDs and storing print-list files. Most lookups branch on m_HostAnwendung,
' which picks the table layout, the column aliases and the connection index (0 or 1) passed to
' _ExecQuery. Text values are concatenated into SQL only after EscapeSqlText, and numeric ones
' after SqlInteger. The print-list methods move .lst and .lbl files between a folder and
' bu_drucklisten, with dl_version picking the newest copy. The log helpers turn code columns into
' readable text through helper.hlpEnumVorgangCharItem and GetZustandLM.
Imports System.IO

Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Reverses Add10Null: it trims, then drops leading zeros one at a time until a non-zero
    ''' character appears, so "0000000123" becomes "123". An all-zero input such as "0000" ends as
    ''' "", because the loop stops once the length reaches 0. Any exception is swallowed and the
    ''' string is returned as far as it was processed.
    ''' </summary>
    Public Function remove10Null(ByVal str As String) As String
        Try
            str = Trim(str)
            While str.Length > 0
                If Left(str, 1) = "0" Then
                    str = Right(str, str.Length - 1)
                Else
                    Exit While
                End If

            End While
            Return str

        Catch ex As Exception

        End Try
        Return str
    End Function

    ''' <summary>
    ''' Left-pads with zeros after trimming until the length is 10, so "123" becomes "0000000123".
    ''' Strings of 10 or more characters come back trimmed but otherwise unchanged, with nothing cut
    ''' off. This matches the 10-digit format getNewBU_INDI_ID_DB produces.
    ''' </summary>
    Public Function Add10Null(ByVal str As String) As String
        Try
            str = Trim(str)
            While str.Length < 10
                str = str.Insert(0, "0")
            End While
            Return str
        Catch ex As Exception

        End Try
        Return str
    End Function

    ''' <summary>
    ''' Strips only hyphens, dots and slashes, so "3-12-345678-9" becomes "3123456789". Spaces and
    ''' other separators are kept.
    ''' </summary>
    Public Function ClearISBN(ByVal ISBN As String) As String
        ISBN = ISBN.Replace("-", "")
        ISBN = ISBN.Replace(".", "")
        ISBN = ISBN.Replace("/", "")
        Return ISBN
    End Function

    ''' <summary>
    ''' A copy counts as lent when getDB_BU_INDIisBookverliehen returns at least one row. That
    ''' method must return a table, not Nothing.
    ''' </summary>
    Public Function CheckBuchEntliehen(ByVal gesuchtesBuchID As String) As Boolean
        Dim dtBook As DataTable
        dtBook = getDB_BU_INDIisBookverliehen(gesuchtesBuchID)
        If dtBook.Rows.Count = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns the ID of the first row getDB_BU_INDIfreeBook finds for the title, or "" when no
    ''' copy is free. Callers tell "available" from "not available" by checking for the empty
    ''' string.
    ''' </summary>
    Private Function CheckBuchZurVerfuegung(ByVal BuchID As String) As String

        Dim FreeID As String = ""

        Dim dtBuches As DataTable
        dtBuches = getDB_BU_INDIfreeBook(BuchID)

        If dtBuches.Rows.Count > 0 Then
            Return dtBuches.Rows(0)("ID").ToString

        End If
        Return ""
    End Function

    ''' <summary>
    ''' Public entry point that just forwards to the private availability check.
    ''' </summary>
    Public Function CheckAusleihbar(ByVal BuchID As String) As String
        Return CheckBuchZurVerfuegung(BuchID)

    End Function

    ''' <summary>
    ''' Runs both statements in one transaction so the loan reset and the log wipe succeed or fail
    ''' together. It clears pupil and teacher borrower IDs and all status flags on every BU_INDI
    ''' row, then deletes every BU_LOG row. On any error the message is reported and the transaction
    ''' is rolled back. On success a silent report is written with an empty exception object.
    ''' </summary>
    Public Sub alleLMrueckgabeSCH()
        Try
        _ExecQuery.TransactionBegin()
        Dim sql As String

        sql = "UPDATE BU_INDI SET LeihSchuelerID ='',Leihlehrerid='' ,paketJN='N',ausgeliehen='N',verkauft='N',verschwunden='N';" 'set all books to "not given"

        _ExecQuery.ExecQuery(sql, 0)

        sql = "Delete from BU_LOG   ;" 'set all Logs to deleted

        _ExecQuery.ExecQuery(sql, 0)

        _ExecQuery.TransactionCommit()
            EM.ErrorHandlingSilent(New Exception, "Rueckgabe aller Schuelerlernmittel erfolgreich.")
        Catch ex As Exception
            EM.ErrorHandling(ex, "Rueckgabe aller Schuelerlernmittel gescheitert." & vbCrLf & ex.Message)
            _ExecQuery.TransactionRollBack()
        End Try
    End Sub

    ''' <summary>
    ''' Only the SVP host builds a query here, matching the mailbox value as text. ASV throws at
    ''' once. Any other host reports an error and then runs ExecQueryDTAdapter with the still-empty
    ''' query string.
    ''' </summary>
    Public Function getDBSchuelerSPSVP(ByVal Postfach As String) As DataTable


        Dim sqlStr As String = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Then        'it works with IDs and not with Klassennames
            sqlStr = "SELECT id from schueler where postfach ='" & EscapeSqlText(Postfach) & "' "
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            Throw New Exception("ASV")
        Else
            EM.ErrorHandling(New Exception, "getDBSchueler not necessary Error!6741598")
        End If
        Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
    End Function

    ''' <summary>
    ''' Name lookup is built only for SVP, and both names are trimmed before they are escaped. Every
    ''' other host gets an error report and Nothing, so callers must check for Nothing before using
    ''' the result.
    ''' </summary>
    Public Function getDBLehrer(ByVal Vorname As String, ByVal Nachname As String) As DataTable

        If m_HostAnwendung = helper.HostProgramm.SVP Then        'it works with IDs and not with Klassennames
            Dim sqlStr As String = "select * from lehrer where vorname ='" & EscapeSqlText(Trim(Vorname)) & "' And name='" & EscapeSqlText(Trim(Nachname)) & "'"
            Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
        Else
            EM.ErrorHandling(New Exception, "getDBLehrer nichts implementiert 34697")
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' holt Lehrer Objekt über den lehrer_id
    ''' </summary>
    ''' <param name="lehid"></param>
    ''' <returns></returns>

    Public Function getDBLehrer(ByVal lehid As String) As DataTable

        ' Atlantis joins lehrer to its main address and aliases the columns to name, vorname, id,
        ' plz and similar names. SqlInteger turns a non-numeric lehid into NULL, which matches no
        ' row. SVP, SPlan and Standalone compare the trimmed id as text against the lehrer table.
        If m_HostAnwendung = helper.HostProgramm.Atlantis Then
            Dim sqlStr As String = "SELECT  lehrer.name_1 as name,lehrer.name_2 as vorname,lehrer.le_id as id,le_kuerzel as namenskuerzel,s_geschl as geschlecht, dat_geburt as geburtstag,plz,strasse,ort,haus_nr as hausnr, email as email1,tel_1 as telefon1, tel_2 as telefon2 FROM	lehrer 	INNER JOIN adresse 	ON id_hauptadresse = ad_id  where lehrer.le_id = " & SqlInteger(lehid) & " order by lehrer.name_1,lehrer.name_2 "
            Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then      'it works with IDs and not with Klassennames
            Dim sqlStr As String = "select * from lehrer where id = '" & EscapeSqlText(Trim(lehid)) & "'"
            Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then

            ' ASV stores teachers under its own IDs, so the inventory id is first looked up in the
            ' mapping table (id_inv to id_asv). When no mapping row exists, control drops through
            ' to the final Return Nothing.
            Dim rows() As DataRow = GetLehrer_ID_Map_ASV().Select("id_inv = '" & EscapeSqlText(lehid) & "'")
            If rows.Length > 0 Then
                Dim sqlStr As String = "SELECT svp_lehrer_stamm.id as id,  svp_lehrer_stamm.vornamen as vorname,svp_lehrer_stamm.familienname as name , wl_geschlecht_id as geschlecht,strasse,nummer as hausnr ,ortsbezeichnung as ort,postleitzahl as plz FROM	" & schemaASV & "svp_lehrer_stamm                  INNER JOIN   " & schemaASV & "svp_anschrift  ON svp_anschrift.id=  svp_lehrer_stamm.anschrift_id          where  svp_lehrer_stamm.id='" & EscapeSqlText(rows(0)("id_asv").ToString) & "'    order by svp_lehrer_stamm.familienname,svp_lehrer_stamm.vornamen"
                Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(sqlStr, 1)

                ' Replaces the ASV id with the inventory id, so callers get back the same id they
                ' passed in.
                If dt.Rows.Count > 0 Then dt.Rows(0)("id") = lehid

                Return dt
            End If


        ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
            ' Schild reads K_Lehrer over connection 1 and uses its own aliases (LehrerName,
            ' LehrerVorname, LehrerID), which differ from the other branches.
            Dim sqlStr As String = "SELECT K_Lehrer.Nachname AS LehrerName, K_Lehrer.Vorname as LehrerVorname, K_Lehrer.id as LehrerID, K_Lehrer.kuerzel AS namenskuerzel, K_Lehrer.geschlecht, K_Lehrer.Geburtsdatum AS geburtstag, K_Lehrer.PLZ, K_Lehrer.Strasse, K_Lehrer.Email AS email1, K_Lehrer.Tel AS telefon1 from K_Lehrer  where  id =" & SqlInteger(lehid) & " ORDER BY K_Lehrer.Nachname, K_Lehrer.Vorname;"
            Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 1)

        Else
            EM.ErrorHandling(New Exception, "getDBLehrer nichts implementiert")
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Starts from an empty objLehrer with id "0", which is returned unchanged when nothing is
    ''' found and for ASV, where no query is built. Atlantis returns early with names from the first
    ''' row of the class-teacher join filtered on s_typ_kl_ls = 0. SVP matches klasse_id as text,
    ''' while SPlan and Standalone match it as an integer. Schuljahr is used only by the Schild
    ''' query.
    ''' </summary>
    Public Function getDBKlassenlehrerViaKlaID(ByVal klassenid As String, ByVal Schuljahr As String) As objLehrer

        Dim sqlStr As String = ""
        Dim objLe As objLehrer = New objLehrer("", "", "0")

        Dim dt As New DataTable

        If m_HostAnwendung = helper.HostProgramm.Atlantis Then
            sqlStr = "SELECT lehrer.le_kuerzel, lehrer.name_1, lehrer.name_2, lehrer.name_3, klasse.kl_id, kl_ls.ls_id, lehr_sc.le_id, kl_ls.s_typ_kl_ls FROM (klasse INNER JOIN kl_ls ON klasse.kl_id = kl_ls.kl_id) INNER JOIN (lehr_sc INNER JOIN lehrer ON lehr_sc.le_id = lehrer.le_id) ON kl_ls.ls_id = lehr_sc.ls_id WHERE (((klasse.kl_id)=" & SqlInteger(klassenid) & ") AND (kl_ls.s_typ_kl_ls=0))"

            dt = _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)

            If dt.Rows.Count > 0 Then
                objLe.Name = dt.Rows(0)("name_1").ToString
                objLe.VorName = dt.Rows(0)("name_2").ToString
                objLe.Kürzel = dt.Rows(0)("le_kuerzel").ToString
            End If
            Return objLe

        ElseIf m_HostAnwendung = helper.HostProgramm.SVP Then
            sqlStr = "select * from zuord_klehrer_klassen where klasse_id = '" & EscapeSqlText(klassenid) & "' "
            dt = _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            sqlStr = "select * from zuord_klehrer_klassen where klasse_id = " & SqlInteger(klassenid) & " "
            dt = _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then


        ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
            sqlStr = "SELECT Id,Lehrer, Klasse  FROM schueler WHERE Klasse='" & EscapeSqlText(klassenid) & "' AND AktSchuljahr = " & SqlInteger(Schuljahr)
            dt = _ExecQuery.ExecQueryDTAdapter(sqlStr, 1)
        Else
            EM.ErrorHandling(New Exception, "getDBKlassenlehrerViaKlaID nichts implementiert")
        End If


        ' For Schild, the Lehrer column of the first pupil row that has one is copied into both
        ' VorName and Kürzel, and that object is returned.
        If m_HostAnwendung = helper.HostProgramm.Schild Then

            For Each dataRowKla As DataRow In dt.Rows
                If Not String.IsNullOrEmpty(dataRowKla("Lehrer").ToString) Then
                    objLe.VorName = dataRowKla("Lehrer").ToString
                    objLe.Kürzel = dataRowKla("Lehrer").ToString
                    Return objLe
                End If
            Next
        Else
            ' Only the first assignment row is used, because the loop returns in its first pass.
            For Each dataRowKla_Le As DataRow In dt.Rows

                Dim dtlehrer1 As New DataTable
                Try

                    ' getDBLehrer returns Nothing for unsupported hosts. Reading Rows from Nothing
                    ' then throws, and the Catch below reports it.
                    dtlehrer1 = getDBLehrer(dataRowKla_Le("lehrer_id").ToString)
                    If dtlehrer1.Rows.Count > 0 Then
                        objLe.InitFromDatarow(dtlehrer1.Rows(0))
                    Else
                        ' A configured teacher id that does not exist yields an object with id 0
                        ' and the name "Datenbank Fehler" instead of an exception, and the
                        ' mismatch is logged silently.
                        objLe.ID = 0
                        objLe.Name = "Fehler"
                        objLe.VorName = "Datenbank"
                        EM.InfoHandlingSilent("Für Klasse Id:" & klassenid & " wurde ein Klassenlehrer mit der Id:" & dataRowKla_Le("lehrer_id").ToString & " konfiguriert, welcher nicht existiert!")

                    End If


                Catch ex As Exception
                    EM.ErrorHandling(ex, "getDBLehrer 32445d")
                End Try


                Return objLe

            Next
        End If

        Return objLe
    End Function

    ''' <summary>
    ''' Lists copies lent to one teacher, comparing the trimmed id as text against LeihLehrerId.
    ''' </summary>
    Public Function getDB_BU_INDIBooksGeliehenLehrer(ByVal Lehid As String) As DataTable
        Return _ExecQuery.ExecQueryDTAdapter("Select * from BU_INDI WHERE LeihLehrerId = '" & EscapeSqlText(Trim(Lehid)) & "'", 0)
    End Function


    ''' <summary>
    ''' Builds a sorted list of the distinct lower year limits found in bu_besta, which
    ''' getDB_JahrgangBIS repeats for the upper limits.
    ''' </summary>
    Public Function getDB_JahrgangAB() As DataTable
        Return _ExecQuery.ExecQueryDTAdapter("select    jahrgang_ab from bu_besta group by jahrgang_ab order by jahrgang_ab ", 0)
    End Function

    Public Function getDB_JahrgangBIS() As DataTable
        Return _ExecQuery.ExecQueryDTAdapter("select    jahrgang_bis from bu_besta group by jahrgang_bis order by jahrgang_bis ", 0)
    End Function

    ''' <summary>
    ''' Both branches expose a Bezeichnung column, so callers can bind to it whatever the host.
    ''' Schild reads its own subject table over connection 1 and also returns FachKrz and id. Other
    ''' hosts derive distinct subject names from bu_besta.
    ''' </summary>
    Public Function getDB_Facher() As DataTable
        If m_HostAnwendung = helper.HostProgramm.Schild Then
            Return _ExecQuery.ExecQueryDTAdapter("Select   FachKrz,id, Bezeichnung from EigeneSchule_Faecher  order by Bezeichnung ", 1)
        Else
            Return _ExecQuery.ExecQueryDTAdapter("select    fach as Bezeichnung from bu_besta group by fach order by fach ", 0)
        End If

    End Function

	''' <summary>
	''' Returns the distinct school-type codes, aliased to Bezeichnung like the subject list.
	''' </summary>
	Public Function getDB_schulartkz() As DataTable
		Return _ExecQuery.ExecQueryDTAdapter("select    schulartkz  as Bezeichnung from bu_besta group by schulartkz order by schulartkz", 0)
	End Function

	''' <summary>
	''' Joins the copy to its title record to read the ISBN. A missing row makes Rows(0) throw, and
	''' that error, like any other, is swallowed, so the method returns "".
	''' </summary>
	Public Function GetDB_ISBNviaBU_INDI_ID(ByVal BuIndiID As String) As String
        Dim sql As String
        Try
            sql = "SELECT bu_besta.isbnnr,bu_besta.buchid,bu_indi.buchid,bu_indi.id FROM	bu_indi bu_indi 	INNER JOIN bu_besta bu_besta	ON bu_indi.buchid = bu_besta.buchid  WHERE(bu_indi.id ='" & EscapeSqlText(BuIndiID) & "') ORDER BY bu_indi.id"
            Return _ExecQuery.ExecQueryDTAdapter(sql, 0).Rows(0)("isbnnr").ToString

        Catch

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Each host needs its own join to reach pupil data. SVP converts schueler.id with Text() to
    ''' compare it with the text leihschuelerid, while SPlan and Standalone compare the columns
    ''' directly. ASV and Schild return only the bu_indi columns, without pupil details. Every
    ''' branch runs on connection 0.
    ''' </summary>
    Public Function GetAusgegebeneLernmittel(ByVal BuchID As String) As DataTable

        Dim sqlStr As String = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Then        'it works with IDs and not with Klassennames
            sqlStr = "SELECT bu_indi.id,bu_indi.buchid,bu_indi.leihschuelerid,bu_indi.leihlehrerid,schueler.hausnr,schueler.name,schueler.vorname,schueler.geburtsort,schueler.strasse,schueler.plz,schueler.ort,schueler.telefon1,schueler.email1 FROM	bu_indi bu_indi 	INNER JOIN schueler schueler 	ON bu_indi.leihschuelerid = Text(schueler.id) WHERE(bu_indi.buchid ='" & EscapeSqlText(BuchID) & "') order by schueler.name"

        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            sqlStr = "SELECT bu_indi.id,bu_indi.buchid,bu_indi.leihschuelerid,bu_indi.leihlehrerid  FROM	bu_indi bu_indi  WHERE(bu_indi.buchid ='" & EscapeSqlText(BuchID) & "') "

        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then        'it works with IDs and not with Klassennames
            sqlStr = "SELECT bu_indi.id, schueler.name, schueler.vorname, schueler.geschlecht, schueler.strasse, schueler.hausnr, schueler.geburtstag, schueler.plz, schueler.ort, schueler.email1, schueler.telefon1, schueler.telefon2, schueler.religion_id, bu_indi.buchid, bu_indi.leihschuelerid FROM bu_indi inner JOIN schueler ON bu_indi.leihschuelerid = schueler.id WHERE (((bu_indi.buchid)='" & EscapeSqlText(BuchID) & "')) order by schueler.name;"

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then        'it works with IDs and not with Klassennames
            sqlStr = "SELECT schueler.name_1 as name,schueler.name_2 as vorname,schueler.pu_id as id,s_geschl as geschlecht, dat_geburt as geburtstag,adresse.plz,strasse,ort,haus_nr as hausnr, email as email1,tel_1 as telefon1, tel_2 as telefon2,bu_indi.buchid, bu_indi.leihschuelerid " &
              " FROM (	bu_indi Inner Join schueler ON bu_indi.leihschuelerid = schueler.pu_id) 	INNER JOIN adresse 	ON schueler.id_hauptadresse = adresse.ad_id  WHERE bu_indi.buchid='" & EscapeSqlText(BuchID) & "'"

        ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
            sqlStr = "SELECT bu_indi.id,bu_indi.buchid,bu_indi.leihschuelerid,bu_indi.leihlehrerid  FROM	bu_indi bu_indi  WHERE(bu_indi.buchid ='" & EscapeSqlText(BuchID) & "') "

        Else
            EM.ErrorHandling(New Exception, "not implemented error#743112")

        End If

        Return _ExecQuery.ExecQueryDTAdapter(sqlStr, 0)

    End Function

    ''' <summary>
    ''' The variable first holds the SQL and is then overwritten with the result. Only SVP performs
    ''' a lookup. All other hosts return the default "Fehler getNationality", as do a missing row
    ''' and the exception thrown for ASV, because the Catch swallows every error.
    ''' </summary>
    Public Function getDBNationality(ByVal staat_id As Integer) As String

        Dim ergebniss = "Fehler getNationality"
        Try


            If m_HostAnwendung = helper.HostProgramm.SVP Then

                ergebniss = "  SELECT * from staaten WHERE ( id =" & staat_id & ")   "
                ergebniss = _ExecQuery.ExecQueryDTAdapter(ergebniss, 0).Rows(0).Item("staatsangehoerigkeit").ToString
            ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then

            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then

            ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
                Throw New Exception("ASV")
            Else
                EM.ErrorHandling(New Exception, "not implemented error#34563456")


            End If
        Catch ex As Exception

        End Try


        Return ergebniss
    End Function

	''' <summary>
	''' Returns the distinct publishers from bu_besta, sorted, for use as a supplier list.
	''' </summary>
	Public Function getDB_Lieferanten() As DataTable
		Return _ExecQuery.ExecQueryDTAdapter("select    herausgeber from bu_besta group by herausgeber order by herausgeber", 0)
	End Function

	''' <summary>
	''' With the multiserver setting on, an Atlantis session is switched to SPlan mode and the
	''' database manager is reinitialised. Every host branch in this class then uses the SPlan SQL
	''' until MultiServerAtlantisSwitchAtlantis reverses the switch, so the two calls are meant to
	''' be paired.
	''' </summary>
	Public Sub MultiServerAtlantisSwitchAccess()
        If Settings.conMultiserver AndAlso m_HostAnwendung = helper.HostProgramm.Atlantis Then      'Multiserver only Splan
            m_HostAnwendung = helper.HostProgramm.SPlan
            m_MultiServerAtlantis = True
            InitDBManager("")
        End If
    End Sub

    ''' <summary>
    ''' Undoes the switch above, but only while the host is SPlan and multiserver is on. It clears
    ''' the flag and reconnects as Atlantis.
    ''' </summary>
    Public Sub MultiServerAtlantisSwitchAtlantis()
        If Settings.conMultiserver AndAlso m_HostAnwendung = helper.HostProgramm.SPlan Then
            m_HostAnwendung = helper.HostProgramm.Atlantis
            m_MultiServerAtlantis = False
            InitDBManager("")

        End If
    End Sub


    ''' <summary>
    ''' The statement that runs inserts only category, use and owner, with DL_ID taken from nextval
    ''' on the sequence. The method returns 1 once ExecQuery returns.
    ''' </summary>
    Public Function insertDrucklistenSVP_obsolete(ByVal fullFilePathSource As String, ByVal Category As String, ByVal Useas As String, ByVal Owner As String) As Integer       'success
        Dim sql As String = "INSERT INTO BU_DRUCKLISTEN (DL_ID,DL_file,dl_cat,dl_useas,dl_owner) VALUES(nextval('IDBU_DRUCKLISTEN_seq'),lo_import('" & EscapeSqlText(fullFilePathSource) & "'),'" & EscapeSqlText(Category) & "','" & EscapeSqlText(Useas) & "','" & EscapeSqlText(Owner) & "')"
        sql = "INSERT INTO BU_DRUCKLISTEN (DL_ID,dl_cat,dl_useas,dl_owner) VALUES(nextval('IDBU_DRUCKLISTEN_seq'), '" & EscapeSqlText(Category) & "','" & EscapeSqlText(Useas) & "','" & EscapeSqlText(Owner) & "')"
        _ExecQuery.ExecQuery(sql, 0)
        Return 1
    End Function

    ''' <summary>
    ''' lo_export runs on the database server and writes the stored large object to the given path.
    ''' It is attempted only when a file already exists at that local path. The method returns 1
    ''' after running the statement and 0 otherwise.
    ''' </summary>
    Public Function getDrucklistenSVP_obsolete(ByVal dlId As String, ByVal fullFilePathDestination As String) As Integer
        If System.IO.File.Exists(fullFilePathDestination) Then
            Dim sql As String = "SELECT lo_export(BU_DRUCKLISTEN.dl_file, '" & EscapeSqlText(fullFilePathDestination) & "') FROM BU_DRUCKLISTEN  WHERE BU_DRUCKLISTEN.dl_id = '" & EscapeSqlText(dlId) & "';"
            _ExecQuery.ExecQuery(sql, 0)
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Uses bracket-quoted identifiers, writes the literal text 'dummy' into DL_FILE and returns 1
    ''' once ExecQuery returns.
    ''' </summary>
    Public Function insertDrucklistenStandalone(ByVal fullFilePath As String, ByVal Category As String, ByVal Useas As String, ByVal Owner As String) As Integer
        Dim sql As String = "INSERT INTO [BU_DRUCKLISTEN] ([DL_FILE],[DL_CAT],[DL_USEAS],[DL_OWNER]) VALUES('dummy','" & EscapeSqlText(Category) & "','" & EscapeSqlText(Useas) & "', '" & EscapeSqlText(Owner) & "')"
        _ExecQuery.ExecQuery(sql, 0)

        Return 1 'success
    End Function

    ''' <summary>
    ''' ASV only; every other host gets False. Each file whose name contains ".lst" or ".lbl"
    ''' anywhere is read as text and stored as version 1, with the bare file name as dl_cat. The
    ''' loop stops when the adapter returns Nothing, yet the method still returns True. Any
    ''' exception returns False.
    ''' </summary>
    Public Function CopyToBU_Drucklisten(ByVal SourcePath As String) As Boolean

        If m_HostAnwendung = helper.HostProgramm.ASV Then
            Try
                Dim count As Integer = 1

                For Each f As String In Directory.GetFiles(SourcePath)

                    ' Removing the folder prefix and then every backslash leaves only the file
                    ' name, so "C:\lists\" plus "a.lst" gives "a.lst".
                    Dim fname As String = f.Replace(SourcePath, "")
                    fname = fname.Replace("\", "")


                    If fname.Contains(".lst") Or fname.Contains(".lbl") Then
                        Dim fl As String = File.ReadAllText(f)

                        Dim ssq As String = "INSERT INTO  bu_drucklisten(dl_id,dl_blob,dl_cat,dl_version) VALUES (nextval('IDBU_DRUCKLISTEN_seq'),'" & EscapeSqlText(fl) & "','" & EscapeSqlText(fname) & "',1)"

                        If _ExecQuery.ExecQueryDTAdapter(ssq, 0) Is Nothing Then Exit For

                        count = count + 1
                    End If


                Next
            Catch ex As Exception
                Return False
            End Try

            Return True

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Path is joined to filename directly, so it must end with a directory separator. Returns True
    ''' only after the insert runs. It returns False when the host is neither ASV nor SVP, when the
    ''' folder is missing, when the name lacks .lst or .lbl, or after a reported exception.
    ''' </summary>
    Public Function CopyToBU_DrucklistenFile(ByVal Path As String, ByVal filename As String) As Boolean

        If m_HostAnwendung = helper.HostProgramm.ASV Or m_HostAnwendung = helper.HostProgramm.SVP Then
            Try


                If Directory.Exists(Path) Then
                    If filename.Contains(".lst") Or filename.Contains(".lbl") Then


                        Dim dt As DataTable
                        dt = _ExecQuery.ExecQueryDTAdapter("Select * from bu_drucklisten where dl_cat='" & EscapeSqlText(filename) & "' order by dl_version", 0)
                        ' The rows are ordered by dl_version, so the loop leaves the highest
                        ' stored version in the variable. The new version is that value plus 1.
                        ' With no stored rows it is 3 + 1 = 4, and with a highest version of 5 the
                        ' new version is 6.
                        Dim version As Integer = 3
                        For Each Row As DataRow In dt.Rows
                            version = CInt(Row.Item("dl_version"))
                        Next

                        version = version + 1

                        Dim fl As Byte() = File.ReadAllBytes(Path & filename)

                        ' BitConverter produces "0A-FF-…", and removing the dashes gives a plain
                        ' hex string. PostgreSQL's decode(...,'hex') turns that back into bytes,
                        ' so binary content survives without quoting problems.
                        Dim ssq As String = "INSERT INTO  bu_drucklisten(dl_id,dl_blob,dl_cat,dl_version) VALUES (nextval('IDBU_DRUCKLISTEN_seq'),decode('" & System.BitConverter.ToString(fl).Replace("-", "") & "','hex'),'" & EscapeSqlText(filename) & "'," & version.ToString & ")"

                        _ExecQuery.ExecQueryDTAdapter(ssq, 0)

                        Return True
                    End If
                End If

            Catch ex As Exception
                EM.ErrorHandling(ex, "CopyToBU_DrucklistenFile")
            End Try

            Return False
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' For ASV and SVP this restores print lists into DestinationPath, which must end with a
    ''' separator. It returns False for an empty path, when _CreateSystemFolders is off, or when the
    ''' count query returns Nothing. Other hosts skip all of this and get True.
    ''' </summary>
    Public Function ReadFromBU_DrucklistenCopyTo(ByVal DestinationPath As String) As Boolean

        If m_HostAnwendung = helper.HostProgramm.ASV Or m_HostAnwendung = helper.HostProgramm.SVP Then
            If DestinationPath = String.Empty Then Return False
            If _CreateSystemFolders Then
                Dim sql As String = "Select count(dl_id) , dl_cat from bu_drucklisten  group by dl_cat"

                ' Groups the rows by dl_cat to see how many versions each file has. The "count"
                ' column read below is the name the database gives the unaliased aggregate.
                Dim dttemp As DataTable = _ExecQuery.ExecQueryDTAdapterSilent(sql, 0)


                If dttemp Is Nothing Then Return False

                For Each row As DataRow In dttemp.Rows
                    ' Errors are handled per category and reported silently, so one broken entry
                    ' does not stop the remaining files from being restored.
                    Try


                        If row("count") = 1 Then
                            ' A file with a single version is written only when no local copy
                            ' exists, so local edits are kept.
                            If Not File.Exists(DestinationPath & row("dl_cat").ToString) Then

                                Dim sql2 As String = "Select * from bu_drucklisten where dl_cat='" & EscapeSqlText(row("dl_cat").ToString) & "' order by dl_version"
                                Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(sql2, 0)
                                If dt.Rows.Count > 0 Then

                                    Dim fl As Byte() = dt.Rows(0)("dl_blob")

                                    File.WriteAllBytes(DestinationPath & row("dl_cat").ToString, fl)

                                End If

                            End If
                        Else

                            ' With several versions, the version is taken from the last row this
                            ' ordered query returns, which holds the highest version. The matching
                            ' blob then always overwrites the local file.
                            Dim sql2 As String = "Select dl_version from bu_drucklisten  where dl_cat='" & EscapeSqlText(row("dl_cat").ToString) & "' order by dl_version "
                            Dim dt As DataTable = _ExecQuery.ExecQueryDTAdapter(sql2, 0)
                            Dim sql3 As String = "Select * from bu_drucklisten  where dl_cat='" & EscapeSqlText(row("dl_cat").ToString) & "' and dl_version=" & SqlInteger(dt.Rows(dt.Rows.Count - 1)("dl_version").ToString)
                            Dim dt1 As DataTable = _ExecQuery.ExecQueryDTAdapter(sql3, 0)

                            For Each r2 In dt1.Rows

                                Dim fl As Byte() = dt1.Rows(0)("dl_blob")

                                File.WriteAllBytes(DestinationPath & row("dl_cat").ToString, fl)

                            Next


                        End If


                    Catch ex As Exception
                        EM.ErrorHandlingSilent(ex, "")

                    End Try
                Next

            Else
                Return False
            End If

        End If


        Return True
    End Function

    ''' <summary>
    ''' Takes the highest BU_INDI id, adds 1 and formats it as 10 digits, so "0000000041" becomes
    ''' 41, then 42, then "0000000042". Each database names the unaliased max column differently,
    ''' which is why the column name depends on the host. An empty table yields DBNull, CInt throws,
    ''' and the Catch returns "0000000001". An unhandled host leaves k at 0 and returns
    ''' "0000000000".
    ''' </summary>
    Public Function getNewBU_INDI_ID_DB() As String
        Dim str As String = ""
        Dim dt As DataTable

        dt = _ExecQuery.ExecQueryDTAdapter("Select max(id) from BU_INDI ", 0)

        Dim k As Integer

        Try
            If m_HostAnwendung = helper.HostProgramm.SVP Then
                k = CInt(dt.Rows(0)("max")) + 1
            ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
                k = CInt(dt.Rows(0)("max")) + 1

            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                k = CInt(dt.Rows(0)("max(BU_INDI.ID)")) + 1
            ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Schild Then
                k = CInt(dt.Rows(0)("Expr1000")) + 1
            Else
                EM.ErrorHandling(New Exception, "not implemented error#76132456")
            End If


            Return k.ToString("0000000000")
        Catch ex As Exception
            EM.InfoHandlingSilent("Set Bu_indi ID to 0000000001" & vbCrLf & ex.Message)
            Return "0000000001"
        End Try


    End Function

    ''' <summary>
    ''' Works on a copy, so the caller's table keeps its raw codes. Rows are matched by position,
    ''' with count indexing dtNew in step with dt. The three blo_ columns must accept strings.
    ''' </summary>
    Public Function MakeBULog_speaking(ByVal dt As DataTable) As DataTable
        Dim dtNew As DataTable = dt.Copy
        Dim count As Integer = 0
        For Each dr As DataRow In dt.Rows

            dtNew.Rows(count).Item("blo_vorgang") = helper.hlpEnumVorgangCharItem(dr.Item("blo_vorgang").ToString)
            dtNew.Rows(count).Item("blo_zustand_alt") = GetZustandLM(dr.Item("blo_zustand_alt").ToString)
            dtNew.Rows(count).Item("blo_zustand_neu") = GetZustandLM(dr.Item("blo_zustand_neu").ToString)
            count = count + 1
        Next


        Return dtNew
    End Function
    ''' <summary>
    ''' for sql results with vorgang und zustand - Spalten
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <returns></returns>
    Public Function MakeBULog_speaking2(ByRef dt As DataTable) As Boolean
        ' Unlike MakeBULog_speaking this changes the passed table in place, reading each code
        ' before overwriting it in the same row. It always returns True, and any failure surfaces
        ' as an exception.
        Dim count As Integer = 0
        For Each dr As DataRow In dt.Rows

            dt.Rows(count).Item("vorgang") = helper.hlpEnumVorgangCharItem(dr.Item("vorgang").ToString)
            dt.Rows(count).Item("LMzustand_alt") = GetZustandLM(dr.Item("LMzustand_alt").ToString)
            dt.Rows(count).Item("LMzustand_neu") = GetZustandLM(dr.Item("LMzustand_neu").ToString)
            count = count + 1
        Next

        Return True
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal: O'Neil becomes
    ''' O''Neil. Nothing is returned as is and concatenates as an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Trims and parses the value as a 64-bit integer with invariant culture, so " 42 " gives "42"
    ''' and "-7" gives "-7". Anything unparsable, including "" and "4a", becomes the SQL keyword
    ''' NULL, so a comparison such as id = NULL matches no row.
    ''' </summary>
    Private Shared Function SqlInteger(ByVal value As String) As String
        Dim number As Long
        If Long.TryParse(Trim(value), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, number) Then
            Return number.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function
End Class
