Imports Npgsql
Imports Entities
''' <summary>
''' IExecQuery for a Schild installation: the inventory tables live in the Access file
''' NetzwerkpfadInventory (dbTyp 0), the Schild pupil and teacher data in the Access file
''' NetzwerkpfadSchild (dbTyp 1). Each file gets its own DataAdapterAccess; transactions run on the
''' inventory file.
''' </summary>
Public Class DataAdapterSchild
    Implements IExecQuery

    ''' <summary>
    ''' _Inventory handles dbTyp 0 and every other value except 1, and it also handles transactions,
    ''' blobs and ConnectionString. _Schild only answers queries sent with dbTyp 1.
    ''' </summary>
    Private _Inventory As DataAdapterAccess
    Private _Schild As DataAdapterAccess

    Public Sub New(ByVal EM As ErrorManager, ByVal cDB As InventoryBibliothek.ConfigurationDatabase)
        ' The inventory connection goes through the MSDataShape provider on top of Jet, while the
        ' Schild connection uses Jet directly. Both adapters report to the same ErrorManager.
        _Inventory = New DataAdapterAccess("Provider=MSDataShape;Data Provider=Microsoft.Jet.OLEDB.4.0;Jet OLEDB:Database Password=YOUR_MDB_PASSWORD;Data Source=" & cDB.NetzwerkpfadInventory & ";", EM)
        _Schild = New DataAdapterAccess("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & cDB.NetzwerkpfadSchild & ";", EM)
    End Sub

    ''' <summary>
    ''' Any dbTyp other than 1 falls back to the inventory adapter. Example: 0 gives _Inventory, 1
    ''' gives _Schild, and 5 or -1 give _Inventory.
    ''' </summary>
    Private Function DB(ByVal dbTyp As Integer) As DataAdapterAccess
        If dbTyp = 1 Then Return _Schild
        Return _Inventory
    End Function

    ''' <summary>
    ''' Getting or setting this touches only the inventory connection. The Schild connection string
    ''' stays as the constructor built it.
    ''' </summary>
    Public Property ConnectionString As String Implements IExecQuery.ConnectionString
        Get
            Return _Inventory.ConnectionString
        End Get
        Set(ByVal value As String)
            _Inventory.ConnectionString = value
        End Set
    End Property

    Public Function ExecQueryDTAdapter(query As String, para As IList(Of NpgsqlParameter), Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        ' Once DB has picked the adapter, the call passes 0 as that adapter's own dbTyp. Every
        ' forwarding method below does the same.
        Return DB(dbTyp).ExecQueryDTAdapter(query, para, 0)
    End Function

    Public Function ExecQueryDTAdapter(query As String, Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapter
        Return DB(dbTyp).ExecQueryDTAdapter(query, 0)
    End Function

    Public Function ExecQueryDTAdapterSilent(query As String, Optional dbTyp As Integer = 0) As DataTable Implements IExecQuery.ExecQueryDTAdapterSilent
        Return DB(dbTyp).ExecQueryDTAdapterSilent(query, 0)
    End Function

    Public Function ExecQuery(query As String, Optional dbTyp As Integer = 0) As Integer Implements IExecQuery.ExecQuery
        Return DB(dbTyp).ExecQuery(query, 0)
    End Function

    Public Function ExecQuery(query As String, para As IList(Of NpgsqlParameter), Optional dbTyp As Integer = 0) As Integer Implements IExecQuery.ExecQuery
        Return DB(dbTyp).ExecQuery(query, para, 0)
    End Function

    Public Function ExecQuerySilent(query As String, Optional dbTyp As Integer = 0) As Boolean? Implements IExecQuery.ExecQuerySilent
        Return DB(dbTyp).ExecQuerySilent(query, 0)
    End Function

    Public Sub TransactionRollBack() Implements IExecQuery.TransactionRollBack
        ' These transaction calls go only to _Inventory. _Schild receives none of them.
        _Inventory.TransactionRollBack()
    End Sub

    Public Sub TransactionCommit() Implements IExecQuery.TransactionCommit
        _Inventory.TransactionCommit()
    End Sub

    Public Sub TransactionBegin() Implements IExecQuery.TransactionBegin
        _Inventory.TransactionBegin()
    End Sub

    Public Function ConnectionClose() As Boolean Implements IExecQuery.ConnectionClose
        ' The result of closing the Schild connection is discarded, so the returned Boolean
        ' reflects only the inventory connection.
        _Schild.ConnectionClose()
        Return _Inventory.ConnectionClose()
    End Function

    Public Sub readBlob(blobObj As DrucklistenBlob) Implements IExecQuery.readBlob
        ' Blob reads and writes always go to _Inventory, since these methods take no dbTyp.
        _Inventory.readBlob(blobObj)
    End Sub

    Public Function writeBlob(blobObj As DrucklistenBlob) As UInt32 Implements IExecQuery.writeBlob
        Return _Inventory.writeBlob(blobObj)
    End Function

End Class
