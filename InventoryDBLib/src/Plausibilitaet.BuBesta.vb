' Reads and writes the bu_besta book master table and builds the class and student lists used with
' it. Each class and student query picks its SQL by m_HostAnwendung, because every host program
' stores classes and students in its own tables. Those queries call
' MultiServerAtlantisSwitchAtlantis first and MultiServerAtlantisSwitchAccess just before
' returning. The bu_besta methods skip that switch and always pass connection index 0. Inserts and
' deletes build literal SQL strings. Text is escaped or quote-doubled, and numeric ids go through
' SqlNumericLiteral.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports combit.ListLabel28
Imports Npgsql
Imports combit.ListLabel28.DataProviders
Imports Entities
Imports System.Linq


Partial Public Class Plausibilitaet

#Region "BU_BESTA"

#Region "GET"


    ''' <summary>
    ''' Returns the students of one class, sorted by surname and first name. Each host's query
    ''' aliases its columns to shared names such as schuelerid, schuelername, vorname and email1, so
    ''' callers can read one set of names. Some columns, such as hausnr or geschlecht, exist only
    ''' for some hosts. An unknown host is reported and the method returns Nothing.
    ''' </summary>
    Public Function getDB_klassenmitschueler(klaID As String) As DataTable
        ' Paired with MultiServerAtlantisSwitchAccess before the Return, so each host branch runs
        ' between the two switches.
        MultiServerAtlantisSwitchAtlantis()
        Dim dsSchueler As DataTable = Nothing
        Dim strQuery As String = ""
        ' SVP joins klassen, schueler_in_klassen and schueler and compares klaID as a quoted text
        ' value against klassen.id.
        If m_HostAnwendung = helper.HostProgramm.SVP Then
            strQuery = "  SELECT klassen.bezeichnung," _
               & "klassen.kurz_bezeichnung,schueler_in_klassen.schueler_id as SchuelerId," _
               & "schueler_in_klassen.klasse_id,schueler.name as SchuelerName," _
               & "schueler.vorname as vorname,schueler.rufname,schueler.strasse," _
               & "schueler.plz,schueler.ort,schueler.telefon1,schueler.telefon2," _
               & "schueler.email1,schueler.email2," _
               & "schueler.hausnr,schueler.postfach," _
               & "schueler.geburtstag,schueler.staat_id " _
               & "FROM	klassen klassen " _
               & "	INNER JOIN schueler_in_klassen schueler_in_klassen " _
               & "	ON klassen.id = schueler_in_klassen.klasse_id	" _
               & "INNER JOIN schueler schueler ON schueler_in_klassen.schueler_id = schueler.id" _
               & " WHERE (klassen.id ='" & EscapeSqlLiteral(klaID) & "') " _
               & " order by schuelername,schueler.vorname "

            dsSchueler = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
            ' Schild and ASV read the class from the klasse text column of schueler, with no join
            ' to a class table, and run on index 1 rather than 0.
            strQuery = "  SELECT id as schuelerid, name as schuelername, vorname, geschlecht, strasse, geburtsdatum, plz, ortabk, email as email1, telefon as telefon1 FROM schueler WHERE klasse='" & EscapeSqlLiteral(klaID) & "'" _
             & " order by name,vorname "
            dsSchueler = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)

        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            strQuery = "  SELECT id as schuelerid, name as schuelername, vorname, geschlecht, strasse, geburtsdatum, plz, ortabk, email as email1, telefon as telefon1 FROM schueler WHERE klasse='" & EscapeSqlLiteral(klaID) & "'" _
             & " order by name,vorname "
            dsSchueler = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)

        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            ' SPlan and Standalone compare klasse_id numerically. SqlNumericLiteral inserts a
            ' value such as "17" unquoted and wraps a non-numeric value in quotes.
            strQuery = " SELECT schueler_in_klassen.klasse_id, schueler_in_klassen.schueler_id ,schueler.id as schuelerid, schueler.name as schuelername, schueler.vorname, schueler.geschlecht, schueler.strasse, schueler.hausnr, schueler.geburtstag, " _
            & "schueler.plz, schueler.ort, schueler.email1, schueler.telefon1, schueler.telefon2 " _
           & "FROM (schueler_in_klassen INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id) INNER JOIN klassen ON schueler_in_klassen.klasse_id = klassen.id WHERE (((schueler_in_klassen.klasse_id)=" & SqlNumericLiteral(klaID) & ")) order by schueler.name,schueler.vorname;"

            dsSchueler = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' Atlantis takes the address fields from adresse through id_hauptadresse, so a student
            ' without a matching address row is left out by the inner join. The output uses pu_id
            ' as schuelerid.
            strQuery = "SELECT akt_kl_id as klasse_id,schueler.name_1 as schuelername,schueler.name_2 as vorname,schueler.pu_id as schuelerid," _
                    & "adresse.plz,strasse,ort,haus_nr as hausnr, email as email1,tel_1 as telefon1, tel_2 as telefon2  " _
                    & " FROM	 ( schueler INNER JOIN adresse 	ON schueler.id_hauptadresse = adresse.ad_id)	" _
                    & " INNER JOIN klasse ON schueler.akt_kl_id = klasse.kl_id where schueler.akt_kl_id=" & SqlNumericLiteral(klaID)

            dsSchueler = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        Else
            ' No query runs here, so dsSchueler stays Nothing for the caller.
            EM.ErrorHandling(New Exception, "not implemented error#89857685")
        End If
        ' Switches back to the other server after whichever branch ran.
        MultiServerAtlantisSwitchAccess()
        Return dsSchueler
    End Function
    ''' <summary>
    ''' Returns every class-student pair, sorted by class name and then by student name. The SQL is
    ''' built per host and run once after the If. Schild is not listed, so it reaches the error
    ''' branch.
    ''' </summary>
    Public Function getDB_klassenAlle() As DataTable
        MultiServerAtlantisSwitchAtlantis()
        Dim strQuery As String = ""
        ' SVP uses the same joins as in getDB_klassenmitschueler, without the class filter, and
        ' adds klassen.bezeichnung to the sort.
        If m_HostAnwendung = helper.HostProgramm.SVP Then
            strQuery = "  SELECT klassen.bezeichnung," _
            & "klassen.kurz_bezeichnung,schueler_in_klassen.schueler_id as SchuelerId," _
            & "schueler_in_klassen.klasse_id,schueler.name as SchuelerName," _
            & "schueler.vorname as vorname,schueler.rufname,schueler.strasse," _
            & "schueler.plz,schueler.ort,schueler.telefon1,schueler.telefon2," _
            & "schueler.email1,schueler.email2," _
            & "schueler.hausnr,schueler.postfach," _
            & "schueler.geburtstag,schueler.staat_id " _
            & "FROM	klassen klassen " _
            & "	INNER JOIN schueler_in_klassen schueler_in_klassen " _
            & "	ON klassen.id = schueler_in_klassen.klasse_id	" _
            & "INNER JOIN schueler schueler ON schueler_in_klassen.schueler_id = schueler.id " _
            & " order by klassen.bezeichnung,schuelername,schueler.vorname "

        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            strQuery = " SELECT  klassen.bezeichnung,klassen.kurz_bezeichnung, schueler_in_klassen.klasse_id, schueler_in_klassen.schueler_id ,schueler.id as schuelerid, schueler.name as schuelername, schueler.vorname, schueler.geschlecht, schueler.strasse, schueler.hausnr, schueler.geburtstag, " _
             & "schueler.plz, schueler.ort, schueler.email1, schueler.telefon1, schueler.telefon2 " _
             & "FROM (schueler_in_klassen INNER JOIN schueler ON schueler_in_klassen.schueler_id = schueler.id) INNER JOIN klassen ON schueler_in_klassen.klasse_id = klassen.id " _
             & "  order by klassen.bezeichnung, schueler.name,schueler.vorname;"
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' The Atlantis query has no ORDER BY, so its rows come back in whatever order the
            ' database returns.
            strQuery = "SELECT akt_kl_id as klasse_id,schueler.name_1 as schuelername,schueler.name_2 as vorname,schueler.pu_id as schuelerid," _
                   & "adresse.plz,strasse,ort,haus_nr as hausnr, email as email1,tel_1 as telefon1, tel_2 as telefon2  " _
                   & " FROM	 ( schueler INNER JOIN adresse 	ON schueler.id_hauptadresse = adresse.ad_id)	" _
                   & " INNER JOIN klasse ON schueler.akt_kl_id = klasse.kl_id "


        Else
            EM.ErrorHandling(New Exception, "Not implemented error#89857685")
        End If
        ' Unlike the other class queries, this runs after the If for every host with a query and
        ' always uses connection index 0. Without a query an empty table is returned.
        Dim dtKlassen As New DataTable
        If strQuery <> "" Then dtKlassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        MultiServerAtlantisSwitchAccess()
        Return dtKlassen
    End Function
    ''' <summary>
    ''' Looks up a class by comparing Klassenid with the class name column (bezeichnung, klassenname
    ''' or klasse), not with an id column. Unlike getDB_klassenmitschueler, an unknown host gives an
    ''' empty DataTable rather than Nothing.
    ''' </summary>
    Public Function getDB_klasseById(Klassenid As String) As DataTable
        MultiServerAtlantisSwitchAtlantis()
        Dim dsKlasse As New DataTable

        Dim strQuery As String = ""
        ' SPlan, Standalone and Atlantis use the same klassen query as SVP. Each adds id as
        ' klasse_id next to all original columns.
        If m_HostAnwendung = helper.HostProgramm.SVP Then

            strQuery = "  SELECT *, id as klasse_id FROM	klassen " _
                & "where bezeichnung = '" & EscapeSqlLiteral(Klassenid) & "' " _
             & " order by klassen.bezeichnung "
            dsKlasse = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            ' ASV reads from svp_klasse with the schemaASV prefix and renames klassenname to
            ' bezeichnung. The result then carries the same column names as the other hosts.
            strQuery = "  SELECT   id as klasse_id  ,klassenname as bezeichnung  FROM	" & schemaASV & "svp_klasse " _
                & " where klassenname = '" & EscapeSqlLiteral(Klassenid) & "' order by klassenname "
            dsKlasse = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)
        ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
            ' Schild has no class table in this query. It returns one row per student in the named
            ' class, with the student id as klasse_id.
            strQuery = "  SELECT   id as klasse_id  ,klasse as bezeichnung  FROM schueler " _
                & " where klasse = '" & EscapeSqlLiteral(Klassenid) & "' order by klasse "
            dsKlasse = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)

        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            strQuery = " SELECT *, id as klasse_id FROM	klassen  where bezeichnung = '" & EscapeSqlLiteral(Klassenid) & "' order by klassen.bezeichnung"
            dsKlasse = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            strQuery = "SELECT *, id as klasse_id FROM	klassen where bezeichnung = '" & EscapeSqlLiteral(Klassenid) & "' " _
                 & " order by klassen.bezeichnung"
            dsKlasse = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

        Else
            ' Reports the unsupported host. dsKlasse keeps its empty table.
            EM.ErrorHandling(New Exception, "Not implemented error#89857685")
        End If
        MultiServerAtlantisSwitchAccess()
        Return dsKlasse
    End Function
    ''' <summary>
    ''' Lists all classes without their students, sorted by class name. SVP, SPlan, Standalone,
    ''' Schild and Atlantis read klassen on index 0. ASV reads svp_klasse on index 1.
    ''' </summary>
    Public Function getDB_klassenAlleOhneSchueler() As DataTable
        MultiServerAtlantisSwitchAtlantis()
        Dim dtKlassen As New DataTable

        Dim strQuery As String = ""
        If m_HostAnwendung = helper.HostProgramm.SVP Then

            strQuery = "  SELECT *, id as klasse_id FROM	klassen " _
             & " order by klassen.bezeichnung "
            dtKlassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            strQuery = "  SELECT   id as klasse_id  ,klassenname as bezeichnung    FROM	" & schemaASV & "svp_klasse " _
             & " order by klassenname "
            dtKlassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 1)
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            strQuery = " SELECT *, id as klasse_id FROM	klassen  order by klassen.bezeichnung"
            dtKlassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        ElseIf m_HostAnwendung = helper.HostProgramm.Schild Then
            ' Unlike the other Schild queries in this file, this one reads a klassen table through
            ' index 0.
            strQuery = " SELECT *, id as klasse_id FROM	klassen  order by klassen.bezeichnung"
            dtKlassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            strQuery = "SELECT *, id as klasse_id FROM	klassen " _
                & " order by klassen.bezeichnung"
            dtKlassen = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

        Else
            EM.ErrorHandling(New Exception, "Not implemented error#89857685")
        End If
        MultiServerAtlantisSwitchAccess()
        Return dtKlassen
    End Function
    ''' <summary>
    ''' Loads one bu_besta row and overwrites lagerbestand, anzahl and entliehen with counts taken
    ''' from the bu_indi copies. It also adds the derived AnzVerkauft. Any exception, including a
    ''' BuchID with no row, makes the method return Nothing.
    ''' </summary>
    Public Function GetDB_BU_BESTA_DATA(ByVal BuchID As String) As DataRow
        Try
            Dim strQuery As String = "Select * from bu_besta where buchid ='" & EscapeSqlLiteral(BuchID) & "'"
            Dim dsbuchGesamt As DataTable = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
            ' AnzVerkauft is not a bu_besta column. It exists only in this in-memory table, so
            ' writes to it at the end do not fail.
            dsbuchGesamt.Columns.Add("AnzVerkauft", GetType(Integer))

            ' Counts copies in stock: both leihschuelerid and leihlehrerid equal to '' and both
            ' verkauft and verschwunden set to 'N'.
            strQuery = "select count(bu_indi.id) from bu_indi where buchid = '" & EscapeSqlLiteral(BuchID) & "' and leihschuelerid ='' AND leihlehrerid =''  and (verkauft ='N' AND verschwunden ='N')"
            Dim dsAktuellVorhDreck As DataTable = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
            'Ausgegeben
            strQuery = "select count(bu_indi.id) from bu_indi where buchid = '" & EscapeSqlLiteral(BuchID) & "'"
            Dim dsAusgGesamt As DataTable = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

            'Verkaufte, Verschwundene, nicht verfügbare
            strQuery = "select count(bu_indi.id) from bu_indi where buchid = '" & EscapeSqlLiteral(BuchID) & "' and (verkauft ='J' OR verschwunden ='J')"
            Dim dsVerkaufteVerschwundene As DataTable = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)

            ' Each host's engine names the unnamed count column differently, so the same value is
            ' read as "count", "count(bu_indi.id)" or "Expr1000". For ASV nothing is overwritten,
            ' and AnzVerkauft stays DBNull.
            If m_HostAnwendung = helper.HostProgramm.SVP Then
                dsbuchGesamt.Rows(0).Item("lagerbestand") = CInt(dsAktuellVorhDreck.Rows(0).Item("count").ToString)
                dsbuchGesamt.Rows(0).Item("anzahl") = dsAusgGesamt.Rows(0).Item("count")

                ' Worked example: 30 copies in total, 12 in stock and 3 sold or vanished give
                ' entliehen = 30 − 12 − 3 = 15, with AnzVerkauft = 3.
                dsbuchGesamt.Rows(0).Item("entliehen") = CInt(dsbuchGesamt.Rows(0).Item("anzahl")) - CInt(dsAktuellVorhDreck.Rows(0).Item("count")) - CInt(dsVerkaufteVerschwundene.Rows(0).Item("count").ToString)
                dsbuchGesamt.Rows(0).Item("AnzVerkauft") = CInt(dsVerkaufteVerschwundene.Rows(0).Item("count").ToString)
            ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then

            ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
                ' Same arithmetic as the SVP branch, reading the column under the name Atlantis
                ' gives it.
                dsbuchGesamt.Rows(0).Item("lagerbestand") = CInt(dsAktuellVorhDreck.Rows(0).Item("count(bu_indi.id)").ToString)
                dsbuchGesamt.Rows(0).Item("anzahl") = dsAusgGesamt.Rows(0).Item("count(bu_indi.id)")

                dsbuchGesamt.Rows(0).Item("entliehen") = CInt(dsbuchGesamt.Rows(0).Item("anzahl")) - CInt(dsAktuellVorhDreck.Rows(0).Item("count(bu_indi.id)")) - CInt(dsVerkaufteVerschwundene.Rows(0).Item("count(bu_indi.id)").ToString)
                dsbuchGesamt.Rows(0).Item("AnzVerkauft") = CInt(dsVerkaufteVerschwundene.Rows(0).Item("count(bu_indi.id)").ToString)
            ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or m_HostAnwendung = helper.HostProgramm.SPlan Then
                ' Same arithmetic again, using the Expr1000 column name for SPlan and Standalone.
                dsbuchGesamt.Rows(0).Item("lagerbestand") = CInt(dsAktuellVorhDreck.Rows(0).Item("Expr1000").ToString)
                dsbuchGesamt.Rows(0).Item("anzahl") = dsAusgGesamt.Rows(0).Item("Expr1000")

                dsbuchGesamt.Rows(0).Item("entliehen") = CInt(dsbuchGesamt.Rows(0).Item("anzahl")) - CInt(dsAktuellVorhDreck.Rows(0).Item("Expr1000")) - CInt(dsVerkaufteVerschwundene.Rows(0).Item("Expr1000").ToString)
                dsbuchGesamt.Rows(0).Item("AnzVerkauft") = CInt(dsVerkaufteVerschwundene.Rows(0).Item("Expr1000").ToString)
            End If
            ' On an empty result, Rows(0) throws here or in the branch above, and the Catch turns
            ' that into Nothing.
            Return dsbuchGesamt.Rows(0)
        Catch ex As Exception

        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the stored bu_besta row for a BuchID as it is, without the bu_indi counts that
    ''' GetDB_BU_BESTA_DATA adds.
    ''' </summary>
    Public Function GetDB_BU_BESTA_Element(ByVal BuchID As String) As DataRow
        Try

            Dim strQuery As String = "select * from bu_besta where buchid ='" & EscapeSqlLiteral(BuchID) & "'"
            Dim BuchViaID As DataTable = _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
            ' When no row matches, Rows(0) throws and the method returns Nothing. The caller
            ' cannot tell "not found" from a failed query.
            Return BuchViaID.Rows(0)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the whole result table, so no match gives an empty table. Nothing comes back only
    ''' when the query throws.
    ''' </summary>
    Public Function GetDB_BU_BESTA_ElementDT(ByVal BuchID As String) As DataTable
        Try

            Dim strQuery As String = "select * from bu_besta where buchid ='" & EscapeSqlLiteral(BuchID) & "'"
            Return _ExecQuery.ExecQueryDTAdapter(strQuery, 0)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the full bu_besta table once, sorted by the two title columns and then BuchId, and
    ''' keeps it in m_dsBU_BESTA.
    ''' </summary>
    Public Function GetBestandAlles() As DataTable
        ' Later calls return the same cached table. None of the inserts or deletes in this file
        ' reset m_dsBU_BESTA, so their changes do not appear in it.
        If m_dsBU_BESTA Is Nothing Then
            m_dsBU_BESTA = _ExecQuery.ExecQueryDTAdapter("SELECT * from BU_BESTA order by buchtitel1,buchtitel2,buchid", 0)
        End If
        Return m_dsBU_BESTA
    End Function

    ''' <summary>
    ''' Finds a book by ISBN after normalising the input with ClearISBN. That is the same function
    ''' insertDB_BU_BESTA applies when storing ISBNNr.
    ''' </summary>
    Public Function GetDB_BU_BESTA_ElementviaISBN(ByVal isbn As String) As DataRow
        Try
            Dim StrQuery As String = "select * from bu_besta where isbnNR ='" & EscapeSqlLiteral(ClearISBN(isbn)) & "'"
            Dim tbBuecher As DataTable = _ExecQuery.ExecQueryDTAdapter(StrQuery, 0)
            If tbBuecher.Rows.Count = 0 Then
                Return Nothing
            ElseIf tbBuecher.Rows.Count = 1 Then
                Return tbBuecher.Rows(0)
            ElseIf tbBuecher.Rows.Count > 1 Then
                Return tbBuecher.Rows(0)
            End If
            Return Nothing
        Catch ex As Exception

        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Finds the book of one physical copy by joining its bu_indi row to bu_besta. The result holds
    ''' bu_indi.id plus all book columns. An unknown copy id or a failed query gives Nothing.
    ''' </summary>
    Public Function GetDB_BU_BESTA_ElementViaBu_indi(ByVal Bu_INDI_ID As String) As DataRow
        Try
            Dim StrQuery As String =
                " SELECT bu_indi.buchid, bu_indi.id, bu_besta.* FROM bu_indi INNER JOIN bu_besta ON bu_indi.buchid = bu_besta.buchid WHERE ((bu_indi.id='" & EscapeSqlLiteral(Bu_INDI_ID) & "'));"
            Dim tbBuechervIAIndi As DataTable = _ExecQuery.ExecQueryDTAdapter(StrQuery, 0)
            Return tbBuechervIAIndi.Rows(0)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function


#End Region

#Region "INSERT"
    ''' <summary>
    ''' Inserts a row copied from another DataRow and keeps its BuchId, so the caller must supply a
    ''' unique id. ORT_ID, PROFIL_ID and LongLast are turned into SQL NULL when empty. Otherwise
    ''' they are written through SqlNumericLiteral.
    ''' </summary>
    Public Function insertDB_BU_BESTA(tmp As DataRow) As String
        Dim OrtId = String.Empty
        ' Replacing empty with "null" makes SqlNumericLiteral emit an unquoted NULL instead of a
        ' quoted value.
        If String.IsNullOrEmpty(tmp("ORT_ID").ToString()) Then
            OrtId = "null"
        Else
            OrtId = tmp("ORT_ID").ToString()
        End If
        Dim profilid = String.Empty
        If String.IsNullOrEmpty(tmp("PROFIL_ID").ToString()) Then
            profilid = "null"
        Else
            profilid = tmp("PROFIL_ID").ToString()
        End If
        Dim longLast As String = String.Empty
        If String.IsNullOrEmpty(tmp("LongLast").ToString()) Then
            longLast = "null"
        Else
            longLast = tmp("LongLast").ToString()
        End If

        ' Text columns are cut to 254 characters before quote doubling, InventurJN is cut to 1
        ' character and BeschDat to 50. The euro sign is stripped from the three price fields
        ' before insert.
        Dim strInsertQuery As String = "INSERT INTO BU_BESTA" _
& "(BuchId,ISBNNr,Buchtitel1,Buchtitel2,Herausgeber,Fach,Auflage,Jahrgang,Listenpreis,SchulEKPreis,SchuelerEKPreis,SchulartKZ,Anzahl,Mindestbestand,Bestellbestand,fuer_Schueler,fuer_Lehrer,BuchJN,Jahrgang_ab,Jahrgang_bis,entliehen,verkauft,verschwunden,Lagerbestand,LagerbestStr,Preis_ms,KeinePauRueck,VerlagsBestNr,Bemerkungen,Autoren,InventurJN,BeschDat,ORT_ID,PROFIL_ID,LongLast) VALUES " _
& "('" & EscapeSqlLiteral(tmp("BuchId").ToString()) _
& "','" & ClearISBN(tmp("ISBNNr").ToString().Replace("'", "''")) _
& "','" & Trim(Left(tmp("Buchtitel1").ToString(), 254).Replace("'", "''")) _
& "','" & Trim(Left(tmp("Buchtitel2").ToString(), 254).Replace("'", "''")) _
& "','" & Trim(Left(tmp("Herausgeber").ToString(), 254).Replace("'", "''")) _
& "','" & Trim(Left(tmp("Fach").ToString(), 254).Replace("'", "''")) _
& "','" & Trim(tmp("Auflage").ToString().Replace("'", "''")) _
& "','" & Trim(tmp("Jahrgang").ToString().Replace("'", "''")) _
& "','" & Trim(Left(tmp("Listenpreis").ToString().Replace("€", ""), 254).Replace("'", "''")) _
& "','" & Trim(Left(tmp("SchulEKPreis").ToString().Replace("€", ""), 254).Replace("'", "''")) _
& "','" & Trim(Left(tmp("SchuelerEKPreis").ToString().Replace("€", ""), 254).Replace("'", "''")) _
& "','" & Trim(Left(tmp("SchulartKZ").ToString(), 254).Replace("'", "''")) _
& "','" & EscapeSqlLiteral(tmp("Anzahl").ToString()) _
& "','" & Left(tmp("Mindestbestand").ToString(), 254).Replace("'", "''") _
& "','" & Left(tmp("Bestellbestand").ToString(), 254).Replace("'", "''") _
& "','" & EscapeSqlLiteral(tmp("fuer_Schueler").ToString()) _
& "','" & EscapeSqlLiteral(tmp("fuer_Lehrer").ToString()) _
& "','" & EscapeSqlLiteral(tmp("BuchJN").ToString()) _
& "','" & EscapeSqlLiteral(tmp("Jahrgang_ab").ToString()) _
& "','" & EscapeSqlLiteral(tmp("Jahrgang_bis").ToString()) _
& "','" & EscapeSqlLiteral(tmp("entliehen").ToString()) _
& "','" & EscapeSqlLiteral(tmp("verkauft").ToString()) _
& "','" & EscapeSqlLiteral(tmp("verschwunden").ToString()) _
& "','" & Left(tmp("Lagerbestand").ToString(), 254).Replace("'", "''") _
& "','" & Left(tmp("LagerbestStr").ToString(), 254).Replace("'", "''") _
& "','" & EscapeSqlLiteral(tmp("Preis_ms").ToString()) _
& "','" & EscapeSqlLiteral(tmp("KeinePauRueck").ToString()) _
& "','" & Left(tmp("VerlagsBestNr").ToString(), 254).Replace("'", "''") _
& "','" & Left(tmp("Bemerkungen").ToString(), 254).Replace("'", "''") _
& "','" & Left(tmp("Autoren").ToString(), 254).Replace("'", "''") _
& "','" & Left(tmp("InventurJN").ToString(), 1).Replace("'", "''") _
& "','" & Left(tmp("BeschDat").ToString(), 50).Replace("'", "''") _
& "'," & SqlNumericLiteral(OrtId) _
& "," & SqlNumericLiteral(profilid) _
& "," & SqlNumericLiteral(longLast) & ")"


        ' Executes the insert on index 0. Only after it returns is the BuchId handed back.
        _ExecQuery.ExecQuery(strInsertQuery, 0)
        Return tmp("BuchId").ToString()
    End Function
    ''' <summary>
    ''' Inserts a new book from separate values and gives it a new BuchId from GetNewBu_Besta_ID.
    ''' The three id parameters get the same empty-to-"null" rule as the DataRow overload. All text
    ''' values go through EscapeSqlLiteral.
    ''' </summary>
    Public Function insertDB_BU_BESTA(ISBNNr As String,
              Buchtitel1 As String, Buchtitel2 As String, Herausgeber As String, Bemerkungen As String, Fach As String, Auflage As String, Jahrgang As String,
                                      Listenpreis As String, SchulEKPreis As String, SchuelerEKPreis As String, SchulartKZ As String, Anzahl As String, Mindestbestand As String, Bestellbestand As String, VerlagsBestNr As String,
          fuer_Schueler As String, fuer_Lehrer As String, BuchJN As String, Jahrgang_ab As String, Jahrgang_bis As String, entliehen As String, verkauft As String, verschwunden As String,
          Lagerbestand As String, LagerbestStr As String, Preis_ms As String, KeinePauRueck As String, Autoren As String, InventurJN As String, BeschDat As String, OrtId As String, ProfilId As String, longLast As String
      ) As String

        If String.IsNullOrEmpty(ProfilId) Then
            ProfilId = "null"
        End If
        If String.IsNullOrEmpty(OrtId) Then
            OrtId = "null"
        End If
        If String.IsNullOrEmpty(longLast) Then
            longLast = "null"
        End If
        ' The id is fetched before the SQL is built, and the same value is both inserted and
        ' returned.
        Dim BuchId As String = GetNewBu_Besta_ID()  ' Wird gelocked, jetzt die Werte eintragen

        Dim strInsertQuery As String = "INSERT INTO BU_BESTA" _
& "(BuchId,ISBNNr,Buchtitel1,Buchtitel2,Herausgeber,Fach,Auflage,Jahrgang,Listenpreis,SchulEKPreis,SchuelerEKPreis,SchulartKZ,Anzahl,Mindestbestand,Bestellbestand,fuer_Schueler,fuer_Lehrer,BuchJN,Jahrgang_ab,Jahrgang_bis,entliehen,verkauft,verschwunden,Lagerbestand,LagerbestStr,Preis_ms,KeinePauRueck,VerlagsBestNr,Bemerkungen,Autoren,InventurJN,BeschDat,ORT_ID,PROFIL_ID,LongLast) VALUES "

        ' In VB, comparing a string with vbNullString by = also matches Nothing. A Nothing title
        ' thus becomes "" before the Replace call below, which would otherwise throw on it.
        If Buchtitel1 = vbNullString Then
            Buchtitel1 = ""
        End If
        ' Only the two titles replace apostrophes with the acute accent ´. They are still escaped
        ' afterwards, like every other text value.
        Buchtitel1 = Buchtitel1.Replace("'", "´")
        If Buchtitel2 = vbNullString Then
            Buchtitel2 = ""
        End If
        Buchtitel2 = Buchtitel2.Replace("'", "´")


        strInsertQuery = strInsertQuery & "('" & EscapeSqlLiteral(BuchId) & "','" & EscapeSqlLiteral(ISBNNr) & "','" & EscapeSqlLiteral(Buchtitel1) & "','" & EscapeSqlLiteral(Buchtitel2) & "','" & EscapeSqlLiteral(Herausgeber) & "','" & EscapeSqlLiteral(Fach) & "','" & EscapeSqlLiteral(Auflage) & "','" & EscapeSqlLiteral(Jahrgang) & "','" & EscapeSqlLiteral(Listenpreis) & "','" & EscapeSqlLiteral(SchulEKPreis) & "','" & EscapeSqlLiteral(SchuelerEKPreis) & "','" & EscapeSqlLiteral(SchulartKZ) & "','" & EscapeSqlLiteral(Anzahl) & "','" & EscapeSqlLiteral(Mindestbestand) & "','" & EscapeSqlLiteral(Bestellbestand) & "','" & EscapeSqlLiteral(fuer_Schueler) & "','" & EscapeSqlLiteral(fuer_Lehrer) & "','" & EscapeSqlLiteral(BuchJN) & "','" & EscapeSqlLiteral(Jahrgang_ab) & "','" & EscapeSqlLiteral(Jahrgang_bis) & "','" & EscapeSqlLiteral(entliehen) & "','" & EscapeSqlLiteral(verkauft) & "','" & EscapeSqlLiteral(verschwunden) & "','" & EscapeSqlLiteral(Lagerbestand) & "','" & EscapeSqlLiteral(LagerbestStr) & "','" & EscapeSqlLiteral(Preis_ms) & "','" & EscapeSqlLiteral(KeinePauRueck) & "','" & EscapeSqlLiteral(VerlagsBestNr) & "','" & EscapeSqlLiteral(Bemerkungen) & "','" & EscapeSqlLiteral(Autoren) & "','" & EscapeSqlLiteral(InventurJN) & "','" & EscapeSqlLiteral(BeschDat) & "'," & SqlNumericLiteral(OrtId) & "," & SqlNumericLiteral(ProfilId) & "," & SqlNumericLiteral(longLast) & ")"
        _ExecQuery.ExecQuery(strInsertQuery, 0)

        Return BuchId
    End Function
    ''' <summary>
    ''' Inserts a book from an import row with the columns Id, ISBN, Titel1, Titel2, Verlag,
    ''' Bemerkungen and Autor. They are written to BuchID, ISBNNr, Buchtitel1, Buchtitel2,
    ''' Herausgeber, Bemerkungen and Autoren. preis goes into SchulEKPreis, with "0" by default.
    ''' bu_besta columns not listed here get the table's defaults.
    ''' </summary>
    Public Function insertDB_BU_BESTAExcel(tmp As DataRow, Optional preis As String = "0") As String

        Dim Fach As String = ""
        ' Fach, Auflage and Jahrgang may be absent from the import row. A missing DataRow column
        ' throws, and the Catch keeps the empty string, so the insert still goes ahead.
        Try
            Fach = Left(tmp("Fach").ToString(), 254).Replace("'", "''")

        Catch ex As Exception

        End Try
        Dim Auflage As String = ""
        Try
            Auflage = Left(tmp("Auflage").ToString(), 254).Replace("'", "''")

        Catch ex As Exception

        End Try
        Dim Jahrgang As String = ""
        Try
            Jahrgang = Left(tmp("Jahrgang").ToString(), 254).Replace("'", "''")

        Catch ex As Exception

        End Try

        ' Add10Null is applied to the Id both here and in the Return, so the stored and returned
        ' BuchID match.
        Dim strInsertQuery As String = "INSERT INTO BU_BESTA(BuchID,ISBNNr,Buchtitel1,Buchtitel2,Herausgeber,SchulEKPreis,Fach,Auflage,Jahrgang,Bemerkungen,Autoren ) VALUES (" _
 & "'" & EscapeSqlLiteral(Add10Null(tmp("Id").ToString())) _
 & "','" & tmp("ISBN").ToString().Replace("'", "''") _
 & "','" & Left(tmp("Titel1").ToString(), 254).Replace("'", "''") _
 & "','" & Left(tmp("Titel2").ToString(), 254).Replace("'", "''") _
 & "','" & Left(tmp("Verlag").ToString(), 254).Replace("'", "''") _
 & "','" & EscapeSqlLiteral(Left(preis, 254)) _
 & "','" & Fach _
 & "','" & Auflage _
& "','" & Jahrgang _
 & "','" & Left(tmp("Bemerkungen").ToString(), 254).Replace("'", "''") _
& "','" & Left(tmp("Autor").ToString(), 254).Replace("'", "''") _
& "' )"
        _ExecQuery.ExecQuery(strInsertQuery, 0)

        ' This returns the Add10Null form of the Id, as it was stored.
        Return Add10Null(tmp("Id").ToString())
    End Function

#End Region


#Region "DELETE"
    ''' <summary>
    ''' Deletes the book whose BuchId is in the given row. The info log is written before the
    ''' delete, so it appears even if the statement then fails.
    ''' </summary>
    Public Sub deleteDB_BU_BESTA(ByVal tmp As DataRow)
        Dim strInsertQuery As String = "DELETE FROM BU_BESTA WHERE BuchId = '" & EscapeSqlLiteral(tmp("BuchId").ToString()) & "'"
        EM.InfoHandlingSilent("Lernmittel gelöscht:" & tmp("BuchId").ToString())

        _ExecQuery.ExecQuery(strInsertQuery, 0)
    End Sub
    Public Sub deleteDB_BU_BESTA(ByVal BuchId As String)
        Dim strInsertQuery As String = "DELETE FROM BU_BESTA WHERE BuchId = '" & EscapeSqlLiteral(BuchId) & "'"
        EM.InfoHandlingSilent("Lernmittel gelöscht:" & BuchId)

        _ExecQuery.ExecQuery(strInsertQuery, 0)
    End Sub
    ''' <summary>
    ''' Has no WHERE clause and removes every row of BU_BESTA in one statement. The log entry is
    ''' written first.
    ''' </summary>
    Public Sub deleteDB_BU_BESTA_AllData()
        Dim strInsertQuery As String = "DELETE FROM BU_BESTA "
        EM.InfoHandlingSilent("alle Lernmittel gelöscht: DELETE FROM BU_BESTA")

        _ExecQuery.ExecQuery(strInsertQuery, 0)
    End Sub


#End Region

#End Region

    ''' <summary>
    ''' Turns a value into SQL for a numeric or nullable column. Nothing gives null. Any casing of
    ''' "null" is returned trimmed, so "NULL" stays unquoted. A plain number is returned bare.
    ''' Anything else is escaped and quoted.
    ''' </summary>
    Private Shared Function SqlNumericLiteral(value As String) As String
        If value Is Nothing Then Return "null"
        Dim trimmed As String = value.Trim()
        ' This is what lets the insert methods pass "null" for empty ids and get SQL NULL rather
        ' than the text 'null'.
        If String.Equals(trimmed, "null", StringComparison.OrdinalIgnoreCase) Then Return trimmed
        Dim number As Decimal
        ' The invariant culture allows only a sign and a dot. " -3.5 " gives -3.5 unquoted, while
        ' "3,5" or "1e3" fail and end up quoted.
        If Decimal.TryParse(trimmed, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, number) Then
            Return trimmed
        End If
        ' Quotes the original, untrimmed value, so surrounding spaces stay inside the string
        ' literal.
        Return "'" & EscapeSqlLiteral(value) & "'"
    End Function

End Class
