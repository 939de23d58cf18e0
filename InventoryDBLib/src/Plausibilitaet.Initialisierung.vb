Option Explicit On

Imports Entities
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports combit.ListLabel28
Imports InventoryBibliothek
imports Microsoft.Win32
Imports Npgsql
Imports NpgsqlTypes
Partial Public Class Plausibilitaet

    Public m_SetProgressBarValue As Action
    Public m_SetProgressBarMaxValue As Action(Of Double)
    ''' <summary>
    ''' "01.01.9999" reads as 1 January 9999 whether the current culture puts the day or the month
    ''' first, because both parts are 1; the same holds for the value on the next line.
    ''' </summary>
    Public m_DateInitValue As DateTime = DateTime.Parse("01.01.9999")
    Public m_RueckgabedatumIdealDate As DateTime = DateTime.Parse("01.01.9999")
    Public m_dtSVN_SD_Unterrichtsfach As DataTable
    Public m_dtSVP_Werteliste33 As DataTable
    Public m_dtSVP_Werteliste26 As DataTable

#Region "Controlvariablen"

    Public Property cnnStrgDB_ODBC As String = "uid=postgres;dsn=Inventory;pwd=YOUR_DB_PASSWORD"
    Public cnnStrgDB As String = ""

#End Region

#Region "Properties"

    ''' <summary>
    ''' Holds the bu_indi data as a DataSet, while the bu_besta data below sits in a single
    ''' DataTable.
    ''' </summary>
    Public m_dsBU_INDI As DataSet
    Public Property m_dsBU_BESTA As DataTable


    Public m_AllUser As String
    ''' <summary>
    ''' Stays empty unless the constructor receives a configuration; it then holds the schema name
    ''' plus a dot, for use as a table prefix.
    ''' </summary>
    Public schemaASV As String = ""

    Private flagPrintQueryLog As Boolean = True

#End Region

#Region "DBfields"

    Public PfadBilderSchueler As String = ""

    Public PfadBilderLernmittel As String = ""
    Private _HostAnwendung As helper.HostProgramm

#End Region

    ''' <summary>
    ''' Every query method branches on this value to choose its SQL dialect and parameter style, and
    ''' InitDBManager uses it to choose which adapter to build.
    ''' </summary>
    Public Property m_HostAnwendung As helper.HostProgramm
        Get
            Return Me._HostAnwendung
        End Get
        Set(ByVal value As helper.HostProgramm)
            Me._HostAnwendung = value
        End Set
    End Property

    Private _MultiServerAtlantis As Boolean

    Public Property m_MultiServerAtlantis As Boolean
        Get
            Return Me._MultiServerAtlantis
        End Get
        Set(ByVal value As Boolean)
            Me._MultiServerAtlantis = value
        End Set
    End Property

#Region "Controlvariablen"
    '--------------Iventory================
    Private m_defaultRueckdate As String = "01.01.2030"

    'MS Beschriftung
    Public m_MSM1 As String = "#1*"
    Public m_MSM2 As String = "#2*"
    Public m_MSM3 As String = "#3*"
    Public m_MSM4 As String = "#4*"

    Public m_MSMaktiv1 As Boolean = True
    Public m_MSMaktiv2 As Boolean = True
    Public m_MSMaktiv3 As Boolean = True
    Public m_MSMaktiv4 As Boolean = False

#End Region


#Region "Laden der BU_Tabellen"

    Public m_DListe1 As String = ""
    Public m_DListe2 As String = ""
    Public m_DListe3 As String = ""
    Public m_DListe4 As String = ""
    Public m_DListe5 As String = ""
    Public m_DListe6 As String = ""
    Public m_DListe7 As String = ""
    Public m_DListe8 As String = ""
    Public m_DListe9 As String = ""
    Public m_DListe10 As String = ""
    Public m_DListe11 As String = ""

#End Region


#Region "DBVariablen"

    Public m_PfadSoundOK1 As String = ""
    Public m_PfadSoundOK2 As String = ""
    Public m_PfadSoundOK3 As String = ""
    Public m_PfadSoundOK4 As String = ""

    Public m_PfadSoundErr1 As String = ""
    Public m_PfadSoundErr2 As String = ""
    Public m_PfadSoundErr3 As String = ""
    Public m_PfadSoundErr4 As String = ""

#End Region
    Private m_Schulnamex As String

    Public Property m_Schulname As String
        Get
            Return Me.m_Schulnamex
        End Get
        Set(ByVal value As String)
            Me.m_Schulnamex = value
        End Set
    End Property

#Region "Mailserver"


    Public m_SchStr As String = ""
    Public m_Schplz As String = ""
    Public m_SchOrt As String = ""
    Public m_Schfax As String = ""
    Public m_Schtel As String = ""
    Public m_SchMail As String = ""

    Public m_USERAppPath As String = ""

    Private _m_AppInstallPath As String ' Pfad in dem die mit Setup installierten Programmmdateien liegen

    Public Property m_AppInstallPath As String
        Get
            Return Me._m_AppInstallPath
        End Get
        Set(ByVal value As String)
            Me._m_AppInstallPath = value
        End Set
    End Property

#End Region

#Region "Druck Funktionen"


    Public ASVInventoryDBName As String

#End Region


#Region "Access"

#End Region


#Region "Initialisierung"

    Public _optionen As OptionenObj

    Private _LLPrintManager As APT_LLPrintExec

    Private _EM As ErrorManager

    Public Property EM As ErrorManager
        Get
            Return Me._EM
        End Get
        Set(ByVal value As ErrorManager)
            Me._EM = value
        End Set
    End Property

    ''' <summary>
    ''' Every query method sends its SQL through this adapter. The constructor sets it from its
    ''' argument, and InitDBManager replaces it.
    ''' </summary>
    Public Property _ExecQuery As IExecQuery

    Private _CreateSystemFolders As Boolean

    Private m_conInventoryDBPath As String

    ''' <summary>
    ''' Sets up shared state in a fixed order: error handler, configuration values, progress
    ''' callbacks, paths, and then the host type taken from the adapter's class. Because of this
    ''' order, InitDBManager can rely on m_HostAnwendung, m_AllUser and m_conInventoryDBPath being
    ''' set when it runs after construction.
    ''' </summary>
    Public Sub New(ByVal optio As OptionenObj, ByVal EM As ErrorManager, ByVal m_AllUser As String,
          ByVal DataAdapt As IExecQuery,
          ByVal u_USERAppPath As String, ByVal u_AppInstallPath As String, ByVal CreateSystemFolders As Boolean,
          SetProgressBarValue As Action,
          SetProgressBarMaxValue As Action(Of Double),
          Optional cDB As InventoryBibliothek.ConfigurationDatabase = Nothing
          )

        ' Falls back to a fresh ErrorManager, so the later EM calls, including the one for a
        ' missing cDB, never act on Nothing.
        Me._EM = If(EM, New ErrorManager(False, "", ""))
        Me._optionen = optio
        ' Without a configuration the problem is only reported, and construction carries on.
        ' schemaASV stays empty, and the database name and network path stay Nothing, so the SPlan
        ' path in InitDBManager then yields just "\Inventory.mdb".
        If cDB Is Nothing Then
            Me.EM.ErrorHandlingSilent(New Exception(), "new Plausi :cDB is nothing #tregdf")
        Else
            ' For example, a schema of "asv" gives the prefix "asv.".
            schemaASV = cDB.Schema & "."
            Me.ASVInventoryDBName = cDB.conASVInventoryDBName
            Me.m_conInventoryDBPath = cDB.Netzwerkpfad
        End If
        Me.m_SetProgressBarMaxValue = SetProgressBarMaxValue
        Me.m_SetProgressBarValue = SetProgressBarValue

        Me._CreateSystemFolders = CreateSystemFolders
        Me.m_AppInstallPath = u_AppInstallPath
        Me.m_USERAppPath = u_USERAppPath
        Me.m_AllUser = m_AllUser
        Me._ExecQuery = DataAdapt
        ' The host is chosen by comparing the adapter's full type name as a string. A renamed or
        ' moved adapter class therefore no longer matches and ends in the NotImplementedException
        ' below. Any adapter type not listed here also throws, which stops construction.
        If DataAdapt IsNot Nothing Then
            If DataAdapt.GetType.ToString = "InventoryDBLib.DataAdapterAccess" Then
                m_HostAnwendung = helper.HostProgramm.Standalone
            ElseIf DataAdapt.GetType.ToString = "InventoryDBLib.DataAdapterSVP" Then
                m_HostAnwendung = helper.HostProgramm.SVP
            ElseIf DataAdapt.GetType.ToString = "InventoryDBLib.DataAdapterASV" Then
                m_HostAnwendung = helper.HostProgramm.ASV
            ElseIf DataAdapt.GetType.ToString = "InventoryDBLib.DataAdapterSchild" Then
                m_HostAnwendung = helper.HostProgramm.Schild
            Else
                Throw New NotImplementedException("Datenbank wurde nicht erkannt!")
            End If
        Else
            ' With no adapter at all, the host becomes Standalone, and no query can run until
            ' InitDBManager has built the Access adapter.
            m_HostAnwendung = helper.HostProgramm.Standalone
        End If
    End Sub

    ''' <summary>
    ''' Replaces _ExecQuery with a new adapter for the current host. Only the SVP and ASV branches
    ''' take a passed-in constr into account, and only when it is not empty; every other branch
    ''' overwrites it.
    ''' </summary>
    Public Sub InitDBManager(Optional constr As String = "")
        Select Case m_HostAnwendung
            Case helper.HostProgramm.Atlantis
                ' The host and password are decrypted from Settings with their own keys, while the
                ' user name is used as stored.
                constr = "ODBC;Driver=Sybase SQL Anywhere 9.0;DSN=" & helper.secHandleKompatibilityDecrypt(Settings.conHost, "conHost") & ";UID=" & Settings.conUser & ";PWD=" & helper.secHandleKompatibilityDecrypt(Settings.conPW, "conPW") & ";DatabaseFile=N:\Datenbank\mydb.db;EngineName=DBSRV;AutoStop=YES;Integrated=No;CommLinks=TCPIP{};"
                _ExecQuery = New DataAdapterAtlantis(constr, EM)
            Case helper.HostProgramm.SVP
                ' An empty constr is built from Settings. Host, password and database name pass
                ' through the decryption helper, while user and port are inserted unchanged.
                If constr = "" Then
                    constr = "User ID=" & Settings.conUser & ";Password=" & helper.secHandleKompatibilityDecrypt(Settings.conPW, "conPW") &
                ";Host=" & helper.secHandleKompatibilityDecrypt(Settings.conHost, "conHost") & ";Port=" & Settings.conPort & ";Database=" & helper.secHandleKompatibilityDecrypt(Settings.conDB, "conDB") & ";Pooling=true;"
                End If
                _ExecQuery = New DataAdapterSVP(constr, EM)
            Case helper.HostProgramm.ASV
                If constr = "" Then
                    constr = "User ID=" & Settings.conUser & ";Password=" & helper.secHandleKompatibilityDecrypt(Settings.conPW, "conPW") &
                ";Host=" & helper.secHandleKompatibilityDecrypt(Settings.conHost, "conHost") & ";Port=" & Settings.conPort & ";Database=" & helper.secHandleKompatibilityDecrypt(Settings.conDB, "conDB") & ";Pooling=true;"
                End If
                ' ASV is served by the same adapter class as SVP, which is why the query methods
                ' treat these two hosts the same way.
                _ExecQuery = New DataAdapterSVP(constr, EM)
            Case helper.HostProgramm.Standalone
                ' The database file lies directly in the m_AllUser folder; for example, "C:\Data"
                ' gives "C:\Data\Inventory.mdb".
                constr = "Provider=MSDataShape;Data Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=YOUR_MDB_PASSWORD;Data Source=" & m_AllUser & "\Inventory.mdb;"
                _ExecQuery = New DataAdapterAccess(constr, EM)
            Case helper.HostProgramm.SPlan
                ' Uses the network path from the configuration instead of m_AllUser.
                constr = "Provider=MSDataShape;Data Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=YOUR_MDB_PASSWORD;Data Source=" & m_conInventoryDBPath & "\Inventory.mdb;"
                _ExecQuery = New DataAdapterAccess(constr, EM)
            ' These hosts have no adapter and throw as soon as this method is called.
            Case helper.HostProgramm.Schulkartei
                Throw New NotImplementedException("Schulkartei auf NPGSQL")
            Case helper.HostProgramm.Magellan
                Throw New NotImplementedException("Magellan auf NPGSQL")
            ' Schild also reaches this branch, even though the constructor can select it, so
            ' calling InitDBManager for a Schild host throws.
            Case Else
                Throw New NotImplementedException("not initialized ?")
        End Select

    End Sub

#End Region

#Region "Drucken mit List & Label"

    ''' <summary>
    ''' Sorgt daür das der PrintManager angeboren wird
    ''' </summary>
    ''' <remarks>see also LLPrintManager</remarks>
    Public Function GetPrintManager() As APT_LLPrintExec
        ' Goes through the property getter, so the first call creates the print manager.
        Return LLPrintManager
    End Function

    ''' <remarks>GetPrintManager</remarks>
    Public Property LLPrintManager As APT_LLPrintExec
        Get

            ' Created lazily on first access from this instance, the install path and the folder
            ' flag. m_AppInstallPath must therefore already be set, which the constructor does.
            If _LLPrintManager Is Nothing Then
                Me._LLPrintManager = New APT_LLPrintExec(Me, Me.m_AppInstallPath, Me._CreateSystemFolders)
            End If

            Return _LLPrintManager
        End Get
        Set(ByVal value As APT_LLPrintExec)
            ' Setting Nothing makes the next read build a new instance.
            _LLPrintManager = value
        End Set
    End Property

#End Region
End Class
