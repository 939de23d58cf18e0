Imports InventoryDBLib

Public Class LehrerTests
    <Fact>
    Public Sub Lehrer_ohne_Geburtsdatum_behaelt_Kuerzel_Vorname_und_Anschrift()
        Dim zeilen As New DataTable
        For Each spalte In {"id", "name", "geburtstag", "geschlecht", "namenskuerzel", "vorname", "strasse", "plz", "ort"}
            zeilen.Columns.Add(spalte)
        Next
        ' An empty geburtstag must not stop InitFromDatarow. The values are given in column order,
        ' so LL lands in namenskuerzel and becomes Kürzel.
        Dim lehrer As New objLehrer("", "", "0")
        lehrer.InitFromDatarow(zeilen.Rows.Add("7", "Lehrer", "", "w", "LL", "Lea", "Hauptstr. 1", "12345", "Ort"))
        Assert.Equal({"LL", "Lea", "Ort"}, {lehrer.Kürzel, lehrer.VorName, lehrer.PrivatOrt})
    End Sub
End Class
