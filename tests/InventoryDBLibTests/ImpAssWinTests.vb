Imports InventoryDBLib
Imports InventoryBibliothek
Imports OfficeOpenXml

''' <summary>
''' The Excel import assistant under the X display: a SAX host's teacher sheet, written here as
''' .xlsx, is picked in the file dialog, read through ImportZuordnung and written as
''' Tabellen\Lehrer.xml for the program to load.
''' </summary>
<Collection("VB-Bibliothek")>
Public Class ImpAssWinTests
    ''' <summary>
    ''' The collection fixture gives each test the shared database, the form watcher and the
    ''' recorded message boxes.
    ''' </summary>
    Private ReadOnly U As TestUmgebung

    ''' <summary>
    ''' xUnit passes the single VB-Bibliothek fixture into every test instance, so all tests here
    ''' share one watcher and one FormHandler slot.
    ''' </summary>
    Public Sub New(u As TestUmgebung)
        Me.U = u
    End Sub

    ''' <summary>
    ''' Depth-first search in Controls order. It returns the first T for which pruefen is true,
    ''' searching each child's subtree before moving on to the next sibling, and returns Nothing
    ''' when nothing matches.
    ''' </summary>
    Private Shared Function Suche(Of T As Control)(c As Control, pruefen As Func(Of T, Boolean)) As T
        For Each k As Control In c.Controls
            Dim treffer = TryCast(k, T)
            If treffer IsNot Nothing AndAlso pruefen(treffer) Then Return treffer
            ' Every child is searched, not only those of type T, so a button inside a panel or
            ' toolbar container is still found.
            treffer = Suche(k, pruefen)
            If treffer IsNot Nothing Then Return treffer
        Next
        Return Nothing
    End Function

    ''' <summary>Enters the sheet in the open-file dialog whose file box shows the kind (e.g. "Lehrer") and confirms it.</summary>
    Private Shared Function DateiWaehlen(f As Form, art As String, xlsx As String) As Boolean
        ' The caption tells the Open dialog apart from other forms. False leaves the form
        ' unhandled, so the watcher offers it to the handler again on its next round.
        If f.Text <> "Open" Then Return False
        ' The watcher calls this on its own thread, so the typing and the click are posted to the
        ' dialog's UI thread. True is returned at once, before the posted action has run, so the
        ' watcher does not hand the dialog over twice.
        f.BeginInvoke(New Action(Sub()
                                     Suche(Of ComboBox)(f, Function(c) c.Text = art).Text = xlsx
                                     Suche(Of Button)(f, Function(b) b.Text = "Open").PerformClick()
                                 End Sub))
        Return True
    End Function

    ''' <summary>Copies the Tabellen folder the program ships into the folder.</summary>
    Private Shared Sub TabellenKopieren(ordner As String)
        ' File.Copy below does not overwrite, so this is meant for a fresh folder only. The
        ' Tabellen subfolder must exist before the first copy.
        IO.Directory.CreateDirectory(IO.Path.Combine(ordner, "Tabellen"))
        ' RepoDatei climbs from the test binaries until it finds Lehrer.xml. Every file in that
        ' file's folder is copied.
        For Each datei In IO.Directory.GetFiles(IO.Path.GetDirectoryName(TestUmgebung.RepoDatei("WpfInventory/Tabellen/Lehrer.xml")))
            IO.File.Copy(datei, IO.Path.Combine(ordner, "Tabellen", IO.Path.GetFileName(datei)))
        Next
    End Sub

    ''' <summary>
    ''' The sheet is Tabelle1. Entry zeilen(r)(c) goes to cell (r + 1, c + 1) because EPPlus cells
    ''' are 1-based, so row 0 of the array is the sheet's header line.
    ''' </summary>
    Private Shared Sub MappeSchreiben(xlsx As String, zeilen As String()())
        Using paket As New ExcelPackage(New IO.FileInfo(xlsx))
            Dim blatt = paket.Workbook.Worksheets.Add("Tabelle1")
            For r = 0 To zeilen.Length - 1
                For c = 0 To zeilen(r).Length - 1
                    blatt.Cells(r + 1, c + 1).Value = zeilen(r)(c)
                Next
            Next
            paket.Save()
        End Using
    End Sub

    <Fact>
    Public Sub Lehrer_aus_Excel_landen_in_Tabellen_und_der_Dialog_endet_mit_OK()
        ' Each test works in its own folder, and the Plausibilitaet and the copied tables live
        ' there.
        Dim ordner = TestUmgebung.NeuerOrdner()
        Dim p = U.NeuePlausi(ordner)
        ' The setting is assigned through the type, so it stays set for later tests as well. Each
        ' test in this class sets it again itself.
        ConfigurationDatabase.Schulverwaltung = "SAXSVS"
        ' Only the Tabellen folder the program ships lies beside it.
        TabellenKopieren(ordner)

        Dim xlsx = IO.Path.Combine(ordner, "lehrer.xlsx")
        ' Header row plus two teachers. Their Nr values, 17 and 18, are what the assertions expect
        ' as the id column of Lehrer.xml.
        MappeSchreiben(xlsx, {({"Nr", "Geschlecht", "Name", "Vorname", "Geburtsdatum", "Telefon", "Ort", "Strasse"}),
                              ({"17", "w", "Lehmann", "Lena", "01.02.1980", "0911 1", "Fürth", "Hauptstr. 1"}),
                              ({"18", "m", "Berger", "Bernd", "03.04.1975", "0911 2", "Erlangen", "Ringstr. 2"})})

        Dim fenster As New ImpAssWin(helper.enumImpAssWin.importASVSax, p)
        ' The path ends in a separator, so the window's Tabellen output lands inside the test
        ' folder.
        fenster.m_USERAppPath = ordner & "/"
        ' The watcher calls this once for each new form. The import window gets the two clicks,
        ' and every other form goes to DateiWaehlen, which accepts it only if it is the Open
        ' dialog.
        U.FormHandler = Function(f)
                            If f Is fenster Then
                                ' Teachers button, then "import": as a user would click them.
                                f.BeginInvoke(New Action(Sub()
                                                             Suche(Of ToolStrip)(f, Function(t) t.Items.ContainsKey("Lehrer")).Items("Lehrer").PerformClick()
                                                             Suche(Of Button)(f, Function(b) b.Name = "ButtonExecImport").PerformClick()
                                                         End Sub))
                                Return True
                            End If
                            Return DateiWaehlen(f, "Lehrer", xlsx)
                        End Function
        Try
            ' ShowDialog blocks the test thread until the window closes, and the test requires OK
            ' as the result.
            Assert.Equal(DialogResult.OK, fenster.ShowDialog())
        Finally
            ' The handler is cleared in Finally so that no handler is left to act on another
            ' test's forms. Setting it also empties the watcher's set of handled forms.
            U.FormHandler = Nothing
        End Try

        ' Only the teacher import flag may be set.
        Assert.True(fenster.m_impLehrer)
        Assert.False(fenster.m_impSchueler)
        Dim ergebnis As New DataSet
        ergebnis.ReadXml(IO.Path.Combine(ordner, "Tabellen", "Lehrer.xml"))
        Dim lehrer = ergebnis.Tables("Lehrer").Rows.Cast(Of DataRow).ToList()
        ' Both sheet rows arrive in sheet order, with Nr mapped to id.
        Assert.Equal({"17", "18"}, lehrer.Select(Function(r) r("id").ToString()))
        Assert.Equal("Lehmann", lehrer(0)("name"))
        Assert.Equal("Ringstr. 2", lehrer(1)("strasse"))
        Assert.Empty(U.Meldungen())
    End Sub

    <Fact>
    Public Sub Bestand_aus_der_Schulkartei_und_ein_misslungener_zweiter_Versuch()
        Dim ordner = TestUmgebung.NeuerOrdner()
        Dim p = U.NeuePlausi(ordner)
        ConfigurationDatabase.Schulverwaltung = "SAXSVS"
        TabellenKopieren(ordner)

        ' The school register's layout: ISBN, -, title, subtitle, subject, publisher, price.
        Dim xlsx = IO.Path.Combine(ordner, "bestand.xlsx")
        ' The first title ends in a line feed and the second title cell is left empty. The
        ' assertions expect "Mathematik 5" and "" back.
        MappeSchreiben(xlsx, {({"ISBN-Nummer", "Nr", "Titel", "Untertitel", "Fach-Nr.", "Verlagsabkürzung", "Bruttopreis"}),
                              ({"9783120001011", "1", "Mathematik 5" & vbLf, "Arbeitsheft", "12", "KLE", "19,90"}),
                              ({"9783120001028", "2", Nothing, "Lösungen", "12", "CC", "12,50"})})

        Dim fenster As New ImpAssWin(helper.enumImpAssWin.importASVSax, p)
        fenster.m_USERAppPath = ordner & "/"
        U.FormHandler = Function(f)
                            If f Is fenster Then
                                ' Stock file read once; then, with the mapping file emptied, a second try fails.
                                f.BeginInvoke(New Action(Sub()
                                                             Dim knopf = Suche(Of ToolStrip)(f, Function(t) t.Items.ContainsKey("Bestand")).Items("Bestand")
                                                             knopf.PerformClick()
                                                             ' Emptying the mapping file between the two clicks
                                                             ' leaves the second read with nothing to map, so
                                                             ' only that second read fails.
                                                             IO.File.WriteAllBytes(IO.Path.Combine(ordner, "Tabellen", "AssBU_BESTA.inv"), {})
                                                             knopf.PerformClick()
                                                             ' The window is closed instead of finishing the
                                                             ' import, so the ShowDialog result is not checked.
                                                             f.Close()
                                                         End Sub))
                                Return True
                            End If
                            Return DateiWaehlen(f, "Bestand", xlsx)
                        End Function
        Try
            fenster.ShowDialog()
        Finally
            U.FormHandler = Nothing
        End Try
        ' The messages are read right after the dialog closes, so they cover both clicks.
        Dim meldungen = U.Meldungen()

        Dim ergebnis As New DataSet
        ergebnis.ReadXml(IO.Path.Combine(ordner, "Tabellen", "BU_BESTA.xml"))
        Dim bestand = ergebnis.Tables("BU_BESTA").Rows.Cast(Of DataRow).ToList()
        ' The rows come from the first, successful read. The ISBNs stay text in sheet order, and
        ' each publisher abbreviation keeps its case.
        Assert.Equal({"9783120001011", "9783120001028"}, bestand.Select(Function(r) r("ISBN").ToString()))
        ' The trailing line feed of the first title is gone, and the empty title cell reads back
        ' as "".
        Assert.Equal({"Mathematik 5", ""}, bestand.Select(Function(r) r("Titel1").ToString()))
        Assert.Equal({"KLE", "CC"}, bestand.Select(Function(r) r("Verlag").ToString()))
        ' Only the failed second try is reported, and the old stock file is no longer offered.
        Assert.Single(meldungen)
        Assert.False(fenster.m_impBestand)
    End Sub
End Class
