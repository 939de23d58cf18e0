' Builds SQL text for the school book inventory and runs it through _ExecQuery. It covers copies
' in bu_indi joined with their titles in bu_besta, per-condition counts of a title's copies,
' packages of titles in bu_paket with their links in bu_paket_besta, and groups. Several
' statements differ by m_HostAnwendung, since the hosts use different tables, join syntax and id
' generation, and hosts without a branch reach an Else branch with an error code. Text values go
' into quoted literals with their single quotes doubled, while class ids go through
' KlassenIdLiteral. CheckPaketSortExists adds the sort columns that the package queries read and
' write.
Imports InventoryDBLib.helper

Partial Public Class Plausibilitaet

    ''' <summary>
    ''' Returns one row per copy whose verkauft flag equals VerkauftJN exactly, joined to its title
    ''' and sorted by buchtitel1. The value is quoted with its quotes doubled, so D'Arc becomes
    ''' 'D''Arc'. Copies whose buchid has no bu_besta row are dropped by the inner join.
    ''' </summary>
    Public Function getDB_BU_INDIBooksMitBestaVerkauft(ByVal VerkauftJN As String) As DataTable
        Dim strsql As String = ""
        If Me.m_HostAnwendung = HostProgramm.SVP Or Me.m_HostAnwendung = HostProgramm.ASV Then

            ' The SVP and ASV column list carries both bu_besta.auflage and bu_indi.auflage. The
            ' other hosts read only the title's auflage, so the copy's own edition appears only in
            ' this branch's result.
            strsql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage,bu_indi.ausleihdatum,bu_indi.bemerkungen " _
                & " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " _
                & " WHERE (bu_indi.verkauft ='" & Replace(VerkauftJN, "'", "''") & "') " _
                & " order by  bu_besta.buchtitel1"

        ElseIf Me.m_HostAnwendung = HostProgramm.Atlantis Then
            strsql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen " _
                & " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " _
                & " WHERE (bu_indi.verkauft ='" & Replace(VerkauftJN, "'", "''") & "') order by  bu_besta.buchtitel1"
        ElseIf Me.m_HostAnwendung = HostProgramm.Standalone Or Me.m_HostAnwendung = HostProgramm.SPlan Or Me.m_HostAnwendung = HostProgramm.Schild Then
            strsql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen " _
                & " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " _
                & " WHERE (bu_indi.verkauft ='" & Replace(VerkauftJN, "'", "''") & "') order by  bu_besta.buchtitel1"
        Else
            ' Any host not named above lands here, and the error code identifies this method.
            EM.ErrorHandling(New Exception, "not implemented error#711542")
        End If
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function

    ''' <summary>
    ''' Same query as getDB_BU_INDIBooksMitBestaVerkauft with the filter on verschwunden instead of
    ''' verkauft. The three host branches and their column lists match that method, so a column
    ''' change usually belongs in both.
    ''' </summary>
    Public Function getDB_BU_INDIBooksMitBestaVerschwunden(ByVal VerschwundenJN As String) As DataTable
        Dim strsql As String = ""
        If Me.m_HostAnwendung = HostProgramm.SVP Or Me.m_HostAnwendung = HostProgramm.ASV Then
            strsql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.auflage,bu_indi.ausleihdatum,bu_indi.bemerkungen " _
                & " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " _
                & " WHERE (bu_indi.verschwunden ='" + Replace(VerschwundenJN, "'", "''") + "')  order by  bu_besta.buchtitel1"
        ElseIf Me.m_HostAnwendung = HostProgramm.Atlantis Then
            strsql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen " _
                & " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " _
                & " WHERE (bu_indi.verschwunden ='" + Replace(VerschwundenJN, "'", "''") + "') order by  bu_besta.buchtitel1"
        ElseIf Me.m_HostAnwendung = HostProgramm.Standalone Or Me.m_HostAnwendung = HostProgramm.SPlan Or Me.m_HostAnwendung = HostProgramm.Schild Then
            strsql = "SELECT  bu_indi.id,bu_besta.isbnnr, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_indi.InventurJN,bu_indi.leihschuelerid,bu_indi.buchid,bu_besta.isbnnr,bu_besta.schulartkz,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis, bu_besta.buchtitel1,bu_besta.buchtitel2,bu_besta.autoren,bu_besta.herausgeber,bu_besta.fach,bu_besta.jahrgang,bu_besta.auflage,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_indi.zustand,bu_indi.ausgeliehen,bu_indi.verkauft,bu_indi.verschwunden,bu_indi.ausleihdatum,bu_indi.bemerkungen " _
                & " FROM bu_indi bu_indi INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid " _
                & " WHERE (bu_indi.verschwunden ='" + Replace(VerschwundenJN, "'", "''") + "') order by  bu_besta.buchtitel1"

        Else
            EM.ErrorHandling(New Exception, "not implemented error#711592")
        End If

        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function

    ''' <summary>
    ''' Lists borrowed books for the class KLAid. The SVP, Atlantis and Standalone/SPlan branches
    ''' return one row per borrowed copy, with student, title and price columns from a single join.
    ''' The ASV branch instead builds a de-duplicated list of titles with six columns, so callers
    ''' get differently shaped tables per host.
    ''' </summary>
    Public Function getDB_BU_INDIBooksGeliehenMitBestaKLA(ByVal KLAid As String) As DataTable
        Dim strsql As String = ""
        ' Stays the empty, column-less table for Schild and for unknown hosts, since only the
        ' query branches assign it.
        Dim values As New DataTable
        If Me.m_HostAnwendung = HostProgramm.SVP Then
            ' The student id is passed through Text() before it is compared with leihschuelerid,
            ' so the join compares two texts. The class filter uses KlassenIdLiteral, so "12"
            ' enters as 12 and "5b" as '5b'.
            strsql = "SELECT schueler_in_klassen.schueler_id," _
                & "	schueler_in_klassen.klasse_id,klassen.bezeichnung,klassen.kurz_bezeichnung,klassen.jahrgangsstufe,bu_indi.buchid,bu_besta.isbnnr,	bu_besta.buchtitel1,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_besta.buchtitel2,	bu_besta.autoren,	bu_besta.herausgeber,bu_besta.BeschDat as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis,	bu_besta.verlagsbestnr,	bu_besta.fach,bu_besta.schulartkz, bu_indi.leihschuelerid " _
                & " FROM schueler_in_klassen schueler_in_klassen " _
                & " INNER JOIN bu_indi bu_indi	ON Text(schueler_in_klassen.schueler_id) = bu_indi.leihschuelerid " _
                & "	INNER JOIN klassen klassen ON klassen.id = schueler_in_klassen.klasse_id " _
                & "	INNER JOIN bu_besta bu_besta ON bu_indi.buchid = bu_besta.buchid  " _
                & " WHERE (schueler_in_klassen.klasse_id =" + KlassenIdLiteral(KLAid) + ")  ORDER BY bu_besta.buchtitel1"
            values = Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

        ElseIf Me.m_HostAnwendung = HostProgramm.ASV Then
            ' Reads the students of the class groups that belong to KLAid from the tables prefixed
            ' by schemaASV. In this branch the class id is always quoted instead of going through
            ' KlassenIdLiteral.
            strsql = "select   svp_klassengruppe.id as klagrpID,svp_schueler_schuljahr.schueler_stamm_id   , " _
            & "svp_schueler_stamm.familienname as name,svp_schueler_stamm.vornamen as vorname ," _
            & "svp_schueler_stamm.wl_geschlecht_id,svp_schueler_stamm.wl_staatsangehoerigkeit_id," _
            & "svp_schueler_stamm.wl_religionszugehoerigkeit_id,svp_schueler_stamm.geburtsdatum," _
            & "svp_schueler_stamm.bild " _
            & "from " + Me.schemaASV + "svp_klassengruppe inner join       " & Me.schemaASV _
            & "svp_schueler_schuljahr    on svp_klassengruppe.id=svp_schueler_schuljahr.klassengruppe_id         " _
            & "inner join   " + Me.schemaASV + "svp_schueler_stamm on svp_schueler_schuljahr.schueler_stamm_id = svp_schueler_stamm.id    " _
            & "where svp_klassengruppe.klasse_id='" + Replace(KLAid, "'", "''") + "'    "

            ' The student query runs with the second argument 1, while bu_sch_id_map below and
            ' every other query in this file pass 0.
            Dim dtNamen As DataTable = Me._ExecQuery.ExecQueryDTAdapter(strsql, 1)

            ' Maps the students' id_asv values to id_inv values. The whole table is loaded once
            ' and scanned again for every student.
            Dim DT_besta_idmap As DataTable = Me._ExecQuery.ExecQueryDTAdapter("select *  from  bu_sch_id_map ", 0)

            ' Die benötigten Schuelerdaten finden
            Dim differentDataNew As New DataTable


            ' Columns added by name only are string columns. C carries the BuchId a second time.
            differentDataNew.Columns.Add("BuchId")
            differentDataNew.Columns.Add("Buchtitel1")
            differentDataNew.Columns.Add("ISBNNr")
            differentDataNew.Columns.Add("Herausgeber")
            differentDataNew.Columns.Add("Autoren")
            differentDataNew.Columns.Add("C")

            ' Each student is compared with every map row, so the work grows with the number of
            ' students times the number of map rows.
            For Each dr1 As DataRow In dtNamen.Rows
                For Each drI As DataRow In DT_besta_idmap.Rows
                    If drI.Item("id_asv") = dr1.Item("schueler_stamm_id") Then
                        Dim dt As DataTable


                        ' Only a student found in the map contributes books; a student without a
                        ' map row adds nothing and raises no error.
                        dt = Me.getDB_BU_INDIBooksGeliehenMitBesta(drI.Item("id_inv"))

                        ' The rows are read by the names BuchId, Buchtitel1, ISBNNr, Herausgeber
                        ' and Autoren, so the table returned by getDB_BU_INDIBooksGeliehenMitBesta
                        ' needs those columns.
                        For Each dr As DataRow In dt.Rows
                            Dim df As DataRow = differentDataNew.NewRow
                            df.Item("BuchId") = dr.Item("BuchId")
                            df.Item("Buchtitel1") = dr.Item("Buchtitel1")
                            df.Item("ISBNNr") = dr.Item("ISBNNr")
                            df.Item("Herausgeber") = dr.Item("Herausgeber")
                            df.Item("Autoren") = dr.Item("Autoren")
                            df.Item("C") = dr.Item("BuchId")

                            ' Adds each title only once. The filter '17' = BuchId finds an
                            ' existing row for BuchId 17, so when two students borrowed title 17,
                            ' the second row built by NewRow is never added and is discarded.
                            If differentDataNew.Select("'" + dr.Item("BuchId").ToString() + "' = BuchId").Length = 0 Then
                                differentDataNew.Rows.Add(df)
                            End If

                        Next
                        ' Stops at the first map row for this student, so a second mapping of the
                        ' same id_asv is never read.
                        Exit For
                    End If
                Next

            Next

            ' The ASV result is returned here and does not pass through values.
            Return differentDataNew


        ElseIf Me.m_HostAnwendung = HostProgramm.Atlantis Then
            ' Atlantis keeps the class on schueler.akt_kl_id and joins the main address. This
            ' variant therefore also returns postcode, street, place and contact columns under
            ' aliases such as hausnr, email1 and telefon1.
            strsql = "SELECT akt_kl_id as klasse_id,schueler.name_1 as schuelername,schueler.name_2 as vorname,schueler.pu_id as schueler_id, bu_indi.buchid,bu_besta.isbnnr,	bu_besta.buchtitel1,bu_besta.listenpreis,bu_besta.schulekpreis,bu_besta.schuelerekpreis,bu_besta.buchtitel2,	bu_besta.autoren,	bu_besta.herausgeber,bu_besta.BeschDat as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis,	bu_besta.verlagsbestnr,	bu_besta.fach,bu_besta.schulartkz, bu_indi.leihschuelerid ,adresse.plz,strasse,ort,haus_nr as hausnr, email as email1,tel_1 as telefon1, tel_2 as telefon2 " _
                & "  FROM	 ( schueler INNER JOIN adresse 	ON schueler.id_hauptadresse = adresse.ad_id)	 INNER JOIN (bu_indi INNER JOIN bu_besta ON bu_indi.buchid = bu_besta.buchid) ON schueler.pu_id = bu_indi.leihschuelerid" _
                & " WHERE akt_kl_id=" + KlassenIdLiteral(KLAid) + " ORDER BY bu_besta.buchtitel1"
            values = Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)
        ElseIf Me.m_HostAnwendung = HostProgramm.Standalone Or Me.m_HostAnwendung = HostProgramm.SPlan Then
            ' Joins are nested in parentheses, and the filter again takes KlassenIdLiteral. Unlike
            ' the SVP list, this variant adds bu_indi.id and bu_besta.jahrgang and has no
            ' verlagsbestnr.
            strsql = "SELECT schueler_in_klassen.schueler_id, schueler_in_klassen.klasse_id, klassen.bezeichnung, bu_indi.id, bu_indi.buchid, klassen.kurz_bezeichnung, klassen.jahrgangsstufe, bu_besta.buchtitel1,bu_besta.isbnnr, bu_besta.listenpreis, bu_besta.herausgeber, bu_besta.autoren,bu_besta.BeschDat  as BBeschDat,bu_besta.jahrgang_ab,bu_besta.jahrgang_bis,bu_besta.schuelerekpreis, bu_besta.schulekpreis, bu_besta.buchtitel2, bu_besta.fach, bu_besta.jahrgang, bu_besta.schulartkz, bu_indi.leihschuelerid FROM (schueler_in_klassen INNER JOIN klassen ON schueler_in_klassen.klasse_id = klassen.id) INNER JOIN (bu_indi INNER JOIN bu_besta ON bu_indi.buchid = bu_besta.buchid) ON schueler_in_klassen.schueler_id = bu_indi.leihschuelerid WHERE (((schueler_in_klassen.klasse_id)=" + KlassenIdLiteral(KLAid) + "))ORDER BY bu_besta.buchtitel1"
            values = Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)
        ElseIf Me.m_HostAnwendung = HostProgramm.Schild Then
            ' Schild gets its own message rather than the one for unknown hosts, and values stays
            ' empty.
            EM.ErrorHandling(New Exception, "Nicht verfügbar error#898953")
        Else
            EM.ErrorHandling(New Exception, "not implemented error#898753")

        End If

        Return values

    End Function

    ''' <summary>
    ''' Returns the SQL literal for a class id. Text that parses as a whole number (surrounding
    ''' spaces and a sign allowed) becomes its plain invariant digits, so " 007" gives 7 and "-3"
    ''' gives -3. Anything else is quoted with its quotes doubled, so "7a" gives '7a', and "1,000"
    ''' is also quoted because NumberStyles.Integer accepts no separators.
    ''' </summary>
    Private Shared Function KlassenIdLiteral(ByVal KLAid As String) As String
        Dim n As Long
        If Long.TryParse(KLAid, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, n) Then
            Return n.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "'" & Replace(KLAid, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' liefert Anzahl der ausgeliehenen Bücher des angegebenen Buches
    ''' </summary>
    ''' <param name="BuchID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_BU_INDIBooksAnzahlAusgeliehen(ByVal BuchID As String) As DataTable
        ' Groups the title's copies by their ausgeliehen value, one row per distinct value with
        ' its count in Anz. With 3 copies at J and 5 at N, the table holds the rows (3, J) and (5,
        ' N). A value that no copy has produces no row rather than a zero.
        Dim strsql As String = "select     count(ausgeliehen) AS Anz, ausgeliehen   from bu_indi where buchid = '" & Replace(BuchID, "'", "''") & "' group by ausgeliehen"
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function
    ''' <summary>
    ''' liefert die Anzahl der vorhandenen Exemplare je Besitzzustand (sehr gut, normal, reprarturbdürftig) 
    ''' für die zum Buch vorhandenen Exemplare die verliehen sind.
    ''' </summary>
    ''' <param name="BuchID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_BU_INDIBooksAnzahlZustandAusgeliehen(ByVal BuchID As String) As DataTable
        ' count(bu_indi.zustand) has no alias, so its column name is whatever the database
        ' assigns; the statistics read it under the name their host gives it. Copies with a NULL
        ' zustand form their own group with a count of 0, because count ignores NULLs.
        Dim strsql As String = "select count(bu_indi.zustand),zustand  from bu_indi where buchid ='" & Replace(BuchID, "'", "''") & "' AND ausgeliehen = 'J' group by zustand   "
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function
    ''' <summary>
    ''' liefert die Anzahl der vorhandenen Exemplare je Besitzzustand (sehr gut, normal, repraturbedürftig) 
    ''' für die zum Buch vorhandenen Exemplare die bereits verkauft sind.
    ''' </summary>
    ''' <param name="BuchID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_BU_INDIBooksAnzahlZustandVerkauft(ByVal BuchID As String) As DataTable
        ' Uses the same grouping by zustand as the borrowed count and differs from it only in
        ' testing verkauft instead of ausgeliehen.
        Dim strsql As String = "select count(bu_indi.zustand),zustand  from bu_indi where buchid ='" & Replace(BuchID, "'", "''") & "' AND verkauft = 'J' group by zustand   "
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function
    ''' <summary>
    ''' liefert die Anzahl der vorhandenen Exemplare je Besitzzustand (sehr gut, normal, repraturbedürftig) 
    ''' für die zum Buch vorhandenen Exemplare die beim Einzug als verschwunden registiert wurden.
    ''' </summary>
    ''' <param name="BuchID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_BU_INDIBooksAnzahlZustandVerschwunden(ByVal BuchID As String) As DataTable
        Dim strsql As String = "select count(bu_indi.zustand),zustand  from bu_indi where buchid ='" & Replace(BuchID, "'", "''") & "' AND verschwunden = 'J' group by zustand   "
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function
    ''' <summary>
    ''' liefert die Anzahl der vorhandenen Exemplare je Besitzzustand (sehr gut, normal, repraturbedürftig) 
    ''' für die zum Buch vorhandenen Exemplare, die im Lager vorhanden sind.
    ''' </summary>
    ''' <param name="BuchID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_BU_INDIBooksAnzahlZustandLager(ByVal BuchID As String) As DataTable
        ' Counts a copy as in stock only when all three flags are exactly 'N'. A copy with any of
        ' these flags NULL fails the comparison and falls in no group here.
        Dim strsql As String = "select count(bu_indi.zustand),zustand  from bu_indi where buchid ='" & Replace(BuchID, "'", "''") & "' AND ausgeliehen = 'N'  AND verschwunden = 'N'  AND verkauft = 'N' group by zustand   "
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function

    ''' <summary>
    ''' liefert die gesamtanzahl der exemplare zum Titel je zustand
    ''' </summary>
    ''' <param name="BuchID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_BU_INDIBooksAnzahlZustandGesamt(ByVal BuchID As String) As DataTable
        ' Has no filter, so each zustand group counts every copy of the title. The counts of the
        ' filtered methods for the same zustand can never exceed it.
        Dim strsql As String = "select count(bu_indi.zustand),zustand  from bu_indi where buchid ='" & Replace(BuchID, "'", "''") & "'  group by zustand   "
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function


    ''' <summary>
    ''' Returns True when the copy with that id is not marked sold, and False when its verkauft is J
    ''' in either letter case. Any exception, including the one when no copy has that id and Rows(0)
    ''' does not exist, is swallowed and also yields False.
    ''' </summary>
    Public Function getDB_BU_INDI_CheckRueckgabeBereitsVerkauft(ByVal BU_INDI_ID As String) As Boolean
        Try
            Dim strsql As String = "Select verkauft from Bu_INDI where id = '" + Replace(BU_INDI_ID, "'", "''") + "'"
            Dim result As DataTable = Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

            ' A NULL verkauft turns into empty text through ToString and so counts as not sold.
            If result.Rows(0).Item("verkauft").ToString.ToUpper = "J" Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replaces m_dsBU_INDI with a new DataSet holding the whole bu_indi table ordered by id. The
    ''' returned table is the same object as that field's Tables(0), so changes through either
    ''' reference show in the other until the next call replaces the field.
    ''' </summary>
    Public Function GetBuIndiAlles() As DataTable
        m_dsBU_INDI = New DataSet
        m_dsBU_INDI.Tables.Add(Me._ExecQuery.ExecQueryDTAdapter("SELECT * from BU_INDI order by id", 0))

        Return m_dsBU_INDI.Tables(0)
    End Function

#Region "bu_paket"
    Function getDB_bu_paketAlle() As DataTable
        ' The order starts with sort, a column that CheckPaketSortExists adds to bu_paket when it
        ' is missing.
        Dim strsql As String = "Select * from bu_paket order by sort, Paket_Bez,schulart,jahrgang,fach"
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)
    End Function
    ''' <summary>
    ''' The id is compared as quoted text, the same form as the ten-digit strings that
    ''' getDB_bu_paket_ID produces.
    ''' </summary>
    Function getDB_bu_paketById(ByVal Paket_ID As String) As DataTable
        Dim strsql As String = "Select * from bu_paket where ID ='" & Replace(Paket_ID, "'", "''") & "'"
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function
    Function getDB_bu_paket_besta(ByVal Paket_ID As String) As DataTable
        Dim strsql As String = "Select * from bu_paket_besta where paket_id = '" & Replace(Paket_ID, "'", "''") & "' order by sort"
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)
    End Function
    ''' <summary>
    ''' Proposes the next link id as the current row count plus one, so 4 rows give "5". Any
    ''' exception, such as a failed query or a count that does not convert to Integer, returns "1".
    ''' </summary>
    Public Function getDB_bu_paket_besta_ID() As String
        Dim strsql As String
        Dim datenbank_ID As String
        Dim i As Integer
        Try
            strsql = "select count(id) from bu_paket_besta"
            i = Trim(Me._ExecQuery.ExecQueryDTAdapter(strsql, 0).Rows(0).Item(0).ToString)
            i = i + 1
            datenbank_ID = i.ToString
            Return datenbank_ID

        Catch ex As Exception
        End Try
        Return "1"
    End Function

    ''' <summary>
    ''' Inserts a link between the title besta_id and the package paket_id taken from the row; the
    ''' row's own ID and sort are not read. SVP and ASV draw the ID with nextval from
    ''' IDBU_PAKET_BESTA_seq, while the other hosts leave ID out of the statement. Unlike the
    ''' overload with separate values, Schild is not listed here and takes the Else branch.
    ''' </summary>
    Public Sub insertDB_bu_paket_besta(ByVal tmp As DataRow)

        Dim strsql As String = ""
        If Me.m_HostAnwendung = HostProgramm.SVP Or Me.m_HostAnwendung = HostProgramm.ASV Then
            strsql = "INSERT INTO bu_paket_besta (ID,besta_id ,paket_id) " _
            & "VALUES( nextval('IDBU_PAKET_BESTA_seq') ,'" & tmp.Item("besta_id").ToString.Replace("'", "''") & "','" & tmp.Item("paket_id").ToString.Replace("'", "''") & "')"
        ElseIf Me.m_HostAnwendung = HostProgramm.Atlantis Then
            strsql = "INSERT INTO bu_paket_besta ( besta_id ,paket_id) " _
            & "VALUES('" & tmp.Item("besta_id").ToString.Replace("'", "''") & "','" & tmp.Item("paket_id").ToString.Replace("'", "''") & "')"
        ElseIf Me.m_HostAnwendung = HostProgramm.Standalone Or Me.m_HostAnwendung = HostProgramm.SPlan Then

            strsql = "INSERT INTO bu_paket_besta ( besta_id ,paket_id) " _
                 & "VALUES('" & tmp.Item("besta_id").ToString.Replace("'", "''") & "','" & tmp.Item("paket_id").ToString.Replace("'", "''") & "')"
        Else
            EM.ErrorHandling(New Exception, "not implemented error #3457542")
        End If
        Call Me._ExecQuery.ExecQuery(strsql, 0)
    End Sub

    ''' <summary>
    ''' Same insert with an explicit position. sort is written as an unquoted integer, so 3 ends the
    ''' statement with ,3).
    ''' </summary>
    Public Sub insertDB_bu_paket_besta(ByVal besta_id As String, ByVal paket_id As String, ByVal sort As Integer)

        Dim strsql As String = ""
        If Me.m_HostAnwendung = HostProgramm.SVP Or Me.m_HostAnwendung = HostProgramm.ASV Then
            strsql = "INSERT INTO bu_paket_besta (ID,besta_id ,paket_id,sort) " _
            & "VALUES(nextval('IDBU_PAKET_BESTA_seq'),'" & Replace(besta_id, "'", "''") & "','" & Replace(paket_id, "'", "''") & "'," + sort.ToString() + ")"
        ElseIf Me.m_HostAnwendung = HostProgramm.Atlantis Then
            strsql = "INSERT INTO bu_paket_besta ( besta_id ,paket_id,sort) " _
            & "VALUES('" & Replace(besta_id, "'", "''") & "','" & Replace(paket_id, "'", "''") & "'," + sort.ToString() + ")"
        ElseIf Me.m_HostAnwendung = HostProgramm.Standalone Or Me.m_HostAnwendung = HostProgramm.SPlan Or Me.m_HostAnwendung = HostProgramm.Schild Then
            strsql = "INSERT INTO bu_paket_besta ( besta_id ,paket_id,sort) " _
                 & "VALUES('" & Replace(besta_id, "'", "''") & "','" & Replace(paket_id, "'", "''") & "'," + sort.ToString() + ")"
        Else
            EM.ErrorHandling(New Exception, "not implemented error  #984335683")
        End If

        Call Me._ExecQuery.ExecQuery(strsql, 0)
    End Sub

    ''' <summary>
    ''' Sets sort on every link row of that package and title pair, so a title linked twice to one
    ''' package gets the same position in both rows.
    ''' </summary>
    Public Sub updateDB_bu_paket_bestaSort(ByVal besta_id As String, ByVal paket_id As String, ByVal sort As Integer)

        Dim strsql As String = "UPDATE bu_paket_besta SET  sort =" & sort _
                & " WHERE paket_id ='" & Replace(paket_id, "'", "''") & "' AND besta_id ='" & Replace(besta_id, "'", "''") & "'"
        Call Me._ExecQuery.ExecQuery(strsql, 0)

    End Sub

    Public Sub deleteDB_bu_paket_besta(ByVal id As String)

        Dim strsql As String
        strsql = "DELETE FROM BU_PAKET_BESTA WHERE Id = '" & Replace(id, "'", "''") & "'"
        Call Me._ExecQuery.ExecQuery(strsql, 0)

    End Sub
    ''' <summary>
    ''' Reads only the row's Id column, and DataRow.Item throws when the row's table has no such
    ''' column.
    ''' </summary>
    Public Sub deleteDB_bu_paket_besta(ByVal tmp As DataRow)

        Dim strsql As String
        strsql = "DELETE FROM BU_PAKET_BESTA WHERE Id = '" & tmp.Item("Id").ToString.Replace("'", "''") & "'"
        Call Me._ExecQuery.ExecQuery(strsql, 0)

    End Sub
    ''' <summary>
    ''' Removes every link of that title to that package, however many rows exist, instead of a
    ''' single row by id.
    ''' </summary>
    Public Sub deleteDB_bu_paket_besta(ByVal PAKET_ID As String, ByVal Buch_id As String)

        Dim strsql As String
        strsql = "DELETE FROM BU_PAKET_BESTA WHERE Paket_Id = '" & Replace(PAKET_ID, "'", "''") & "' AND BESTA_ID = '" & Replace(Buch_id, "'", "''") & "'"
        Call Me._ExecQuery.ExecQuery(strsql, 0)

    End Sub
    ''' <summary>
    ''' A Nothing paket_bez inserts nothing and returns "Error". The other texts are stored as empty
    ''' when Nothing. All texts are cut to 254 characters before their quotes are doubled. The id is
    ''' stored and returned exactly as given.
    ''' </summary>
    Public Function insertDB_bu_paket(ByVal id As String, ByVal paket_bez As String, ByVal schulart As String, ByVal fach As String, ByVal jahrgang As String, ByVal SortOrder As Integer) As String

        If paket_bez Is Nothing Then
            Return "Error"
        End If
        If schulart Is Nothing Then schulart = String.Empty
        If fach Is Nothing Then fach = String.Empty
        If jahrgang Is Nothing Then jahrgang = String.Empty

        Dim strsql As String

        strsql = "INSERT INTO bu_paket (ID,paket_bez ,schulart ,fach ,jahrgang,sort) " _
            & "VALUES('" & Replace(id, "'", "''") & "','" & Left(paket_bez, 254).Replace("'", "''") & "','" & Left(schulart, 254).Replace("'", "''") & "','" & Left(fach, 254).Replace("'", "''") _
             & "','" & Left(jahrgang, 254).Replace("'", "''") & "'," & SortOrder & ")"

        Call Me._ExecQuery.ExecQuery(strsql, 0)
        ' The caller's id is returned, not one the database produced, so the id has to be chosen
        ' before the call, for example with getDB_bu_paket_ID.
        Return id
    End Function

    ''' <summary>
    ''' Reads ID, paket_bez, schulart, fach and jahrgang from the row through ToString, so DBNull
    ''' values become empty text. The texts are cut to 254 characters, as in the other overload.
    ''' </summary>
    Public Function insertDB_bu_paket(ByVal tmp As DataRow) As String

        Dim strsql As String
        ' The sort column is written only when the row's table has one. A DBNull sort becomes the
        ' SQL literal NULL, and any other value is appended as its text, so 2 ends the statement
        ' with ,2). Without the column, sort is left out of the insert.
        If tmp.Table.Columns.Contains("sort") Then
            strsql = "INSERT INTO bu_paket (ID,paket_bez ,schulart ,fach ,jahrgang,sort) " _
                & "VALUES('" & tmp.Item("ID").ToString.Replace("'", "''") & "','" & Left(tmp.Item("paket_bez").ToString, 254).Replace("'", "''") & "','" & Left(tmp.Item("schulart").ToString, 254).Replace("'", "''") & "','" & Left(tmp.Item("fach").ToString, 254).Replace("'", "''") _
                 & "','" & Left(tmp.Item("jahrgang").ToString, 254).Replace("'", "''") & "'," & If(IsDBNull(tmp.Item("sort")), "NULL", tmp.Item("sort")) & ")"

        Else
            strsql = "INSERT INTO bu_paket (ID,paket_bez ,schulart ,fach ,jahrgang) " _
              & "VALUES('" & tmp.Item("ID").ToString.Replace("'", "''") & "','" & Left(tmp.Item("paket_bez").ToString, 254).Replace("'", "''") & "','" & Left(tmp.Item("schulart").ToString, 254).Replace("'", "''") & "','" & Left(tmp.Item("fach").ToString, 254).Replace("'", "''") _
               & "','" & Left(tmp.Item("jahrgang").ToString, 254).Replace("'", "''") & "')"
        End If

        Call Me._ExecQuery.ExecQuery(strsql, 0)
        Return tmp.Item("ID").ToString
    End Function

    ''' <summary>
    ''' Unlike insertDB_bu_paket, a Nothing text argument is not rejected here; Left turns it into
    ''' empty text.
    ''' </summary>
    Public Function updateDB_bu_paket(ByVal id As String, ByVal paket_bez As String, ByVal schulart As String, ByVal fach As String, ByVal jahrgang As String, ByVal SortOrder As Integer) As Integer

        Dim strsql As String

        ' Overwrites all five fields of the package in one statement, so a caller that changes one
        ' field must pass the current values of the others.
        strsql = "UPDATE  bu_paket SET  paket_bez =  '" & Left(paket_bez, 254).Replace("'", "''") & "', " _
            & "schulart =  '" & Left(schulart, 254).Replace("'", "''") & "', " _
            & "fach =  '" & Left(fach, 254).Replace("'", "''") & "', " _
            & "jahrgang =  '" & Left(jahrgang, 254).Replace("'", "''") & "', " _
            & "sort =" & SortOrder _
            & " WHERE ID = '" & Replace(id, "'", "''") & "'"

        Return Me._ExecQuery.ExecQuery(strsql, 0)

    End Function

    ''' <summary>
    ''' The package's links are deleted before the package itself, so no link row is left for an id
    ''' that has already gone from bu_paket.
    ''' </summary>
    Public Sub deleteDB_bu_paket(ByVal idPaket As String)

        Dim strsql As String
        strsql = "DELETE FROM BU_PAKET_besta WHERE paket_id = '" & Replace(idPaket, "'", "''") & "'"
        Call Me._ExecQuery.ExecQuery(strsql, 0)
        strsql = "DELETE FROM BU_PAKET WHERE Id = '" & Replace(idPaket, "'", "''") & "'"
        Call Me._ExecQuery.ExecQuery(strsql, 0)

    End Sub
    ''' <summary>
    ''' Finds a free package id as a ten-digit, zero-padded string. It starts at the row count plus
    ''' one and probes bu_paket for that id: with 4 packages it tries 0000000005, then 0000000006 if
    ''' that is taken, and so on. From the eleventh probe on it steps by 10 instead of 1. The loop
    ''' ends only at a free id, and an exception returns "1", which is not padded like a normal
    ''' result.
    ''' </summary>
    Public Function getDB_bu_paket_ID() As String
        Dim strsql As String
        Dim datenbank_ID As String

        Dim i As Integer
        Try


            strsql = "select count(id) from bu_paket"
            i = Trim(Me._ExecQuery.ExecQueryDTAdapter(strsql, 0).Rows(0).Item(0).ToString)
            i = i + 1

            Dim kk As Integer = 0
            While (True)
                kk += 1
                Dim temp As DataTable = Me._ExecQuery.ExecQueryDTAdapter("select * from bu_paket where id ='" + i.ToString("0000000000") + "'", 0)
                If temp.Rows.Count > 0 Then
                    If kk > 10 Then
                        i = i + 10
                    Else
                        i = i + 1
                    End If
                Else
                    datenbank_ID = i.ToString("0000000000")
                    Exit While
                End If
            End While

            Return datenbank_ID

        Catch ex As Exception
        End Try
        Return "1"

    End Function


#End Region


#Region "sort"
    ''' <summary>
    ''' Probes whether BU_PAKET_BESTA has a SORT column by selecting it through ExecQuerySilent.
    ''' When the probe reports False, both BU_PAKET and BU_PAKET_BESTA get a nullable integer Sort
    ''' column, so BU_PAKET's column is decided by the probe on the other table.
    ''' </summary>
    Public Sub CheckPaketSortExists()
        Dim strsql As String = "select SORT from BU_PAKET_BESTA"
        Dim rueckgabe As Nullable(Of Boolean) = Me._ExecQuery.ExecQuerySilent(strsql, 0)
        ' Not applied to a Nullable(Of Boolean) that is Nothing gives Nothing, which If treats as
        ' False, so an unknown probe result alters no table.
        If Not rueckgabe Then
            strsql = "alter table BU_PAKET add Column Sort int NULL"
            ' The return value of each alter is not checked, and the second alter runs whatever
            ' the first gives back.
            Me._ExecQuery.ExecQuerySilent(strsql, 0)
            strsql = "alter table BU_PAKET_BESTA add Column Sort int NULL"
            Me._ExecQuery.ExecQuerySilent(strsql, 0)
        End If


    End Sub


#End Region


    ''' <summary>
    ''' Selektiere alle Gruppen
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_bu_GruppeAlle() As DataTable
        Dim strsql As String = "Select * from bu_gruppe  order by Gruppe_Bez"
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)
    End Function

    ''' <summary>
    ''' Selektiere alle Personen einer Gruppe
    ''' </summary>
    ''' <param name="Gruppe_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDB_bu_gruppe_person(ByVal Gruppe_ID As String) As DataTable
        ' Returns the member rows of one group. The id is quoted with its quotes doubled, like the
        ' other id filters in this file.
        Dim strsql As String = "Select * from bu_gruppe_person where gruppe_id = '" & Replace(Gruppe_ID, "'", "''") & "' "
        Return Me._ExecQuery.ExecQueryDTAdapter(strsql, 0)

    End Function

End Class
