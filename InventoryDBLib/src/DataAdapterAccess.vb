' Runs SQL text against a database through OLE DB, keeping one shared command whose connection is
' opened on first need and reused across calls. The query methods first make sure the command
' exists and its connection is open, calling TurboOpen_Standalone to build a new command on a
' freshly opened connection. They then set the query text and either fill a DataTable or execute a
' non-query. ExecQuerySilent instead opens its own short-lived connection. Transactions hang on
' the shared command, so TransactionBegin must run while a connection is open and before Commit or
' RollBack, and ConnectionClose discards the command together with its connection.
Imports System.Data.OleDb
Imports Entities
Imports Npgsql
Public Class DataAdapterAccess
    Implements IExecQuery

    ''' <summary>
    ''' Shared command reused by ExecQuery, the DataTable queries and the transaction methods. It is
    ''' set to Nothing after ConnectionClose or a failed ExecQuery, so the next call opens a new
    ''' connection.
    ''' </summary>
    Private Turbocmd_Standalone As OleDbCommand

    Public Property ConnectionString As String Implements IExecQuery.ConnectionString
        Get
            Return _connectionString
        End Get
        Set(ByVal Value As String)
            _connectionString = Value
        End Set
    End Property

    Enum TransactionStatus
        started
        finished
        rollback
        notransaction
    End Enum

    Private _StatusTransaction As TransactionStatus = TransactionStatus.notransaction

    ''' <summary>
    ''' When True, ExecQuerySilent passes each query text to the error manager's silent info log.
    ''' </summary>
    Private flagPrintQueryLog As Boolean = True
    Private _connectionString As String
    Private _EM As ErrorManager

    Public Sub New(ConnectionString As String, EM As ErrorManager)
        _connectionString = ConnectionString
        _EM = EM
    End Sub

    ''' <summary>
    ''' Works like TurboOpen_Standalone but reports a failure through ErrorHandlingSilent instead of
    ''' throwing. Because the command is assigned before the open, a failed open leaves the field
    ''' holding a new command whose Connection is still Nothing.
    ''' </summary>
    Public Sub TurboOpen_Standalone_Silent()
        Try
            Turbocmd_Standalone = New OleDbCommand
            Turbocmd_Standalone.Connection = Get_DBCONNECTION_Standalone()
        Catch ex As Exception
            _EM.ErrorHandlingSilent(ex, "TurboOpen_Standalone_Silent." & ex.Message)
        End Try
    End Sub

    Public Function ExecQueryDTAdapter(query As String, para As IList(Of NpgsqlParameter), Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        Return (Nothing)
    End Function
    ''' <summary>
    ''' Creates and opens a new connection on every call, and an open failure propagates as an
    ''' exception. The caller owns the result, which here means attaching it to the shared command.
    ''' </summary>
    Private Function Get_DBCONNECTION_Standalone() As OleDbConnection

        Dim localDBCon As New OleDbConnection With {
            .ConnectionString = _connectionString
        }
        localDBCon.Open()
        Return localDBCon
    End Function

    ''' <summary>
    ''' Replaces the shared command, so any CommandText, parameters or transaction set on the
    ''' previous one no longer apply to later calls.
    ''' </summary>
    Public Sub TurboOpen_Standalone()
        Turbocmd_Standalone = New OleDbCommand
        Turbocmd_Standalone.Connection = Get_DBCONNECTION_Standalone()
    End Sub

    ''' <summary>
    ''' Closes the connection only when it is open, then clears the command on both paths. Returns
    ''' False only when closing throws.
    ''' </summary>
    Public Function ConnectionClose() As Boolean Implements IExecQuery.ConnectionClose
        Try

            If Not Turbocmd_Standalone Is Nothing Then
                If Not Turbocmd_Standalone.Connection Is Nothing Then
                    If Turbocmd_Standalone.Connection.State = ConnectionState.Open Then
                        Turbocmd_Standalone.Connection.Close()
                    End If
                End If
            End If
            Turbocmd_Standalone = Nothing
        Catch ex As Exception
            Turbocmd_Standalone = Nothing
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Reopens when the command is missing or its connection is closed, then fills a new table.
    ''' Errors are reported through ErrorHandling and yield Nothing, and the adapter is disposed in
    ''' Finally on both paths.
    ''' </summary>
    Public Function ExecQueryDTAdapter(query As String, Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        Dim DT As New DataTable
        Dim MyDA = New OleDbDataAdapter

        Try

            If Turbocmd_Standalone Is Nothing Then
                TurboOpen_Standalone()
            End If

            If Turbocmd_Standalone.Connection Is Nothing OrElse Turbocmd_Standalone.Connection.State = ConnectionState.Closed Then
                TurboOpen_Standalone()
            End If

            Turbocmd_Standalone.CommandType = CommandType.Text
            Turbocmd_Standalone.CommandText = query
            MyDA.SelectCommand = Turbocmd_Standalone
            MyDA.Fill(DT)
            Return DT

        Catch ex As Exception
            _EM.ErrorHandling(ex, "ExecQuery_DT_Adapter_Standalone")
        Finally
            MyDA.Dispose()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike ExecQueryDTAdapter, this reports nothing: any failure, including a connection that
    ''' cannot be opened, returns Nothing. A failed silent open leaves Connection as Nothing, which
    ''' routes to TurboOpen_Standalone; its exception then lands in the Catch.
    ''' </summary>
    Public Function ExecQueryDTAdapterSilent(query As String, Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapterSilent
        Dim DT As New DataTable
        Dim MyDA As OleDbDataAdapter

        Try
            MyDA = New OleDbDataAdapter
            If Turbocmd_Standalone Is Nothing Then
                TurboOpen_Standalone_Silent()
            End If
            If Turbocmd_Standalone.Connection Is Nothing Then
                TurboOpen_Standalone()
            End If
            If Turbocmd_Standalone.Connection.State = ConnectionState.Closed Then
                TurboOpen_Standalone_Silent()
            End If

            Turbocmd_Standalone.CommandType = CommandType.Text
            Turbocmd_Standalone.CommandText = query
            MyDA.SelectCommand = Turbocmd_Standalone
            MyDA.Fill(DT)
            Return DT

        Catch ex As Exception
            Return Nothing 'Fehlermeldungen stillschweigend zurückgeben, um in AddinDBUpgrade die Einträge in der Datei Dbtables.Settings zu übergehen falls kompletter Pfad vorhanden
        Finally

        End Try
        Return Nothing
    End Function



    ''' <summary>
    ''' Returns the affected-row count from ExecuteNonQuery, or -1 after any failure. On failure the
    ''' connection is closed and the command cleared, so the next call starts on a new connection.
    ''' </summary>
    Public Function ExecQuery(query As String, Optional dbTyp As Integer = 0) As Integer Implements IExecQuery.ExecQuery
        Try

            If Turbocmd_Standalone Is Nothing Then
                TurboOpen_Standalone()
            End If

            Try
                If Turbocmd_Standalone.Connection Is Nothing OrElse Turbocmd_Standalone.Connection.State = ConnectionState.Closed Then
                    TurboOpen_Standalone()
                End If

            Catch ex As Exception
                ' Clearing the field before rethrowing makes the outer handler skip both the
                ' report and the close, so a failed reopen returns -1 without a message.
                Turbocmd_Standalone = Nothing
                Throw
            End Try

            Turbocmd_Standalone.CommandText = query
            Turbocmd_Standalone.CommandType = CommandType.Text
            ' Removes parameters left on the reused command by earlier calls.
            Turbocmd_Standalone.Parameters.Clear()

            Return Turbocmd_Standalone.ExecuteNonQuery()
        Catch ex As Exception
            If Not Turbocmd_Standalone Is Nothing AndAlso Not Turbocmd_Standalone.Connection Is Nothing Then
                _EM.ErrorHandling(ex, "ExecQuery_Standalone" & vbCrLf & ex.Message & vbCrLf & query)
                Turbocmd_Standalone.Connection.Close()
            End If
            Turbocmd_Standalone = Nothing
        End Try
        Return -1
    End Function

    Public Function ExecQuery(query As String, para As IList(Of NpgsqlParameter), Optional dbTyp As Integer = 0) As Integer Implements IExecQuery.ExecQuery
        Return 0
    End Function

    ''' <summary>
    ''' Uses its own connection rather than the shared command. It returns Nothing when the open
    ''' fails, False when the query fails and True otherwise. The outer Finally also runs on the
    ''' early returns, so the connection is closed and the query logged in all three cases.
    ''' </summary>
    Public Function ExecQuerySilent(query As String, Optional dbTyp As Integer = 0) As Boolean? Implements IExecQuery.ExecQuerySilent
        Dim MyOleDBConnection As New OleDbConnection
        MyOleDBConnection.ConnectionString = _connectionString

        Dim ds As New DataSet
        Dim da As OleDbDataAdapter
        Try
            Try
                MyOleDBConnection.Open()
            Catch ex As Exception
                Return Nothing
            End Try
            da = New OleDbDataAdapter(query, MyOleDBConnection)
            da.Fill(ds)
        Catch ex As Exception
            Return False
        Finally
            MyOleDBConnection.Close()
            If flagPrintQueryLog AndAlso Not _EM Is Nothing Then
                _EM.InfoHandlingSilent(query)
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Acts on the transaction that TransactionBegin attached to the current command.
    ''' </summary>
    Public Sub TransactionRollBack() Implements IExecQuery.TransactionRollBack
        If Not Turbocmd_Standalone Is Nothing Then
            Turbocmd_Standalone.Transaction.Rollback()
        End If
    End Sub

    Public Sub TransactionCommit() Implements IExecQuery.TransactionCommit
        If Not Turbocmd_Standalone Is Nothing Then
            Turbocmd_Standalone.Transaction.Commit()
        End If
    End Sub

    ''' <summary>
    ''' Starts a read-committed transaction on the shared command's open connection. A later reopen
    ''' in ExecQuery or the DataTable methods replaces the command, after which Commit and RollBack
    ''' act on the new command's Transaction.
    ''' </summary>
    Public Sub TransactionBegin() Implements IExecQuery.TransactionBegin
        If Not Turbocmd_Standalone Is Nothing Then

            Turbocmd_Standalone.Transaction = Turbocmd_Standalone.Connection.BeginTransaction(IsolationLevel.ReadCommitted)


        End If
    End Sub

    Public Sub readBlob(blobObj As DrucklistenBlob) Implements IExecQuery.readBlob
        ' Method intentionally left empty.
    End Sub

    Public Function writeBlob(blobObj As DrucklistenBlob) As UInt32 Implements IExecQuery.writeBlob
        ' Method intentionally left empty.
        Return 0
    End Function

End Class
