''' <summary>
''' Shows the copies whose barcode label is not yet printed (dtView, from
''' getDB_BU_INDIAllBCDruck). Every copy starts ticked; a copy the user unticks is marked "J" in
''' bcdruckjn of dtView, so the caller makes no label for it. Cancel leaves dtView unchanged.
''' </summary>
Public Class dlgDruckAnzExemplare

    Public dtView As DataTable

    Private Const SpalteDrucken As String = "Drucken"

    ''' <summary>
    ''' dtView must be assigned before the form is shown, because Load binds the grid to that same
    ''' table and OK writes its marks into those rows.
    ''' </summary>
    Private Sub dlgDruckAnzExemplare_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        DataGridViewExemplare.DataSource = dtView
        Dim colDrucken As New DataGridViewCheckBoxColumn()
        colDrucken.Name = SpalteDrucken
        colDrucken.HeaderText = SpalteDrucken
        ' The tick column is unbound and put in front of the bound columns, so its values live
        ' only in the grid and never reach dtView.
        DataGridViewExemplare.Columns.Insert(0, colDrucken)
        For Each col As DataGridViewColumn In DataGridViewExemplare.Columns
            ' Only the tick column stays editable, so the bound copy data cannot be changed here.
            col.ReadOnly = col.Name <> SpalteDrucken
        Next
        For Each gridRow As DataGridViewRow In DataGridViewExemplare.Rows
            gridRow.Cells(SpalteDrucken).Value = True
        Next
        ZeigeAnzahl()
    End Sub

    Private Sub DataGridViewExemplare_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DataGridViewExemplare.CurrentCellDirtyStateChanged
        ' Committing a checkbox edit at once makes CellValueChanged fire on each click rather than
        ' when the cell loses focus, so the count updates immediately.
        If DataGridViewExemplare.IsCurrentCellDirty Then DataGridViewExemplare.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub DataGridViewExemplare_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DataGridViewExemplare.CellValueChanged
        ZeigeAnzahl()
    End Sub

    Private Function IstAngehakt(ByVal gridRow As DataGridViewRow) As Boolean
        ' A cell with no value counts as unticked.
        Return CBool(If(gridRow.Cells(SpalteDrucken).Value, False))
    End Function

    Private Sub ZeigeAnzahl()
        ' Looking up a cell by a missing column name throws, so the count is skipped until Load
        ' has inserted the tick column.
        If Not DataGridViewExemplare.Columns.Contains(SpalteDrucken) Then Return
        Dim anzahl As Integer = 0
        For Each gridRow As DataGridViewRow In DataGridViewExemplare.Rows
            If IstAngehakt(gridRow) Then anzahl += 1
        Next
        ' With three copies and one unticked, the label reads "Anzahl Etiketten: 2".
        LabelAnzahl.Text = "Anzahl Etiketten: " & anzahl
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        For Each gridRow As DataGridViewRow In DataGridViewExemplare.Rows
            If Not IstAngehakt(gridRow) Then
                ' Only the in-memory DataRow behind the grid row is changed, and it is left to the
                ' caller to write it back.
                CType(gridRow.DataBoundItem, DataRowView).Row.Item("bcdruckjn") = "J"
            End If
        Next
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
