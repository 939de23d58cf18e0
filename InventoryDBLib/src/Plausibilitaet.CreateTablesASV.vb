' Builds and rebuilds the inventory database schema for whichever host application is configured,
' and keeps a mapping between inventory IDs and ASV IDs for students and teachers. CreateDBTables
' chooses a host-specific pair of table builders and then runs shared builders for config,
' interns, print lists, pictures, dunning and mobile. Each builder first drops its old objects
' with silent calls, so a missing object is not an error, and then creates new ones with calls
' that report failures. The ASV mapping tables get one row per ASV ID, and each row takes its
' inventory ID from a PostgreSQL sequence. The remap routines read exported XML files and rewrite
' the borrower IDs in BU_INDI to the new mapped inventory IDs, so the mapping tables must be
' filled before they run.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.IO
Imports Npgsql
Imports Entities

Partial Public Class Plausibilitaet

    Public Sub CreateDBTables()
        ' The message goes through the silent error channel, which leaves a log entry at the start
        ' of every rebuild without stopping the user.
        EM.ErrorHandlingSilent(New Exception, "Tabellen werden neu erzeugt!")


        ' The comparisons are checked in order: SVP, then ASV, then Atlantis, then SPlan or
        ' Standalone. The host-specific core tables are built before the shared ones. Only the ASV
        ' branch adds the ID mapping tables, and the Atlantis branch does not call
        ' CreateDBTablesBu_Mobil.
        If m_HostAnwendung = helper.HostProgramm.SVP Then
            Me.CreateTables_SVP()
            Me.CreateTables_SVPGruppe()
            Me.CreateDBTablesBu_Config()
            CreateDBTablesPraktikanten()
            CreateDBTablesBu_Drucklisten()
            CreateDBTablesBu_Pictures()
            CreateDBTablesBu_Mahnwesen()
            CreateDBTablesBu_Mobil()

        ElseIf m_HostAnwendung = helper.HostProgramm.ASV Then
            Me.CreateTables_ASV()
            Me.CreateTables_ASVGruppe()
            Me.CreateDBTablesBu_Config()
            CreateDBTablesPraktikanten()
            CreateDBTablesBu_Drucklisten()
            CreateDBTablesBu_Pictures()
            CreateDBTablesBu_Mahnwesen()
            CreateDBTablesBu_Mobil()
            CreateDBTablesASVMapping()
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            Me.CreateTables_Atlantis()
            Me.CreateTables_AtlantisGruppe()
            Me.CreateDBTablesBu_Config()
            CreateDBTablesPraktikanten()
            CreateDBTablesBu_Drucklisten()
            CreateDBTablesBu_Pictures()
            CreateDBTablesBu_Mahnwesen()

        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            Me.CreateTables_Standalone()
            Me.CreateTables_StandaloneGruppe()
            Me.CreateDBTablesBu_Config()
            CreateDBTablesPraktikanten()
            CreateDBTablesBu_Drucklisten()
            CreateDBTablesBu_Pictures()
            CreateDBTablesBu_Mahnwesen()
            CreateDBTablesBu_Mobil()


        Else
            ' Any host value not matched above reaches this branch, which creates no tables and
            ' reports through the visible error channel.
            EM.ErrorHandling(New Exception, "CreateDBTables :noch nichts implementiert")
        End If


    End Sub
    ''' <summary>
    ''' Recreates the empty student and teacher mapping tables and their sequences. The caller's
    ''' branch already checks for ASV, and this method checks again, so it does nothing for other
    ''' hosts even if it is called from somewhere else.
    ''' </summary>
    Private Sub CreateDBTablesASVMapping()
        If m_HostAnwendung = helper.HostProgramm.ASV Then
            Dim sql As String
            Dim DT As DataTable
            ' The drop uses the silent call, so a first run with no table still goes on. The
            ' CREATE that follows uses the reporting call, so an actual creation failure is shown.
            sql = " drop table BU_SCH_ID_MAP;  "
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "  drop sequence BU_SCH_ID_MAP_seq;"
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "CREATE TABLE BU_SCH_ID_MAP(ID_INV varchar(10)  NOT NULL PRIMARY KEY," & _
                                             "ID_ASV varchar(40)NULL )"
            _ExecQuery.ExecQuery(sql, 0)
            ' The sequence starts at 1 and supplies id_inv through nextval in the
            ' Create*IDMappings inserts, so the first mapped person gets inventory ID 1.
            sql = "CREATE SEQUENCE BU_SCH_ID_MAP_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; "
            _ExecQuery.ExecQuery(sql, 0)

            ' Same pattern for teachers, with a sequence of its own, so student and teacher
            ' inventory IDs are numbered separately and can overlap.
            sql = " drop table BU_LEH_ID_MAP;  "
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "  drop sequence BU_LEH_ID_MAP_seq;"
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "CREATE TABLE BU_LEH_ID_MAP(ID_INV varchar(10)  NOT NULL PRIMARY KEY," & _
                                             "ID_ASV varchar(40)NULL )"
            _ExecQuery.ExecQuery(sql, 0)
            sql = "CREATE SEQUENCE BU_LEH_ID_MAP_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; "
            _ExecQuery.ExecQuery(sql, 0)
        End If
    End Sub

    ''' <summary>
    ''' Resets the student ID sequence by dropping it and creating it again, starting at newval. For
    ''' newval = 500, the next nextval('BU_SCH_ID_MAP_seq') returns 500. Existing rows in
    ''' BU_SCH_ID_MAP are not touched.
    ''' </summary>
    Public Sub SetSequenceValueBu_sch_id_map(ByVal newval As Integer)

        Dim sql As String
        sql = "  drop sequence BU_SCH_ID_MAP_seq;"
        _ExecQuery.ExecQuerySilent(sql, 0)
        ' newval is an Integer, so concatenating it into the statement can only produce digits and
        ' an optional sign.
        sql = "CREATE SEQUENCE BU_SCH_ID_MAP_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH " & newval & "; "
        _ExecQuery.ExecQuery(sql, 0)

    End Sub
    ''' <summary>
    ''' Teacher counterpart of SetSequenceValueBu_sch_id_map, acting on BU_LEH_ID_MAP_seq.
    ''' </summary>
    Public Sub SetSequenceValueBu_leh_id_map(ByVal newval As Integer)

        Dim sql As String
        sql = "  drop sequence BU_LEH_ID_MAP_seq;"
        _ExecQuery.ExecQuerySilent(sql, 0)
        sql = "CREATE SEQUENCE BU_LEH_ID_MAP_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH " & newval & "; "
        _ExecQuery.ExecQuery(sql, 0)

    End Sub

    ''' <summary>
    ''' Fills both mapping tables from the current ASV data, students first. Neither table is
    ''' cleared, and the fill methods insert only IDs that are not mapped yet, so existing id_inv
    ''' values stay the same.
    ''' </summary>
    Public Sub CreateASVMappingIdFromScratch()
        If m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateASVSchuelerIDMappings()
            CreateASVLehrerIDMappings()
        End If

    End Sub
    ''' <summary>
    ''' Adds a mapping row for every ASV teacher ID that has no row yet and returns the table of ASV
    ''' IDs that was read. If the host is not ASV, it returns an empty DataTable.
    ''' </summary>
    Public Function CreateASVLehrerIDMappings() As DataTable
        Dim DT As New DataTable

        If (m_HostAnwendung = helper.HostProgramm.ASV) Then

            ' Selector 1 reads from the ASV schema, named by the schemaASV prefix. The lookups and
            ' inserts below use selector 0 against the inventory mapping table.
            DT = _ExecQuery.ExecQueryDTAdapter("select id  from  " + schemaASV + "svp_lehrer_stamm ", 1)

            ' A single Try surrounds the whole loop, so the first failing teacher ends the loop
            ' and teachers after it stay unmapped until the next run.
            Try
                For Each r As DataRow In DT.Rows
                    Dim idasv As String
                    Dim sql As String
                    Dim dt2 As DataTable

                    ' Doubling single quotes keeps IDs that contain apostrophes inside the SQL
                    ' literal. For example, ab'c becomes 'ab''c'.
                    dt2 = _ExecQuery.ExecQueryDTAdapter("select id_asv  from  bu_leh_id_map where id_asv='" & r("id").ToString.Replace("'", "''") & "'", 0)
                    ' An ID that is already mapped is skipped, so running this method again adds
                    ' only teachers who are new in ASV.
                    If dt2.Rows.Count = 0 Then
                        idasv = r("id").ToString
                        sql = "INSERT INTO bu_leh_id_map(" +
                      "    id_inv, id_asv)" +
                      "    VALUES ( nextval('BU_LEH_ID_MAP_seq'), '" + idasv.Replace("'", "''") + "');"
                        _ExecQuery.ExecQueryDTAdapter(sql, 0)
                    End If
                Next
            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "ASV-DB Lehrer:")
            End Try
        End If
        Return DT
    End Function
    ''' <summary>
    ''' Student counterpart of CreateASVLehrerIDMappings. It also advances the progress bar for each
    ''' ASV row and handles existing mapping rows whose ID columns are empty.
    ''' </summary>
    Public Function CreateASVSchuelerIDMappings() As DataTable
        Dim DT As New DataTable

        If (m_HostAnwendung = helper.HostProgramm.ASV) Then

            DT = _ExecQuery.ExecQueryDTAdapter("select id  from  " + schemaASV + "svp_schueler_stamm ", 1)

            Try
                For Each r As DataRow In DT.Rows
                    ' The progress callback is optional and is called once for each ASV student
                    ' before that student is processed, so a progress bar sized to the row count
                    ' ends full.
                    If Not m_SetProgressBarValue Is Nothing Then
                        m_SetProgressBarValue()
                    End If
                    Dim idasv As String
                    Dim sql As String
                    Dim dt2 As DataTable

                    ' Selects every column rather than only id_asv, because the branches below
                    ' read both id_asv and id_inv from the first matching row.
                    dt2 = _ExecQuery.ExecQueryDTAdapter("select *  from  bu_sch_id_map where id_asv='" & r("id").ToString.Replace("'", "''") & "'", 0)
                    ' This inner Try is per student, so a failure is logged and the loop moves on
                    ' to the next student. The outer Try only catches failures outside this block,
                    ' such as a failing progress callback.
                    Try


                        ' With no existing row, a new row is inserted with the next sequence
                        ' value, and Continue For skips the remaining checks.
                        If dt2.Rows.Count = 0 Then
                            idasv = r("id").ToString
                            sql = "INSERT INTO bu_sch_id_map(" +
                      "    id_inv, id_asv)" +
                      "    VALUES ( nextval('BU_SCH_ID_MAP_seq'), '" + idasv.Replace("'", "''") + "');"
                            _ExecQuery.ExecQueryDTAdapter(sql, 0)
                            Continue For
                        ElseIf String.IsNullOrEmpty(dt2.Rows(0).Item("id_asv").ToString) Or
                            String.IsNullOrEmpty(dt2.Rows(0).Item("id_inv").ToString) Then
                            idasv = r("id").ToString
                            sql = "INSERT INTO bu_sch_id_map(" +
                      "    id_inv, id_asv)" +
                      "    VALUES ( nextval('BU_SCH_ID_MAP_seq'), '" + idasv.Replace("'", "''") + "');"
                            _ExecQuery.ExecQueryDTAdapter(sql, 0)
                            Continue For
                        ElseIf String.IsNullOrEmpty(dt2.Rows(0).Item("id_inv").ToString) And Not _
                                                 String.IsNullOrEmpty(dt2.Rows(0).Item("id_asv").ToString) Then
                            sql = "Delete from bu_sch_id_map where '" + r("id_asv").ToString.Replace("'", "''") + "');"

                            _ExecQuery.ExecQueryDTAdapter(sql, 0)

                        End If
                        If String.IsNullOrEmpty(dt2.Rows(0).Item("id_asv").ToString) And Not _
                                                 String.IsNullOrEmpty(dt2.Rows(0).Item("id_inv").ToString) Then
                            sql = "Delete from bu_sch_id_map where '" + r("id_inv").ToString.Replace("'", "''") + "');"

                            _ExecQuery.ExecQueryDTAdapter(sql, 0)

                        End If
                    Catch ex As Exception
                        EM.ErrorHandlingSilent(ex, "ASV-DB Schüler1:")

                    End Try

                Next
            Catch ex As Exception
                EM.ErrorHandlingSilent(ex, "ASV-DB Schüler:")
            End Try
        End If
        Return DT
    End Function

    ''' <summary>
    ''' Remaps students first and then teachers. Each half logs its own per-row problems, and the
    ''' completion notice goes through the visible error channel, so the user sees it even when
    ''' every row succeeded.
    ''' </summary>
    Public Sub ASV_MapOldInvIdBackToBuIndi()
        EM.InfoHandlingSilent("start ASV_MapOldInvIdBackToBuIndi")
        ASV_MapOldInvIdBackToBuIndiSchueler()
        ASV_MapOldInvIdBackToBuIndiLehrer()
        EM.InfoHandlingSilent("finished ASV_MapOldInvIdBackToBuIndi")
        EM.ErrorHandling(New Exception, "Mapping Abgeschlossen!")
    End Sub

    ''' <summary>
    ''' Reads the exported student list from the m_AllUser folder. For each entry it finds the
    ''' matching ASV student, looks up that student's new inventory ID, and replaces the old ID in
    ''' BU_INDI.leihschuelerid.
    ''' </summary>
    Private Sub ASV_MapOldInvIdBackToBuIndiSchueler()
        Dim ds = New DataSet
        Dim dt As DataTable
        Dim NotFound As Boolean
        If IO.File.Exists(m_AllUser & "\schueler.xml") Then
            ds.ReadXml(m_AllUser & "\schueler.xml")

            NotFound = False
            ' Only the first table of the XML DataSet is read, and its rows must have name,
            ' vorname, id and geburtstag columns. A missing column throws inside the Try and is
            ' reported for that row.
            For Each r As DataRow In ds.Tables(0).Rows

                Try
                    Dim nachname = r("name").ToString
                    Dim Vorname = r("vorname").ToString
                    Dim idlin = r("id").ToString
                    Dim bDay As Date

                    ' The result of TryParse is ignored. An unparsable birthday leaves bDay at
                    ' Date.MinValue, so the date filters below compare against '1-1-1'.
                    Date.TryParse(r("geburtstag").ToString, bDay)

                    ' The first attempt matches on both surname and first names in the fixed asv
                    ' schema, using selector 1.
                    dt = _ExecQuery.ExecQueryDTAdapterSilent("select * from asv.svp_schueler_stamm where familienname = '" + nachname.Replace("'", "''") + "' and vornamen = '" + Vorname.Replace("'", "''") + "'", 1)
                    NotFound = False
                    ' When the names are shared by more than one student, the birth date narrows
                    ' the match. The date is built without zero padding, so 7 March 2005 becomes
                    ' '2005-3-7'. NotFound stays False here, so an empty result reaches dt.Rows(0)
                    ' below and is handled by the Catch.
                    If dt.Rows.Count > 1 Then
                        dt = _ExecQuery.ExecQueryDTAdapterSilent("select * from asv.svp_schueler_stamm where familienname = '" + nachname.Replace("'", "''") + "' and vornamen = '" + Vorname.Replace("'", "''") + "' and geburtsdatum='" & bDay.Year & "-" & bDay.Month & "-" & bDay.Day & "'", 1)
                        NotFound = False
                    ElseIf dt.Rows.Count = 0 Then
                        dt = _ExecQuery.ExecQueryDTAdapterSilent("select * from asv.svp_schueler_stamm where familienname = '" + nachname.Replace("'", "''") +
                                                                "' and geburtsdatum='" & bDay.Year & "-" & bDay.Month & "-" & bDay.Day & "'", 1)

                        ' Only this fallback path can mark a student as not found. It logs
                        ' surname, first name and old ID silently and goes on to the next row.
                        If dt.Rows.Count = 0 Then
                            NotFound = True
                            EM.ErrorHandlingSilent(New Exception, "ASV_MapOldInvIdBackToBuIndiSchueler:" +
                                                                    nachname + " - " + Vorname + " - " + idlin)
                        Else
                            NotFound = False
                        End If

                    End If

                    ' If several students match, the first returned row is used.
                    If (NotFound = False) Then
                        Dim asv_Id = dt.Rows(0)("id")
                        ' Rows(0) throws when the ASV ID has no mapping row, so
                        ' CreateASVMappingIdFromScratch has to run first. Otherwise every student
                        ' ends in the Catch.
                        Dim invId As Object = _ExecQuery.ExecQueryDTAdapterSilent("select * from bu_sch_id_map where id_asv ='" & asv_Id.ToString.Replace("'", "''") & "' ", 0).Rows(0)("id_inv")
                        ' Every BU_INDI copy lent under the old ID is switched to the new
                        ' inventory ID. For example, old ID 17 mapped to id_inv 342 moves all of
                        ' that student's books to 342.
                        _ExecQuery.ExecQueryDTAdapterSilent("update bu_indi set leihschuelerid ='" & invId.ToString.Replace("'", "''") & "' where leihschuelerid ='" & idlin.Replace("'", "''") & "' ", 0)
                    End If
                Catch ex As Exception
                    ' This uses the visible error channel, so an unexpected failure is shown for
                    ' each affected row while the loop goes on with the rest.
                    EM.ErrorHandling(ex, "ASV_MapOldInvIdBackToBuIndiSchueler:")
                End Try
            Next

        Else
            EM.ErrorHandling(New Exception, "file not found:" & m_AllUser & "\schueler.xml")
        End If

    End Sub
    ''' <summary>
    ''' Teacher counterpart of the student remap. It matches on names only and reads its list from a
    ''' separate XML file in the m_AllUser folder.
    ''' </summary>
    Private Sub ASV_MapOldInvIdBackToBuIndiLehrer()
        If IO.File.Exists(m_AllUser & "\_ehrer.xml") Then
            Dim ds As New DataSet()
            Dim dt As DataTable
            ds.ReadXml(m_AllUser & "\_ehrer.xml")
            Dim NotFound As Boolean = False
            For Each r As DataRow In ds.Tables(0).Rows
                Try
                    Dim nachname = r("name").ToString
                    Dim Vorname = r("vorname").ToString
                    Dim idlin = r("id").ToString
                    ' The short name code, not the id column, is what BU_INDI.leihlehrerid holds
                    ' for the old data, so it is the value replaced in the update below.
                    Dim namensKuerzel = r("namenskuerzel").ToString
                    dt = _ExecQuery.ExecQueryDTAdapterSilent("select * from asv.svp_lehrer_stamm where familienname = '" + nachname.Replace("'", "''") + "' and vornamen = '" + Vorname.Replace("'", "''") + "'", 1)
                    NotFound = False
                    ' Duplicate teacher names are not narrowed further. They are reported visibly
                    ' and skipped, so those teachers' books keep their old lender value.
                    If dt.Rows.Count > 1 Then
                        EM.ErrorHandling(New Exception, "ASV_MapOldInvIdBackToBuIndiLehrer" + nachname + " - " + Vorname + " - " + idlin + "_Dublette gefunden")
                        NotFound = True
                    ElseIf dt.Rows.Count = 0 Then
                        ' A teacher with no name match is logged silently and skipped.
                        NotFound = True
                        EM.ErrorHandlingSilent(New Exception, "ASV_MapOldInvIdBackToBuIndiLehrer:" + nachname + " - " + Vorname + " - " + idlin)
                    End If

                    If (NotFound = False) Then
                        Dim asv_Id = dt.Rows(0)("id")
                        ' As with students, a missing mapping row makes Rows(0) throw, which is
                        ' reported in the Catch below.
                        Dim invId As Object = _ExecQuery.ExecQueryDTAdapterSilent("select * from bu_leh_id_map where id_asv ='" & asv_Id.ToString.Replace("'", "''") & "' ", 0).Rows(0)("id_inv")
                        ' For example, a teacher whose code is MUE and who is mapped to id_inv 12
                        ' has every BU_INDI row with leihlehrerid 'MUE' set to '12'.
                        _ExecQuery.ExecQueryDTAdapterSilent("update bu_indi set leihlehrerid ='" & invId.ToString.Replace("'", "''") & "' where leihlehrerid ='" & namensKuerzel.Replace("'", "''") & "' ", 0)
                    End If
                Catch ex As Exception
                    EM.ErrorHandling(ex, "ASV_MapOldInvIdBackToBuIndiLehrer:")
                End Try
            Next

        Else
            EM.ErrorHandling(New Exception, "file not found:" & m_AllUser & "\_ehrer.xml")
        End If

    End Sub

    ''' <summary>
    ''' Drops and recreates the Atlantis core tables. BU_INDI is dropped first because it references
    ''' BU_BESTA. Every table is created inside one transaction, and on failure that transaction is
    ''' rolled back and the error reported.
    ''' </summary>
    Public Sub CreateTables_Atlantis()
        Try
            EM.ErrorHandlingSilent(New Exception, "************Inventory-Atlantis Datenbank wird gelöscht und neu erstellt! #74657392")
            Dim sql As String
            ' The drops run before TransactionBegin with the silent call, so tables that do not
            ' exist are skipped and the drops are not part of the rollback.
            sql = " drop table BU_INDI;  "
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "drop table BU_BESTA;"
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "drop table BU_PAKET_BESTA;"
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "drop table BU_PAKET; "
            _ExecQuery.ExecQuerySilent(sql, 0)
            sql = "Drop table BU_LOG;"
            _ExecQuery.ExecQuerySilent(sql, 0)

            ' Waits two seconds after the drops before the new tables are created.
            Threading.Thread.Sleep(2000)

            Dim DT As DataTable
            _ExecQuery.TransactionBegin()
            ' BU_BESTA must exist before BU_INDI because BU_INDI.BuchID references it. Every
            ' column, including amounts and prices, is stored as text.
            sql = "CREATE TABLE BU_BESTA(BuchID varchar(10)  NOT NULL PRIMARY KEY," &
                                             "ISBNNr varchar(255)  NULL," &
                                             "Buchtitel1 varchar(255)  NULL," &
                                             "Buchtitel2 varchar(255)  NULL," &
                                             "Autoren varchar(255)  NULL," &
                                             "Herausgeber varchar(255)  NULL," &
                                             "VerlagsBestNr varchar(255)  NULL," &
                                             "Fach varchar(255)  NULL," &
                                             "Auflage varchar(255)  NULL," &
                                             "Jahrgang varchar(255)  NULL," &
                                             "Listenpreis varchar(255)  NULL," &
                                             "SchulEKPreis varchar(255)  NULL," &
                                             "SchuelerEKPreis varchar(255)  NULL DEFAULT '0'," &
                                             "SchulartKZ varchar(255)  NULL," &
                                             "Anzahl varchar(255)  NULL DEFAULT '0',Mindestbestand varchar(255)  NULL," &
                                             "Bestellbestand varchar(255)  NULL," &
                                             "fuer_Schueler varchar(255)  NULL," &
                                             "fuer_Lehrer varchar(255)  NULL," &
                                             "BuchJN varchar(10)  NULL," &
                                             "Jahrgang_ab varchar(10)  NULL," &
                                             "Jahrgang_bis varchar(10)  NULL," &
                                             "entliehen varchar(10)  NULL," &
                                             "verkauft varchar(10)  NULL," &
                                             "verschwunden varchar(10)  NULL," &
                                             "Lagerbestand varchar(10)  NULL," &
                                             "LagerbestStr varchar(255)  NULL," &
                                             "Preis_ms varchar(10)  NULL," &
                                             "Preis_Leiher varchar(10)  NULL," &
                                             "Preis_Schule varchar(10)  NULL," &
                                             "KeinePauRueck varchar(10) ," &
                                             "InventurJN varchar(1) NULL," &
                                             "Bemerkungen varchar(255) NULL," &
                                             "BeschDat varchar(255) NULL)"
            _ExecQuery.ExecQuery(sql, 0)

            ' ON DELETE CASCADE removes every individual copy when its book title is deleted from
            ' BU_BESTA.
            sql = "CREATE TABLE BU_INDI(ID varchar(10)  NOT NULL PRIMARY KEY," &
                                             "BuchID varchar(10) NOT NULL REFERENCES BU_BESTA (BuchID) ON DELETE CASCADE," &
                                             "LeihSchuelerID varchar(10)  NULL," &
                                             "LeihLehrerID varchar(10)  NULL," &
                                             "Zustand varchar(1)  NULL," &
                                             "ausgeliehen varchar(1)  NULL," &
                                             "verkauft varchar(1)  NULL," &
                                             "verschwunden varchar(1)  NULL," &
                                             "Auflage varchar(10)  NULL," &
                                             "BCDruckJN varchar(1)  NULL," &
                                             "PaketJN varchar(1)  NULL," &
                                             "InventurJN varchar(1) NULL," &
                                             "AusleihDatum varchar(255)  NULL, " &
                                             "RueckDatum varchar(255)  NULL," &
                                             "Bemerkungen varchar(255)  NULL," &
                                             "BeschDat varchar(255) NULL)"
            _ExecQuery.ExecQuery(sql, 0)

            sql = "CREATE TABLE BU_PAKET(ID varchar(10)  NOT NULL PRIMARY KEY," &
                                             "Paket_Bez varchar(255) NULL," &
                                             "Schulart varchar(255)  NULL," &
                                             "Fach varchar(255)  NULL," &
                                             "Jahrgang varchar(255)  NULL)"
            _ExecQuery.ExecQuery(sql, 0)

            ' These IDs use identity columns generated by the database, unlike the ASV schema
            ' below, which uses explicit sequences.
            sql = "CREATE TABLE BU_PAKET_BESTA(ID numeric(10,0) identity PRIMARY KEY," &
                                             "PAKET_ID varchar(10)  NULL," &
                                             "BESTA_ID varchar(10)  NULL)"
            _ExecQuery.ExecQuery(sql, 0)

            sql = "CREATE TABLE BU_LOG(BU_LOG_ID numeric(10,0) identity PRIMARY KEY," &
                                             "BLO_BU_INDI_ID varchar(10)NOT NULL," &
                                             "BLO_BU_BESTA_ID varchar(10)  NOT NULL," &
                                             "BLO_SCH_ID varchar(10)  NULL," &
                                             "BLO_LEH_ID varchar(10)  NULL, " &
                                             "BLO_VORGANG  varchar(1) NULL, " &
                                             "BLO_ZUSTAND_ALT varchar(1) NULL," &
                                             "BLO_ZUSTAND_NEU varchar(1) NULL," &
                                             "BLO_DATUM varchar(255)  NULL, " &
                                             "BLO_TIME varchar(255) NULL)"

            _ExecQuery.ExecQuery(sql, 0)

            ' The licence tables are built before the commit, so a failure there also rolls back
            ' the tables created above.
            Me.CreateDBTablesest_lizenzen()

            _ExecQuery.TransactionCommit()


        Catch ex As Exception

            ' There is no flag like the one in CreateTables_ASV. The rollback runs in the Catch
            ' whatever the point of failure, because the drops run silently and the first failure
            ' that can reach this Catch comes after TransactionBegin.
            _ExecQuery.TransactionRollBack()
            EM.ErrorHandling(ex, "Atl:Tabellen konnten nicht gelöscht werden." + vbCrLf + ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Builds the ASV inventory schema from scratch by dropping and recreating the whole database
    ''' and then creating the tables and their ID sequences in one transaction. Once that
    ''' transaction is committed, the locations seed data and the licence tables are created outside
    ''' it.
    ''' </summary>
    Public Sub CreateTables_ASV()
        ' Tracks whether a transaction is open, so the Catch rolls back only when there is
        ' something to roll back. A failure while dropping the database, or after the commit,
        ' skips the rollback.
        Dim inTransaction As Boolean = False
        Try
            EM.ErrorHandlingSilent(New Exception, "************Inventory-ASV Datenbank wird gelöscht und neu erstellt! #7497392")

            ' Selector 2 runs the database-level statements. The name is lowercased, which matches
            ' PostgreSQL's folding of unquoted identifiers, so the drop and create act on the same
            ' database.
            _ExecQuery.ExecQuery("DROP DATABASE IF EXISTS  " & ASVInventoryDBName.ToLower, 2)
            _ExecQuery.ExecQuery("CREATE DATABASE " & ASVInventoryDBName.ToLower & "  ;", 2)

            ' Pauses five seconds after recreating the database before the table statements run.
            Threading.Thread.Sleep(5000)

            ' The catch below rolls back a failure inside this transaction, which leaves the
            ' database empty.
            _ExecQuery.TransactionBegin()
            inTransaction = True
            ' BU_ORTE_ART is created before BU_ORTE because BU_ORTE.OR_ART references its ID.
            _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE_ART(ID    int NOT NULL PRIMARY KEY," &
                                "OA_BEZEICHNUNG varchar(255) NOT NULL   );", 0)
            _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE(OR_ID int  NOT NULL PRIMARY KEY, OR_BEZEICHNUNG varchar(255) NULL,OR_SORT int NULL  ,OR_BEMERKUNG varchar(255) NULL," &
                                                     "OR_BARCODE varchar(10) NULL,OR_IMAGE varchar(255) NULL,OR_ART int  REFERENCES BU_ORTE_ART(ID) NULL);", 0)
            ' The schema has no identity columns, so each table that needs generated IDs gets its
            ' own sequence starting at 1.
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_ORTE_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)

            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_ORTE_ART_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)

            ' Unlike the Atlantis version, the key and flag columns use fixed-width nchar. Sort,
            ' location, profile and LongLast columns are also added.
            _ExecQuery.ExecQuery("CREATE TABLE BU_BESTA(BuchID nchar(10)  NOT NULL PRIMARY KEY," &
                                             "ISBNNr varchar(255)  NULL," &
                                             "Buchtitel1 varchar(255)  NULL," &
                                             "Buchtitel2 varchar(255)  NULL," &
                                             "Autoren varchar(255)  NULL," &
                                             "Herausgeber varchar(255)  NULL," &
                                             "VerlagsBestNr varchar(255)  NULL," &
                                             "Fach varchar(255)  NULL," &
                                             "Auflage varchar(255)  NULL," &
                                             "Jahrgang varchar(255)  NULL," &
                                             "Listenpreis varchar(255)  NULL," &
                                             "SchulEKPreis varchar(255)  NULL," &
                                             "SchuelerEKPreis varchar(255)  NULL DEFAULT '0'," &
                                             "SchulartKZ varchar(255)  NULL," &
                                             "Anzahl varchar(255)  NULL DEFAULT '0',Mindestbestand varchar(255)  NULL," &
                                             "Bestellbestand varchar(255)  NULL," &
                                             "fuer_Schueler varchar(255)  NULL," &
                                             "fuer_Lehrer varchar(255)  NULL," &
                                             "BuchJN nchar(10)  NULL," &
                                             "Jahrgang_ab nchar(10)  NULL," &
                                             "Jahrgang_bis varchar(10)  NULL," &
                                             "entliehen varchar(10)  NULL," &
                                             "verkauft varchar(10)  NULL," &
                                             "verschwunden varchar(10)  NULL," &
                                             "Lagerbestand varchar(10)  NULL," &
                                             "LagerbestStr varchar(255)  NULL," &
                                             "Preis_ms varchar(10)  NULL," &
                                             "Preis_Leiher varchar(10)  NULL," &
                                             "Preis_Schule varchar(10)  NULL," &
                                             "KeinePauRueck varchar(10) ," &
                                             "InventurJN nchar(1) NULL," &
                                             "Bemerkungen varchar(255) NULL," &
                                             "BeschDat varchar(255) NULL," &
                                             "Sort int NULL, " &
                                             "ORT_ID bigint NULL, " &
                                             "PROFIL_ID bigint NULL," &
                                             "LongLast int NULL )", 0)
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_BESTA_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)
            ' AusleihDatum and RueckDatum are real date columns here, whereas Atlantis stores them
            ' as text. The cascading foreign key to BU_BESTA is kept.
            _ExecQuery.ExecQuery("CREATE TABLE BU_INDI(ID nchar(10)  NOT NULL PRIMARY KEY," &
                                             "BuchID nchar(10) NOT NULL REFERENCES BU_BESTA (BuchID) ON DELETE CASCADE," &
                                             "LeihSchuelerID nchar(10)  NULL," &
                                             "LeihLehrerID nchar(10)  NULL," &
                                             "Zustand nchar(1)  NULL," &
                                             "ausgeliehen nchar(1)  NULL," &
                                             "verkauft nchar(1)  NULL," &
                                             "verschwunden nchar(1)  NULL," &
                                             "Auflage nchar(10)  NULL," &
                                             "BCDruckJN nchar(1)  NULL," &
                                             "PaketJN nchar(1)  NULL," &
                                             "InventurJN nchar(1) NULL," &
                                             "AusleihDatum date NULL, " &
                                             "RueckDatum date NULL," &
                                             "Bemerkungen varchar(255)  NULL," &
                                             "BeschDat varchar(255) NULL," &
                                             "LongLast int NULL)", 0)
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_INDI_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)
            _ExecQuery.ExecQuery("CREATE TABLE BU_PAKET(ID nchar(10)  NOT NULL PRIMARY KEY," &
                                             "Paket_Bez varchar(255) NULL," &
                                             "Schulart varchar(255)  NULL," &
                                             "Fach varchar(255)  NULL," &
                                             "Jahrgang varchar(255)  NULL," &
                                             "Sort int NULL)", 0)
            ' BU_PAKET_BESTA uses an nchar key that is filled from IDBU_PAKET_BESTA_seq. No
            ' sequence is created for BU_PAKET in this method.
            _ExecQuery.ExecQuery("CREATE TABLE BU_PAKET_BESTA(ID nchar(10)  NOT NULL PRIMARY KEY," &
                                             "PAKET_ID nchar(10)  NULL," &
                                             "BESTA_ID nchar(10)  NULL," &
                                             "Sort int NULL)", 0)
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_PAKET_BESTA_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)


            ' BU_LOG stores date and time in typed columns, and its key is filled from
            ' IDBU_LOG_seq.
            _ExecQuery.ExecQuery("CREATE TABLE BU_LOG(BU_LOG_ID nchar(10)  NOT NULL PRIMARY KEY," &
                                             "BLO_BU_INDI_ID varchar(10)NOT NULL," &
                                             "BLO_BU_BESTA_ID varchar(10)  NOT NULL," &
                                             "BLO_SCH_ID varchar(10)  NULL," &
                                             "BLO_LEH_ID varchar(10)  NULL, " &
                                             "BLO_VORGANG  nchar(1) NULL, " &
                                             "BLO_ZUSTAND_ALT nchar(1) NULL," &
                                             "BLO_ZUSTAND_NEU nchar(1) NULL," &
                                             "BLO_DATUM date  NULL, " &
                                             "BLO_TIME time NULL)", 0)

            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_LOG_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)

            _ExecQuery.TransactionCommit()
            inTransaction = False

            ' The seed data for locations and the licence tables run after the commit. If they
            ' fail, the tables already created stay in place and the Catch only reports the error.
            CreateDataEntriesBU_ORTE()
            CreateDBTablesest_lizenzen()

        Catch ex As Exception
            If inTransaction Then
                _ExecQuery.TransactionRollBack()
            End If
            EM.ErrorHandling(ex, "ASV:Tabellen konnten nicht gelöscht/erzeugt werden." + vbCrLf + ex.Message)
        End Try

    End Sub

End Class
