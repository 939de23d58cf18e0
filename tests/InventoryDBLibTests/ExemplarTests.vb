Imports InventoryDBLib
Imports InventoryBibliothek

''' <summary>
''' Lending, return, sale and loss of one copy through Plausibilitaet, called the way the
''' LendingService of the services layer calls it (log entry, then the bu_indi update).
''' </summary>
<Collection("VB-Bibliothek")>
Public Class ExemplarTests
    Private ReadOnly U As TestUmgebung
    Private ReadOnly P As Plausibilitaet

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own folder and tables.
    ''' </summary>
    Public Sub New(u As TestUmgebung)
        Me.U = u
        P = u.NeuePlausi(TestUmgebung.NeuerOrdner())
        P.CreateDBTables()
        ' Messages raised during setup are read off here, so the Assert.Empty checks at the end of
        ' each test see only messages raised by the test itself.
        u.Meldungen()
    End Sub

    Private Function NeuesExemplar() As String
        ' Each call inserts a new title and one copy of it, and returns the copy's id.
        Dim buchId = P.insertDB_BU_BESTA("978-3-12-345678-9", "Mathematik 7", "", "Klett", "", "M", "1", "7", "25,00", "20,00", "5,00", "GY", "1", "", "", "", "", "", "", "7", "7", "", "", "", "", "", "", "", "Autor", "N", "01.08.2024", "", "", "")
        Return P.CreateNewBU_IndiDummy(buchId)
    End Function

    Private Function Exemplar(id As String) As DataRow
        ' An unknown id makes Rows(0) throw, which fails the test.
        Return U.Tabelle("select * from bu_indi where id = '" & id & "'").Rows(0)
    End Function

    Private Function LogVorgaenge(id As String) As String
        ' The id is cast to int so that entries sort by number, not as text, where "10" would come
        ' before "9". The trimmed codes are joined, so lending then returning gives "AR".
        Return String.Concat(U.Tabelle("select blo_vorgang from bu_log where blo_bu_indi_id = '" & id & "' order by bu_log_id::int").
            Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString().Trim()))
    End Function

    <Fact>
    Public Sub Ausleihe_und_Rueckgabe_eines_Exemplars()
        Dim id = NeuesExemplar()
        Assert.Equal("N", Exemplar(id)("ausgeliehen").ToString().Trim())

        ' The log entry is written before the bu_indi update, in the same order the service uses.
        P.insertDB_BU_LOG_BU_INDI(id, "N"c, "4711", VorgangLMVergabe.Ausgeben, True)
        P.updateDB_BU_INDIAusgabe(id, "4711", "J"c, "N"c, "N"c, "N"c, New Date(2025, 7, 31), Date.Today, "N"c)
        Dim geliehen = Exemplar(id)
        Assert.Equal("J", geliehen("ausgeliehen").ToString().Trim())
        Assert.Equal("4711", geliehen("leihschuelerid").ToString().Trim())
        Assert.Equal(New Date(2025, 7, 31), CDate(geliehen("rueckdatum")))
        ' Only copies currently lent to pupil 4711 are counted, so the result drops to 0 after the
        ' return.
        Assert.Equal(1, P.getDB_BU_INDIBooksGeliehenMitBesta("4711").Rows.Count)

        P.insertDB_BU_LOG_BU_INDI(id, "G"c, "4711", VorgangLMVergabe.Zurücknehmen, True)
        ' The return clears the borrowing pupil and stores the condition "G".
        P.updateDB_BU_INDIRueckgabe(id, "N"c, "N"c, "G"c, "N")
        Dim zurueck = Exemplar(id)
        Assert.Equal("N", zurueck("ausgeliehen").ToString().Trim())
        Assert.Equal("", zurueck("leihschuelerid").ToString().Trim())
        Assert.Equal("G", zurueck("zustand").ToString().Trim())
        Assert.Equal(0, P.getDB_BU_INDIBooksGeliehenMitBesta("4711").Rows.Count)

        Assert.Equal("AR", LogVorgaenge(id))
        ' Every log entry for the copy must carry a time.
        Assert.Equal(0, U.Tabelle("select * from bu_log where blo_bu_indi_id = '" & id & "' and blo_time is null").Rows.Count)
        Assert.Empty(U.Meldungen())
    End Sub

    <Fact>
    Public Sub Geloeschtes_Exemplar_wird_mit_Uhrzeit_protokolliert()
        Dim id = NeuesExemplar()
        P.deleteDB_BU_INDI_Dummy(id)
        Assert.Equal(0, U.Tabelle("select * from bu_indi where id = '" & id & "'").Rows.Count)
        ' Deleting it again finds no copy, so nothing more is logged.
        P.deleteDB_BU_INDI_Dummy(id)
        Dim log = U.Tabelle("select * from bu_log where blo_bu_indi_id = '" & id & "'")
        ' The second delete found no copy, so only one entry is logged.
        Assert.Equal(1, log.Rows.Count)
        Assert.False(IsDBNull(log.Rows(0)("blo_time")))
        ' The history query shows readable text, whereas bu_log itself holds short codes.
        Assert.Equal("LM gelöscht", P.getDB_BU_LOG_HistoryExemplar(id).Rows(0)("blo_vorgang"))
        Assert.Empty(U.Meldungen())
    End Sub

    <Fact>
    Public Sub Verkauf_und_Verlust_eines_Exemplars()
        Dim verkauft = NeuesExemplar()
        P.insertDB_BU_LOG_BU_INDI(verkauft, "N"c, "4712", VorgangLMVergabe.Verkauft, True)
        ' For a sale the sold flag is "J" and the lent flag stays "N".
        P.updateDB_BU_INDIAusgabe(verkauft, "4712", "N"c, "J"c, "N"c, "N"c, Date.Today, Date.Today, "N"c)
        Assert.Equal("J", Exemplar(verkauft)("verkauft").ToString().Trim())
        Assert.Equal("N", Exemplar(verkauft)("ausgeliehen").ToString().Trim())

        Dim verloren = NeuesExemplar()
        ' The lost copy is first lent to the pupil, so that marking it lost also clears the
        ' borrower.
        P.updateDB_BU_INDIAusgabe(verloren, "4712", "J"c, "N"c, "N"c, "N"c, Date.Today, Date.Today, "N"c)
        P.insertDB_BU_LOG_BU_INDI(verloren, "N"c, "4712", VorgangLMVergabe.Verloren, True)
        P.updateDB_BU_INDIRueckgabe(verloren, "N"c, "N"c, "N"c, "J")
        Dim weg = Exemplar(verloren)
        Assert.Equal("J", weg("verschwunden").ToString().Trim())
        Assert.Equal("", weg("leihschuelerid").ToString().Trim())

        ' A sale is logged as "T" and a loss as "N".
        Assert.Equal("T", LogVorgaenge(verkauft))
        Assert.Equal("N", LogVorgaenge(verloren))
        Assert.Empty(U.Meldungen())
    End Sub

    <Fact>
    Public Sub Exemplar_ohne_Ausleih_und_Rueckgabedatum_speichern()
        ' As LernmittelService.SaveUpdateExemplar saves a copy that was never lent (both dates Nothing).
        Dim id = NeuesExemplar()
        ' Nothing for both dates is stored as NULL, not as a default date.
        P.updateDB_BU_INDI(id, "N"c, "N"c, "G"c, Nothing, Nothing, "N"c, "N"c)
        Dim gespeichert = Exemplar(id)
        Assert.Equal("G", gespeichert("zustand").ToString().Trim())
        Assert.True(IsDBNull(gespeichert("ausleihdatum")))
        Assert.True(IsDBNull(gespeichert("rueckdatum")))
        Assert.Empty(U.Meldungen())
    End Sub
End Class
