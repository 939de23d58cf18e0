Imports InventoryDBLib
Imports InventoryBibliothek

''' <summary>
''' Test classes in the "VB-Bibliothek" collection share the TestUmgebung fixture, and xUnit runs
''' them one after another.
''' </summary>
<Collection("VB-Bibliothek")>
Public Class BuTabellenTests
    Private ReadOnly U As TestUmgebung

    Public Sub New(u As TestUmgebung)
        Me.U = u
    End Sub

    <Fact>
    Public Sub CreateDBTables_legt_die_bu_Tabellen_an()
        Dim p = U.NeuePlausi(TestUmgebung.NeuerOrdner())
        ' A new Plausi must target the SVP host before any tables are created.
        Assert.Equal(helper.HostProgramm.SVP, p.m_HostAnwendung)
        p.CreateDBTables()

        Dim tabellen = U.Tabelle("select table_name from information_schema.tables where table_schema='public'").
            Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToList()
        For Each t In {"bu_besta", "bu_indi", "bu_log", "bu_paket", "bu_paket_besta", "bu_orte", "bu_orte_art",
                       "bu_gruppe", "bu_gruppe_person", "bu_config", "bu_praktikanten", "bu_drucklisten", "bu_mahnwesen", "bu_mobil", "est_lizenzen"}
            Assert.Contains(t, tabellen)
        Next
        ' Creating the tables must not produce any message for the user.
        Assert.Empty(U.Meldungen())
    End Sub
End Class
