Imports Npgsql
Imports Entities
''' <summary>
''' IExecQuery Implementation for Npgsql (Postgres)
''' </summary>
Public Class DataAdapterSVP
    Implements IExecQuery
    Enum TransactionStatus
        started
        finished
        rollback
        notransaction
    End Enum
    Private _StatusTransaction As TransactionStatus = TransactionStatus.notransaction
    ''' <summary>
    ''' Standardsetting used when the assemblers are loaded.
    ''' </summary>
    ''' <remarks>
    ''' This is important for editing textfiles through the Partsctrl. The class will be loaded and the connectionstring has to be known. 
    ''' </remarks>
    Private _connectionString As String = "User ID=postgres;Password=<password>;Host=localhost;Port=5432;Database=svpbw10db;" & _
                                          "Pooling=true;"
    Public Property ConnectionString() As String Implements IExecQuery.ConnectionString
        Get
            Return _connectionString
        End Get
        Set(ByVal value As String)
            _connectionString = value
        End Set
    End Property

    Sub New(ByVal ConnectionString As String, ByVal EM As ErrorManager)
        _connectionString = ConnectionString
        _EM = EM
    End Sub
    Private _turbocmd As NpgsqlCommand
    ''' <summary>
    ''' Turbocommand means: 1.Connectionpooling  2.Fastest Creation of the connection  3.If database is not closed programmer will be informed 
    ''' </summary>
    Function TurboCmdInitConnection() As Boolean
        Try
            If _turbocmd Is Nothing Then
                _turbocmd = New NpgsqlCommand
            End If

            If _turbocmd.Connection IsNot Nothing Then
                ' A connection that was closed is reopened on the same object before the busy
                ' check below.
                If _turbocmd.Connection.State <> ConnectionState.Open Then _turbocmd.Connection.Open()
                ' Open Or Executing means a command is still running on this connection. It is
                ' closed and a new command gets a fresh pooled connection. A transaction begun on
                ' the old connection does not cover commands run on the new one.
                If _turbocmd.Connection.FullState = (ConnectionState.Open Or ConnectionState.Executing) Then
                    _turbocmd.Connection.Close()
                    _turbocmd = New NpgsqlCommand
                    _turbocmd.Connection = Get_DBCONNECTION()
                End If
            Else
                ' First use: Get_DBCONNECTION hands back a connection that is already open.
                _turbocmd.Connection = Get_DBCONNECTION()
            End If
        Catch ex As Exception
            _EM.ErrorHandling(ex, "InitConnectionSVP:")
            Return False
        End Try
        Return True
    End Function
    Public Function ConnectionClose() As Boolean Implements IExecQuery.ConnectionClose
        Try
            If Not _turbocmd Is Nothing AndAlso Not _turbocmd.Connection Is Nothing Then
                If _turbocmd.Connection.State = ConnectionState.Open Then
                    _turbocmd.Connection.Close()
                End If
            End If
            ' The command is dropped even when Close fails, so the next call rebuilds it from
            ' scratch.
            _turbocmd = Nothing
        Catch ex As Exception
            _turbocmd = Nothing
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' This function returns a new Postgres Connection from the Postgres ConnectionPool
    ''' </summary>
    Private Function Get_DBCONNECTION() As NpgsqlConnection
        Dim mycon As NpgsqlConnection
        mycon = New NpgsqlConnection
        mycon.ConnectionString = _connectionString
        ' With Pooling=true, Open takes a physical connection from the Npgsql pool and Close gives
        ' it back. An Open failure propagates to the caller.
        mycon.Open() 'Previously opened connections get returned from pool.
        Return mycon
    End Function
    Private _tmpTransaction As NpgsqlTransaction
    ''' <summary>
    ''' Initially set the status of transaction to "Started" and hope things work out fine
    ''' </summary>
    Sub TransactionBegin() Implements IExecQuery.TransactionBegin
        _StatusTransaction = TransactionStatus.started
        ' Needs _turbocmd with an open connection, so a query or TurboCmdInitConnection must run
        ' first. Later commands only join the transaction if they run on this same connection.
        _tmpTransaction = _turbocmd.Connection.BeginTransaction
    End Sub
    ''' <summary>
    ''' If all processing is completed without error we set the status of transaction to the status of commited
    ''' </summary>
    Sub TransactionCommit() Implements IExecQuery.TransactionCommit
        _StatusTransaction = TransactionStatus.finished
        ' The status is set before Commit, so if Commit throws it still reads finished and
        ' _tmpTransaction keeps its value.
        _tmpTransaction.Commit()
        _tmpTransaction = Nothing
    End Sub

    Sub TransactionRollBack() Implements IExecQuery.TransactionRollBack
        _StatusTransaction = TransactionStatus.rollback
        _tmpTransaction.Rollback()
        _tmpTransaction = Nothing
    End Sub
    Private _EM As ErrorManager
    ''' <summary>
    ''' Get Datatable with ExecuteQuery in it for the given query and parameterlist
    ''' </summary>
    Function ExecQueryDTAdapter(ByVal query As String, ByVal para As IList(Of NpgsqlParameter), Optional ByVal dbTyp As Int32 = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        Dim _vT As New DataTable
        Try
            Dim ad As New NpgsqlDataAdapter
            If _turbocmd Is Nothing Then TurboCmdInitConnection()
            If _turbocmd.Connection.State = ConnectionState.Closed Then TurboCmdInitConnection()
            ' Parameters go onto the shared command. The Finally clears them so the next query on
            ' _turbocmd does not inherit them.
            For Each p As NpgsqlParameter In para
                _turbocmd.Parameters.Add(p)
            Next
            _turbocmd.CommandType = CommandType.Text
            _turbocmd.CommandText = query
            ad.SelectCommand = _turbocmd
            ad.Fill(_vT)
            Return _vT

        Catch ex As Exception
            _EM.ErrorHandling(ex, "SVP-ExecQuery_DT_Adapter Para" & vbNewLine & ex.Message & vbNewLine & query)
        Finally
            _turbocmd.Parameters.Clear()
        End Try
        ' On error the empty table is returned, not Nothing. Callers can only tell a failure from
        ' an empty result through the log or the status event.
        Return _vT
    End Function
    ''' <summary>
    ''' Get Datatable with ExecuteQuery in it for the given query
    ''' </summary>
    Function ExecQueryDTAdapter(ByVal query As String, Optional ByVal dbTyp As Int32 = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        Dim _vT As New DataTable
        Try
            Dim ad As New NpgsqlDataAdapter
            If _turbocmd Is Nothing Then TurboCmdInitConnection()
            ' Unlike the other query methods, this overload returns Nothing when no connection
            ' could be made.
            If _turbocmd.Connection Is Nothing Then Return Nothing
            If _turbocmd.Connection.State = ConnectionState.Closed Then TurboCmdInitConnection()
            ' The same busy check as TurboCmdInitConnection. It can replace _turbocmd before the
            ' query is assigned.
            If _turbocmd.Connection.FullState = (ConnectionState.Open Or ConnectionState.Executing) Then
                _turbocmd.Connection.Close()
                _turbocmd = New NpgsqlCommand
                _turbocmd.Connection = Get_DBCONNECTION()
            End If
            _turbocmd.CommandType = CommandType.Text
            _turbocmd.CommandText = query
            ad.SelectCommand = _turbocmd
            ad.Fill(_vT)
            Return _vT

        Catch ex As Exception
            _EM.ErrorHandling(ex, "SVP-ExecQuery_DT_Adapter" & vbNewLine & query)
        End Try
        Return _vT
    End Function
    Private Sub readBlob(ByVal blobObj As Entities.DrucklistenBlob) Implements IExecQuery.readBlob
    End Sub
    Private Function writeBlob(ByVal sourcePath As Entities.DrucklistenBlob) As UInt32 Implements IExecQuery.writeBlob
        Return 0
    End Function
    ''' <summary>
    ''' Same as ExecQueryDTAdapter but with no MsgBox used.
    ''' </summary>
    Function ExecQueryDTAdapterSilent(ByVal query As String, Optional ByVal dbTyp As Int32 = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapterSilent
        ' Errors go to the log and the status event only. The result is an empty table on failure.
        Dim _vT As New DataTable
        Try
            Dim ad As New NpgsqlDataAdapter
            If _turbocmd Is Nothing Then TurboCmdInitConnection()
            If _turbocmd.Connection.State = ConnectionState.Closed Then TurboCmdInitConnection()
            _turbocmd.CommandType = CommandType.Text
            _turbocmd.CommandText = query
            ad.SelectCommand = _turbocmd
            ad.Fill(_vT)
            Return _vT
        Catch ex As Exception
            _EM.ErrorHandlingSilent(ex, "SVP-ExecQuery_DT_Adapter_Silent" & vbNewLine & query)
        End Try
        Return _vT
    End Function
    ''' <summary>
    ''' If the ExecQuery function is called with a parameterlist (For parameter list example see SODataAdapter)
    ''' </summary>
    Function ExecQuery(ByVal query As String, ByVal para As IList(Of NpgsqlParameter), Optional ByVal dbTyp As Int32 = 0) As Int32 Implements IExecQuery.ExecQuery
        ' There is no Try here, so database errors propagate to the caller. The result is always
        ' 0.
        TurboCmdInitConnection()
        Dim cmd As New NpgsqlCommand(query, _turbocmd.Connection)
        cmd.CommandType = CommandType.Text
        For Each p As NpgsqlParameter In para
            cmd.Parameters.Add(p)
        Next
        cmd.ExecuteNonQuery()
        Return 0
    End Function
    ''' <summary>
    ''' The most simple way to execute a Query on the Database, no resultset returned
    ''' </summary>
    Function ExecQuery(ByVal query As String, Optional ByVal dbTyp As Int32 = 0) As Int32 Implements IExecQuery.ExecQuery
        ' The affected row count is discarded and 0 is always returned. Exceptions propagate.
        TurboCmdInitConnection()
        Dim cmd As New NpgsqlCommand(query, _turbocmd.Connection)
        cmd.CommandType = CommandType.Text
        cmd.ExecuteNonQuery()
        Return 0
    End Function
    ''' <summary>
    ''' Silent version with no Msgbox
    ''' </summary>
    Function ExecQuerySilent(ByVal query As String, Optional ByVal dbTyp As Int32 = 0) As Boolean? Implements IExecQuery.ExecQuerySilent
        ' Returns True when the query ran, False when it threw (logged without a message box), and
        ' Nothing when no connection could be set up. That setup failure was already reported
        ' through ErrorHandling.
        Dim _ReturnVal As Boolean = False
        Try
            If TurboCmdInitConnection() Then
                Dim cmd As New NpgsqlCommand(query, _turbocmd.Connection)
                cmd.CommandType = CommandType.Text
                cmd.ExecuteNonQuery()
                _ReturnVal = True
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _EM.ErrorHandlingSilent(ex, "SVP-ExecQuerySilent" & vbNewLine & query)
        End Try
        Return _ReturnVal
    End Function
End Class
