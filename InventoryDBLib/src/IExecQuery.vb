' Declares the database access contract: queries that return a DataTable or an Integer, some
' taking a list of Npgsql parameters, plus transaction begin, commit and rollback, a connection
' string, closing the connection, and reading or writing DrucklistenBlob entities.
Imports Npgsql

Public Interface IExecQuery

    ''' <summary>
    ''' dbTyp defaults to 0; the callers shown pass either 0 or 1, fixed for each host program.
    ''' </summary>
    Function ExecQueryDTAdapter(query As String, para As IList(Of NpgsqlParameter), Optional ByVal dbTyp As Integer = 0) As DataTable
    Function ExecQueryDTAdapter(query As String, Optional ByVal dbTyp As Integer = 0) As DataTable
    Function ExecQueryDTAdapterSilent(query As String, Optional ByVal dbTyp As Integer = 0) As DataTable
    Function ExecQuery(query As String, Optional ByVal dbTyp As Integer = 0) As Integer
    Function ExecQuery(query As String, para As IList(Of NpgsqlParameter), Optional ByVal dbTyp As Integer = 0) As Integer
    Function ExecQuerySilent(query As String, Optional ByVal dbTyp As Integer = 0) As Boolean?
    Sub TransactionRollBack()

    Sub TransactionCommit()

    Sub TransactionBegin()
    ''' <summary>
    ''' Weist dem Query den Connectionstring hinzu
    ''' </summary>
    Property ConnectionString() As String
    Function ConnectionClose() As Boolean
    Sub readBlob(blobObj As Entities.DrucklistenBlob)
    Function writeBlob(blobObj As Entities.DrucklistenBlob) As UInt32
End Interface
