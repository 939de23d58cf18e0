' Rebuilds the inventory schema of the connected database in one variant per host program: the
' worker routines first drop tables or empty rows with silent queries, then issue CREATE
' statements through the shared _ExecQuery object and report failures through EM. The SVP-style
' routines number keys with named sequences and wrap the creates in a transaction. The standalone
' routines use AUTOINCREMENT columns instead, and the Atlantis routines use numeric identity
' columns. CreateDBTablesGruppe and CreateDBTablesPraktikanten pick the variant from
' m_HostAnwendung. After a committed book-table rebuild, CreateDataEntriesBU_ORTE and
' CreateDBTablesest_lizenzen run; the standalone reset and PrepareTablesSyncSplan stop early when
' a probe of allgemeine_angaben returns a table.
Imports System.IO

Imports InventoryBibliothek
Imports EinstellungenINI

Partial Public Class Plausibilitaet
    ''' <summary>
    ''' Drops the book, copy, location, package and log tables with their sequences, then recreates
    ''' them inside one transaction; on an exception the error is reported first and
    ''' TransactionRollBack is called afterwards.
    ''' </summary>
    Public Sub CreateTables_SVP()

        Try
            ' Recorded through EM's silent error handler, so every rebuild leaves an entry in the
            ' error log before anything is dropped.
            EM.ErrorHandlingSilent(New Exception, "************Inventory-SVP Datenbank wird gelöscht und neu erstellt! #74657392")
            ' Referencing tables go first: BU_INDI points at BU_BESTA and BU_ORTE points at
            ' BU_ORTE_ART, so each is dropped before the table it references. These drops run
            ' before any transaction is opened.
            _ExecQuery.ExecQuerySilent(" drop table BU_INDI;  ", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_BESTA;", 0)
            _ExecQuery.ExecQuerySilent("Drop table BU_ORTE;", 0)
            _ExecQuery.ExecQuerySilent("Drop table BU_ORTE_ART;", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_PAKET_BESTA;", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_PAKET; ", 0)
            _ExecQuery.ExecQuerySilent("Drop table BU_LOG;", 0)
            ' Dropping the sequences lets the CREATE SEQUENCE statements below succeed again and
            ' restart numbering at 1.
            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_LOG_seq;", 0)
            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_PAKET_BESTA_seq;", 0)
            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_ORTE_seq;", 0)
            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_ORTE_ART_seq;", 0)

            ' Two-second pause between the drops, which run outside any transaction, and the
            ' transactional creates that follow.
            System.Threading.Thread.Sleep(2000)
            _ExecQuery.TransactionBegin()

            ' BU_ORTE_ART must exist before BU_ORTE, because OR_ART references its ID.
            _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE_ART(ID    int NOT NULL PRIMARY KEY,OA_BEZEICHNUNG varchar(255) NOT NULL   );", 0)
            _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE(OR_ID int  NOT NULL PRIMARY KEY, OR_BEZEICHNUNG varchar(255) NULL,OR_SORT int NULL  ,OR_BEMERKUNG varchar(255) NULL,OR_BARCODE varchar(10) NULL,OR_IMAGE varchar(255) NULL,OR_ART int  REFERENCES BU_ORTE_ART(ID) NULL);", 0)

            ' Both sequences start at 1 with step 1, so the first location and location type get
            ' ID 1, then 2, 3. The table definitions carry no default tied to them, so inserting
            ' code has to draw these values itself.
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_ORTE_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_ORTE_ART_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)


            ' Quantities and prices are stored as text; Anzahl and SchuelerEKPreis default to the
            ' string '0'. Here ORT_ID and PROFIL_ID are bigint without a foreign key, whereas the
            ' standalone schema links ORT_ID to BU_ORTE.
            _ExecQuery.ExecQuery("CREATE TABLE BU_BESTA(BuchID nchar(10)  NOT NULL PRIMARY KEY,ISBNNr varchar(255)  NULL,Buchtitel1 varchar(255)  NULL,Buchtitel2 varchar(255)  NULL,Autoren varchar(255)  NULL,Herausgeber varchar(255)  NULL,VerlagsBestNr varchar(255)  NULL,Fach varchar(255)  NULL,Auflage varchar(255)  NULL,Jahrgang varchar(255)  NULL,Listenpreis varchar(255)  NULL,SchulEKPreis varchar(255)  NULL,SchuelerEKPreis varchar(255)  NULL DEFAULT '0',SchulartKZ varchar(255)  NULL,Anzahl varchar(255)  NULL DEFAULT '0',Mindestbestand varchar(255)  NULL,Bestellbestand varchar(255)  NULL,fuer_Schueler varchar(255)  NULL,fuer_Lehrer varchar(255)  NULL,BuchJN nchar(10)  NULL,Jahrgang_ab nchar(10)  NULL,Jahrgang_bis varchar(10)  NULL,entliehen varchar(10)  NULL,verkauft varchar(10)  NULL,verschwunden varchar(10)  NULL,Lagerbestand varchar(10)  NULL,LagerbestStr varchar(255)  NULL,Preis_ms varchar(10)  NULL,Preis_Leiher varchar(10)  NULL,Preis_Schule varchar(10)  NULL,KeinePauRueck varchar(10) ,InventurJN nchar(1) NULL,Bemerkungen varchar(255) NULL,BeschDat varchar(255) NULL,Sort int NULL, ORT_ID bigint NULL, PROFIL_ID bigint NULL,LongLast int NULL )", 0)

            ' ON DELETE CASCADE means deleting a BU_BESTA row also removes all of its BU_INDI
            ' copies, which is why BU_BESTA is created first.
            _ExecQuery.ExecQuery("CREATE TABLE BU_INDI(ID nchar(10)  NOT NULL PRIMARY KEY,BuchID nchar(10) NOT NULL REFERENCES BU_BESTA (BuchID) ON DELETE CASCADE,LeihSchuelerID nchar(10)  NULL,LeihLehrerID nchar(10)  NULL,Zustand nchar(1)  NULL,ausgeliehen nchar(1)  NULL,verkauft nchar(1)  NULL,verschwunden nchar(1)  NULL,Auflage nchar(10)  NULL,BCDruckJN nchar(1)  NULL,PaketJN nchar(1)  NULL,InventurJN nchar(1) NULL,AusleihDatum date NULL, RueckDatum date NULL,Bemerkungen varchar(255)  NULL,BeschDat varchar(255) NULL,LongLast int NULL)", 0)

            _ExecQuery.ExecQuery("CREATE TABLE BU_PAKET(ID nchar(10)  NOT NULL PRIMARY KEY,Paket_Bez varchar(255) NULL,Schulart varchar(255)  NULL,Fach varchar(255)  NULL,Jahrgang varchar(255)  NULL,Sort int NULL)", 0)
            ' Package-to-title links use plain nchar(10) columns with no foreign keys, so removing
            ' a package or title does not touch its link rows.
            _ExecQuery.ExecQuery("CREATE TABLE BU_PAKET_BESTA(ID nchar(10)  NOT NULL PRIMARY KEY,PAKET_ID nchar(10)  NULL,BESTA_ID nchar(10)  NULL,Sort int NULL)", 0)
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_PAKET_BESTA_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)

            ' The copy and title IDs are required and the pupil and teacher IDs optional.
            ' BU_LOG_ID is text, while the sequence created next yields numbers.
            _ExecQuery.ExecQuery("CREATE TABLE BU_LOG(BU_LOG_ID nchar(10)  NOT NULL PRIMARY KEY,BLO_BU_INDI_ID varchar(10)NOT NULL,BLO_BU_BESTA_ID varchar(10)  NOT NULL,BLO_SCH_ID varchar(10)  NULL,BLO_LEH_ID varchar(10)  NULL, BLO_VORGANG  nchar(1) NULL, BLO_ZUSTAND_ALT nchar(1) NULL,BLO_ZUSTAND_NEU nchar(1) NULL,BLO_DATUM date  NULL, BLO_TIME time NULL)", 0)
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_LOG_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)

            ' Seed rows and license tables are created only after the commit; an exception raised
            ' in them also ends up in the Catch below.
            _ExecQuery.TransactionCommit()
            CreateDataEntriesBU_ORTE()

            CreateDBTablesest_lizenzen()
        Catch ex As Exception
            EM.ErrorHandling(ex, "SVP:Tabellen konnten nicht gelöscht/erzeugt werden." & vbNewLine & ex.Message)
            _ExecQuery.TransactionRollBack()
        End Try

    End Sub

    ''' <summary>
    ''' Standalone reset: besides dropping the book tables it deletes all teacher, pupil and class
    ''' rows, and gives auto-numbered keys AUTOINCREMENT, so no sequences are dropped or created.
    ''' </summary>
    Public Sub CreateTables_Standalone()
        Try

            ' Guard: if the probe of allgemeine_angaben returns a table, the method reports an
            ' error and leaves before anything is changed. If the probe returns Nothing or throws,
            ' the empty Catch lets the reset continue.
            Try
                If _ExecQuery.ExecQueryDTAdapterSilent(" select * from  allgemeine_angaben;  ", 0) IsNot Nothing Then
                    EM.ErrorHandling(New Exception, "Der Import kann aus Sicherheitsgründen nicht ausgeführt werden. Wenden Sie sich bitte an Nordlicht Systeme.")
                    Exit Sub
                End If
            Catch ex As Exception

            End Try
            EM.ErrorHandlingSilent(New Exception, "************Inventory-Standalone Datenbank wird gelöscht und neu erstellt! #74657392")
            _ExecQuery.ExecQuerySilent(" drop table BU_INDI;  ", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_BESTA;", 0)
            _ExecQuery.ExecQuerySilent("Drop table BU_ORTE;", 0)
            _ExecQuery.ExecQuerySilent("Drop table BU_ORTE_ART;", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_PAKET_BESTA;", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_PAKET; ", 0)

            _ExecQuery.ExecQuerySilent("Drop table BU_LOG;", 0)
            ' These deletes empty the person and class tables but keep their structure. They run
            ' before TransactionBegin, so they remain in effect even if the creates below fail.
            _ExecQuery.ExecQuerySilent("Delete * FROM lehrer;", 0)
            _ExecQuery.ExecQuerySilent("Delete * FROM lehrer_in_schuljahren;", 0)
            _ExecQuery.ExecQuerySilent("Delete * FROM schueler;", 0)
            _ExecQuery.ExecQuerySilent("Delete * FROM schueler_in_klassen;", 0)
            _ExecQuery.ExecQuerySilent("Delete * FROM zuord_klehrer_klassen;", 0)
            _ExecQuery.ExecQuerySilent("Delete * FROM klassen;", 0)

            _ExecQuery.TransactionBegin()
            ' Unlike the SVP schema, BU_ORTE_ART also gets an OR_IMAGE column here.
            _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE_ART(ID   AUTOINCREMENT NOT NULL PRIMARY KEY,OA_BEZEICHNUNG varchar(255) NOT NULL,OR_IMAGE varchar(255) NULL    );", 0)

            _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE(OR_ID   AUTOINCREMENT NOT NULL PRIMARY KEY,OR_BEZEICHNUNG varchar(255) NULL  ,OR_BEMERKUNG varchar(255)  NULL,OR_SORT int NULL ,OR_BARCODE varchar(10) NULL ,OR_IMAGE varchar(255) NULL ,OR_ART int NULL REFERENCES BU_ORTE_ART(ID) );", 0)

            ' ORT_ID has a foreign key to BU_ORTE(OR_ID), so BU_ORTE must already exist when this
            ' runs.
            _ExecQuery.ExecQuery("CREATE TABLE BU_BESTA(BuchID nchar(10)  NOT NULL PRIMARY KEY,ISBNNr varchar(255)  NULL,Buchtitel1 varchar(255)  NULL,Buchtitel2 varchar(255)  NULL,Autoren varchar(255)  NULL,Herausgeber varchar(255)  NULL,VerlagsBestNr varchar(255)  NULL,Fach varchar(255)  NULL,Auflage varchar(255)  NULL,Jahrgang varchar(255)  NULL,Listenpreis varchar(255)  NULL,SchulEKPreis varchar(255)  NULL,SchuelerEKPreis varchar(255)  NULL DEFAULT '0',SchulartKZ varchar(255)  NULL,Anzahl varchar(255)  NULL DEFAULT '0',Mindestbestand varchar(255)  NULL,Bestellbestand varchar(255)  NULL,fuer_Schueler varchar(255)  NULL,fuer_Lehrer varchar(255)  NULL,BuchJN nchar(10)  NULL,Jahrgang_ab nchar(10)  NULL,Jahrgang_bis varchar(10)  NULL,entliehen varchar(10)  NULL,verkauft varchar(10)  NULL,verschwunden varchar(10)  NULL,Lagerbestand varchar(10)  NULL,LagerbestStr varchar(255)  NULL,Preis_ms varchar(10)  NULL,Preis_Leiher varchar(10)  NULL,Preis_Schule varchar(10)  NULL,InventurJN nchar(1) NULL,KeinePauRueck varchar(10) ,Bemerkungen varchar(255) NULL,BeschDat varchar(255) NULL,Sort int NULL, ORT_ID int NULL REFERENCES BU_ORTE(OR_ID),PROFIL_ID int NULL,LongLast int NULL )", 0)

            _ExecQuery.ExecQuery("CREATE TABLE BU_INDI(ID nchar(10)  NOT NULL PRIMARY KEY,BuchID nchar(10) NOT NULL REFERENCES BU_BESTA (BuchID) ON DELETE CASCADE,LeihSchuelerID nchar(10)  NULL,LeihLehrerID nchar(10)  NULL,Zustand nchar(1)  NULL,ausgeliehen nchar(1)  NULL,verkauft nchar(1)  NULL,verschwunden nchar(1)  NULL,Auflage nchar(10)  NULL,BCDruckJN nchar(1)  NULL,PaketJN nchar(1)  NULL,InventurJN nchar(1) NULL,AusleihDatum date NULL, RueckDatum date NULL,Bemerkungen varchar(255)  NULL,BeschDat varchar(255) NULL,LongLast int NULL)", 0)

            _ExecQuery.ExecQuery("CREATE TABLE BU_PAKET(ID nchar(10)  NOT NULL PRIMARY KEY,Paket_Bez varchar(255) NULL,Schulart varchar(255)  NULL,Fach varchar(255)  NULL,Jahrgang varchar(255)  NULL,Sort int NULL )", 0)
            ' BU_PAKET_BESTA and BU_LOG number their keys by AUTOINCREMENT, while BU_PAKET keeps
            ' an nchar(10) ID supplied by the caller.
            _ExecQuery.ExecQuery("CREATE TABLE BU_PAKET_BESTA(ID AUTOINCREMENT  NOT NULL PRIMARY KEY,PAKET_ID nchar(10)  NULL,BESTA_ID nchar(10)  NULL,Sort int NULL)", 0)

            _ExecQuery.ExecQuery("CREATE TABLE BU_LOG(BU_LOG_ID AUTOINCREMENT  NOT NULL PRIMARY KEY,BLO_BU_INDI_ID varchar(10)NOT NULL,BLO_BU_BESTA_ID varchar(10)  NOT NULL,BLO_SCH_ID varchar(10)  NULL,BLO_LEH_ID varchar(10)  NULL, BLO_VORGANG  nchar(1) NULL, BLO_ZUSTAND_ALT nchar(1) NULL,BLO_ZUSTAND_NEU nchar(1) NULL,BLO_DATUM date  NULL, BLO_TIME time NULL)", 0)

            _ExecQuery.TransactionCommit()
            CreateDataEntriesBU_ORTE()
            CreateDBTablesest_lizenzen()
        Catch ex As Exception
            ' Here the rollback happens before the error is reported, the reverse of the SVP
            ' routine.
            _ExecQuery.TransactionRollBack()
            EM.ErrorHandling(ex, "Standalone: Tabellen konnten nicht gelöscht werden.")
        End Try
    End Sub
    ''' <summary>
    ''' BU_LOG wird nicht gelöscht. evtl. Aus-Leih-Vorgänge werden nicht gelöscht.
    ''' (die Lehrer / Schüler sind nicht verloren gegangen)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrepareTablesSyncSplan()
        ' Same allgemeine_angaben guard as the standalone reset; an exception from the probe is
        ' ignored and preparation continues.
        Try
            If _ExecQuery.ExecQueryDTAdapterSilent(" select * from  allgemeine_angaben;  ", 0) IsNot Nothing Then
                EM.ErrorHandling(New Exception, "Der Import kann aus Sicherheitsgründen nicht ausgeführt werden. Wenden Sie sich bitte an Nordlicht Systeme.")
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        ' The pupil table is saved before it is emptied, so its rows survive in schSave.xml under
        ' m_AllUser. This section has no Try block, so a failing query or file operation
        ' propagates to the caller.
        Dim DTsch As DataTable
        DTsch = _ExecQuery.ExecQueryDTAdapter("  select * from schueler", 0)
        ' DataTable.WriteXml needs a TableName to serialize, and 'schueler' also becomes the
        ' element name of each row in the file.
        DTsch.TableName = "schueler"
        ' Any earlier snapshot is deleted first, so the file holds only the rows read just now.
        If File.Exists(m_AllUser & "\schSave.xml") Then
            File.Delete(m_AllUser & "\schSave.xml")
        End If
        DTsch.WriteXml(m_AllUser & "\schSave.xml")

        ' The deletion notice is logged only when flagPrintQueryLog is set.
        If flagPrintQueryLog = True Then
            EM.InfoHandlingSilent("Datenbank wird gelöscht! #1238673")
        End If
        ' The six deletes run without a transaction. Only rows are removed; the book tables and
        ' their structure stay in place.
        _ExecQuery.ExecQuerySilent("Delete * FROM lehrer;", 0)
        _ExecQuery.ExecQuerySilent("Delete * FROM lehrer_in_schuljahren;", 0)
        _ExecQuery.ExecQuerySilent("Delete * FROM schueler;", 0)
        _ExecQuery.ExecQuerySilent("Delete * FROM schueler_in_klassen;", 0)
        _ExecQuery.ExecQuerySilent("Delete * FROM zuord_klehrer_klassen;", 0)
        _ExecQuery.ExecQuerySilent("Delete * FROM klassen;", 0)
    End Sub
    Public Sub CreateDBTablesGruppe()
        ' ASV shares the SVP group schema and SPlan shares the standalone one. Any other host only
        ' gets an error report and no tables.
        Select Case m_HostAnwendung
            Case helper.HostProgramm.Atlantis
                CreateTables_AtlantisGruppe()
            Case helper.HostProgramm.SVP
                CreateTables_SVPGruppe()
            Case helper.HostProgramm.ASV
                CreateTables_SVPGruppe()
            Case helper.HostProgramm.Standalone
                CreateTables_StandaloneGruppe()
            Case helper.HostProgramm.SPlan
                CreateTables_StandaloneGruppe()
            Case Else
                EM.ErrorHandling(New Exception, "CreateDBTablesGruppenoch nichts implementiert")
        End Select
    End Sub
    ''' <summary>
    ''' Same statements as CreateTables_SVPGruppe; only the prefix of the error text differs.
    ''' </summary>
    Private Sub CreateTables_ASVGruppe()
        Try
            ' BU_GRUPPE_PERSON is dropped before BU_GRUPPE. Neither declares a foreign key, so
            ' this order follows the GRUPPE_ID link, not a constraint.
            _ExecQuery.ExecQuerySilent(" drop table BU_GRUPPE_PERSON;  ", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_GRUPPE;", 0)

            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_GRUPPE_PERSON_seq;", 0)

            System.Threading.Thread.Sleep(2000)
            _ExecQuery.TransactionBegin()
            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE(ID nchar(10)  NOT NULL PRIMARY KEY,GRUPPE_BEZ varchar(255) NULL,SCHULART varchar(255)  NULL,FACH varchar(255)  NULL,JAHRGANG varchar(255)  NULL)", 0)
            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE_PERSON(ID nchar(10)  NOT NULL PRIMARY KEY,GRUPPE_ID nchar(10) NOT NULL,SCHUELER_ID nchar(10)  NULL,LEHRER_ID nchar(10)  NULL)", 0)

            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_GRUPPE_PERSON_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)


            _ExecQuery.TransactionCommit()

        Catch ex As Exception
            _ExecQuery.TransactionRollBack()
            EM.ErrorHandling(ex, "ASV:Gruppen-Tabellen konnten nicht gelöscht werden." & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Group tables for SVP and ASV hosts: BU_GRUPPE keeps a text ID, and BU_GRUPPE_PERSON IDs come
    ''' from IDBU_GRUPPE_PERSON_seq, which restarts at 1 after each rebuild.
    ''' </summary>
    Private Sub CreateTables_SVPGruppe()
        Try
            _ExecQuery.ExecQuerySilent(" drop table BU_GRUPPE_PERSON;  ", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_GRUPPE;", 0)

            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_GRUPPE_PERSON_seq;", 0)

            System.Threading.Thread.Sleep(2000)
            ' Only the creates run inside the transaction; a failure rolls them back and is
            ' reported with the SVP prefix.
            _ExecQuery.TransactionBegin()
            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE(ID nchar(10)  NOT NULL PRIMARY KEY,GRUPPE_BEZ varchar(255) NULL,SCHULART varchar(255)  NULL,FACH varchar(255)  NULL,JAHRGANG varchar(255)  NULL)", 0)
            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE_PERSON(ID nchar(10)  NOT NULL PRIMARY KEY,GRUPPE_ID nchar(10) NOT NULL,SCHUELER_ID nchar(10)  NULL,LEHRER_ID nchar(10)  NULL)", 0)

            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_GRUPPE_PERSON_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)


            _ExecQuery.TransactionCommit()

        Catch ex As Exception
            _ExecQuery.TransactionRollBack()
            EM.ErrorHandling(ex, "SVP:Gruppen-Tabellen konnten nicht gelöscht werden." & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Variant without a Try block: any failure in the creates propagates to the caller. BU_GRUPPE
    ''' gets a numeric identity key, while BU_GRUPPE_PERSON keeps an nchar(10) key.
    ''' </summary>
    Private Sub CreateTablesAtlantisGruppe()
        _ExecQuery.ExecQuerySilent(" drop table BU_GRUPPE_PERSON;  ", 0)
        _ExecQuery.ExecQuerySilent("drop table BU_GRUPPE;", 0)
        System.Threading.Thread.Sleep(2000)

        _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE(ID numeric(10,0)identity PRIMARY KEY,GRUPPE_BEZ varchar(255) NULL,SCHULART varchar(255)  NULL,FACH varchar(255)  NULL,JAHRGANG varchar(255)  NULL)", 0)
        _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE_PERSON(ID nchar(10)  NOT NULL PRIMARY KEY,GRUPPE_ID nchar(10) NOT NULL,SCHUELER_ID nchar(10)  NULL,LEHRER_ID nchar(10)  NULL)", 0)

    End Sub
    ''' <summary>
    ''' Atlantis group tables: both keys are numeric(10,0) identity columns that the database fills
    ''' itself, and the person links are varchar(10). No transaction surrounds the creates, so an
    ''' exception is reported but nothing is rolled back.
    ''' </summary>
    Private Sub CreateTables_AtlantisGruppe()
        Try
            _ExecQuery.ExecQuerySilent(" drop table BU_GRUPPE_PERSON;  ", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_GRUPPE;", 0)
            System.Threading.Thread.Sleep(2000)

            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE(ID numeric(10,0)  identity PRIMARY KEY,GRUPPE_BEZ varchar(255) NULL,SCHULART varchar(255)  NULL,FACH varchar(255)  NULL,JAHRGANG varchar(255)  NULL)", 0)
            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE_PERSON(ID numeric(10,0)  identity PRIMARY KEY,GRUPPE_ID varchar(10) NOT NULL,SCHUELER_ID varchar(10)  NULL,LEHRER_ID varchar(10)  NULL)", 0)
        Catch ex As Exception

            EM.ErrorHandling(ex, "Atlantis:Gruppen-Tabellen konnten nicht gelöscht werden." & vbNewLine & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Standalone and SPlan group tables: BU_GRUPPE keeps a caller-supplied text ID and
    ''' BU_GRUPPE_PERSON numbers itself by AUTOINCREMENT. No transaction and no sequence are used.
    ''' </summary>
    Private Sub CreateTables_StandaloneGruppe()
        Try
            _ExecQuery.ExecQuerySilent(" drop table BU_GRUPPE_PERSON;  ", 0)
            _ExecQuery.ExecQuerySilent("drop table BU_GRUPPE;", 0)
            System.Threading.Thread.Sleep(2000)

            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE(ID nchar(10)  NOT NULL PRIMARY KEY,GRUPPE_BEZ varchar(255) NULL,SCHULART varchar(255)  NULL,FACH varchar(255)  NULL,JAHRGANG varchar(255)  NULL)", 0)
            _ExecQuery.ExecQuery("CREATE TABLE BU_GRUPPE_PERSON(ID AUTOINCREMENT  NOT NULL PRIMARY KEY,GRUPPE_ID nchar(10) NOT NULL,SCHUELER_ID nchar(10)  NULL,LEHRER_ID nchar(10)  NULL)", 0)
        Catch ex As Exception
            EM.ErrorHandling(ex, "STANDALONE:Gruppen-Tabellen konnten nicht gelöscht werden." & vbNewLine & ex.Message)
        End Try

    End Sub
    Public Sub CreateDBTablesPraktikanten()
        ' Same host mapping as CreateDBTablesGruppe: ASV uses the SVP trainee table and SPlan the
        ' standalone one.
        Select Case m_HostAnwendung
            Case helper.HostProgramm.Atlantis
                CreateTable_AtlantisPraktikanten()
            Case helper.HostProgramm.SVP
                CreateTable_SVPPraktikanten()
            Case helper.HostProgramm.ASV
                CreateTable_SVPPraktikanten()
            Case helper.HostProgramm.Standalone
                CreateTable_StandalonePraktikanten()
            Case helper.HostProgramm.SPlan
                CreateTable_StandalonePraktikanten()
            Case Else
                EM.ErrorHandling(New Exception, "CreateDBTablesPraktikantennoch nichts implementiert")
        End Select
    End Sub

    ''' <summary>
    ''' SVP and ASV trainee table with a text key drawn from its own sequence; the table drop and
    ''' sequence drop run before the transaction opens.
    ''' </summary>
    Private Sub CreateTable_SVPPraktikanten()
        Try

            _ExecQuery.ExecQuerySilent("Drop table BU_PRAKTIKANTEN;", 0)

            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_PRAKTIKANTEN_seq;", 0)


            _ExecQuery.TransactionBegin()


            ' Birth date and creation date are stored as text, so the schema does not check their
            ' format.
            _ExecQuery.ExecQuery("CREATE TABLE BU_PRAKTIKANTEN(PR_ID nchar(10)  NOT NULL PRIMARY KEY,PR_NAME varchar(255) NULL,PR_VORNAME varchar(255) NULL,PR_GEBURTSTAG varchar(255) NULL,PR_GESCHLECHT varchar(255)  NULL,PR_STRASSE varchar(255)  NULL, PR_HAUSNR  varchar(255) NULL, PR_PLZ varchar(255) NULL,PR_ORT varchar(255) NULL,PR_EMAIL varchar(255) NULL,PR_TELEFON_1 varchar(255) NULL,PR_TELEFON_2 varchar(255) NULL,PR_RELIGION_1_ID varchar(255) NULL,PR_RELIGION_2_ID varchar(255) NULL,PR_SPRACHE_1 varchar(255) NULL,PR_SPRACHE_2 varchar(255) NULL,PR_SPRACHE_3 varchar(255) NULL,PR_Konfession varchar(255) NULL,PR_AnlageDatum varchar(25) NULL)", 0)
            ' The Double 900000000.0 formats as "900000000", so the statement ends START WITH
            ' 900000000; trainee IDs therefore begin at 900000000, not at 1 like the other
            ' sequences.
            _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_PRAKTIKANTEN_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH " & (900000000.0).ToString & "; ", 0)

            _ExecQuery.TransactionCommit()
        Catch ex As Exception
            _ExecQuery.TransactionRollBack()
            EM.ErrorHandling(ex, "CreateTable_SVPPraktikanten" & vbNewLine & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Atlantis trainees: PR_ID is an identity column. There is no Try block, so an error from the
    ''' create reaches the caller.
    ''' </summary>
    Private Sub CreateTable_AtlantisPraktikanten()
        _ExecQuery.ExecQuerySilent("Drop table BU_PRAKTIKANTEN;", 0)
        _ExecQuery.ExecQuery("CREATE TABLE BU_PRAKTIKANTEN(PR_ID numeric(10,0) identity   PRIMARY KEY,PR_NAME varchar(255) NULL,PR_VORNAME varchar(255) NULL,PR_GEBURTSTAG varchar(255) NULL,PR_GESCHLECHT varchar(255)  NULL,PR_STRASSE varchar(255)  NULL, PR_HAUSNR  varchar(255) NULL, PR_PLZ varchar(255) NULL,PR_ORT varchar(255) NULL,PR_EMAIL varchar(255) NULL,PR_TELEFON_1 varchar(255) NULL,PR_TELEFON_2 varchar(255) NULL,PR_RELIGION_1_ID varchar(255) NULL,PR_RELIGION_2_ID varchar(255) NULL,PR_SPRACHE_1 varchar(255) NULL,PR_SPRACHE_2 varchar(255) NULL,PR_SPRACHE_3 varchar(255) NULL,PR_Konfession varchar(255) NULL,PR_AnlageDatum varchar(25) NULL)", 0)
    End Sub
    ''' <summary>
    ''' Standalone trainees: PR_ID is varchar(10) with no generator, so inserting code must supply
    ''' it; an error from the create reaches the caller.
    ''' </summary>
    Private Sub CreateTable_StandalonePraktikanten()
        _ExecQuery.ExecQuerySilent("Drop table BU_PRAKTIKANTEN;", 0)
        _ExecQuery.ExecQuery("CREATE TABLE BU_PRAKTIKANTEN(PR_ID   varchar(10) NOT NULL PRIMARY KEY,PR_NAME varchar(255) NULL,PR_VORNAME varchar(255) NULL,PR_GEBURTSTAG varchar(255) NULL,PR_GESCHLECHT varchar(255)  NULL,PR_STRASSE varchar(255)  NULL, PR_HAUSNR  varchar(255) NULL, PR_PLZ varchar(255) NULL,PR_ORT varchar(255) NULL,PR_EMAIL varchar(255) NULL,PR_TELEFON_1 varchar(255) NULL,PR_TELEFON_2 varchar(255) NULL,PR_RELIGION_1_ID varchar(255) NULL,PR_RELIGION_2_ID varchar(255) NULL,PR_SPRACHE_1 varchar(255) NULL,PR_SPRACHE_2 varchar(255) NULL,PR_SPRACHE_3 varchar(255) NULL,PR_Konfession varchar(255) NULL,PR_AnlageDatum varchar(25) NULL)", 0)
    End Sub
End Class
