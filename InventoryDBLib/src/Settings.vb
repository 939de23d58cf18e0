' Holds application-wide defaults as module properties that any code can read or overwrite. These
' cover the connection host, user, password, database and port strings, a per-user application
' data folder taken from Windows Forms when the module initialises, and assorted flags and paths.
Imports System.Windows.Forms

Public Module Settings
    Public Property PrinterOrDesigner As Boolean = False

    Private m_USERAppPath As String = System.Windows.Forms.Application.UserAppDataPath
    Public Property USERAppPath As String
        Get
            Return m_USERAppPath
        End Get
        Set(value As String)
            m_USERAppPath = value
        End Set
    End Property


    Public Property SettingMWTageRDatZukunft As Integer = 365


    Public Property SettingPrintProtInfo As Boolean = True

    Public Property conHost As String = "localhost"
    Public Property conUser As String = "postgres"
    Public Property conPW As String = "<db-password>"
    Public Property conDB As String = "svpbw10db"
    Public Property conPort As String = "5432"

    Public Property ApplicationStartupPath As String = ""
    Public Property conMultiserver As Boolean = False
    Public Property SettingMWpasswort As String = "<mw-password>"

    Public Property conInventoryDBPath As String = ""

End Module
