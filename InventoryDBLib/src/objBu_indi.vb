''' <summary>
''' One book copy, with single-character flags. Filled from a data row by InitFromDatarow.
''' </summary>
Public Class objBu_indi
    Private _personenId As String
    Private _ID As String
    Private _BuchId As String
    Private _schulerId As String
    Private _lehrerId As String
    Private _Zustand As Char
    Private _zustandAlt As Char
    Private _ausgeliehen As Char
    Private _verkauft As Char
    Private _verschwunden As Char
    Private _bcDruckJN As Char
    Private _paketJN As Char
    Private _inventurJN As Char
    Private _ausleidatum As Date
    Private _rueckdatum As Date
    Private _bemerkung As String
    Private _beschdat As Date


    Public Property PersonenId() As String
        Get
            Return _personenId
        End Get
        Set(ByVal value As String)
            _personenId = value
        End Set
    End Property

    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            _ID = value
        End Set
    End Property

    Public Property BuchId() As String
        Get
            Return _BuchId
        End Get
        Set(ByVal value As String)
            _BuchId = value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value also sets PersonenId. Below 900000000 it becomes "S" plus
    ''' helper.hlpMake10Null(value). Otherwise it is "T" plus the raw value, e.g. "950000000" gives
    ''' "T950000000". Text that is not an Integer throws. An empty value leaves PersonenId
    ''' unchanged.
    ''' </summary>
    Public Property SchuelerId() As String
        Get
            Return _schulerId
        End Get
        Set(ByVal value As String)
            If (value <> "") Then
                If CType(value, Integer) < 900000000 Then
                    PersonenId = "S" & helper.hlpMake10Null(value)
                Else
                    PersonenId = "T" & value
                End If
            End If

            _schulerId = value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value sets PersonenId to "L" plus helper.hlpMake10Null(value). Unlike
    ''' SchuelerId, it is not parsed as a number.
    ''' </summary>
    Public Property LehrerId() As String
        Get
            Return _lehrerId
        End Get
        Set(ByVal value As String)
            If (value <> "") Then
                PersonenId = "L" & helper.hlpMake10Null(value)
            End If

            _lehrerId = value
        End Set
    End Property

    Public Property Zustand() As Char
        Get
            Return _Zustand
        End Get
        Set(ByVal value As Char)
            _Zustand = value
        End Set
    End Property

    Public Property ZustandAlt() As Char
        Get
            Return _zustandAlt
        End Get
        Set(ByVal value As Char)
            _zustandAlt = value
        End Set
    End Property

    Public Property Ausgeliehen() As Char
        Get
            Return _ausgeliehen
        End Get
        Set(ByVal value As Char)
            _ausgeliehen = value
        End Set
    End Property

    Public Property Verkauft() As Char
        Get
            Return _verkauft
        End Get
        Set(ByVal value As Char)
            _verkauft = value
        End Set
    End Property

    Public Property Verschwunden() As Char
        Get
            Return _verschwunden
        End Get
        Set(ByVal value As Char)
            _verschwunden = value
        End Set
    End Property

    Public Property BCDruckJN() As Char
        Get
            Return _bcDruckJN
        End Get
        Set(ByVal value As Char)
            _bcDruckJN = value
        End Set
    End Property

    Public Property PaketJN() As Char
        Get
            Return _paketJN
        End Get
        Set(ByVal value As Char)
            _paketJN = value
        End Set
    End Property

    Public Property InventurJN() As Char
        Get
            Return _inventurJN
        End Get
        Set(ByVal value As Char)
            _inventurJN = value
        End Set
    End Property

    Public Property Ausleihdatum() As Date
        Get
            Return _ausleidatum
        End Get
        Set(ByVal value As Date)
            _ausleidatum = value
        End Set
    End Property

    Public Property Rueckdatum() As Date
        Get
            Return _rueckdatum
        End Get
        Set(ByVal value As Date)
            _rueckdatum = value
        End Set
    End Property

    Public Property Bemerkung() As String
        Get
            Return _bemerkung
        End Get
        Set(ByVal value As String)
            _bemerkung = value
        End Set
    End Property
    Public Property Beschaffungsdatum() As Date
        Get
            Return _beschdat
        End Get
        Set(ByVal value As Date)
            _beschdat = value
        End Set
    End Property
    ''' <summary>
    ''' The row must contain every column read here. ZustandAlt is not filled.
    ''' </summary>
    Public Sub InitFromDatarow(row As DataRow)
        ID = row("id").ToString
        BuchId = row("buchid").ToString
        SchuelerId = Trim(row("leihschuelerid").ToString)
        ' Both setters write PersonenId. With both ids present, the "L" id wins because LehrerId
        ' is assigned last.
        LehrerId = Trim(row("leihlehrerid").ToString)
        ' Converting the column text to Char keeps its first character.
        Zustand = CType(row("zustand").ToString, Char)
        Ausgeliehen = CType(row("ausgeliehen").ToString, Char)
        Verkauft = CType(row("verkauft").ToString, Char)
        Verschwunden = CType(row("verschwunden").ToString, Char)
        BCDruckJN = CType(row("bcdruckjn").ToString, Char)
        PaketJN = CType(row("paketjn").ToString, Char)
        InventurJN = CType(row("inventurjn").ToString, Char)
        ' These two columns are cast directly and must hold dates; DBNull throws.
        Ausleihdatum = CType(row("ausleihdatum"), Date)
        Rueckdatum = CType(row("rueckdatum"), Date)
        Bemerkung = row("bemerkungen").ToString
        ' When beschdat is null or blank, Beschaffungsdatum keeps its previous value, which is
        ' Date.MinValue on a new object.
        If IsDBNull(row("beschdat")) = False AndAlso Trim(row("beschdat").ToString) <> "" Then
            Beschaffungsdatum = CType(row("beschdat"), Date)
        End If

    End Sub
End Class
