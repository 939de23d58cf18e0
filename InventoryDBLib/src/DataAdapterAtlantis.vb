' Runs SQL text over ODBC through one command and connection that are created on first use and
' stay open across calls until ConnectionClose. TurboOpen creates the command when needed, gets an
' opened connection from Get_DBCONNECTIONx and reports whether that connection is open. The query
' methods call it first, set the text on the shared command and either fill a DataTable or execute
' a non-query, clearing parameters in Finally. Transactions are attached to the same command, so
' TransactionBegin must follow a successful TurboOpen, and Commit or RollBack must come before
' ConnectionClose drops the command.
Imports System.Data
Imports System.Data.Odbc
Imports Entities
Imports Npgsql
Public Class DataAdapterAtlantis
    Implements IExecQuery

    Private flagPrintQueryLog As Boolean = True
    Enum TransactionStatus
        started
        finished
        rollback
        notransaction
    End Enum

    Private _StatusTransaction As TransactionStatus = TransactionStatus.notransaction

    Private _turbocmd As NpgsqlCommand
    Private _EM As ErrorManager
    Private _tmpTransaction As NpgsqlTransaction
    Private _connectionString As String

    Public Property ConnectionString As String Implements IExecQuery.ConnectionString
        Get
            Return _connectionString
        End Get
        Set(ByVal Value As String)
            _connectionString = Value
        End Set
    End Property

    Public Sub New(ByVal ConnectionString As String, ByRef EM As ErrorManager)
        _connectionString = ""
        _connectionString = ConnectionString
        _EM = EM
    End Sub

    Public Function ExecQueryDTAdapter(query As String, para As IList(Of NpgsqlParameter), Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        Return (Nothing)
    End Function

    ''' <summary>
    ''' An empty query skips the database and returns an empty table; any other query is trimmed
    ''' before it runs. Errors are reported together with the command text and yield Nothing.
    ''' </summary>
    Public Function ExecQueryDTAdapter(query As String, Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        Dim DT As New DataTable
        Try

            If query <> "" Then

                Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter


                ' The result is not checked here. When the connection exists but is closed,
                ' DbDataAdapter.Fill opens it for the call and closes it again afterwards.
                TurboOpen()

                Turbocmd.CommandType = CommandType.Text
                Turbocmd.CommandText = Trim(query)
                MyDA.SelectCommand = Turbocmd
                MyDA.Fill(DT)
            End If

            Return DT

        Catch ex As Exception
            _EM.ErrorHandling(ex, "ExecQuery_DT_Adapter:" & vbCrLf & Turbocmd.CommandText & vbCrLf & ex.Message)

        Finally
            If Turbocmd IsNot Nothing Then Turbocmd.Parameters.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reports failures through ErrorHandling like ExecQueryDTAdapter but with an empty context
    ''' text, and neither trims nor skips an empty query.
    ''' </summary>
    Public Function ExecQueryDTAdapterSilent(query As String, Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapterSilent
        Dim DT As New DataTable
        Try
            Dim MyDA As OdbcDataAdapter = New OdbcDataAdapter


            TurboOpen()

            Turbocmd.CommandType = CommandType.Text
            Turbocmd.CommandText = query
            MyDA.SelectCommand = Turbocmd
            MyDA.Fill(DT)
            Return DT

        Catch ex As Exception
            _EM.ErrorHandling(ex, "")

        Finally
            Turbocmd.Parameters.Clear()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the affected-row count, or -1 when TurboOpen reports no open connection. There is no
    ''' Catch, so execution errors reach the caller after Finally clears the parameters.
    ''' </summary>
    Public Function ExecQuery(query As String, Optional dbTyp As Integer = 0) As Integer Implements IExecQuery.ExecQuery
        Try
            If TurboOpen() Then
                Turbocmd.CommandText = query
                Turbocmd.CommandType = CommandType.Text
                Return Turbocmd.ExecuteNonQuery()
            Else
                Return -1
            End If

        Finally
            Turbocmd.Parameters.Clear()
        End Try
    End Function

    Public Function ExecQuery(query As String, para As IList(Of NpgsqlParameter), Optional dbTyp As Integer = 0) As Integer Implements IExecQuery.ExecQuery
        Return 0
    End Function

    ''' <summary>
    ''' Returns Nothing when no open connection is available, False when execution throws and True
    ''' otherwise; nothing is reported or logged.
    ''' </summary>
    Public Function ExecQuerySilent(query As String, Optional dbTyp As Integer = 0) As Boolean? Implements IExecQuery.ExecQuerySilent
        Try
            If TurboOpen() = True Then
                Turbocmd.CommandText = query
                Turbocmd.CommandType = CommandType.Text
                Turbocmd.Parameters.Clear()
                Turbocmd.ExecuteNonQuery()
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return False

        End Try
        Return True
    End Function


    Public Sub TransactionRollBack() Implements IExecQuery.TransactionRollBack
        Turbocmd.Transaction.Rollback()
    End Sub

    Public Sub TransactionCommit() Implements IExecQuery.TransactionCommit
        Turbocmd.Transaction.Commit()
    End Sub

    ''' <summary>
    ''' Needs an open connection on the shared command, so call TurboOpen or a query first. The
    ''' transaction lives on that command until ConnectionClose.
    ''' </summary>
    Public Sub TransactionBegin() Implements IExecQuery.TransactionBegin
        Turbocmd.Transaction = Turbocmd.Connection.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)
    End Sub

    ''' <summary>
    ''' Shared ODBC command holding the connection and any transaction. It is Nothing until the
    ''' first TurboOpen and again after ConnectionClose.
    ''' </summary>
    Private Turbocmd As System.Data.Odbc.OdbcCommand


    ''' <summary>
    '''  Neuer Verbindungsaufbaubefhel eine wiederholung zum OPenDB funktioniert auch mit Standalone
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TurboOpen() As Boolean
        ' Returns True only when the command's connection is open. An existing command whose
        ' connection is closed is not reopened here, and open errors are reported and give False.
        Try
            If Turbocmd Is Nothing Then
                Turbocmd = New System.Data.Odbc.OdbcCommand
                Turbocmd.Connection = Get_DBCONNECTIONx()
            End If

            If Turbocmd.Connection.State = System.Data.ConnectionState.Open Then
                Return True
            End If

        Catch ex As Exception
            _EM.ErrorHandling(ex, "Fehler beim Verbindungsgesuch.#4323" & ex.Message)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Closes an open connection, then clears the command so the next TurboOpen builds a new
    ''' command and connection. Returns False only if closing throws.
    ''' </summary>
    Public Function ConnectionClose() As Boolean Implements IExecQuery.ConnectionClose
        Try
            If Not Turbocmd Is Nothing Then
                If Not Turbocmd.Connection Is Nothing Then
                    If Turbocmd.Connection.State = ConnectionState.Open Then
                        Turbocmd.Connection.Close()
                    End If
                End If
            End If
            Turbocmd = Nothing
        Catch ex As Exception
            Turbocmd = Nothing
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Called right after a new command is made, so Connection is Nothing and a fresh connection is
    ''' opened and attached. An open failure throws into TurboOpen's handler.
    ''' </summary>
    Private Function Get_DBCONNECTIONx() As Odbc.OdbcConnection

        If Turbocmd.Connection Is Nothing Then
            Dim localDBCon As New Odbc.OdbcConnection
            localDBCon.ConnectionString = _connectionString
            localDBCon.Open()
            Turbocmd.Connection = localDBCon
        End If
        Return Turbocmd.Connection
    End Function

    Public Sub readBlob(blobObj As DrucklistenBlob) Implements IExecQuery.readBlob
    End Sub

    Public Function writeBlob(blobObj As DrucklistenBlob) As UInt32 Implements IExecQuery.writeBlob
        Return Nothing
    End Function
End Class
