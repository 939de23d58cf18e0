' Creates the book-management tables in the database schema of the current host application:
' configuration, print lists, pictures, reminders, mobile, locations and licences. It also
' provides probes that report whether a table or column is present. Each public CreateDBTables...
' method branches on m_HostAnwendung. SVP and ASV share a PostgreSQL schema with a sequence named
' after each table, Atlantis uses numeric identity keys, and SPlan and Standalone use Access types
' such as AUTOINCREMENT, OLEOBJECT and Memo. Every CreateTable_ method that builds a table drops
' the existing one first, so calling it discards that table's data, and an unknown host is
' reported through EM.ErrorHandling. The Check... functions run a probe query through _ExecQuery
' and read its outcome, so callers can decide whether to create or extend a table.
Imports System.Drawing
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports Entities
Imports InventoryDBLib.helper.Tools
Imports Microsoft.Win32
Imports Npgsql
Imports NpgsqlTypes
Imports NpgsqlTypes.NpgsqlDbType


Partial Public Class Plausibilitaet

#Region "Plasusibilität Barcodes Besta"
    ''' <summary>
    ''' Rebuilds BU_CONFIG for the current host and then fills it with eight default rows. The first
    ''' two rows carry the school name and contact data from m_Schulname and the other m_Sch fields.
    ''' The last six rows leave those seven trailing values empty. SVP and ASV rows go through
    ''' InsertDB_bu_config, while Atlantis, SPlan and Standalone rows go through
    ''' InsertDB_bu_configStandalone.
    ''' </summary>
    Public Sub CreateDBTablesBu_Config()

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateTable_SVPBU_Config()
            ' The table is created before these inserts because they need it to exist. Every
            ' argument is a string, so a value shifted by one position would still compile; the
            ' order must follow the insert method's parameter list.
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", m_Schulname, m_SchStr, m_Schplz, m_SchOrt, m_Schtel, m_Schfax, m_SchMail)
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", m_Schulname, m_SchStr, m_Schplz, m_SchOrt, m_Schtel, m_Schfax, m_SchMail)
            ' Rows three to eight differ from the first two only in their empty school name,
            ' street, postcode, town, phone, fax and mail values.
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_config("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            ' Atlantis shares the insert method with Standalone even though its BU_CONFIG lacks
            ' the four conf... text columns that the other two schemas define.
            CreateTable_AtlantisBU_Config()
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", m_Schulname, m_SchStr, m_Schplz, m_SchOrt, m_Schtel, m_Schfax, m_SchMail)
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", m_Schulname, m_SchStr, m_Schplz, m_SchOrt, m_Schtel, m_Schfax, m_SchMail)
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            CreateTable_StandaloneBU_Config()
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", m_Schulname, m_SchStr, m_Schplz, m_SchOrt, m_Schtel, m_Schfax, m_SchMail)
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", m_Schulname, m_SchStr, m_Schplz, m_SchOrt, m_Schtel, m_Schfax, m_SchMail)
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
            InsertDB_bu_configStandalone("", "True", "True", "False", "lic", "#1*", "#2*", "#3*", "#4*", "False", "False", "False", "False", "", "", "", "", "", "", "", "", "", "", "", "")
        Else
            ' For any other host no table is created or filled. The error goes to EM as a new,
            ' empty exception that carries only this message.
            EM.ErrorHandling(New Exception, "CreateDBTablesBuConfig noch nichts implementiert")
        End If
    End Sub

    ''' <summary>
    ''' Access DDL: AUTOINCREMENT lets the database number Config_ID itself, and the four conf...
    ''' columns use Memo for long text.
    ''' </summary>
    Private Sub CreateTable_StandaloneBU_Config()
        Dim sSQL As String
        ' The result of the drop is not checked before the create below, which matters on a first
        ' setup when no BU_CONFIG exists yet.
        _ExecQuery.ExecQuerySilent("Drop table BU_CONFIG;", 0)

        sSQL = "CREATE TABLE BU_CONFIG(" &
                   "Config_ID   AUTOINCREMENT NOT NULL PRIMARY KEY," &
                   "id varchar(255) NULL," &
                   "ODBC varchar(10) NULL," &
                   "individuelleBuecher varchar(255) NULL," &
                   "LostBooks varchar(255)  NULL," &
                   "LIZENZ varchar(255)  NULL," &
                   " MSM1  varchar(255) NULL," &
                   " MSM2 varchar(255) NULL," &
                   "MSM3 varchar(255) NULL," &
                   "MSM4 varchar(255) NULL," &
                   "MSMaktiv1 varchar(255) NULL," &
                   "MSMaktiv2 varchar(255) NULL," &
                   "MSMaktiv3 varchar(255) NULL," &
                   "MSMaktiv4 varchar(255) NULL," &
                   "PfadDListe varchar(255) NULL," &
                    "PfadBilderSchueler varchar(255) NULL," &
                    "PfadBilderLernmittel varchar(255) NULL," &
                    "PfadSoundOK varchar(255) NULL," &
                    "PfadSoundERR varchar(255) NULL," &
                    "Schulname varchar(255) NULL," &
                    "SchStr varchar(255) NULL," &
                    "SchPLZ varchar(255) NULL," &
                    "SchOrt varchar(255) NULL," &
                    "SchFax varchar(255) NULL," &
                    "SchTel varchar(255) NULL," &
                    "SchMail varchar(255) NULL," &
                    "confBestaBesta Memo NULL," &
                    "confBestaExempl Memo NULL," &
                    "confPaketExempl Memo NULL," &
                    "confPaketSelNewExempl Memo NULL" &
           ")"
        _ExecQuery.ExecQuery(sSQL, 0)

    End Sub

    ''' <summary>
    ''' PostgreSQL variant. Config_ID is an nchar(10) key with no default, so every insert must
    ''' supply it. A sequence named after the table is created alongside the table, and the conf...
    ''' columns use Text.
    ''' </summary>
    Private Sub CreateTable_SVPBU_Config()
        Dim SQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_CONFIG;", 0)
        ' The sequence is dropped too because CREATE SEQUENCE fails when a sequence of that name
        ' already exists, for example one left over from an earlier run.
        _ExecQuery.ExecQuerySilent("  drop sequence IDBU_CONFIG_seq;", 0)
        ' The table and sequence creates sit between TransactionBegin and TransactionCommit, with
        ' TransactionRollBack on any exception. The two drops run before TransactionBegin, so a
        ' rollback does not bring back the previous table or sequence.
        Try
            _ExecQuery.TransactionBegin()

            SQL = "CREATE TABLE BU_CONFIG(" &
                  "Config_ID nchar(10) NOT NULL PRIMARY KEY," &
                  "id varchar(255) NULL," &
                  "ODBC varchar(10) NULL," &
                  "individuelleBuecher varchar(255) NULL," &
                  "LostBooks varchar(255)  NULL," &
                  "LIZENZ varchar(255)  NULL," &
                  " MSM1  varchar(255) NULL," &
                  " MSM2 varchar(255) NULL," &
                  "MSM3 varchar(255) NULL," &
                  "MSM4 varchar(255) NULL," &
                  "MSMaktiv1 varchar(255) NULL," &
                  "MSMaktiv2 varchar(255) NULL," &
                  "MSMaktiv3 varchar(255) NULL," &
                  "MSMaktiv4 varchar(255) NULL," &
                  "PfadDListe varchar(255) NULL," &
                   "PfadBilderSchueler varchar(255) NULL," &
                   "PfadBilderLernmittel varchar(255) NULL," &
                   "PfadSoundOK varchar(255) NULL," &
                   "PfadSoundERR varchar(255) NULL," &
                   "Schulname varchar(255) NULL," &
                   "SchStr varchar(255) NULL," &
                   "SchPLZ varchar(255) NULL," &
                   "SchOrt varchar(255) NULL," &
                   "SchFax varchar(255) NULL," &
                   "SchTel varchar(255) NULL," &
                   "SchMail varchar(255) NULL," &
                   "confBestaBesta Text NULL," &
                   "confBestaExempl Text NULL," &
                   "confPaketExempl Text NULL," &
                   "confPaketSelNewExempl Text NULL" &
                   ")"
            _ExecQuery.ExecQuery(SQL, 0)
            ' MINVALUE 0 with START WITH 1 makes the first value 1, followed by 2, 3 and so on in
            ' steps of one. NO MAXVALUE leaves the data type's limit as the upper bound.
            SQL = "CREATE SEQUENCE IDBU_CONFIG_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; "
            _ExecQuery.ExecQuery(SQL, 0)
            _ExecQuery.TransactionCommit()

        Catch ex As Exception
            _ExecQuery.TransactionRollBack()
            ' The logged text is the method name, a line break, and then the exception message.
            EM.ErrorHandling(ex, "CreateTable_SVPBU_Config" & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The numeric(10,0) identity key is numbered by the database. Unlike the other two schemas,
    ''' this one has no conf... columns.
    ''' </summary>
    Private Sub CreateTable_AtlantisBU_Config()
        Dim sSQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_CONFIG;", 0)

        sSQL = "CREATE TABLE BU_CONFIG(" &
            "Config_ID numeric(10,0) identity PRIMARY KEY," &
            "id varchar(255) NULL," &
                   "ODBC varchar(10) NULL," &
                   "individuelleBuecher varchar(255) NULL," &
                   "LostBooks varchar(255)  NULL," &
                   "LIZENZ varchar(255)  NULL," &
                   " MSM1  varchar(255) NULL," &
                   " MSM2 varchar(255) NULL," &
                   "MSM3 varchar(255) NULL," &
                   "MSM4 varchar(255) NULL," &
                   "MSMaktiv1 varchar(255) NULL," &
                   "MSMaktiv2 varchar(255) NULL," &
                   "MSMaktiv3 varchar(255) NULL," &
                   "MSMaktiv4 varchar(255) NULL," &
                   "PfadDListe varchar(255) NULL," &
                   "PfadBilderSchueler varchar(255) NULL," &
                   "PfadBilderLernmittel varchar(255) NULL," &
                   "PfadSoundOK varchar(255) NULL," &
                   "PfadSoundERR varchar(255) NULL," &
                   "Schulname varchar(255) NULL," &
                   "SchStr varchar(255) NULL," &
                   "SchPLZ varchar(255) NULL," &
                   "SchOrt varchar(255) NULL," &
                   "SchFax varchar(255) NULL," &
                   "SchTel varchar(255) NULL," &
                   "SchMail varchar(255) NULL" &
           ")"
        _ExecQuery.ExecQuery(sSQL, 0)

    End Sub
#End Region
#Region "Drucklisten"
    ''' <summary>
    ''' Rebuilds BU_DRUCKLISTEN for the host and then calls InitDrucklisten in every case, including
    ''' after the error branch for an unknown host.
    ''' </summary>
    Public Sub CreateDBTablesBu_Drucklisten()
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateTable_SVPBU_Drucklisten()
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            CreateTable_AtlantisBU_Drucklisten()
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            CreateTable_StandaloneBU_Drucklisten()
        Else
            EM.ErrorHandling(New Exception, "CreateDBTablesBu_Drucklisten noch nichts implementiert")
        End If
        InitDrucklisten()
    End Sub

    ''' <summary>
    ''' In the Access variant the list file itself is stored in the OLEOBJECT column DL_FILE.
    ''' </summary>
    Private Sub CreateTable_StandaloneBU_Drucklisten()
        Dim sSQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_DRUCKLISTEN", 0)
        sSQL = "CREATE TABLE BU_DRUCKLISTEN(" &
            "DL_ID   AUTOINCREMENT NOT NULL PRIMARY KEY," &
            "DL_FILE OLEOBJECT  NULL," &
            "DL_CAT varchar(255) NULL," &
            "DL_USEAS varchar(255) NULL, " &
           "DL_OWNER varchar(255)NULL " &
            ");"
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub
    ''' <summary>
    ''' The Atlantis table has no file column, only DL_CAT, DL_USEAS and DL_OWNER next to the
    ''' identity key.
    ''' </summary>
    Private Sub CreateTable_AtlantisBU_Drucklisten()
        Dim sSQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_DRUCKLISTEN", 0)

        sSQL = "CREATE TABLE BU_DRUCKLISTEN(" &
                "DL_ID   numeric(10,0) identity PRIMARY KEY," &
                "DL_CAT varchar(255) NULL," &
                "DL_USEAS varchar(255) NULL, " &
               "DL_OWNER varchar(255)NULL " &
               ");"
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub
    ''' <summary>
    ''' The PostgreSQL table has two file columns: DL_FILE as an OID large-object reference and
    ''' DL_BLOB as bytea holding the bytes in the row. DL_VERSION is not created here;
    ''' CreateDT_Bu_DrucklistenMissingColumns adds it. Unlike the config and picture tables, no
    ''' transaction wraps the table and sequence creation.
    ''' </summary>
    Private Sub CreateTable_SVPBU_Drucklisten()
        Dim sSQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_DRUCKLISTEN;", 0)
        _ExecQuery.ExecQuerySilent("  drop sequence IDBU_DRUCKLISTEN_seq;", 0)

        sSQL = "CREATE TABLE BU_DRUCKLISTEN(" &
            "DL_ID nchar(10) NOT NULL PRIMARY KEY," &
            "DL_FILE OID NULL," &
            "DL_CAT varchar(255) NULL," &
            "DL_USEAS varchar(255) NULL, " &
           "DL_OWNER varchar(255)NULL, " &
           "DL_BLOB bytea NULL " &
            ");"
        _ExecQuery.ExecQuery(sSQL, 0)
        sSQL = "CREATE SEQUENCE IDBU_DRUCKLISTEN_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; "
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub

    ''' <summary>
    ''' Extends an existing BU_DRUCKLISTEN with DL_BLOB and DL_VERSION using PostgreSQL types. Each
    ''' ALTER is a separate silent call, so a table built by CreateTable_SVPBU_Drucklisten, which
    ''' already has DL_BLOB, still gets DL_VERSION from the second statement.
    ''' CheckExistsDT_Bu_Drucklisten probes DL_VERSION, so it reports True only after this column
    ''' has been added.
    ''' </summary>
    Public Sub CreateDT_Bu_DrucklistenMissingColumns()
        Dim sSQL As String
        Try
            sSQL = "ALTER TABLE BU_DRUCKLISTEN ADD COLUMN DL_BLOB bytea NULL;"
            _ExecQuery.ExecQuerySilent(sSQL, 0)

            sSQL = "ALTER TABLE BU_DRUCKLISTEN ADD COLUMN DL_VERSION integer NULL;"
            _ExecQuery.ExecQuerySilent(sSQL, 0)

        Catch ex As Exception
            ' EM is tested for Nothing before logging. When no handler is set, an exception here
            ' is dropped without any report.
            If Not EM Is Nothing Then
                EM.ErrorHandlingSilent(ex, "")
            End If
        End Try
    End Sub


    Public Sub InitDrucklisten()

    End Sub
#End Region

#Region "Pictures"
    ''' <summary>
    ''' Follows the same dispatch as the print lists: SVP and ASV, Atlantis, and SPlan or Standalone
    ''' each get their own schema, and any other host goes to EM.
    ''' </summary>
    Public Sub CreateDBTablesBu_Pictures()
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateTable_SVPBU_Pictures()
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            CreateTable_AtlantisBU_Pictures()
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            CreateTable_StandaloneBU_Pictures()
        Else
            EM.ErrorHandling(New Exception, "CreateDBTablesBu_Pictures noch nichts implementiert")
        End If
    End Sub


    ''' <summary>
    ''' In the Access variant each picture is stored in the OLEOBJECT column PI_FILE.
    ''' </summary>
    Private Sub CreateTable_StandaloneBU_Pictures()

        Dim sSQL As String

        _ExecQuery.ExecQuerySilent("Drop table BU_PICTURES;", 0)
        sSQL = "CREATE TABLE BU_PICTURES(" &
            "PI_ID   AUTOINCREMENT NOT NULL PRIMARY KEY," &
            "PI_FILE OLEOBJECT  NULL," &
            "PI_CAT varchar(255) NULL," &
            "PI_USEAS varchar(255) NULL, " &
           "PI_OWNER varchar(255)NULL " &
            ");"
        _ExecQuery.ExecQuery(sSQL, 0)

    End Sub
    ''' <summary>
    ''' As with the Atlantis print list table, there is no file column here, only category, use and
    ''' owner next to the identity key.
    ''' </summary>
    Private Sub CreateTable_AtlantisBU_Pictures()
        Dim sSQL As String

        _ExecQuery.ExecQuerySilent("Drop table BU_PICTURES;", 0)
        sSQL = "CREATE TABLE BU_PICTURES(" &
            "PI_ID numeric(10,0)  identity PRIMARY KEY," &
            "PI_CAT varchar(255) NULL," &
            "PI_USEAS varchar(255) NULL, " &
           "PI_OWNER varchar(255)NULL " &
            ");"
        _ExecQuery.ExecQuery(sSQL, 0)

    End Sub
    ''' <summary>
    ''' PI_FILE is an OID large-object reference, and unlike BU_DRUCKLISTEN there is no bytea
    ''' column. The drops are inside the Try but run before TransactionBegin, so only the two
    ''' creates are grouped in the transaction.
    ''' </summary>
    Private Sub CreateTable_SVPBU_Pictures()
        Dim sSQL As String

        Try
            _ExecQuery.ExecQuerySilent("Drop table BU_PICTURES;", 0)
            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_PICTURES_seq;", 0)

            _ExecQuery.TransactionBegin()
            sSQL = "CREATE TABLE BU_PICTURES(" &
            "PI_ID nchar(10) NOT NULL PRIMARY KEY," &
            "PI_FILE OID NULL," &
            "PI_CAT varchar(255) NULL," &
            "PI_USEAS varchar(255) NULL, " &
           "PI_OWNER varchar(255)NULL " &
            ");"
            _ExecQuery.ExecQuery(sSQL, 0)
            sSQL = "CREATE SEQUENCE IDBU_PICTURES_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; "
            _ExecQuery.ExecQuery(sSQL, 0)
            _ExecQuery.TransactionCommit()

        Catch ex As Exception
            _ExecQuery.TransactionRollBack()
            EM.ErrorHandling(ex, "CreateTable_SVPBU_Pictures" & vbNewLine & ex.Message)
        End Try
    End Sub
#End Region


#Region "Mahnwesen"
    ''' <summary>
    ''' Rebuilds BU_MAHNWESEN. The three schemas differ in key generation, in the types of the three
    ''' reference IDs and in how dates are stored.
    ''' </summary>
    Public Sub CreateDBTablesBu_Mahnwesen()

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateTable_SVPBU_Mahnwesen()
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            CreateTable_AtlantisBU_Mahnwesen()
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            CreateTable_StandaloneBU_Mahnwesen()
        Else
            EM.ErrorHandling(New Exception, "CreateDBTablesBu_Mahnwesen noch nichts implementiert")
        End If
    End Sub
    ''' <summary>
    ''' MW_ID is a bigint key with no default, so inserts must supply it. IDBU_MAHNWESEN_seq is
    ''' created afterwards without a transaction. Both dates use the date type.
    ''' </summary>
    Private Sub CreateTable_SVPBU_Mahnwesen()
        Dim sSQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_MAHNWESEN;", 0)
        _ExecQuery.ExecQuerySilent("  drop sequence IDBU_MAHNWESEN_seq;", 0)

        sSQL = "CREATE TABLE BU_MAHNWESEN(" &
            "MW_ID bigint  NOT NULL PRIMARY KEY," &
            "MW_SCH_ID bigint NULL," &
            "MW_LEH_ID bigint NULL," &
            "MW_BU_INDI_ID varchar(10) NULL," &
            "MW_STATUS int NULL," &
            "MW_DAT_ANLAGE date NULL," &
            "MW_DAT_BEARBEITET date NULL," &
            "MW_BEMERKUNG varchar(255) NULL);"
        _ExecQuery.ExecQuery(sSQL, 0)
        sSQL = "CREATE SEQUENCE IDBU_MAHNWESEN_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; "
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub
    ''' <summary>
    ''' MW_ID has no identity here, so inserts must supply it. Both dates are stored as varchar(10)
    ''' text rather than date, so any ordering or comparison on them follows string rules.
    ''' </summary>
    Private Sub CreateTable_AtlantisBU_Mahnwesen()
        Dim sSQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_MAHNWESEN;", 0)

        sSQL = "CREATE TABLE BU_MAHNWESEN(" &
            "MW_ID bigint  NOT NULL PRIMARY KEY," &
            "MW_SCH_ID bigint NULL," &
            "MW_LEH_ID bigint NULL," &
            "MW_BU_INDI_ID varchar(10) NULL," &
            "MW_STATUS int NULL," &
            "MW_DAT_ANLAGE varchar(10) NULL," &
            "MW_DAT_BEARBEITET varchar(10) NULL," &
            "MW_BEMERKUNG varchar(255) NULL);"
        _ExecQuery.ExecQuery(sSQL, 0)

    End Sub
    ''' <summary>
    ''' The key is AUTOINCREMENT, and MW_SCH_ID, MW_LEH_ID and MW_BU_INDI_ID are all varchar(25).
    ''' The other schemas use bigint for the first two and varchar(10) for the third.
    ''' </summary>
    Private Sub CreateTable_StandaloneBU_Mahnwesen()
        Dim sSQL As String
        _ExecQuery.ExecQuerySilent("Drop table BU_MAHNWESEN;", 0)

        sSQL = "CREATE TABLE BU_MAHNWESEN(" &
            "MW_ID   AUTOINCREMENT NOT NULL PRIMARY KEY," &
            "MW_SCH_ID varchar(25) NULL," &
            "MW_LEH_ID varchar(25) NULL," &
            "MW_BU_INDI_ID varchar(25) NULL," &
            "MW_STATUS int NULL," &
            "MW_DAT_ANLAGE date NULL," &
            "MW_DAT_BEARBEITET date NULL," &
            "MW_BEMERKUNG varchar(255) NULL);"
        _ExecQuery.ExecQuery(sSQL, 0)
    End Sub
#End Region
#Region "Schueler"
    ''' <summary>
    ''' Adds the IdOld varchar(10) column to schueler. CheckExistsSchuelerIdOld probes the same
    ''' column, so callers can test for it before adding.
    ''' </summary>
    Public Sub CreateDBColumnSchuelerIdOld()
        _ExecQuery.ExecQuerySilent("Alter Table schueler add Column IdOld varchar(10) Null", 0)
    End Sub

#End Region

#Region "Mobil"
    ''' <summary>
    ''' For Atlantis the branch is empty: no BU_MOBIL table is created and no error is reported.
    ''' </summary>
    Public Sub CreateDBTablesBu_Mobil()

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateTable_SVPBU_Mobil()
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            CreateTable_StandaloneBU_Mobil()
        Else
            EM.ErrorHandling(New Exception, "CreateDBTablesBu_Mahnwesen noch nichts implementiert")
        End If
    End Sub
    ''' <summary>
    ''' Version and Eingecheckt are bigint here and int in the Access table. As in the other
    ''' PostgreSQL tables, ID has no default and a sequence named after the table is created after
    ''' it.
    ''' </summary>
    Private Sub CreateTable_SVPBU_Mobil()
            _ExecQuery.ExecQuerySilent("Drop table BU_MOBIL;", 0)
            _ExecQuery.ExecQuerySilent("  drop sequence IDBU_MOBIL_seq;", 0)

        _ExecQuery.ExecQuery("CREATE TABLE BU_MOBIL(" &
            "ID bigint  NOT NULL PRIMARY KEY," &
            "Benutzer varchar(50) NULL," &
            "Datum date NULL," &
            "Version bigint NULL," &
            "Eingecheckt bigint NULL," &
            "Beschreibung varchar(250) NULL);", 0)
        _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_MOBIL_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)
    End Sub
    Private Sub CreateTable_StandaloneBU_Mobil()
        _ExecQuery.ExecQuerySilent("Drop table BU_MOBIL;", 0)

        _ExecQuery.ExecQuery("CREATE TABLE BU_MOBIL(" &
            "ID   AUTOINCREMENT NOT NULL PRIMARY KEY," &
            "Benutzer varchar(50) NULL," &
            "Datum date NULL," &
            "Version int NULL," &
            "Eingecheckt int NULL," &
            "Beschreibung varchar(250) NULL);", 0)
    End Sub
#End Region
#Region "Lernmittel-Orte"
    ''' <summary>
    ''' For Atlantis this reaches CreateTable_AtlantisBU_Orte, which only reports an error, so only
    ''' the other hosts get location tables.
    ''' </summary>
    Private Sub CreateDBTablesBu_Orte()
        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateTable_SVPBU_Orte()
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            CreateTable_AtlantisBU_Orte()
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
            CreateTable_StandaloneBU_Orte()
        Else
            EM.ErrorHandling(New Exception, "CreateDBTablesBu_Orte noch nichts implementiert")
        End If
    End Sub

    ''' <summary>
    ''' First adds ORT_ID to Bu_besta and then rebuilds BU_ORTE_ART and BU_ORTE together with one
    ''' sequence each.
    ''' </summary>
    Private Sub CreateTable_SVPBU_Orte()

        _ExecQuery.ExecQuerySilent("Alter Table Bu_besta add column ORT_ID bigint NULL", 0)
        ' BU_ORTE references BU_ORTE_ART, so BU_ORTE is dropped first. In the reverse order
        ' PostgreSQL refuses to drop BU_ORTE_ART while the foreign key still points at it.
        _ExecQuery.ExecQuerySilent("Drop table BU_ORTE;", 0)
        _ExecQuery.ExecQuerySilent("Drop table BU_ORTE_ART;", 0)
        _ExecQuery.ExecQuerySilent("  drop sequence IDBU_ORTE_seq;", 0)
        _ExecQuery.ExecQuerySilent("  drop sequence IDBU_ORTE_ART_seq;", 0)

        ' BU_ORTE_ART is created before BU_ORTE because the REFERENCES clause on OR_ART needs its
        ' target table to exist.
        _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE_ART(" &
            "ID    int NOT NULL PRIMARY KEY," &
            "OA_BEZEICHNUNG varchar(255) NOT NULL   " &
            ");", 0)

        ' OR_ART is nullable, so a location may have no type. Any non-null value must match an
        ' existing BU_ORTE_ART.ID.
        _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE(" &
             "OR_ID int  NOT NULL PRIMARY KEY," &
            " OR_BEZEICHNUNG varchar(255) NULL," &
            "OR_SORT int NULL  ," &
            "OR_BEMERKUNG varchar(255) NULL," &
            "OR_BARCODE varchar(10) NULL," &
            "OR_IMAGE varchar(255) NULL," &
             "OR_ART int  REFERENCES BU_ORTE_ART(ID) NULL);", 0)
        _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_ORTE_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)
        _ExecQuery.ExecQuery("CREATE SEQUENCE IDBU_ORTE_ART_seq INCREMENT BY 1 MINVALUE 0 NO MAXVALUE START WITH 1; ", 0)

    End Sub
    Private Sub CreateTable_AtlantisBU_Orte()

        EM.ErrorHandling(New Exception, "CreateDBTablesBu_Orte Atlantis noch nichts implementiert")
    End Sub
    ''' <summary>
    ''' Uses the same drop and create order for the same foreign key. Here BU_ORTE_ART also carries
    ''' an OR_IMAGE column that the PostgreSQL schema lacks.
    ''' </summary>
    Private Sub CreateTable_StandaloneBU_Orte()

        _ExecQuery.ExecQuerySilent("Drop table BU_ORTE;", 0)
        _ExecQuery.ExecQuerySilent("Drop table BU_ORTE_ART;", 0)

        _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE_ART(" &
            "ID   AUTOINCREMENT NOT NULL PRIMARY KEY," &
            "OA_BEZEICHNUNG varchar(255) NOT NULL," &
            "OR_IMAGE varchar(255) NULL    " &
            ");", 0)

        _ExecQuery.ExecQuery("CREATE TABLE BU_ORTE(" &
            "OR_ID   AUTOINCREMENT NOT NULL PRIMARY KEY," &
            "OR_BEZEICHNUNG varchar(255) NULL  ," &
            "OR_BEMERKUNG varchar(255)  NULL," &
            "OR_SORT int NULL ," &
            "OR_BARCODE varchar(10) NULL ," &
            "OR_IMAGE varchar(255) NULL ," &
            "OR_ART int NULL REFERENCES BU_ORTE_ART(ID) " &
            ");", 0)
    End Sub

    ''' <summary>
    ''' Seeds seven location types by name, one InsertBU_ORTE_ART call each. BU_ORTE_ART must
    ''' already exist when this runs.
    ''' </summary>
    Private Sub CreateDataEntriesBU_ORTE()
        InsertBU_ORTE_ART("Zimmer")
        InsertBU_ORTE_ART("Schrank")
        InsertBU_ORTE_ART("Regal")
        InsertBU_ORTE_ART("Keller")
        InsertBU_ORTE_ART("Dachboden")
        InsertBU_ORTE_ART("Schreibtisch")
        InsertBU_ORTE_ART("Kühlschrank")

    End Sub
#End Region

#Region "Lizenzverwaltung von der Serviceschnittstelle"
    ''' <summary>
    ''' The SPlan and Standalone branch is empty, so those hosts get no est_lizenzen table and no
    ''' error.
    ''' </summary>
    Public Sub CreateDBTablesest_lizenzen()

        If m_HostAnwendung = helper.HostProgramm.SVP Or m_HostAnwendung = helper.HostProgramm.ASV Then
            CreateTable_SVPASVEstLizenzen()
        ElseIf m_HostAnwendung = helper.HostProgramm.Atlantis Then
            CreateTable_AtlantisEstLizenzen()
        ElseIf m_HostAnwendung = helper.HostProgramm.SPlan Or m_HostAnwendung = helper.HostProgramm.Standalone Then
        Else
            EM.ErrorHandling(New Exception, "CreateDBTablesestlizenzen noch nichts implementiert")
        End If
    End Sub
    ''' <summary>
    ''' Creates three nullable varchar(255) columns with no key. The Atlantis DDL below is identical
    ''' to this one.
    ''' </summary>
    Private Sub CreateTable_SVPASVEstLizenzen()
        Dim SQL As String
        _ExecQuery.ExecQuerySilent("Drop table est_lizenzen;", 0)
        SQL = "CREATE TABLE est_lizenzen(" &
            " email varchar(255) NULL," &
            " programm varchar(255) NULL," &
            " lizenzschluessel varchar(255) NULL" &
            ")"
        _ExecQuery.ExecQuery(SQL, 0)
    End Sub
    Private Sub CreateTable_AtlantisEstLizenzen()
        Dim SQL As String
        _ExecQuery.ExecQuerySilent("Drop table est_lizenzen;", 0)
        SQL = "CREATE TABLE est_lizenzen(" &
            " email varchar(255) NULL," &
            " programm varchar(255) NULL," &
            " lizenzschluessel varchar(255) NULL" &
            ")"
        _ExecQuery.ExecQuery(SQL, 0)
    End Sub
#End Region
#Region "CheckExists"

    ''' <summary>
    ''' Probes for the column by selecting it. The Boolean from ExecQuerySilent is returned
    ''' unchanged as the answer to whether bu_besta has InventurJN.
    ''' </summary>
    Public Function CheckExistsColumn_Inventur() As Boolean
        If _ExecQuery.ExecQuerySilent(" select InventurJN from bu_besta", 0) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same probe pattern: a successful count over PI_ID is taken to mean bu_pictures exists.
    ''' </summary>
    Public Function CheckExistsDT_Bu_Pictures() As Boolean
        If _ExecQuery.ExecQuerySilent(" select count(PI_ID) from bu_pictures", 0) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Probes DL_VERSION rather than only the table, so it answers whether
    ''' CreateDT_Bu_DrucklistenMissingColumns has run. A successful count query returns exactly one
    ''' row, which is why Rows.Count &gt; 0 signals success. Any exception, including reading Rows
    ''' of a Nothing result, yields False.
    ''' </summary>
    Public Function CheckExistsDT_Bu_Drucklisten() As Boolean
        Try
            Dim dt As DataTable
            dt = _ExecQuery.ExecQueryDTAdapterSilent(" select count(dl_version) from bu_Drucklisten", 0)
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Tells whether BU_DRUCKLISTEN holds any rows. An unaliased count column is named "count" in
    ''' PostgreSQL, which is also used here for Atlantis, and Expr1000 in Access. For example, 0
    ''' rows gives False and 3 rows gives True. A Nothing result or any exception gives True, so in
    ''' both cases callers act as if the table already holds rows.
    ''' </summary>
    Public Function CheckDT_Bu_DrucklistenInit() As Boolean
        Try
            Dim dt As DataTable
            dt = _ExecQuery.ExecQueryDTAdapterSilent(" select count(DL_ID) from bu_Drucklisten", 0)
            If Not dt Is Nothing Then
                If m_HostAnwendung = helper.HostProgramm.SVP Or
                m_HostAnwendung = helper.HostProgramm.Atlantis Or
                m_HostAnwendung = helper.HostProgramm.ASV Then
                    If CInt(dt.Rows(0).Item("count")) = 0 Then
                        Return False
                    Else
                        Return True
                    End If
                ElseIf m_HostAnwendung = helper.HostProgramm.Standalone Or
                m_HostAnwendung = helper.HostProgramm.SPlan Then
                    If CInt(dt.Rows(0).Item("expr1000")) = 0 Then
                        Return False

                    Else
                        Return True
                    End If
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
        ' Reached only when the host is in neither group above.
        Return False
    End Function
    ''' <summary>
    ''' Same probe over MW_ID. An exception is logged silently through EM and counts as the table
    ''' being absent.
    ''' </summary>
    Public Function CheckExistsDT_BU_Mahnwesen() As Boolean
        Try
            If _ExecQuery.ExecQuerySilent(" select count(MW_ID) from bu_mahnwesen", 0) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "CheckExistsDT_BU_Mahnwesen:")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Probes the IdOld column that CreateDBColumnSchuelerIdOld adds. An exception is logged
    ''' silently and yields False.
    ''' </summary>
    Public Function CheckExistsSchuelerIdOld() As Boolean
        Try
            If _ExecQuery.ExecQuerySilent(" select IdOld from schueler", 0) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            EM.ErrorHandlingSilent(ex, "select IdOld from schueler")
            Return False
        End Try
    End Function

#End Region

End Class
