' Reads and writes the reminder table BU_MAHNWESEN, lists overdue loaned copies, and reads and
' updates storage locations (BU_ORTE), all as SQL text run through _ExecQuery. Most methods pick
' the SQL form from m_HostAnwendung: SVP/ASV use to_date and, for one insert, Npgsql parameters;
' Atlantis converts dates with convert(datetime, ..., 104); Standalone/SPlan/Schild use CDate with
' a double-quoted date. The reminder queries all end in getDB_VorgMahnwesenOBJinfo, which adds
' title and price to each row from the stock table. Both insert overloads get their key from
' GetNewIdBU_Mahnwesen before inserting. For a host no branch covers, the error goes to
' EM.ErrorHandling and the SQL string stays empty.
Imports InventoryBibliothek
Imports Npgsql
Imports InventoryDBLib.Helper
Imports Entities.Types
Imports EFEntities
Imports System.Globalization

Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Returns copies loaned to one person whose return date is on or before Pruefdatum, joined
    ''' with their stock data and sorted by title. A non-empty lehrerID wins: the teacher branch
    ''' then filters on leihlehrerid and ignores Schid. In the Standalone/SPlan/Schild branches the
    ''' column list leaves out bu_indi.auflage, so callers on those hosts cannot read that column.
    ''' </summary>
    Public Function getDB_BU_INDIBooksGeliehenMitBestaMahn(ByVal Pruefdatum As Date, ByVal Schid As String, ByVal lehrerID As String) As DataTable
        Dim sqlstr As String = ""
        If String.IsNullOrEmpty(lehrerID) = True Then
            If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
                ' Pruefdatum is written with ToShortDateString, so the literal follows the current
                ' culture's short date pattern rather than a fixed format like the other branches.
                sqlstr = "SELECT bu_besta.InventurJN,bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id,bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat as BBeschDat,bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage,bu_indi.ausleihdatum,bu_indi.bemerkungen " &
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " &
                    " WHERE (bu_indi.leihschuelerid ='" & EscapeSqlLiteral(Trim(Schid)) & "' AND (bu_indi.rueckdatum <= to_date('" & Pruefdatum.ToShortDateString & "','DD mm yyyy')))" &
                    " order by " & " bu_besta.buchtitel1"
            ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
                ' The date is passed as dd.MM.yyyy, e.g. 5 March 2024 becomes '05.03.2024',
                ' and both sides are converted with style 104.
                sqlstr = "SELECT bu_besta.InventurJN,bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id,bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage,bu_indi.ausleihdatum,bu_indi.bemerkungen " &
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " &
                    " WHERE (bu_indi.leihschuelerid ='" & EscapeSqlLiteral(Trim(Schid)) & "')" & " AND ( convert(datetime,bu_indi.rueckdatum,104) <= convert (datetime, '" & Pruefdatum.ToString("dd.MM.yyyy") & "',104))" &
                    " order by " & " bu_besta.buchtitel1"
            ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
                ' Here the date goes into a double-quoted literal, e.g. 5 March 2024 becomes
                ' "05.03.2024", and both sides are compared after CDate.
                sqlstr = "SELECT bu_besta.InventurJN,bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id,bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen  " &
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " &
                    " WHERE  (CDate(bu_indi.rueckdatum) <= CDate(" & """" & Pruefdatum.ToString("dd.MM.yyyy") & """) And (bu_indi.leihschuelerid ='" & EscapeSqlLiteral(Trim(Schid)) & "')) order by " & " bu_besta.buchtitel1"
            Else
                ' After reporting, sqlstr is still empty when it reaches ExecQueryDTAdapter below.
                Me.EM.ErrorHandling(New Exception, "not implemented error#7567532")
            End If
        Else

            ' Teacher branch: the same three SQL forms as above, keyed on leihlehrerid.
            If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
                sqlstr = "SELECT bu_besta.InventurJN,bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id,bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat as BBeschDat,bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage,bu_indi.ausleihdatum,bu_indi.bemerkungen " &
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " &
                    " WHERE (bu_indi.leihlehrerid ='" & EscapeSqlLiteral(Trim(lehrerID)) & "' AND (bu_indi.rueckdatum <= to_date('" & Pruefdatum.ToShortDateString & "','DD mm yyyy')))" &
                    " order by " & " bu_besta.buchtitel1"
            ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
                sqlstr = "SELECT bu_besta.InventurJN,bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id,bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.Jahrgang_ab,bu_besta.Jahrgang_bis,bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage,bu_indi.ausleihdatum,bu_indi.bemerkungen " &
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " &
                    " WHERE (bu_indi.leihlehrerid ='" & EscapeSqlLiteral(Trim(lehrerID)) & "')" & " AND ( convert(datetime,bu_indi.rueckdatum,104) <= convert (datetime, '" & Pruefdatum.ToString("dd.MM.yyyy") & "',104))" &
                    " order by " & " bu_besta.buchtitel1"
            ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Then
                ' Standalone/SPlan and the Schild branch below build identical SQL text.
                sqlstr = "SELECT bu_besta.InventurJN,bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id,bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen  " &
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " &
                    " WHERE  (CDate(bu_indi.rueckdatum) <= CDate(" & """" & Pruefdatum.ToString("dd.MM.yyyy") & """) And (bu_indi.leihlehrerid ='" & EscapeSqlLiteral(Trim(lehrerID)) & "')) order by " & " bu_besta.buchtitel1"

            ElseIf m_HostAnwendung = HostProgramm.Schild Then
                sqlstr = "SELECT bu_besta.InventurJN,bu_indi.beschdat,bu_indi.paketJN,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.leihlehrerid,bu_indi.id,bu_indi.rueckdatum,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen  " &
                    " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " &
                    " WHERE  (CDate(bu_indi.rueckdatum) <= CDate(" & """" & Pruefdatum.ToString("dd.MM.yyyy") & """) And (bu_indi.leihlehrerid ='" & EscapeSqlLiteral(Trim(lehrerID)) & "')) order by " & " bu_besta.buchtitel1"
            Else
                Me.EM.ErrorHandling(New Exception, "not implemented error#75111132")

            End If
        End If
        ' Every branch, including the unreported-host case, ends in this single query call.
        Return Me._ExecQuery.ExecQueryDTAdapter(sqlstr, 0)
    End Function

    ''' <summary>
    ''' Runs the given query and turns each row into an objMahnwesen, keeping the query's row order.
    ''' Each row costs one more lookup, GetDB_BU_BESTA_ElementViaBu_indi on MW_BU_INDI_ID, so n
    ''' reminders mean n + 1 queries.
    ''' </summary>
    Private Function getDB_VorgMahnwesenOBJinfo(ByVal query As String) As List(Of objMahnwesen)

        Dim dt As DataTable = Me._ExecQuery.ExecQueryDTAdapter(query, 0)
        Dim mahnListe As New List(Of objMahnwesen)
        For Each r As DataRow In dt.Rows
            Dim bestaRow = GetDB_BU_BESTA_ElementViaBu_indi(r("MW_BU_INDI_ID").ToString)
            Dim mahnwesen As New objMahnwesen
            ' InitFromDatarow runs first, so the title and price set below replace whatever it
            ' filled in.
            mahnwesen.InitFromDatarow(r)

            If bestaRow IsNot Nothing Then
                mahnwesen.Buchtitel1 = bestaRow("buchtitel1").ToString
                mahnwesen.Buchtitel2 = bestaRow("buchtitel2").ToString
                mahnwesen.Preis = bestaRow("schuelerekpreis").ToString
            Else
                ' Without a stock row only Buchtitel1 is replaced by the message. Buchtitel2 and
                ' Preis keep the values InitFromDatarow gave them.
                mahnwesen.Buchtitel1 = "Fehler! Lernmittel nicht im Bestand"
            End If


            mahnListe.Add(mahnwesen)
        Next

        Return mahnListe
    End Function

    ''' <summary>
    ''' Inactive reminders of one student. The three host branches build the same text except for
    ''' spacing. The enum value is joined into the string as its number. Every row matched has the
    ''' same status, so ORDER BY MW_STATUS leaves the row order open.
    ''' </summary>
    Public Function getDB_VorgSchuelerMahnwesenOBJnurInAktive(ByVal Schid As String) As List(Of objMahnwesen)
        Dim sqlstr As String = ""
        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            sqlstr = "SELECT *  " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_SCH_ID ='" & EscapeSqlLiteral(Trim(Schid)) & "' and MW_STATUS = " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sqlstr = "SELECT * " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_SCH_ID ='" & EscapeSqlLiteral(Trim(Schid)) & "' and MW_STATUS = " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sqlstr = "SELECT *  " &
              " FROM BU_MAHNWESEN WHERE  " &
              " (MW_SCH_ID ='" & EscapeSqlLiteral(Trim(Schid)) & "' and MW_STATUS = " & enuStatusMahnwesen.inActive & ")order by " & " MW_STATUS"
        Else
            Me.EM.ErrorHandling(New Exception, "not implemented error#7562")
        End If
        Return getDB_VorgMahnwesenOBJinfo(sqlstr)
    End Function

    ''' <summary>
    ''' Same as the student variant above, keyed on MW_LEH_ID.
    ''' </summary>
    Public Function getDB_VorgLehrerMahnwesenOBJnurInAktive(ByVal LeId As String) As List(Of objMahnwesen)
        Dim sqlstr As String = ""
        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            sqlstr = "SELECT *  " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_LEH_ID ='" & EscapeSqlLiteral(Trim(LeId)) & "' and MW_STATUS = " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sqlstr = "SELECT * " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_LEH_ID ='" & EscapeSqlLiteral(Trim(LeId)) & "' and MW_STATUS = " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sqlstr = "SELECT *  " &
              " FROM BU_MAHNWESEN WHERE  " &
              " (MW_LEH_ID ='" & EscapeSqlLiteral(Trim(LeId)) & "' and MW_STATUS = " & enuStatusMahnwesen.inActive & ")order by " & " MW_STATUS"
        Else
            Me.EM.ErrorHandling(New Exception, "not implemented error#75457462")
        End If
        Return getDB_VorgMahnwesenOBJinfo(sqlstr)
    End Function


    ''' <summary>
    ''' All reminders of one student whose status is anything but inActive. Here ORDER BY MW_STATUS
    ''' does group the rows by status.
    ''' </summary>
    Public Function getDB_VorgSchuelerMahnwesenOBJnurAktive(ByVal Schid As String) As List(Of objMahnwesen)
        Dim sqlstr As String = ""
        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            sqlstr = "SELECT *  " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_SCH_ID ='" & EscapeSqlLiteral(Trim(Schid)) & "' and MW_STATUS <> " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sqlstr = "SELECT * " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_SCH_ID ='" & EscapeSqlLiteral(Trim(Schid)) & "' and MW_STATUS <> " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sqlstr = "SELECT *  " &
              " FROM BU_MAHNWESEN WHERE  " &
              " (MW_SCH_ID ='" & EscapeSqlLiteral(Trim(Schid)) & "' and MW_STATUS <> " & enuStatusMahnwesen.inActive & ")order by " & " MW_STATUS"
        Else
            Me.EM.ErrorHandling(New Exception, "not implemented error#7562")
        End If
        Return getDB_VorgMahnwesenOBJinfo(sqlstr)
    End Function


    ''' <summary>
    ''' Teacher counterpart of the method above, keyed on MW_LEH_ID.
    ''' </summary>
    Public Function getDB_VorgLehrerMahnwesenOBJnurAktive(ByVal LeId As String) As List(Of objMahnwesen)
        Dim sqlstr As String = ""
        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            sqlstr = "SELECT *  " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_LEH_ID ='" & EscapeSqlLiteral(Trim(LeId)) & "' and MW_STATUS <> " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sqlstr = "SELECT * " &
                " FROM BU_MAHNWESEN WHERE  " &
                " (MW_LEH_ID ='" & EscapeSqlLiteral(Trim(LeId)) & "' and MW_STATUS <> " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sqlstr = "SELECT *  " &
              " FROM BU_MAHNWESEN WHERE  " &
              " (MW_LEH_ID ='" & EscapeSqlLiteral(Trim(LeId)) & "' and MW_STATUS <> " & enuStatusMahnwesen.inActive & ")order by " & " MW_STATUS"
        Else
            Me.EM.ErrorHandling(New Exception, "not implemented error#75457462")
        End If
        Return getDB_VorgMahnwesenOBJinfo(sqlstr)
    End Function

    ''' <summary>
    ''' Has no person filter at all: it returns every row whose status is not inActive, whatever
    ''' MW_SCH_ID or MW_LEH_ID holds.
    ''' </summary>
    Public Function getDB_VorgSchuelerMahnwesenAlle() As List(Of objMahnwesen)
        Dim sqlstr As String = ""
        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            sqlstr = "SELECT *  " &
                " FROM BU_MAHNWESEN WHERE  " &
                " ( MW_STATUS <> " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
            sqlstr = "SELECT * " &
                " FROM BU_MAHNWESEN WHERE  " &
                " ( MW_STATUS <> " & enuStatusMahnwesen.inActive & ") order by " & " MW_STATUS"
        ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
            sqlstr = "SELECT *  " &
              "  FROM BU_MAHNWESEN WHERE  " &
              " ( MW_STATUS <> " & enuStatusMahnwesen.inActive & ")order by " & " MW_STATUS"
        Else
            Me.EM.ErrorHandling(New Exception, "not implemented error#7554362")
        End If
        Return getDB_VorgMahnwesenOBJinfo(sqlstr)
    End Function

    ''' <summary>
    ''' Next key = current max(MW_id) + 1, e.g. a maximum of 41 gives 42. The aggregate column has a
    ''' different name per host: "max" on SVP/ASV, "Expr1000" on Standalone/SPlan/Schild, and index
    ''' 0 on Atlantis.
    ''' </summary>
    Private Function GetNewIdBU_Mahnwesen() As Integer

        Dim table As DataTable = Me._ExecQuery.ExecQueryDTAdapter("SELECT max(MW_id) FROM BU_MAHNWESEN", 0)
        Try
            ' On an empty table max() still returns one row holding NULL, so this branch is taken.
            ' CInt on DBNull then throws, and the Catch below yields 1.
            If table.Rows.Count > 0 Then
                If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
                    Return CInt(table.Rows(0).Item("max")) + 1
                ElseIf m_HostAnwendung = HostProgramm.Standalone Or m_HostAnwendung = HostProgramm.SPlan Or m_HostAnwendung = HostProgramm.Schild Then
                    Return CInt(table.Rows(0).Item("Expr1000")) + 1
                ElseIf m_HostAnwendung = HostProgramm.Atlantis Then
                    Return CInt(table.Rows(0).Item(0)) + 1
                Else
                    ' For an unknown host, if ErrorHandling returns, control falls through to the
                    ' final Return 1.
                    Me.EM.ErrorHandling(New Exception, "not implemented error#095478987")
                End If
            Else
                Me.EM.InfoHandlingSilent("Basisinitialisierung BU_Mahnwesen ID=1")
                Return 1
            End If
        Catch ex As Exception
            Me.EM.InfoHandlingSilent("Basisinitialisierung BU_Mahnwesen ID=1")
        End Try
        Return 1

    End Function
    ''' <summary>
    ''' Inserts a reminder from a DataRow and returns the new key as text. MW_LEH_ID is never
    ''' written, in either branch.
    ''' </summary>
    Public Function insertDB_bu_Mahnwesen(ByVal tmp As DataRow) As String
        Dim id As Integer = GetNewIdBU_Mahnwesen()
        Dim sqlstring As String
        ' Only SVP/ASV bind Npgsql parameters. Every other host, including ones the other methods
        ' reject, takes the literal-SQL Else branch.
        If m_HostAnwendung = HostProgramm.SVP Or m_HostAnwendung = HostProgramm.ASV Then
            sqlstring = "INSERT INTO BU_MAHNWESEN (MW_ID,MW_SCH_ID ,MW_BU_INDI_ID ,MW_STATUS ,MW_BEMERKUNG,MW_DAT_ANLAGE,MW_DAT_BEARBEITET) VALUES(:parMW_ID,:parMW_SCH_ID,:parMW_BU_INDI_ID,:parMW_STATUS,:parMW_BEMERKUNG,:parMW_DAT_ANLAGE,:parMW_DAT_BEARBEITET )"
            Dim liste As New List(Of Npgsql.NpgsqlParameter)

            Dim parameter1 As New Npgsql.NpgsqlParameter("parMW_ID", NpgsqlTypes.NpgsqlDbType.Bigint)
            parameter1.Value = id
            liste.Add(parameter1)

            parameter1 = New Npgsql.NpgsqlParameter("parMW_SCH_ID", NpgsqlTypes.NpgsqlDbType.Bigint)
            ' The raw cell value is bound as Bigint, while MW_BU_INDI_ID below is bound as its
            ' text.
            parameter1.Value = tmp("MW_SCH_ID")
            liste.Add(parameter1)

            parameter1 = New Npgsql.NpgsqlParameter("parMW_BU_INDI_ID", NpgsqlTypes.NpgsqlDbType.Text)
            parameter1.Value = tmp("MW_BU_INDI_ID").ToString
            liste.Add(parameter1)

            parameter1 = New Npgsql.NpgsqlParameter("parMW_STATUS", NpgsqlTypes.NpgsqlDbType.Bigint)
            parameter1.Value = tmp("MW_STATUS")
            liste.Add(parameter1)

            parameter1 = New Npgsql.NpgsqlParameter("parMW_BEMERKUNG", NpgsqlTypes.NpgsqlDbType.Text)
            parameter1.Value = tmp("MW_BEMERKUNG").ToString
            liste.Add(parameter1)

            ' Implicit conversion to Date: a DBNull or non-date cell throws here, before anything
            ' is sent.
            Dim datum As Date = tmp("MW_DAT_ANLAGE")
            Dim datum2 As Date = tmp("MW_DAT_BEARBEITET")

            ' Both date parameters are typed Date, so any time of day in the row is not sent.
            parameter1 = New Npgsql.NpgsqlParameter("parMW_DAT_ANLAGE", NpgsqlTypes.NpgsqlDbType.Date)
            parameter1.Value = datum
            liste.Add(parameter1)

            parameter1 = New Npgsql.NpgsqlParameter("parMW_DAT_BEARBEITET", NpgsqlTypes.NpgsqlDbType.Date)
            parameter1.Value = datum2
            liste.Add(parameter1)

            Me._ExecQuery.ExecQuery(sqlstring, liste, 0)
        Else
            ' Same conversion rule as the Npgsql branch. The dates are then written with
            ' ToShortDateString, i.e. in the current culture's format.
            Dim datum As Date = tmp("MW_DAT_ANLAGE")
            Dim datum2 As Date = tmp("MW_DAT_BEARBEITET")
            ' Every value is sent as a quoted literal. MW_BEMERKUNG is cut to 254 characters
            ' first and its quotes are then doubled, so doubled quotes do not count
            ' toward that limit. The Npgsql branch above does not shorten the remark.
            sqlstring = "INSERT INTO BU_MAHNWESEN (MW_ID,MW_SCH_ID ,MW_BU_INDI_ID ,MW_STATUS ,MW_BEMERKUNG,MW_DAT_ANLAGE,MW_DAT_BEARBEITET) VALUES('" & id.ToString & "','" & EscapeSqlLiteral(tmp("MW_SCH_ID").ToString) & "','" & EscapeSqlLiteral(tmp("MW_BU_INDI_ID").ToString) & "','" & EscapeSqlLiteral(tmp("MW_STATUS").ToString) & "','" & Left(tmp("MW_BEMERKUNG").ToString, 254).Replace("'", "''") & "','" & datum.ToShortDateString & "','" & datum2.ToShortDateString & "')"
            Me._ExecQuery.ExecQuery(sqlstring, 0)

        End If
        Return id.ToString
    End Function

    ''' <summary>
    ''' Inserts from the entity object and writes the new key back into tmp.Id before returning it.
    ''' PersonID is stored in MW_SCH_ID, Status as its integer value, and both date columns are set
    ''' to today.
    ''' </summary>
    Public Function insertDB_bu_Mahnwesen(ByVal tmp As Entities.MahnwesenObj) As String
        tmp.Id = GetNewIdBU_Mahnwesen()


        ' Bemerkung.ToString is called directly, so a remark of Nothing throws here. The update
        ' method uses Left, which turns Nothing into an empty string.
        Dim sqlstring As String = "INSERT INTO BU_MAHNWESEN (MW_ID,MW_SCH_ID ,MW_BU_INDI_ID ,MW_STATUS ,MW_BEMERKUNG,MW_DAT_ANLAGE,MW_DAT_BEARBEITET) VALUES('" & tmp.Id.ToString & "','" & EscapeSqlLiteral(tmp.PersonID) & "','" & EscapeSqlLiteral(tmp.ExemplarId) & "','" & CInt(tmp.Status) & "','" & Left(tmp.Bemerkung.ToString, 254).Replace("'", "''") & "','" & DateAndTime.Now.ToShortDateString & "','" & DateAndTime.Now.ToShortDateString & "')"
        Me._ExecQuery.ExecQuery(sqlstring, 0)

        Return tmp.Id.ToString
    End Function

    ''' <summary>
    ''' Overwrites person, copy, status and remark of the row with tmp.Id and returns ExecQuery's
    ''' result. Status is written via CStr, which gives an enum its number, as CInt does in the
    ''' insert.
    ''' </summary>
    Public Function updateDB_bu_Mahnwesen(ByVal tmp As Entities.MahnwesenObj) As Integer

        Dim sqlstring As String
        ' MW_DAT_ANLAGE is left unchanged and MW_DAT_BEARBEITET is set to today. Bemerkung
        ' is cut to 254 characters before its quotes are doubled.
        sqlstring = "UPDATE  BU_MAHNWESEN SET  MW_SCH_ID =  '" & EscapeSqlLiteral(tmp.PersonID) & "', MW_BU_INDI_ID =  '" & EscapeSqlLiteral(tmp.ExemplarId) & "', MW_STATUS =  '" & CStr(tmp.Status) & "', MW_DAT_BEARBEITET =  '" & DateAndTime.Now.ToShortDateString & "', MW_BEMERKUNG =  '" & Left(tmp.Bemerkung, 254).Replace("'", "''") & "' WHERE MW_ID = " & tmp.Id.ToString & ""

        Return Me._ExecQuery.ExecQuery(sqlstring, 0)

    End Function

    ''' <summary>
    ''' Sets every reminder of one copy to inActive. exmplid passes through ToSqlInteger first, so "
    ''' 17 " becomes 17 and a non-number throws FormatException before any SQL runs.
    ''' </summary>
    Public Function updateDB_bu_MahnwesenCVsimple(ByVal exmplid As String) As Integer

        Dim sqlstring As String
        sqlstring = "UPDATE  BU_MAHNWESEN SET  MW_STATUS =  '" & enuStatusMahnwesen.inActive & "' WHERE MW_BU_INDI_ID = " & ToSqlInteger(exmplid) & ""

        Return Me._ExecQuery.ExecQuery(sqlstring, 0)
    End Function

    ''' <summary>
    ''' Changes only this student's rows that are currently beendet. For example, status aktiv turns
    ''' all of the student's beendet reminders back to aktiv and leaves their other rows untouched.
    ''' </summary>
    Public Function updateDB_bu_MahnwesenStatus(ByVal schid As String, ByVal status As enuStatusMahnwesen) As Integer

        Dim sqlstring As String
        sqlstring = "UPDATE  BU_MAHNWESEN SET  MW_STATUS =  " & CInt(status) & " WHERE MW_SCH_ID = '" & EscapeSqlLiteral(schid) & "' and MW_STATUS = " & enuStatusMahnwesen.beendet & ""

        Return Me._ExecQuery.ExecQuery(sqlstring, 0)

    End Function

    ''' <summary>
    ''' The integer key is sent inside quotes, matching the quoted MW_ID values the inserts write.
    ''' </summary>
    Public Function deleteDB_bu_Mahnwesen(ByVal idMahnwesen As Integer) As Integer
        Dim sqlstring As String
        sqlstring = "DELETE FROM BU_MAHNWESEN  WHERE MW_ID = '" & idMahnwesen.ToString & "'"
        Return Me._ExecQuery.ExecQuery(sqlstring, 0)
    End Function

    Public Function UpdateDB_bu_ort(ByVal tmp As Entities.Ort) As Integer

        Dim sqlstring As String
        ' Name and remark are cut to 254 characters before their quotes are doubled. Without a
        ' LagerArt the stored type is kept.
        Dim art As String = If(tmp.LagerArt Is Nothing, "OR_ART", "'" & tmp.LagerArt.Id & "'")
        ' With LagerArt.Id = 3 the clause reads OR_ART = '3'. Without LagerArt it reads OR_ART =
        ' OR_ART, which keeps the stored value.
        sqlstring = "UPDATE  BU_ORTE SET  OR_BEZEICHNUNG =  '" & Left(tmp.Bezeichnung, 254).Replace("'", "''") & "', OR_BEMERKUNG =  '" & Left(tmp.Bemerkung, 254).Replace("'", "''") & "', OR_ART =  " & art & " WHERE OR_ID = " & tmp.Id.ToString & ""
        Return Me._ExecQuery.ExecQuery(sqlstring, 0)

    End Function

    ''' <summary>
    ''' Stock rows stored at one location. OrtId must parse as an integer, or ToSqlInteger throws.
    ''' </summary>
    Public Function getDB_bu_Ort_besta(ByVal OrtId As String) As DataTable
        Dim sqlstring As String

        sqlstring = "Select * From Bu_BESTA Where ORT_ID =" & ToSqlInteger(OrtId)
        Return Me._ExecQuery.ExecQueryDTAdapter(sqlstring, 0)

    End Function

    ''' <summary>
    ''' The INNER JOIN drops a location whose OR_ART has no matching BU_ORTE_ART row, so such an id
    ''' returns an empty table.
    ''' </summary>
    Public Function GetOrteById(ByVal OrtId As String) As DataTable
        Dim sqlstr As String = ""
        sqlstr = "SELECT BU_ORTE.OR_ID, BU_ORTE.OR_BEZEICHNUNG, BU_ORTE.OR_BEMERKUNG,BU_ORTE.OR_ART, BU_ORTE_ART.OA_BEZEICHNUNG FROM BU_ORTE_ART INNER JOIN BU_ORTE ON BU_ORTE_ART.ID = BU_ORTE.OR_ART WHERE BU_ORTE.OR_ID=" & ToSqlInteger(OrtId) & ";"
        Return Me._ExecQuery.ExecQueryDTAdapter(sqlstr, 0)
    End Function
    ''' <summary>
    ''' All locations with their type name. The same INNER JOIN leaves out locations without a
    ''' matching type row.
    ''' </summary>
    Public Function getDB_OrteAlle() As DataTable
        Dim sqlstr As String = ""
        sqlstr = "SELECT BU_ORTE.OR_ID, BU_ORTE.OR_BEZEICHNUNG, BU_ORTE.OR_BEMERKUNG,BU_ORTE.OR_ART, BU_ORTE_ART.OA_BEZEICHNUNG FROM BU_ORTE_ART INNER JOIN BU_ORTE ON BU_ORTE_ART.ID = BU_ORTE.OR_ART;"
        Return Me._ExecQuery.ExecQueryDTAdapter(sqlstr, 0)
    End Function
    Public Function getDB_Orte_ArtAlle() As DataTable
        Dim sqlstr As String = ""
        sqlstr = "SELECT * FROM BU_ORTE_ART  ;"
        Return Me._ExecQuery.ExecQueryDTAdapter(sqlstr, 0)
    End Function

    ''' <summary>
    ''' Probes BU_ORTE with a silent query and creates the location tables when the probe reports
    ''' False. Any exception from the probe or the creation is caught and ignored.
    ''' </summary>
    Public Sub CheckOrteExists()
        Try
            Dim result = _ExecQuery.ExecQuerySilent("SELECT or_id FROM BU_ORTE", 0)
            If result.Value = False Then
                CreateDBTablesBu_Orte()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Turns a numeric string into canonical integer text for direct use in SQL. The input is
    ''' trimmed, parsed as a Long with invariant rules (optional sign), and printed back, e.g. "
    ''' -007 " becomes "-7". Nothing throws NullReferenceException, non-digits throw
    ''' FormatException, and values beyond Long throw OverflowException.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Return Long.Parse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
