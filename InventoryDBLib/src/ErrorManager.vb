' Writes error and info messages to text log files, raises a status-text event and, except in the
' silent variants, shows a message box. Each public handler routes to InfoProtokoll, which writes
' only when the info setting is on, and to FehlerProtokoll, which writes on each call. Log names
' are either fixed or carry a daily date suffix. SendFileToBriririo gathers the protocol folder
' into one errorlog.log in the all-users folder, deletes the files it read, and then calls the
' external senderror.
Imports System.IO
Imports System
Imports System.Windows.Forms
Public Class ErrorManager
    ''' <summary>
    ''' External parameterless routine from invupd.dll; this class calls it only from
    ''' SendFileToBriririo, after log files were gathered.
    ''' </summary>
    Private Declare Sub senderror Lib "\invupd.dll" ()

    Public Delegate Sub delSetStatusText(ByVal statusText As String)
    Public Event EVESetStatusText As delSetStatusText
    Private _SettingPrintProtInfo As Boolean
    Private _folderProtokolle As String
    Private _folderAllUsers As String
    Private _suppressDateinFilename As Boolean = False
    Public Sub New(ByVal u_SettingPrintProtInfo As Boolean, ByVal u_folderProtokolle As String, ByVal u_folderAllUsers As String)
        ' With no folder given, logs go next to the executable and the date suffix is dropped, so
        ' ProtokollInfo.txt and ProtokollFehler.txt keep growing across days.
        If u_folderProtokolle = String.Empty Then
            _folderProtokolle = Application.StartupPath
            _suppressDateinFilename = True
        Else
            _folderProtokolle = u_folderProtokolle
        End If
        _SettingPrintProtInfo = u_SettingPrintProtInfo
        _folderAllUsers = u_folderAllUsers
    End Sub
    Public Sub ErrorHandling(ByVal ex As System.Exception, Optional ByVal msg As String = "")
        ' Logs first, then raises the status event, then blocks on a message box that shows only
        ' ex.Message, not msg.
        FehlerProtokoll(ex, msg)
        RaiseEvent EVESetStatusText(msg)
        MessageBox.Show(ex.Message)
    End Sub
    Public Sub ErrorHandlingSilent(ByVal ex As System.Exception, Optional ByVal errorMessage As String = "")
        RaiseEvent EVESetStatusText(errorMessage)
        FehlerProtokoll(ex, errorMessage)
    End Sub
    Public Sub InfoHandling(ByVal infoMessage As String)
        InfoProtokoll(infoMessage)
        MessageBox.Show(infoMessage)
    End Sub
    Public Sub InfoHandling(ByVal infoMessage As String, ByVal ex As Exception)
        InfoProtokoll(infoMessage)
        FehlerProtokoll(ex, infoMessage)
        MessageBox.Show(infoMessage)
    End Sub
    Public Sub InfoHandlingSilent(ByVal infoMessage As String)
        RaiseEvent EVESetStatusText(infoMessage)
        InfoProtokoll(infoMessage)
    End Sub
    ''' <summary>
    ''' Interaction: If an action needs a result e.g. Ok or Cancel this method is appropriate
    ''' </summary>
    ''' <returns>System.Windows.Forms.DialogResult</returns>
    Public Function ErrorHandlingInteraction(ByVal text As String, ByVal header As String, ByVal messageBoxButtons As System.Windows.Forms.MessageBoxButtons, ByVal messageBoxIcon As System.Windows.Forms.MessageBoxIcon) As System.Windows.Forms.DialogResult
        Dim _dr As DialogResult
        _dr = MessageBox.Show(text, header, messageBoxButtons, messageBoxIcon)
        ' Any result other than OK is logged as Cancel, so with YesNo buttons a click on Yes is
        ' written as ":: Cancel"; the caller still receives the real DialogResult.
        If _dr = DialogResult.OK Then
            InfoHandlingSilent(text & " :: OK")
            Return _dr
        Else
            InfoHandlingSilent(text & " :: Cancel")
            Return _dr
        End If
    End Function
    ''' <summary>
    ''' Interaction: If an action needs a result e.g. Ok or Cancel this method is appropriate
    ''' </summary>
    ''' <returns>System.Windows.Forms.DialogResult</returns>
    Public Function ErrorHandlingInteraction(ByVal text As String, ByVal header As String, ByVal messageBoxButtons As System.Windows.Forms.MessageBoxButtons) As System.Windows.Forms.DialogResult
        Dim _dr As DialogResult
        _dr = MessageBox.Show(text, header, messageBoxButtons)
        If _dr = DialogResult.OK Then
            InfoHandlingSilent(text & " :: OK")
            Return _dr
        Else
            InfoHandlingSilent(text & " :: Cancel")
            Return _dr
        End If
    End Function

    Private Sub InfoProtokoll(ByVal msg As String)
        If _folderProtokolle <> Nothing AndAlso _SettingPrintProtInfo Then
            Try
                Dim _fname As String
                _fname = _folderProtokolle & "\ProtokollInfo"
                If _suppressDateinFilename Then
                    _fname &= ".txt"
                Else
                    ' Slashes in the short date become dashes so the date cannot act as a path
                    ' separator; other separators, such as dots, stay as they are.
                    _fname = _fname & Now.ToShortDateString.Replace("/", "-") & ".txt"
                End If
                ' AppendText creates the file if it does not exist yet.
                Dim sw As StreamWriter = File.AppendText(_fname)
                msg = Now & ": " & msg
                sw.WriteLine(msg)
                sw.Close()
            Catch
            End Try
        End If
    End Sub
    Private Sub FehlerProtokoll(ByVal ex As System.Exception, Optional ByVal msg As String = "")
        Try
            Dim _fname As String
            _fname = _folderProtokolle & "\ProtokollFehler"
            If _suppressDateinFilename Then
                _fname &= ".txt"
            Else
                _fname = _fname & Now.ToShortDateString.Replace("/", "-") & ".txt"
            End If

            Dim sw As StreamWriter = File.AppendText(_fname)
            msg = Now & ": " & msg
            sw.WriteLine(msg)
            ' Frame 2 skips FehlerProtokoll and the public handler. For example, when
            ' DataAdapterSVP.ExecQueryDTAdapter calls ErrorHandling, frame 0 is FehlerProtokoll,
            ' frame 1 is ErrorHandling and frame 2 is ExecQueryDTAdapter, and that name is logged.
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackFrame(2)
            Dim fulltruncated As String = st.GetMethod.DeclaringType.FullName & "." & st.GetMethod.Name
            sw.WriteLine(fulltruncated)

            ' The stack trace is taken from the outermost exception, while the loop below reduces
            ' the logged message to the innermost one.
            sw.WriteLine(ex.StackTrace)
            While Not ex.InnerException Is Nothing
                ex = ex.InnerException
            End While

            Dim emsg As String = ex.Message
            sw.WriteLine(emsg)
            sw.WriteLine("------------")
            sw.Close()
        Catch ex1 As Exception
        End Try
    End Sub
    Public Sub SendFileToBriririo()
        Try
            Try
                ' Removing the previous collection makes the AppendText below start an empty
                ' errorlog.log.
                File.Delete(_folderAllUsers & "\errorlog.log")
            Catch ex As Exception
            End Try
            Dim hatdaten As Boolean = False
            ' Every file in the protocol folder is taken, not only the Protokoll logs.
            Dim filePaths As String() = Directory.GetFiles(_folderProtokolle)
            Dim sw As StreamWriter = File.AppendText(_folderAllUsers & "\errorlog.log")
            For Each filePath As String In filePaths
                Try
                    sw.WriteLine(File.ReadAllText(filePath))
                Catch ex As Exception
                    ' A file that cannot be read is skipped and kept, and it does not count toward
                    ' hatdaten.
                    Continue For
                End Try
                hatdaten = True
                Try
                    File.Delete(filePath)
                Catch ex As Exception
                End Try
            Next
            sw.Close()
            ' errorlog.log was just created by AppendText, so in practice hatdaten alone decides
            ' whether senderror runs.
            If File.Exists(_folderAllUsers & "\errorlog.log") And hatdaten Then senderror()
        Catch ex As Exception
        End Try
    End Sub
End Class
