' Looks up book data by ISBN: it loads a search results page in a WinForms WebBrowser, reads the
' visible text and images, and writes title, author, publisher, price and a cover image back into
' dataset rows. InternetPageManager walks the rows and calls LookupISBN, which reaches
' LookupAmazon.AskAmazon. AskAmazon sets the shared ISBN property, loads the page through the base
' GetWebPage, parses the text into the lookup properties, and only then downloads an image into
' the Temp folder. The manager then copies that image next to the application data. BrowserFun
' reuses the same polling page load to read short plain-text answers from a URL.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports mshtml

Public Partial Class BrowserFun
    Inherits INetLookupBase

    ''' <summary>
    ''' Loads the URL synchronously by polling ReadyState and pumping messages. It maps a body text
    ''' of exactly "1" or "2" to that number and anything else to 0. Any exception, such as a
    ''' malformed URL, skips to the final return of 88.
    ''' </summary>
    Public Function GetWebPageResponse2019(ByVal PrimaryUrl As String) As Integer
        Try
            If WB1 Is Nothing Then
                WB1 = New WebBrowser
            End If
            Dim url As New Uri(PrimaryUrl)
            WB1.Url = url
            ' Sleep plus DoEvents lets the browser control process its messages on the UI thread.
            ' Without DoEvents, ReadyState would never reach Complete and the loop would not end.
            While WB1.ReadyState <> WebBrowserReadyState.Complete
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            End While

            ' The comparison is exact, so a body of "1" followed by a newline or spaces falls
            ' through to the 0 result.
            If WB1.DocumentText = "1" Then
                Return 1
            ElseIf WB1.DocumentText = "2" Then
                Return 2
            ElseIf WB1.DocumentText = "0" Then
                Return 0
            End If
            Return 0

        Catch ex As Exception
        End Try
        Return 88
    End Function

    ''' <summary>
    ''' Uses the same blocking load as GetWebPageResponse2019, but gives True only when the whole
    ''' document text equals "YES". Load errors are swallowed and yield False.
    ''' </summary>
    Public Function GetWebPageResponse(ByVal PrimaryUrl As String) As Boolean
        Try
            If WB1 Is Nothing Then
                WB1 = New WebBrowser
            End If
            Dim url As New Uri(PrimaryUrl)
            WB1.Url = url
            While WB1.ReadyState <> WebBrowserReadyState.Complete
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            End While

            If WB1.DocumentText = "YES" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
        End Try
        Return False
    End Function

End Class

''' <summary>
''' Base for page lookups. The WebBrowser is created lazily by whichever load method runs first and
''' then reused. The parsed book fields live here, so one parse fills them and the caller reads them
''' afterwards.
''' </summary>
Public MustInherit Class INetLookupBase
    Public WB1 As WebBrowser
    Protected _USERAppPath As String
    Protected _SaveImagePath As String
    ''' <summary>
    ''' Prefix of the search URL. GetWebPage appends the ISBN directly to it.
    ''' </summary>
    Protected _PrimaryUrl As String

    Public Delegate Sub delLoadingpage()

    Public Event EVELoadingPage As delLoadingpage

    Private _Preis As String

    Private _Titel1 As String

    Private _Titel2 As String

    Private _Autor As String

    Private _Herausgeber As String
    Private _isbn As String

    ''' <summary>
    ''' Supplies ClearISBN and the error reporter EM used by the download and parse steps.
    ''' </summary>
    Protected m_Plausi As Plausibilitaet

    Public Sub New(ByRef _Plausi As Plausibilitaet)

        m_Plausi = _Plausi
    End Sub
    Public Property Preis() As String
        Get
            Return _Preis
        End Get
        Set(ByVal Value As String)
            _Preis = Value
        End Set
    End Property

    Public Property Titel1() As String
        Get
            Return _Titel1
        End Get
        Set(ByVal Value As String)
            _Titel1 = Value
        End Set
    End Property

    Public Property Titel2() As String
        Get
            Return _Titel2
        End Get
        Set(ByVal Value As String)
            _Titel2 = Value
        End Set
    End Property

    Public Property Autor() As String
        Get
            Return _Autor
        End Get
        Set(ByVal Value As String)
            _Autor = Value
        End Set
    End Property

    Public Property Herausgeber() As String
        Get
            Return _Herausgeber
        End Get
        Set(ByVal Value As String)
            _Herausgeber = Value
        End Set
    End Property

    Public Property ISBN() As String
        Get
            Return _isbn
        End Get
        Set(ByVal Value As String)
            _isbn = Value
        End Set
    End Property

    ''' <summary>
    ''' Saves the image as _SaveImagePath plus the cleaned ISBN plus ".jpg", so ISBN must be set
    ''' before calling. A failed download is reported through EM and yields False rather than
    ''' throwing.
    ''' </summary>
    Protected Function DownloadImageFromUrl(ByVal webAddress As String) As Boolean
        Try

            Dim filedownload As Net.WebClient = New Net.WebClient
            filedownload.DownloadFile(webAddress, _SaveImagePath & m_Plausi.ClearISBN(ISBN) & ".jpg")

            Return True
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "Fehler bei Download Bilddatei.")
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Builds the URL from _PrimaryUrl and the current ISBN, then blocks until loading completes.
    ''' It raises EVELoadingPage on every 100 ms poll so a listener can show progress. Exceptions
    ''' end the method silently, leaving WB1 with whatever it loaded last.
    ''' </summary>
    Protected Sub GetWebPage()
        Try
            If WB1 Is Nothing Then
                WB1 = New WebBrowser
            End If
            Dim s As String = _PrimaryUrl & ISBN
            Dim url As New Uri(s)
            WB1.Url = url
            While WB1.ReadyState <> WebBrowserReadyState.Complete
                RaiseEvent EVELoadingPage()
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            End While
        Catch ex As Exception
        End Try
    End Sub


End Class

''' <summary>
''' Parses a search results page: text lines give title, author, publisher and price, and the first
''' image whose href matches no list fragment becomes the cover.
''' </summary>
Public Class LookupAmazon
    Inherits INetLookupBase

    Private BlackList As Generic.List(Of String) = New Generic.List(Of String)
    ''' <summary>
    ''' Index of the line holding the result-count phrase. CheckPreferences sets it, and the Filter
    ''' methods read relative to it.
    ''' </summary>
    Private startErgIndex As Integer = 0

    Public Sub New(ByVal USERAppPath As String, ByRef _Plausi As Plausibilitaet)
        MyBase.New(_Plausi)

        ' Temp folder for downloaded images. The manager later copies files from a Temp folder
        ' under the same path.
        _SaveImagePath = USERAppPath & "\Temp\"

        ' The query string ends with the keyword parameter so that the ISBN appended by GetWebPage
        ' becomes the search term.
        _PrimaryUrl = "http://www.amazon.de/s/ref=nb_sb_noss?__mk_de_DE=%C5M%C5Z%D5%D1&url=search-alias%3Daps&field-keywords="


        PopulateBlacklist()
    End Sub

    ''' <summary>
    ''' Href fragments of images to be told apart from the cover. AnfrageAmazonGetPic compares each
    ''' image href against them by substring.
    ''' </summary>
    Private Sub PopulateBlacklist()
        BlackList.Add("navPackedSprites")
        BlackList.Add("transparent-pixel")
        BlackList.Add("stars-4-")
        BlackList.Add("powered-by-")
        BlackList.Add("btn-")
        BlackList.Add("loadIndicator-label.")
        BlackList.Add("no_lists_image.")
        BlackList.Add("no-img-sm")
        BlackList.Add("advertisement-sm-head")
        BlackList.Add("navAmazonLogoFooter.")
        BlackList.Add("stars-")
        BlackList.Add("popover-border")
        BlackList.Add("_shoes_")
        BlackList.Add("sticker")
        BlackList.Add("Beacon")
        BlackList.Add("sprites")
        BlackList.Add("fls-eu.ama")
        BlackList.Add("buttons")
        BlackList.Add(".gif")
        BlackList.Add("student")

    End Sub

    ''' <summary>
    ''' Text parsing runs first, and the image download happens only when it succeeded. The return
    ''' value reflects the text parse alone, not the download.
    ''' </summary>
    Public Function AskAmazon(ByVal ISBN As String) As Boolean
        Dim retval As Boolean = False
        ' Must be set before GetWebPage, which builds the URL from the property rather than from
        ' the parameter.
        Me.ISBN = ISBN
        GetWebPage()
        If Not WB1.Document Is Nothing Then
            Dim HTMLDOC As IHTMLDocument2 = CType(WB1.Document.DomDocument, IHTMLDocument2)

            If Not HTMLDOC Is Nothing Then

                retval = AnfrageAnAmazon()

                If retval Then
                    AnfrageAmazonGetPic(HTMLDOC, ISBN)
                End If

            End If
        End If
        Return retval
    End Function

    Private Function AnfrageAmazonGetPic(ByRef IDoc As IHTMLDocument2, ByVal ISBN As String) As Boolean
        ' Walks the images in document order and stops at the first one that downloads. For each
        ' image the flag starts True and becomes False as soon as the href contains any list
        ' entry. Only images whose flag stays True are downloaded.
        For Each Item As HTMLImg In IDoc.images
            Dim IsBlackListed As Boolean = True
            Dim s1 As String = Item.href
            For Each element As String In BlackList
                If s1.Contains(element) Then
                    IsBlackListed = False
                    Exit For
                End If
            Next

            If IsBlackListed Then

                Try
                    If Me.DownloadImageFromUrl(Item.href) Then

                        Return True
                    End If
                Catch ex As Exception
                    m_Plausi.EM.InfoHandling("Keine Internetverbindung?" & vbCrLf & ex.Message)
                    Return False
                End Try
            End If


        Next

        Return False

    End Function

    ''' <summary>
    ''' Searches only the direct DIV children of BODY. The first DIV whose text contains the cleaned
    ''' ISBN and passes FilterElementsOut yields True. Otherwise a DIV containing " Treffer" hands
    ''' its lines to Logic2. Exceptions are reported and give False.
    ''' </summary>
    Private Function AnfrageAnAmazon() As Boolean
        Try
            For Each element As HtmlElement In WB1.Document.All
                If element.TagName = "BODY" Then
                    For Each inner As HtmlElement In element.Children
                        If inner.TagName = "DIV" Then
                            If inner.InnerText IsNot Nothing Then

                                ' InnerText lines end in CR LF, so splitting on LF leaves a
                                ' trailing CR on lines. killLeerStrings accounts for this.
                                Dim infos() As String = inner.InnerText.Split(Chr(10))
                                ' AndAlso means a DIV that contains the ISBN but fails the filter
                                ' can still fall to the " Treffer" branch.
                                If inner.InnerText.Contains(m_Plausi.ClearISBN(Me.ISBN)) AndAlso FilterElementsOut(killLeerStrings(infos)) Then
                                    Return True

                                ElseIf inner.InnerText.Contains(" Treffer") Then

                                    Return Logic2(infos)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            Return False

        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "AnfrageAnAmazon")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Keeps lines that are not blank and not the related-search line, growing the array one slot
    ''' per kept line. VB Trim removes only spaces, so a line holding just CR has to be compared
    ''' explicitly. If anything throws, the original array is returned unfiltered.
    ''' </summary>
    Private Function killLeerStrings(ByVal infos() As String) As String()
        Try
            Dim neuLine(0) As String
            Dim Index As Integer = 0
            For Each line As String In infos

                If Trim(line) = "" Or Trim(line) = Chr(13) Or Trim(line) = (Chr(13) + Chr(10)) Or line.Contains("Verwandte Suchbegriffe:") Then
                Else
                    ReDim Preserve neuLine(Index)
                    neuLine(Index) = line
                    Index += 1
                End If
            Next
            Return neuLine
        Catch ex As Exception
            m_Plausi.EM.ErrorHandlingSilent(ex, "killLeerStrings" & vbCrLf & ex.Message)
        End Try
        Return infos

    End Function

    Private Function Logic2(ByVal infos() As String) As Boolean
        If infos(7).Length > 1 Then
            Titel1 = Trim(Microsoft.VisualBasic.Right(infos(7), infos(7).Length - 2))

        ElseIf infos(8).Length > 1 Then
            Titel1 = Trim(infos(8))

        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the no-hits phrase appears. It records the index of the first line with
    ''' the one- or two-result phrase and returns True. When neither phrase appears it still returns
    ''' True, with startErgIndex left at 0.
    ''' </summary>
    Private Function CheckPreferences(ByVal infos() As String) As Boolean
        Dim i As Integer = 0
        startErgIndex = 0
        For Each line As String In infos
            Try
                If line.Contains("ergab leider keine Produkttreffer.") Then
                    Return False
                ElseIf line.Contains("1 Ergebnis für") Then
                    startErgIndex = i
                    Return True
                ElseIf line.Contains("2 Ergebnisse für") Then
                    startErgIndex = i
                    Return True
                End If
            Catch ex As Exception
                m_Plausi.EM.ErrorHandlingSilent(ex, "CheckPreferences #78348t74" & vbCrLf & ex.Message)
            End Try

            i += 1
        Next
        Return True
    End Function

    ''' <summary>
    ''' Order matters. CheckPreferences sets startErgIndex first, and FilterTitel1 runs after
    ''' FilterAutor so that it can overwrite Autor from the title line.
    ''' </summary>
    Private Function FilterElementsOut(ByVal infos() As String) As Boolean
        If CheckPreferences(infos) Then
            FilterPreis(infos)
            FilterAutor(infos)
            Return FilterTitel1(infos)
        End If
        Return False

    End Function

    ''' <summary>
    ''' Reads the line two below the result-count line. Every "von" is turned into "&amp;&amp;&amp;"
    ''' and the text is split on each '&amp;' character. For example, "Titel von Autor" gives "Titel
    ''' ", "", "", " Autor" (length 4), and "X von Y von Z" gives length 7. Empty parts are skipped
    ''' when counting. Errors inside the split are swallowed, so the method still returns True.
    ''' </summary>
    Private Function FilterTitel1(ByVal infos() As String) As Boolean
        Try
            Dim test2 As String
            test2 = infos(startErgIndex + 2)
            If Not Trim(test2) = "" Then
                ' Limits the line to 254 characters and replaces quotes and line breaks with
                ' spaces before splitting.
                Dim TestText As String = Trim(Microsoft.VisualBasic.Left(test2, 254))
                TestText = TestText.Replace("'", " ")
                TestText = TestText.Replace(Chr(13), " ")
                TestText = TestText.Replace(Chr(10), " ")

                Try
                    ' The replacement also hits "von" inside longer words, which changes the part
                    ' count.
                    Dim test2split() As String = TestText.Replace("von", "&&&").ToString.Split("&&&".ToCharArray)
                    Dim PartCounter As Integer = 0
                    ' Length 1 means the line had neither "von" nor '&', so the whole line becomes
                    ' the title.
                    If test2split.Length = 1 Then
                        'autor ist auslassen?
                        Me.Titel1 = Trim(test2split(0))
                        Return True
                    ElseIf test2split.Length = 4 Then

                        For Each part As String In test2split
                            If part.Contains("DVD`s die man haben muss") Or part.Contains("Best Movies Ever") Then
                                Return False
                            End If
                            If Not part = "" Then
                                PartCounter += 1
                                If PartCounter = 1 Then
                                    ' Drops a leading list marker. For example, "1. Foo" loses
                                    ' three characters and becomes "Foo".
                                    If Microsoft.VisualBasic.Left(part, 2) = "1." Then
                                        part = Microsoft.VisualBasic.Right(part, part.Length - 3)
                                    End If
                                    If Trim(Titel1) <> Trim(part) Then
                                        ' In this branch the title is written only when it is
                                        ' still blank, so a title already set by Logic2 or by the
                                        ' caller is kept.
                                        If Trim(Titel1) = "" Then
                                            Titel1 = Trim(part)
                                        End If
                                    End If
                                ElseIf PartCounter = 2 Then
                                    Autor = part
                                ElseIf PartCounter = 3 Then
                                    Herausgeber = part
                                End If
                            End If
                        Next

                        Return True
                    ElseIf test2split.Length = 5 Then

                        For Each part As String In test2split
                            If Not part = "" Then
                                PartCounter += 1
                                If PartCounter = 1 Then
                                    If Microsoft.VisualBasic.Left(part, 2) = "1." Then
                                        part = Microsoft.VisualBasic.Right(part, part.Length - 3)
                                    End If
                                    Titel1 = part

                                ElseIf PartCounter = 2 Then
                                    Titel1 = Titel1 + " " & part
                                ElseIf PartCounter = 3 Then
                                    Autor = part
                                End If
                            End If
                        Next

                        Return True
                    ElseIf test2split.Length = 7 Then

                        For Each part As String In test2split
                            If Not part = "" Then
                                PartCounter += 1
                                If PartCounter = 1 Then
                                    If Microsoft.VisualBasic.Left(part, 2) = "1." Then
                                        part = Microsoft.VisualBasic.Right(part, part.Length - 3)
                                    End If
                                    Titel1 = part

                                ElseIf PartCounter = 2 Then
                                    Titel1 = Titel1 + " von " & part
                                ElseIf PartCounter = 3 Then
                                    Autor = part
                                End If
                            End If
                        Next

                        Return True
                    End If
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception
            m_Plausi.EM.ErrorHandling(ex, "Fehler beim Mappen der Netz-Daten")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Takes the first line after the result-count line that contains "EUR " and keeps only its
    ''' digits. A comma is then inserted before the last two digits, so "EUR 12,99" becomes "1299"
    ''' and then "12,99". With fewer than two digits, Insert gets a negative index and throws, and
    ''' the catch leaves Preis empty.
    ''' </summary>
    Private Sub FilterPreis(ByVal infos() As String)
        Try
            Dim strPREIS As String = ""
            Dim index As Integer = 0
            Dim line As String
            For Each line In infos
                If index > startErgIndex Then
                    If line.Contains("EUR ") Then
                        strPREIS = line
                        Exit For
                    End If
                End If
                index += 1
            Next


            Me.Preis = ""
            For Each item As Char In strPREIS
                If IsNumeric(item) Then
                    Me.Preis &= item
                End If
            Next

            Me.Preis = Me.Preis.Insert((Me.Preis.Length - 2), ",")
        Catch ex As Exception
            Me.Preis = ""
        End Try

    End Sub

    ''' <summary>
    ''' Uses the first line after the result-count line that contains "von ". Every "von " is
    ''' removed from it. If no line matches, Autor keeps its earlier value.
    ''' </summary>
    Private Sub FilterAutor(ByVal infos() As String)
        Try
            Dim index As Integer = 0
            Dim line As String
            For Each line In infos
                If index > startErgIndex Then
                    If line.Contains("von ") Then

                        Me.Autor = line.Replace("von ", "")
                        Exit For
                    End If
                End If
                index += 1
            Next

        Catch ex As Exception
            Me.Autor = ""
        End Try
    End Sub

End Class

''' <summary>
''' Runs a lookup for each dataset row and forwards the lookup's loading event to its own listeners.
''' </summary>
Public Class InternetPageManager

    Public Delegate Sub delLoadingpage()

    Public Event EVELoadingPage As delLoadingpage


    Private WB1 As Windows.Forms.WebBrowser

    Private opt_Bestandsdaten_change As Boolean
    Private m_Plausi As Plausibilitaet
    Private m_USERAppPath As String
    Private m_dsBU_BESTA As DataSet

    Public _lookupAmazon As LookupAmazon

    Private _ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Private Property ToolStripProgressBar1() As System.Windows.Forms.ToolStripProgressBar
        Get
            Return _ToolStripProgressBar1
        End Get
        Set(ByVal value As System.Windows.Forms.ToolStripProgressBar)
            _ToolStripProgressBar1 = value
        End Set
    End Property

    Public Sub New(ByVal u_Plausi As Plausibilitaet, ByVal u_USERAppPath As String)
        m_Plausi = u_Plausi
        m_USERAppPath = u_USERAppPath
        _lookupAmazon = New LookupAmazon(m_USERAppPath, m_Plausi)
        ' Re-raising through localLoadingPage lets forms subscribe to the manager without reaching
        ' into _lookupAmazon.
        AddHandler Me._lookupAmazon.EVELoadingPage, AddressOf Me.localLoadingPage
        Try
            ' The Temp folder is emptied on every construction, so images from earlier runs are
            ' not copied again. The sleep gives the delete time to settle before the folder is
            ' recreated. A failure is reported silently and construction continues.
            If IO.Directory.Exists(m_USERAppPath & "Temp\") Then
                IO.Directory.Delete(m_USERAppPath & "Temp\", True)
                Threading.Thread.Sleep(500)
            End If
            IO.Directory.CreateDirectory(m_USERAppPath & "Temp\")
        Catch ex As Exception
            m_Plausi.EM.InfoHandlingSilent("Masterform checkISBNInstant" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub localLoadingPage()
        RaiseEvent EVELoadingPage()
    End Sub

    ''' <summary>
    ''' The progress bar maximum is the row count, and PerformStep runs for every row, including
    ''' skipped ones, so the bar ends full. Any exception stops the loop, and the message asks the
    ''' user to start again.
    ''' </summary>
    Public Sub StartISBN(ByVal u_opt_Bestandsdaten_change As Boolean, ByRef u_WB1 As Windows.Forms.WebBrowser, ByRef u_ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar, ByRef u_dsBU_BESTA As DataSet)
        Try
            Me.opt_Bestandsdaten_change = u_opt_Bestandsdaten_change
            Me.ToolStripProgressBar1 = u_ToolStripProgressBar1
            Me.WB1 = u_WB1
            Me.m_dsBU_BESTA = u_dsBU_BESTA
        Catch ex As Exception

        End Try
        Try


            Me.ToolStripProgressBar1.Step = 1
            Me.ToolStripProgressBar1.Minimum = 0
            Me.ToolStripProgressBar1.Value = 0
            Me.ToolStripProgressBar1.Maximum = Me.m_dsBU_BESTA.Tables(0).Rows.Count
            For Each row As DataRow In Me.m_dsBU_BESTA.Tables(0).Rows
                If Not IsDBNull(row("ISBNNr")) Then
                    ' The lookup object is reused, so its fields are cleared to keep one row's
                    ' data from carrying over to the next.
                    _lookupAmazon.Titel1 = ""
                    _lookupAmazon.Herausgeber = ""
                    _lookupAmazon.Autor = ""
                    _lookupAmazon.Preis = ""
                    Dim test As String = row("ISBNNr").ToString
                    ' Rows whose final image file already exists are skipped entirely, without a
                    ' lookup.
                    If Not System.IO.File.Exists(Me.m_USERAppPath + (m_Plausi.ClearISBN(test) & ".jpg")) Then
                        If LookupISBN(test, True) Then
                            ' Titles fill only empty columns. Publisher and author overwrite only
                            ' when the lookup found a value.
                            If row("buchtitel1").ToString = String.Empty Then
                                row("buchtitel1") = _lookupAmazon.Titel1
                            End If
                            If row("buchtitel2").ToString = String.Empty Then
                                row("buchtitel2") = _lookupAmazon.Titel1
                            End If

                            If Not String.IsNullOrEmpty(_lookupAmazon.Herausgeber) Then
                                row("Herausgeber") = _lookupAmazon.Herausgeber
                            End If
                            If Not String.IsNullOrEmpty(_lookupAmazon.Autor) Then
                                row("Autoren") = _lookupAmazon.Autor
                            End If

                            Try
                                Dim PREIS As Double
                                ' TryParse uses the current culture, so "12,99" reads as 12.99
                                ' only where the comma is the decimal separator. A failed parse
                                ' writes nothing, so a row without a price found keeps its own.
                                If Double.TryParse(_lookupAmazon.Preis, PREIS) Then row("listenpreis") = PREIS
                            Catch ex As Exception

                            End Try

                            ' The row is saved before the image copy, so a failed copy does not
                            ' lose the data update.
                            Me.m_Plausi.updateDB_BU_BESTA_ISBNUpdate(row)
                            Try
                                ' The copy fails and is ignored when no image was downloaded or
                                ' the target already exists.
                                System.IO.File.Copy(m_USERAppPath & "Temp\" & m_Plausi.ClearISBN(test) & ".jpg", m_USERAppPath & m_Plausi.ClearISBN(test) & ".jpg")
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If

                Me.ToolStripProgressBar1.PerformStep()

            Next

            MessageBox.Show("Der Datenabgleich mit dem Internet ist abgeschlossen.")
        Catch ex As Exception
            MessageBox.Show("Der Speichervorgang hat die Internetaktualisierung unterbrochen." + vbCrLf + "Starten Sie den Vorgang erneut." + vbCrLf + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' With nurwennBildnichtvorhanden set, an existing image at the application path plus the ISBN
    ''' as given means no lookup and a result of False. Otherwise the lookup always runs.
    ''' </summary>
    Public Function LookupISBN(ByVal ISBN As String, ByVal nurwennBildnichtvorhanden As Boolean) As Boolean
        Dim returnflag As Boolean = True

        If nurwennBildnichtvorhanden Then
            If Not System.IO.File.Exists(m_USERAppPath + ISBN & ".jpg") Then
                returnflag = StartAbfrage(returnflag, ISBN)
            Else
                returnflag = False
            End If
        Else
            returnflag = StartAbfrage(returnflag, ISBN)
        End If
        Return returnflag
    End Function


    ''' <summary>
    ''' The ByRef parameter receives the same value that is returned, so the caller's variable is
    ''' updated either way.
    ''' </summary>
    Private Function StartAbfrage(ByRef returnflag As Boolean, ByVal ISBN As String) As Boolean

        returnflag = _lookupAmazon.AskAmazon(ISBN)

        Return returnflag

    End Function

End Class
