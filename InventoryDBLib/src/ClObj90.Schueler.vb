Imports System.Data.SqlClient
Imports InventoryBibliothek

''' <summary>
''' Common base for the listed records. Most subclasses trim the ID in the setter, but objLieferant
''' and objExemplar store it unchanged.
''' </summary>
Public MustInherit Class objPerson
    ''' <summary>
    ''' Declared abstract so each subclass keeps its own _ID and _Name backing fields; nothing is
    ''' stored at this level.
    ''' </summary>
    Public MustOverride Property ID() As String
    Public MustOverride Property Name() As String
End Class
<Serializable()>
Public Class objSchueler
    Inherits objPerson
    Implements IComparer
    ''' <summary>
    ''' The fields below are public, and under the Serializable attribute they are all part of the
    ''' serialized state along with the private backing fields.
    ''' </summary>
    Public DarstFarbe As Integer
    Public Vorname As String
    Public Geschlecht As String
    Public Kategorie1 As Integer
    Public Kategorie2 As Integer
    Public Wohnort As String
    Public PLZ As String
    Public Strasse As String
    Public HausNr As String
    Public KonfessKnz As String
    Public UntReligHJ1 As String
    Public UntReligHJ2 As String
    ''' <summary>
    ''' ConvertFromEntitiesSchueler never touches this flag, so it stays False unless a caller sets
    ''' it directly.
    ''' </summary>
    Public isPraktikant As Boolean = False
    Public Telefon As String
    Public EMail As String
    ''' <summary>
    ''' A Date is a value type, so before it is assigned it holds Date's default rather than
    ''' Nothing. An unset birth date is therefore indistinguishable from that default value.
    ''' </summary>
    Public GebDat As Date
    Public Sprache1 As String
    Public Sprache2 As String
    Public Sprache3 As String
    Public Sprache4 As String
    Public KlassenKZ As String
    Public KLLehrerKZ As String
    ''' <summary>
    ''' Defaults to "J" until the loading code sets another value.
    ''' </summary>
    Public LernmittLeiheJN As String = "J"
    Public isMahnwesen As Boolean = False
    ''' <summary>
    ''' Starting at "" means the ID and Name getters return an empty string rather than Nothing on a
    ''' fresh object.
    ''' </summary>
    Private _ID As String = ""
    Private _Name As String = ""
    Public cD As Integer

    ''' <summary>
    ''' Copies only name, first name, place, ID, house number, gender, birth date and e-mail. All
    ''' other fields keep their current values, and the place goes into Wohnort.
    ''' </summary>
    Public Sub ConvertFromEntitiesSchueler(ByVal person As Entities.Schueler)
        ' A Nothing argument throws a NullReferenceException at the first member access, before
        ' any field is changed.
        With person
            ' Name goes through a setter that stores the value as given, so any spaces around the
            ' surname survive.
            Name = .Name
            Vorname = .Vorname
            Wohnort = .Ort
            ' ID goes through the trimming setter, so an entity Id of " 42 " is stored as "42".
            ID = .Id
            HausNr = .HausNr
            Geschlecht = .Geschlecht
            GebDat = .GebDat
            EMail = .eMail
        End With
    End Sub
    ''' <summary>
    ''' Orders by the "Name, Vorname" text from ToString. Equal texts give 0.
    ''' </summary>
    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        ' Both arguments are compared through ToString, so any objects can be passed, not only
        ' objSchueler. The > and = operators follow the project's Option Compare setting. Under
        ' Binary, "Meier, Anna" against "Meier, Ben" gives -1, and uppercase letters sort before
        ' lowercase ones.
        If x.ToString > y.ToString = True Then
            Return 1
        ElseIf x.ToString = y.ToString Then
            Return 0
        Else
            Return -1
        End If
    End Function
    Public Overrides Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Trim(Value)
        End Set
    End Property
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Gives the same text as ToString. With Vorname still Nothing, the &amp; operator treats it as
    ''' empty, giving "Meier, ".
    ''' </summary>
    Public ReadOnly Property DarstinLBX() As String
        Get
            Return Name & ", " & Vorname
        End Get
    End Property
    ''' <summary>
    ''' Compare relies on this text. Changing the format therefore also changes the sort order of
    ''' any list sorted with this comparer.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' With String operands, + concatenates like &, so a Nothing first name again yields "Name,
        ' ".
        Return Name + ", " + Vorname
    End Function
End Class
<Serializable()>
Public Class objLehrer
    Inherits objPerson
    Public DarstFarbe As Integer = 0
    Public VorName As String
    Public Titel As String
    ''' <summary>
    ''' Only the two-argument constructor and InitFromDatarow (when the row has the column) assign
    ''' this field. ToString switches its whole format on whether it is empty.
    ''' </summary>
    Public Kürzel As String
    Public Kategorie1 As Integer
    Public Kategorie2 As Integer
    Public GebDat As Date
    Public StatKennziffer As String
    Public Dienstverhältnis As String
    Public Amtsbezeichnung As String
    ''' <summary>
    ''' Each instance gets its own untyped list. Nothing in this class adds to it, so callers fill
    ''' it and must cast the items they read back.
    ''' </summary>
    Public arrLiKlassenDesLehrers As New ArrayList
    ''' <summary>
    ''' True means the row's gender column held "w" in either case. Any other value, including an
    ''' empty one, gives False.
    ''' </summary>
    Public Geschlecht As Boolean
    Public PrivatOrt As String
    Public PrivatPLZ As String
    Public PrivatStrasse As String
    Private _ID As String = ""
    Private _Name As String = ""
    Public Overrides Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Trim(Value)
        End Set
    End Property
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Leaves every string field Nothing except ID and Name, which start as "".
    ''' </summary>
    Sub New()
    End Sub
    ''' <summary>
    ''' The first name comes before the surname in the parameter order, so callers must not swap
    ''' them.
    ''' </summary>
    Sub New(ByVal u_Vorname As String, ByVal u_Name As String, ByVal u_ID As String)
        Me.Name = u_Name
        Me.VorName = u_Vorname
        Me.ID = u_ID
    End Sub
    ''' <summary>
    ''' Name stays "" and VorName stays Nothing here. With a non-empty Kürzel, ToString then reaches
    ''' the empty-Name branch and returns VorName, which is Nothing.
    ''' </summary>
    Sub New(ByVal u_Kuerzel As String, ByVal u_ID As String)
        Me.Kürzel = u_Kuerzel
        Me.ID = u_ID
    End Sub
    ''' <summary>
    ''' Falls back to whichever name part is set. If both are empty the result is the empty first
    ''' name.
    ''' </summary>
    Public ReadOnly Property DarstinLBX() As String
        Get
            ' Name "" with VorName "Eva" gives "Eva". Name "Roth" with VorName "" gives "Roth".
            If String.IsNullOrEmpty(Me.Name) Then
                Return Me.VorName
            ElseIf String.IsNullOrEmpty(Me.VorName) Then
                Return Me.Name
            Else
                Return Me.Name & ", " & Me.VorName
            End If
        End Get
    End Property
    ''' <summary>
    ''' Without a Kürzel only the surname is shown, even if a first name exists. With Kürzel "K",
    ''' Name "N" and VorName "V" the text is "K-N, V".
    ''' </summary>
    Public Overrides Function ToString() As String
        ' An empty or missing Kürzel returns Name even when it is "". Kürzel "K" with Name "N" and
        ' VorName "" gives "N".
        If String.IsNullOrEmpty(Me.Kürzel) Then
            Return Me.Name
        ElseIf String.IsNullOrEmpty(Me.Name) Then
            Return Me.VorName
        ElseIf String.IsNullOrEmpty(Me.VorName) Then
            Return Me.Name
        Else
            Return Me.Kürzel & "-" & Me.Name & ", " & Me.VorName
        End If
    End Function
    ''' <summary>
    ''' Fields are set in order, and an error leaves the rest unset without notice. A birth date
    ''' or Kürzel that the row lacks or leaves empty stays unset, as the ASV query has neither.
    ''' </summary>
    Public Sub InitFromDatarow(ByVal row As DataRow)
        Try
            ' A DBNull value turns into "" through ToString rather than raising an error. A
            ' missing "id" column throws first, so no field is changed at all.
            Me.ID = row("id").ToString()
            Me.Name = row("name").ToString()
            ' The column test guards the lookup. IsDate checks the text with the current culture,
            ' and CDate then converts that same text.
            If row.Table.Columns.Contains("geburtstag") AndAlso IsDate(row("geburtstag").ToString()) Then Me.GebDat = CDate(row("geburtstag").ToString())
            ' This column is required. If it is missing, the exception skips Kürzel, VorName and
            ' the three address fields, while ID, Name and any birth date keep their new values.
            If "w" = row("geschlecht").ToString.ToLower Then
                Me.Geschlecht = True
            Else
                Me.Geschlecht = False
            End If

            ' When the column exists, its value is copied even if empty, through DBNull's "" text.
            If row.Table.Columns.Contains("namenskuerzel") Then Me.Kürzel = row("namenskuerzel").ToString()
            ' The remaining four columns are required and are read in order. A missing "strasse",
            ' for example, also leaves PrivatPLZ and PrivatOrt unset.
            Me.VorName = row("vorname").ToString()
            Me.PrivatStrasse = row("strasse").ToString()
            Me.PrivatPLZ = row("plz").ToString()
            Me.PrivatOrt = row("ort").ToString()


        Catch ex As Exception

        End Try
    End Sub

End Class

<Serializable()>
Public Class objKlasse
    Inherits objPerson
    ''' <summary>
    ''' No constructor or conversion method in this class sets the teacher, so it stays Nothing
    ''' until a caller assigns it.
    ''' </summary>
    Public KlassenLehrer As objLehrer
    Private _ID As String = ""
    Private _Name As String = ""
    ''' <summary>
    ''' Both school-year dates hold Date's default until assigned, because nothing in this class
    ''' sets them.
    ''' </summary>
    Public Schuljahrbeginn As Date
    Public Schuljahrende As Date
    Public DarstFarbe As Integer
    Public Kategorie1 As Integer
    Public Kategorie2 As Integer
    Public Oberstufe_JN As Boolean
    Public Jahrgangstufe As Integer
    Public BSST_BLDG_ID As Integer
    Public Overrides Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Trim(Value)
        End Set
    End Property
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    Sub New()
    End Sub
    ''' <summary>
    ''' The display text comes first and the ID second. The ID is trimmed, but the text is kept as
    ''' given.
    ''' </summary>
    Sub New(ByVal u_Bezeichnung As String, ByVal u_ID As String)
        Name = u_Bezeichnung
        ID = u_ID
    End Sub
    Public ReadOnly Property DarstinLBX() As String
        Get
            Return Name
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Name
    End Function
    Public Sub zeigeDetails()
    End Sub
    ''' <summary>
    ''' The class takes its Bezeichnung as Name.
    ''' </summary>
    Public Sub ConvertFromEntitiesKlasse(ByVal kla As InventoryBibliothek.InvBase)
        ' Only ID and Name change, and the ID is trimmed on the way in. A Nothing argument throws
        ' at the first member access.
        With kla
            ID = .Id
            Name = .Bezeichnung
        End With
    End Sub
End Class

''' <summary>
''' Unlike its sibling record classes, this one has no DarstinLBX property, so only ToString
''' supplies its display text.
''' </summary>
<Serializable()>
Public Class objGruppe
    Inherits objPerson
    Private _ID As String = ""
    Private _Name As String = ""
    Public Schuljahrbeginn As Date
    Public Schuljahrende As Date
    Public DarstFarbe As Integer
    Public Kategorie1 As Integer
    Public Kategorie2 As Integer
    Public Oberstufe_JN As Boolean
    Public Jahrgangstufe As Integer
    Public BSST_BLDG_ID As Integer
    ''' <summary>
    ''' These three strings start as "" instead of Nothing, so they can be concatenated or tested
    ''' for emptiness without a null check.
    ''' </summary>
    Public Jahrgang As String = ""
    Public Fach As String = ""
    Public Gruppenleiter As String = ""

    Public Overrides Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Trim(Value)
        End Set
    End Property
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    Sub New()
    End Sub
    Sub New(ByVal u_Bezeichnung As String, ByVal u_ID As String)
        Name = u_Bezeichnung
        ID = u_ID
    End Sub
    Public Overrides Function ToString() As String
        Return Name
    End Function
    Public Sub zeigeDetails()
    End Sub
End Class

''' <summary>
''' Holds only the ID and name shared by objPerson, with the ID trimmed and the name kept as given.
''' </summary>
<Serializable()>
Public Class objSchuljahr
    Inherits objPerson
    Private _ID As String = ""
    Private _Name As String = ""

    Public Overrides Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Trim(Value)
        End Set
    End Property
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    Sub New()
    End Sub
    Sub New(ByVal u_Bezeichnung As String, ByVal u_ID As String)
        Name = u_Bezeichnung
        ID = u_ID
    End Sub
    Public ReadOnly Property DarstinLBX() As String
        Get
            Return Name
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Name
    End Function
    Public Sub zeigeDetails()
    End Sub

End Class
''' <summary>
''' Not an objPerson. The path properties are independent, so setting the full path does not update
''' the folder, file name or extension.
''' </summary>
<Serializable()>
Public Class objDatei
    Private _ID As String = ""
    Private _Name As String = ""
    Private _FilePfad As String = ""
    Private _Pfad As String = ""
    Private _Filename As String = ""
    Private _Filetyp As String = ""  'Endung

    ''' <summary>
    ''' This class declares its own ID, which is trimmed just as in the objPerson subclasses.
    ''' </summary>
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Trim(Value)
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Each of the four path properties stores its value as given, with no check that it is a valid
    ''' path.
    ''' </summary>
    Public Property PfadFilekompl() As String
        Get
            Return _FilePfad
        End Get
        Set(ByVal Value As String)
            _FilePfad = Value
        End Set
    End Property
    Public Property Pfad_only() As String
        Get
            Return _Pfad
        End Get
        Set(ByVal Value As String)
            _Pfad = Value
        End Set
    End Property
    Public Property Filename_only_wFT() As String
        Get
            Return _Filename
        End Get
        Set(ByVal Value As String)
            _Filename = Value
        End Set
    End Property
    Public Property Filetyp() As String
        Get
            Return _Filetyp
        End Get
        Set(ByVal Value As String)
            _Filetyp = Value
        End Set
    End Property


    Sub New()
    End Sub
    Sub New(ByVal u_Bezeichnung As String, ByVal u_ID As String)
        Name = u_Bezeichnung
        ID = u_ID
    End Sub
    Public ReadOnly Property DarstinLBX() As String
        Get
            Return Name
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Name
    End Function
    Public Sub zeigeDetails()
    End Sub

End Class
<Serializable()>
Public Class objLieferant
    Inherits objPerson
    Private _ID As String = ""
    Private _Name As String = ""

    ''' <summary>
    ''' Because the ID is not trimmed, " 7" and "7" stay different values when IDs are compared.
    ''' </summary>
    Public Overrides Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Value
        End Set
    End Property
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    Sub New()
    End Sub
    Sub New(ByVal u_Bezeichnung As String, ByVal u_ID As String)
        Name = u_Bezeichnung
        ID = u_ID
    End Sub
    Public ReadOnly Property DarstinLBX() As String
        Get
            Return Name
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Name
    End Function
    Public Sub zeigeDetails()
    End Sub
End Class


''' <summary>
''' The two counters are stored separately from the two lists and are not derived from them, so
''' callers must keep them in step.
''' </summary>
Public Class objKlassenAnalyse

    ''' <summary>
    ''' Each new analysis starts with empty lists and both counters at 0.
    ''' </summary>
    Private _ID As String = ""
    Private _Name As String = ""
    ''' <summary>
    ''' The lists are created per instance, so the getters never return Nothing unless Nothing is
    ''' assigned through a setter.
    ''' </summary>
    Private _SchuelerOhneLM As New List(Of objSchueler)
    Private _SchuelerMitLM As New List(Of objSchueler)
    ''' <summary>
    ''' The list is untyped, so whatever a caller stores must be cast when read back.
    ''' </summary>
    Private _VariantenLMListen As New ArrayList
    ''' <summary>
    ''' Nothing in this class sets the flag. It only carries a value that callers set and read.
    ''' </summary>
    Private _hasErrors As Boolean = False
    Private _CounterSchuelerOhneLM As Integer = 0
    Private _CounterSchuelerMitLM As Integer = 0
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' The ID is trimmed here just as in the objPerson subclasses, although this class does not
    ''' inherit from them.
    ''' </summary>
    Public Property ID As String
        Set(value As String)
            _ID = Trim(value)
        End Set
        Get
            Return _ID
        End Get
    End Property

    Public Property Name As String
        Set(value As String)
            _Name = value
        End Set
        Get
            Return _Name
        End Get
    End Property

    Public Property SchuelerOhneLM As List(Of objSchueler)
        Set(value As List(Of objSchueler))
            ' The caller's list reference is stored, not copied, so later changes the caller makes
            ' to that list show up here.
            _SchuelerOhneLM = value
        End Set
        Get
            Return _SchuelerOhneLM
        End Get
    End Property

    Public Property SchuelerMitLM As List(Of objSchueler)
        Set(value As List(Of objSchueler))
            _SchuelerMitLM = value
        End Set
        Get
            Return _SchuelerMitLM
        End Get
    End Property

    Public Property VariantenLMListen As ArrayList
        Set(value As ArrayList)
            _VariantenLMListen = value
        End Set
        Get
            Return _VariantenLMListen
        End Get
    End Property

    Public Property hasErrors As Boolean
        Set(value As Boolean)
            _hasErrors = value
        End Set
        Get
            Return _hasErrors
        End Get
    End Property

    Public Property CounterSchuelerOhneLM As Integer
        Set(value As Integer)
            _CounterSchuelerOhneLM = value
        End Set
        Get
            Return _CounterSchuelerOhneLM
        End Get
    End Property

    Public Property CounterSchuelerMitLM As Integer
        Set(value As Integer)
            _CounterSchuelerMitLM = value
        End Set
        Get
            Return _CounterSchuelerMitLM
        End Get
    End Property

End Class

<Serializable()>
Public Class objExemplar
    Inherits objPerson
    Private _ID As String = ""
    Private _Name As String = ""
    ''' <summary>
    ''' These public fields stay Nothing until initfromDatarow assigns them.
    ''' </summary>
    Public buchid As String
    Public isbnnr As String
    Public buchtitel1 As String
    Public buchtitel2 As String
    Public autoren As String
    Public herausgeber As String
    Public leihschuelerid As String
    Public leihlehrerid As String
    Public bemerkungen As String

    Sub New()
    End Sub
    Public Overrides Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal Value As String)
            _ID = Value
        End Set
    End Property
    Public Overrides Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Shows only the first title. Name is not set by initfromDatarow.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' On an instance that initfromDatarow has not filled, this returns Nothing.
        Return buchtitel1
    End Function
    Public Sub ShowData()
    End Sub
    ''' <summary>
    ''' A missing column or failed conversion stops the assignment at that field and is swallowed.
    ''' Fields already set keep their new values.
    ''' </summary>
    Public Sub initfromDatarow(ByVal row As DataRow)
        Try
            ' Columns are read in this fixed order. A missing "autoren" column, for example,
            ' leaves buchtitel2, herausgeber, ID, isbnnr and both lending IDs unset, while a
            ' DBNull value becomes "".
            buchid = row("buchid").ToString()
            buchtitel1 = row("buchtitel1").ToString()
            bemerkungen = row("bemerkungen").ToString()
            autoren = row("autoren").ToString()
            buchtitel2 = row("buchtitel2").ToString()
            herausgeber = row("herausgeber").ToString()
            ' The ID goes through the property, so it is kept untrimmed.
            Me.ID = row("id").ToString()
            isbnnr = row("isbnnr").ToString()
            leihlehrerid = row("leihlehrerid").ToString()
            leihschuelerid = row("leihschuelerid").ToString()

        Catch ex As Exception

        End Try

    End Sub
End Class

''' <summary>
''' One reminder entry for a borrowed copy. MW_BU_INDI_ID is the value that GetDataGridinfos matches
''' against the grid's "id" column.
''' </summary>
Public Class objMahnwesen

    ''' <summary>
    ''' Stands in for a DBNull creation or edit date after loading.
    ''' </summary>
    Public _DefaultDate As Date = CDate("01.01.1900")
    Private _MW_ID As Long
    Public MW_SCH_ID As String
    Public MW_LEH_ID As String
    Private _MW_BU_INDI_ID As String
    ''' <summary>
    ''' This text is set only from MW_STATUS inside InitFromDatarow. A later direct change to
    ''' MW_STATUS does not update it.
    ''' </summary>
    Private _MW_STATUSstr As String = ""
    Public MW_STATUS As helper.enuStatusMahnwesen
    Private _MW_BEMERKUNG As String = ""
    Private _Buchtitel1 As String = ""
    Private _Buchtitel2 As String = ""
    ''' <summary>
    ''' The price is kept as text exactly as the row supplies it, so no number format or parsing is
    ''' applied here.
    ''' </summary>
    Private _Preis As String = String.Empty
    ''' <summary>
    ''' Both dates hold Date's default until InitFromDatarow assigns either a value or _DefaultDate.
    ''' </summary>
    Private _MW_DAT_ANLAGE As Date
    Private _MW_DAT_BEARBEITET As Date

    Public Property MW_ID As Long
        Get
            Return _MW_ID
        End Get
        Set(value As Long)
            _MW_ID = value
        End Set
    End Property

    Public Property MW_BU_INDI_ID As String
        Get
            Return _MW_BU_INDI_ID
        End Get
        Set(value As String)
            _MW_BU_INDI_ID = value
        End Set
    End Property

    Public Property MW_STATUSstr As String
        Get
            Return _MW_STATUSstr
        End Get
        Set(value As String)
            _MW_STATUSstr = value
        End Set
    End Property

    Public Property MW_BEMERKUNG As String
        Get
            Return _MW_BEMERKUNG
        End Get
        Set(value As String)
            _MW_BEMERKUNG = value
        End Set
    End Property

    Public Property Buchtitel1 As String
        Get
            Return _Buchtitel1
        End Get
        Set(value As String)
            _Buchtitel1 = value
        End Set
    End Property

    Public Property Buchtitel2 As String
        Get
            Return _Buchtitel2
        End Get
        Set(value As String)
            _Buchtitel2 = value
        End Set
    End Property

    Public Property Preis As String
        Get
            Return _Preis
        End Get
        Set(value As String)
            _Preis = value
        End Set
    End Property

    Public Property MW_DAT_ANLAGE As Date
        Get
            Return _MW_DAT_ANLAGE
        End Get
        Set(value As Date)
            _MW_DAT_ANLAGE = value
        End Set
    End Property

    Public Property MW_DAT_BEARBEITET As Date
        Get
            Return _MW_DAT_BEARBEITET
        End Get
        Set(value As Date)
            _MW_DAT_BEARBEITET = value
        End Set
    End Property

    ''' <summary>
    ''' Only the three title and price columns are optional. A missing required column throws, the
    ''' error is swallowed, and later fields keep their defaults.
    ''' </summary>
    Public Sub InitFromDatarow(ByVal row As DataRow)
        ' This outer handler swallows any failure after the ID step. Each field assigned before
        ' the failure keeps its value.
        Try
            Try

                ' The ID goes through CInt, so it must fit an Integer even though the property is
                ' a Long. If it fails, MW_ID stays 0 and loading continues.
                Me.MW_ID = CInt(row("MW_ID"))
            Catch ex As Exception

            End Try
            ' The three ID columns are required, and DBNull becomes "" through ToString.
            Me.MW_SCH_ID = row("MW_SCH_ID").ToString()
            Me.MW_LEH_ID = row("MW_LEH_ID").ToString()
            Me.MW_BU_INDI_ID = row("MW_BU_INDI_ID").ToString()
            ' A DBNull status makes CInt throw, which skips the status text, the remark, the
            ' titles, the price and both dates.
            Me.MW_STATUS = CInt(row("MW_STATUS"))
            ' An undefined status number gives its digits here instead of a name.
            Me.MW_STATUSstr = Me.MW_STATUS.ToString
            Me.MW_BEMERKUNG = row("MW_BEMERKUNG").ToString()
            ' Each optional column is looked up only after checking that it exists, so an absent
            ' column leaves its field at "".
            If row.Table.Columns.Contains("buchtitel1") Then
                Me.Buchtitel1 = row("buchtitel1").ToString
            End If
            If row.Table.Columns.Contains("buchtitel2") Then
                Me.Buchtitel2 = row("buchtitel2").ToString
            End If
            If row.Table.Columns.Contains("schuelerekpreis") Then
                Me.Preis = row("schuelerekpreis").ToString
            End If


            ' A null date becomes _DefaultDate, but a missing date column throws instead. The
            ' field then keeps Date's default rather than _DefaultDate.
            If IsDBNull(row("MW_DAT_ANLAGE")) Then
                Me.MW_DAT_ANLAGE = Me._DefaultDate
            Else
                ' When the column holds a DateTime, CDate just converts the boxed value. A text
                ' value would be parsed with the current culture.
                Me.MW_DAT_ANLAGE = CDate(row("MW_DAT_ANLAGE"))
            End If
            ' The edit date is handled like the creation date. A null value gets _DefaultDate, and
            ' a missing column stops loading with Date's default left in place.
            If IsDBNull(row("MW_DAT_BEARBEITET")) Then
                Me.MW_DAT_BEARBEITET = Me._DefaultDate
            Else
                Me.MW_DAT_BEARBEITET = CDate(row("MW_DAT_BEARBEITET"))
            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
