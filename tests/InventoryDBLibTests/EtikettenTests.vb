Imports InventoryDBLib

''' <summary>
''' Barcode labels of the copies not yet printed (APT_LLPrintExec.CheckExemplare): the copies are
''' picked in dlgDruckAnzExemplare, printed through List &amp; Label (stand-in) and, when the user
''' confirms, marked as printed. With "PDF on print" set, the print is also exported to Docs, which the
''' test reads.
''' </summary>
<Collection("VB-Bibliothek")>
Public Class EtikettenTests
    Private ReadOnly U As TestUmgebung

    Public Sub New(u As TestUmgebung)
        Me.U = u
    End Sub

    <Fact>
    Public Sub Nur_die_angehakten_Exemplare_bekommen_ein_Etikett()
        Dim ordner = TestUmgebung.NeuerOrdner()
        Dim p = U.NeuePlausi(ordner)
        p.CreateDBTables()
        Dim buchId = p.insertDB_BU_BESTA("978-3-12-345678-9", "Mathematik 7", "", "Klett", "", "M", "1", "7", "25,00", "20,00", "5,00", "GY", "2", "", "", "", "", "", "", "7", "7", "", "", "", "", "", "", "", "Autor", "N", "01.08.2024", "", "", "")
        Dim erstes = p.CreateNewBU_IndiDummy(buchId)
        Dim zweites = p.CreateNewBU_IndiDummy(buchId)
        IO.Directory.CreateDirectory(IO.Path.Combine(ordner, "Listen"))
        ' The school's own label layout (Druckliste 1) is used instead of the shipped one.
        p.m_DListe1 = IO.Path.Combine(ordner, "Listen", "LabelLernmittel.lbl")
        IO.File.WriteAllText(p.m_DListe1, "UEAP: Barcode")
        p._optionen.optCreatePrintPDF = True
        U.Meldungen()

        U.Antworten("Haben Sie die angezeigten Labels ausgedruckt?") = "Yes"
        U.FormHandler = Function(f)
                            If Not TypeOf f Is dlgDruckAnzExemplare Then Return False
                            f.BeginInvoke(New Action(Sub()
                                                         Dim raster = f.Controls.OfType(Of DataGridView)().Single()
                                                         Dim zeile = raster.Rows.Cast(Of DataGridViewRow).Single(Function(r) r.Cells("id").Value.ToString().Trim() = zweites)
                                                         zeile.Cells("Drucken").Value = False
                                                         f.Controls.OfType(Of TableLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Drucken").PerformClick()
                                                     End Sub))
                            Return True
                        End Function
        Try
            p.LLPrintManager.CheckExemplare()
        Finally
            U.FormHandler = Nothing
            U.Antworten.Clear()
        End Try

        Assert.Equal({"B" & erstes}, IO.File.ReadAllLines(IO.Directory.GetFiles(IO.Path.Combine(ordner, "Docs")).Single()))
        Assert.Equal("J", U.Tabelle("select bcdruckjn from bu_indi where id = '" & erstes & "'").Rows(0)(0).ToString())
        Assert.Equal("N", U.Tabelle("select bcdruckjn from bu_indi where id = '" & zweites & "'").Rows(0)(0).ToString())
        Assert.Equal({"Haben Sie"}, U.Meldungen().Select(Function(m) m.Substring(0, 9)))
    End Sub

    <Fact>
    Public Sub Die_geaenderte_Etikettenvorlage_bleibt_und_zeigt_die_Preise()
        Dim ordner = TestUmgebung.NeuerOrdner()
        Dim installation = TestUmgebung.NeuerOrdner()
        Dim p = U.NeuePlausi(ordner)
        p.CreateDBTables()
        Dim buchId = p.insertDB_BU_BESTA("978-3-12-345678-9", "Mathematik 7", "", "Klett", "", "M", "1", "7", "25,00", "20,00", "5,00", "GY", "2", "", "", "", "", "", "", "7", "7", "", "", "", "", "", "", "", "Autor", "N", "01.08.2024", "", "", "")
        Dim exemplar = p.CreateNewBU_IndiDummy(buchId)
        ' The shipped layout in the program folder, and the school's edited copy in its user folder.
        IO.Directory.CreateDirectory(IO.Path.Combine(installation, "Listen"))
        IO.File.WriteAllText(IO.Path.Combine(installation, "Listen", "LabelLernmittel.lbl"), "UEAP: Barcode")
        IO.Directory.CreateDirectory(IO.Path.Combine(ordner, "Listen"))
        IO.File.WriteAllText(IO.Path.Combine(ordner, "Listen", "LabelLernmittel.lbl"), "UEAP: Barcode Kaufpreis Preis_ms Preis_Schule")
        p._optionen.optCreatePrintPDF = True
        ' As in the program: layouts are kept in the user folder and copied there from the program folder.
        Dim druck As New APT_LLPrintExec(p, installation, True)
        U.Meldungen()

        U.Antworten("Haben Sie die angezeigten Labels ausgedruckt?") = "Yes"
        U.FormHandler = Function(f)
                            If Not TypeOf f Is dlgDruckAnzExemplare Then Return False
                            f.BeginInvoke(New Action(Sub() f.Controls.OfType(Of TableLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Drucken").PerformClick()))
                            Return True
                        End Function
        Try
            druck.CheckExemplare()
        Finally
            U.FormHandler = Nothing
            U.Antworten.Clear()
        End Try

        ' Listenpreis, Schülerpreis and Schulpreis of the title, after the school's layout.
        Assert.Equal({"B" & exemplar & vbTab & "25,00 €" & vbTab & "5,00 €" & vbTab & "20,00 €"},
                     IO.File.ReadAllLines(IO.Directory.GetFiles(IO.Path.Combine(ordner, "Docs")).Single()))
        Assert.Equal({"Haben Sie"}, U.Meldungen().Select(Function(m) m.Substring(0, 9)))
    End Sub
End Class
