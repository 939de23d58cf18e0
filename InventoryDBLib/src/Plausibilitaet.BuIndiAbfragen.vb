' Reads single book copies (bu_indi), alone or joined with their title records (bu_besta), and
' checks for a license in est_lizenzen. Most query methods branch on the shared field
' m_HostAnwendung to choose the SQL dialect: CASE expressions for SVP, ASV and Atlantis, nested
' Iif for Standalone, SPlan and Schild. Each query is built as one string with ids embedded as
' quoted literals, passed to _ExecQuery.ExecQueryDTAdapter, and the DataTable comes back to the
' caller unchanged. The license check walks the license rows and returns True on the first row
' that VerrifyKey accepts and whose email field CheckLizenzVorhanden2 accepts as a date.
Imports InventoryDBLib.helper
Imports System.Net.Mail
Imports EFEntities.helpers

Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Returns True if at least one license row passes both the key check and the date check. The
    ''' result depends on m_HostAnwendung, so that field must be set before the call.
    ''' </summary>
    Public Function CheckLizenzVorhanden() As Boolean
        ' On an Atlantis host no table is read and the license counts as present.
        If m_HostAnwendung = HostProgramm.Atlantis Then Return True
        If m_HostAnwendung = HostProgramm.ASV Then
            ' The ASV, SVP and Standalone/Schild branches run the same query and loop. The first
            ' row that passes both checks returns True at once. An empty table, or one where no
            ' row passes, falls through to Return False.
            Dim sql = "SELECT *  FROM est_lizenzen "
            Dim DT As DataTable = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            For Each DR As DataRow In DT.Rows
                ' Key and program name are turned into strings before VerrifyKey sees them, so a
                ' DBNull cell arrives as an empty string, not as Nothing.
                If VerrifyKey(DR("lizenzschluessel").ToString, DR("programm").ToString) Then
                    ' The row's email column is what is handed over as pincode and parsed as a
                    ' date. VerrifyKey is checked first, so this parse only runs for rows whose
                    ' key passed.
                    If CheckLizenzVorhanden2(DR.Item("email").ToString) Then
                        Return True
                    End If
                End If
            Next
        ElseIf m_HostAnwendung = HostProgramm.SVP Then
            Dim sql = "SELECT *  FROM est_lizenzen "
            Dim DT As DataTable = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            ' In the SVP branch a Nothing table skips the loop and leads to Return False.
            If Not DT Is Nothing Then
                For Each DR As DataRow In DT.Rows
                    If VerrifyKey(DR("lizenzschluessel").ToString, DR("programm").ToString) Then
                        If CheckLizenzVorhanden2(DR.Item("email").ToString) Then
                            Return True
                        End If
                    End If
                Next
            End If
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.Schild Then
            Dim sql = "SELECT *  FROM est_lizenzen "
            Dim DT As DataTable = _ExecQuery.ExecQueryDTAdapter(sql, 0)
            For Each DR As DataRow In DT.Rows
                If VerrifyKey(DR("lizenzschluessel").ToString, DR("programm").ToString) Then
                    If CheckLizenzVorhanden2(DR.Item("email").ToString) Then
                        Return True
                    End If
                End If
            Next
        Else
            ' Any host not named in the branches above ends in NotImplementedException instead of
            ' returning False.
            Throw New NotImplementedException("jklergjkl90ß45")
        End If
        Return False
    End Function
    ''' <summary>
    ''' Treats the given string as a date and decides from its year whether the license still
    ''' counts. Any string that cannot be read as a date gives False.
    ''' </summary>
    Private Function CheckLizenzVorhanden2(pincode As String) As Boolean

        Try
            ' Implicit String-to-Date conversion; text that cannot be parsed throws, and the Catch
            ' below turns that into False.
            Dim date1 As Date = pincode
            ' Year + 1 > current year holds exactly when the stored year is the current year or
            ' later. For example, a stored year equal to this year gives this year + 1, which is
            ' greater, so True; a stored year one below this year gives exactly this year, which
            ' is not greater, so the next branch decides.
            If date1.Year + 1 > Date.Now().Year Then
                Return True
            ElseIf Date.Now().Month < 4 & date1.Year + 1 <= Date.Now().Year Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Every failure inside the Try, parsing included, means no valid license.
            Return False
        End Try

    End Function

#Region "getDB_BU_IND"

    ''' <summary>
    ''' get all Exemplare von einem Bestand
    ''' </summary>
    Public Function getDB_BU_INDIBooksAll(ByVal BuBesta_ID As String) As DataTable

        ' If no branch below sets it, sql stays empty and is still passed to ExecQueryDTAdapter at
        ' the end.
        Dim sql As String = ""

        ' Every branch returns all bu_indi columns for one title plus one computed single-letter
        ' column that tells who holds the copy: 'L' for a teacher, 'S' for a student, 'N'
        ' otherwise. Rows are ordered by id.
        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            ' The CASE gives 'L' only when the teacher id is set and the student id is empty, and
            ' 'S' only for the reverse. A copy with both ids set, or neither, gets 'N'. Here the
            ' column has no alias, so its name depends on the database.
            sql = "SELECT *, " +
                  "case " +
                  "WHEN leihschuelerid = '' AND leihlehrerid <> '' THEN 'L'  " +
                  "WHEN leihschuelerid <> ''  AND leihlehrerid = '' THEN 'S'  " +
                  "ELSE 'N'  END  " +
                  "FROM bu_indi  where buchid ='" & Replace(Trim(BuBesta_ID), "'", "''") & "' order by id"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
            ' The nested Iif tests the teacher id first and ignores the student id in that case. A
            ' copy with both ids set therefore gets 'L' here but 'N' under the CASE branches.
            sql = "SELECT *, " +
                  "Iif (" +
                  "(  leihlehrerid <> ''),  " +
                  "'L',  " +
                  "Iif (( leihschuelerid <> ''   ) ,'S' " +
                  " , 'N'))   " +
                  " FROM bu_indi  where buchid ='" & Replace(Trim(BuBesta_ID), "'", "''") & "' order by id"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            ' Same CASE logic as SVP/ASV, but the column is named iffeld. Code that reads it by
            ' name only finds it under this name on Atlantis.
            sql = "SELECT *, " +
                  "case " +
                  "WHEN leihschuelerid = '' AND leihlehrerid <> '' THEN 'L'  " +
                  "WHEN leihschuelerid <> ''  AND leihlehrerid = '' THEN 'S'  " +
                  "ELSE 'N'  END as iffeld " +
                  " FROM bu_indi  where buchid ='" & Replace(Trim(BuBesta_ID), "'", "''") & "' order by id"
        ElseIf m_HostAnwendung = HostProgramm.Schild Then
            ' Schild uses the same Iif logic as Standalone and SPlan, so the 'L' priority for a
            ' copy with both ids applies here too.
            sql = "SELECT *, " +
                  "Iif (" +
                  "(  leihlehrerid <> ''),  " +
                  "'L',  " +
                  "Iif (( leihschuelerid <> ''   ) ,'S' " +
                  " , 'N'))   " +
                  " FROM bu_indi  where buchid ='" & Replace(Trim(BuBesta_ID), "'", "''") & "' order by id"
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#98968764")
        End If

        ' The book id was trimmed and its single quotes doubled, so an apostrophe in it cannot end
        ' the SQL string literal.
        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)

    End Function

    ''' <summary>
    ''' Copies of one title lent to one student, with no host-specific SQL. The title id is trimmed
    ''' but SCHID is not, so a student id with surrounding spaces only matches rows stored with
    ''' those spaces.
    ''' </summary>
    Public Function getDB_BU_INDIviaSCHID_BUBESTA(ByVal Bu_Besta_ID As String, ByVal SCHID As String) As DataTable

        Dim sql As String = ""

        sql = "SELECT *  FROM bu_indi  where buchid ='" & Replace(Trim(Bu_Besta_ID), "'", "''") & "' AND leihschuelerid = '" & Replace(SCHID, "'", "''") & "' order by id"

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)

    End Function

    ''' <summary>
    ''' Returns each copy id of a title with one status letter: 'E' for lent out, 'V' for sold, 'S'
    ''' for missing, 'L' otherwise. No ORDER BY is given, so the row order is not set by the query.
    ''' </summary>
    Public Function getDB_BU_INDIBooksAlladdon(ByVal BuBesta_ID As String) As DataTable

        Dim sql As String = ""

        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            ' The WHEN clauses are checked in order, so lent out wins over sold, and sold wins
            ' over missing. For example, a row with ausgeliehen = 'J' and verkauft = 'J' yields
            ' 'E'. Only the value 'J' counts; any other value falls through to 'L'.
            sql = "SELECT id," +
                  " case " +
                  "  WHEN ausgeliehen = 'J' THEN 'E'   " +
                  "  WHEN verkauft = 'J'    THEN 'V' " +
                  "WHEN verschwunden = 'J'    THEN 'S' " +
                  "ELSE 'L'  END  " +
                  "FROM bu_indi  where buchid ='" & Replace(Trim(BuBesta_ID), "'", "''") & "'"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            ' Same priority as above; on Atlantis the status column is named zustand.
            sql = "SELECT id," +
                  " case " +
                  "  WHEN ausgeliehen = 'J' THEN 'E'   " +
                  "  WHEN verkauft = 'J'    THEN 'V' " +
                  "WHEN verschwunden = 'J'    THEN 'S' " +
                  "ELSE 'L'  END as zustand " +
                  "FROM bu_indi  where buchid ='" & Replace(Trim(BuBesta_ID), "'", "''") & "'"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            ' The nested Iif keeps the same priority of E, V, S, then L, so all hosts agree on the
            ' letter for a given row.
            sql = "SELECT id, Iif ( ausgeliehen = 'J', 'E', " +
                  "Iif( verkauft = 'J', 'V', " +
                  "Iif (verschwunden = 'J', 'S' , 'L'  ))) " +
                  " FROM bu_indi  where buchid ='" & Replace(Trim(BuBesta_ID), "'", "''") & "'"
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#9876543")
        End If

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)

    End Function

    Public Function getDB_BU_INDIBooksGeliehen(ByVal Schid As String) As DataTable

        ' Every column of every copy lent to one student, with the id trimmed and quotes doubled.
        ' Title data is not joined here.
        Return _ExecQuery.ExecQueryDTAdapter("Select * from BU_INDI WHERE LeihSchuelerId = '" & Replace(Trim(Schid), "'", "''") & "'", 0)
    End Function

    ''' <summary>
    ''' Copies lent to one teacher, each joined with its title's data. The INNER JOIN drops any copy
    ''' whose buchid has no bu_besta row.
    ''' </summary>
    Public Function getDB_BU_INDIBooksGeliehenMitBestaLeh(ByVal Lehid As String) As DataTable

        Dim sql As String = ""

        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            ' Only this SVP/ASV list includes bu_indi.auflage next to bu_besta.auflage. The
            ' Atlantis and Standalone/SPlan/Schild lists leave the copy's own edition out, so
            ' callers cannot count on that column on every host.
            sql = "SELECT bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                    "bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.buchtitel1," +
                    "bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                    "bu_besta.jahrgang,bu_besta.BeschDat  ," +
                    "bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis," +
                    "bu_besta.auflage,bu_besta.listenpreis," +
                    "bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand," +
                    "bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage," +
                    "bu_indi.ausleihdatum,bu_indi.bemerkungen ,bu_indi.BCDruckJN,bu_indi.InventurJN FROM bu_indi bu_indi " +
                    "INNER JOIN bu_besta bu_besta ON bu_indi.buchid = (bu_besta.buchid) " +
                    " WHERE (bu_indi.leihlehrerid ='" & Replace(Trim(Lehid), "'", "''") & "')"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sql = "SELECT bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                       "bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.buchtitel1," +
                       "bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                       "bu_besta.jahrgang,bu_besta.BeschDat  ," +
                       "bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis," +
                       "bu_besta.auflage,bu_besta.listenpreis," +
                       "bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand," +
                       "bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden," +
                       "bu_indi.ausleihdatum,bu_indi.bemerkungen ,bu_indi.BCDruckJN,bu_indi.InventurJN FROM bu_indi bu_indi " +
                       "INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                       " WHERE (bu_indi.leihlehrerid ='" & Replace(Trim(Lehid), "'", "''") & "')"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sql = "SELECT bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                         "bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.buchtitel1," +
                         "bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                         "bu_besta.jahrgang,bu_besta.BeschDat  ," +
                         "bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis," +
                         "bu_besta.auflage,bu_besta.listenpreis," +
                         "bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand," +
                         "bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden," +
                         "bu_indi.ausleihdatum,bu_indi.bemerkungen ,bu_indi.BCDruckJN,bu_indi.InventurJN FROM bu_indi bu_indi " +
                         "INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                         " WHERE (bu_indi.leihlehrerid ='" & Replace(Trim(Lehid), "'", "''") & "')"
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#123432")
        End If


        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)

    End Function


    ''' <summary>
    ''' Copies lent to one student, joined with their title and sorted by the first title line. As
    ''' in the teacher variant, copies without a matching bu_besta row are left out.
    ''' </summary>
    Public Function getDB_BU_INDIBooksGeliehenMitBesta(ByVal Schid As String) As DataTable

        Dim sql As String = ""

        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            ' SVP/ASV and Atlantis also return bu_indi.auflage; the Standalone/SPlan/Schild list
            ' further down does not.
            sql = "SELECT  bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                "bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat ," +
                "bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis," +
                "bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen,bu_indi.BCDruckJN,bu_indi.InventurJN  " +
                "FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.leihschuelerid ='" & Replace(Trim(Schid), "'", "''") & "')  order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sql = "SELECT bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                  "bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  ,bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis," +
                  "bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                  "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                  "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage," +
                  "bu_indi.ausleihdatum,bu_indi.bemerkungen ,bu_indi.BCDruckJN ,bu_indi.InventurJN" +
                " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.leihschuelerid ='" & Replace(Trim(Schid), "'", "''") & "')  order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sql = "SELECT bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                "bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  ,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis," +
                " bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen ,bu_indi.BCDruckJN ,bu_indi.InventurJN " +
                " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.leihschuelerid ='" & Replace(Trim(Schid), "'", "''") & "') order by  bu_besta.buchtitel1"
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#7567532")
        End If

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
    End Function


    ''' <summary>
    ''' Copies whose inventory flag equals markiertJN, joined with title data and sorted by title.
    ''' The Char is turned into a one-letter string and trimmed, so a space character filters for an
    ''' empty flag.
    ''' </summary>
    Public Function getDB_BU_INDIBooksInventurMitBesta(ByVal markiertJN As Char) As DataTable

        Dim sql As String = ""

        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            ' The three column lists match the student-loan query above, including which hosts
            ' return bu_indi.auflage. Only the WHERE clause is different.
            sql = "SELECT  bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                "bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat ," +
                "bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis," +
                "bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen,bu_indi.BCDruckJN,bu_indi.InventurJN  " +
                "FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.inventurjn ='" & Replace(Trim(CStr(markiertJN)), "'", "''") & "')  order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sql = "SELECT bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                  "bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  ,bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis," +
                  "bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                  "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                  "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage," +
                  "bu_indi.ausleihdatum,bu_indi.bemerkungen ,bu_indi.BCDruckJN ,bu_indi.InventurJN" +
                " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.inventurjn ='" & Replace(Trim(CStr(markiertJN)), "'", "''") & "')  order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sql = "SELECT bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                "bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  ,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis," +
                " bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen ,bu_indi.BCDruckJN ,bu_indi.InventurJN " +
                " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.inventurjn ='" & Replace(Trim(CStr(markiertJN)), "'", "''") & "') order by  bu_besta.buchtitel1"
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#7567532")
        End If

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
    End Function

    ''' <summary>
    ''' get one Exemplar with its Besta
    ''' </summary>
    Public Function getDB_BU_INDIBooksGeliehenMitBestaExemplar(ByVal Bu_Indi_id As String) As DataTable

        ' Returns one copy, found by its id, together with its title's data. The ORDER BY on title
        ' has no effect when the id matches a single row.
        Dim sql As String = ""

        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            ' SVP/ASV and Atlantis also return the raw bu_besta.beschdat and bu_indi.beschdat.
            ' Only the alias BBeschDat names the title's date the same way on all three branches,
            ' so the title's date should be read through that name.
            sql = "SELECT bu_besta.beschdat,bu_indi.beschdat,bu_indi.BCdruckJN,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                    "bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                    "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand," +
                    "bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage," +
                    "bu_indi.ausleihdatum,bu_indi.bemerkungen " +
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                    " WHERE (bu_indi.id ='" & Replace(Trim(Bu_Indi_id), "'", "''") & "')  order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sql = "SELECT bu_besta.beschdat,bu_indi.beschdat,bu_indi.BCdruckJN,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                  "bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis," +
                " bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand," +
                "bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen " +
                " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.id ='" & Replace(Trim(Bu_Indi_id), "'", "''") & "') order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then

            ' This list starts with bu_indi.beschdat and has no unaliased bu_besta.beschdat, so in
            ' this branch the title's date exists only as BBeschDat.
            sql = "SELECT bu_indi.beschdat,bu_indi.BCdruckJN," +
                "bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id," +
                "bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis," +
                " bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand," +
                "bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen " +
                " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.id ='" & Replace(Trim(Bu_Indi_id), "'", "''") & "') order by  bu_besta.buchtitel1"
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#9762345")
        End If

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
    End Function

#End Region

    ''' <summary>
    ''' gets all where bcdruckjn = "N"
    ''' </summary>
    Public Function getDB_BU_INDIAllBCDruckIsFalse(ByVal bubestaID As String) As DataTable

        Dim sql As String = ""
        ' Returns only the ids of one title's copies whose barcode-print flag is 'N', ordered by
        ' id. bubestaID is not trimmed, so surrounding spaces become part of the match.
        sql = "SELECT id from bu_indi WHERE (bu_indi.bcdruckjn='N'and buchid='" & Replace(bubestaID, "'", "''") & "') ORDER BY  id;"

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)

    End Function

    ''' <summary>
    ''' Lists every copy of every title whose barcode-print flag is 'N', joined with the full title
    ''' record and sorted by first title line. No host branch is taken; the same SQL runs for every
    ''' host.
    ''' </summary>
    Public Function getDB_BU_INDIAllBCDruck() As DataTable

        Dim sql As String = ""
        ' Some title columns appear twice (jahrgang_ab, jahrgang_bis, and BeschDat both as
        ' BBeschDat and unaliased). The copy's own date is bu_indi.BeschDat at the end of the
        ' list.
        sql = "SELECT bu_indi.bcdruckjn, bu_besta.buchid, bu_besta.isbnnr, bu_besta.buchtitel1, bu_besta.buchtitel2, bu_besta.autoren, bu_besta.herausgeber, bu_besta.verlagsbestnr, bu_besta.fach, " +
            "bu_besta.auflage, bu_besta.jahrgang," +
            "bu_besta.BeschDat  as BBeschDat," +
            "bu_besta.jahrgang_ab," +
            "bu_besta.jahrgang_bis, " +
            "bu_besta.listenpreis, bu_besta.schulekpreis, bu_besta.schuelerekpreis, bu_besta.schulartkz, bu_besta.anzahl, bu_besta.mindestbestand, bu_besta.bestellbestand, " +
            "bu_besta.buchjn, bu_besta.jahrgang_ab, bu_besta.jahrgang_bis, bu_besta.entliehen, bu_besta.verkauft, " +
            "bu_besta.verschwunden, bu_besta.lagerbestand, bu_besta.lagerbeststr, bu_besta.preis_ms, bu_besta.preis_leiher, bu_besta.preis_schule, bu_besta.keinepaurueck, " +
            "bu_besta.bemerkungen, bu_besta.fuer_Schueler, bu_besta.fuer_Lehrer, bu_besta.InventurJN, bu_besta.BeschDat, bu_indi.id, bu_indi.leihschuelerid, bu_indi.leihlehrerid, " +
            "bu_indi.zustand, bu_indi.ausgeliehen, bu_indi.verkauft, bu_indi.verschwunden, bu_indi.auflage, bu_indi.paketjn, bu_indi.ausleihdatum, bu_indi.rueckdatum, bu_indi.bemerkungen, " +
            "bu_indi.InventurJN, bu_indi.BeschDat " +
            "FROM bu_besta INNER JOIN bu_indi ON bu_besta.buchid = bu_indi.buchid " +
            "WHERE (bu_indi.bcdruckjn='N') ORDER BY     bu_besta.Buchtitel1;"

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
    End Function

    ''' <summary>
    ''' Copies whose inventory flag equals InvJN, joined with title data and sorted by title. Unlike
    ''' getDB_BU_INDIBooksInventurMitBesta, the value is not trimmed, so it must match the stored
    ''' flag exactly.
    ''' </summary>
    Public Function getDB_BU_INDIBooksGeliehenMitBestaInventur(ByVal InvJN As String) As DataTable

        Dim sql As String = ""

        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            ' Only the SVP/ASV list returns bu_indi.auflage. The Atlantis and
            ' Standalone/SPlan/Schild lists instead repeat isbnnr and the title and author
            ' columns.
            sql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.schulartkz," +
                "bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen  " +
                "FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.InventurJN ='" & Replace(InvJN, "'", "''") & "')  order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz," +
                  "bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis," +
                " bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden," +
                "bu_indi.ausleihdatum,bu_indi.bemerkungen  " +
                "FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.InventurJN ='" & Replace(InvJN, "'", "''") & "') order by  bu_besta.buchtitel1"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz," +
                "bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis," +
                " bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach," +
                "bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis," +
                "bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen," +
                "bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen  " +
                "FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " +
                " WHERE (bu_indi.InventurJN ='" & Replace(InvJN, "'", "''") & "') order by  bu_besta.buchtitel1"
        Else
            EM.ErrorHandling(New Exception(), "not implemented error#7676542")
        End If

        Return _ExecQuery.ExecQueryDTAdapter(sql, 0)
    End Function


End Class
