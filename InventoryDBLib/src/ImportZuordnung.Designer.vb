<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImportZuordnung
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ImportZuordnung))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ButtonDD = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ButtonDelZuord = New System.Windows.Forms.Button()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.GroupBoxMaster = New System.Windows.Forms.GroupBox()
        Me.PanelImportFields = New System.Windows.Forms.Panel()
        Me.PanelInventoryFelder = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripButtonDatendatei = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripComboBoxImportArt = New System.Windows.Forms.ToolStripComboBox()
        Me.ToolStripButtonStartImport = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripButtonHelp = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.GroupBoxMaster.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'ButtonDD
        '
        Me.ButtonDD.BackgroundImage = My.Resources.Resources.Waterperlsgreen
        Me.ButtonDD.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonDD.ForeColor = System.Drawing.Color.Black
        Me.ButtonDD.Location = New System.Drawing.Point(236, 191)
        Me.ButtonDD.Name = "ButtonDD"
        Me.ButtonDD.Size = New System.Drawing.Size(107, 73)
        Me.ButtonDD.TabIndex = 18
        Me.ButtonDD.Text = ">> Zuordnen >>"
        Me.ButtonDD.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(594, 27)
        Me.Label1.TabIndex = 19
        Me.Label1.Text = "Importfeld anklicken für Auswahl, dann rechts das zugeordete Feld anklicken"
        '
        'ButtonDelZuord
        '
        Me.ButtonDelZuord.BackgroundImage = My.Resources.Resources.Waterperlsred
        Me.ButtonDelZuord.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonDelZuord.Location = New System.Drawing.Point(236, 270)
        Me.ButtonDelZuord.Name = "ButtonDelZuord"
        Me.ButtonDelZuord.Size = New System.Drawing.Size(107, 54)
        Me.ButtonDelZuord.TabIndex = 20
        Me.ButtonDelZuord.Text = "Zuordnung löschen"
        Me.ButtonDelZuord.UseVisualStyleBackColor = True
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.AutoScroll = True
        Me.ToolStripContainer1.ContentPanel.BackgroundImage = My.Resources.Resources.Waterperlmatt1
        Me.ToolStripContainer1.ContentPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.GroupBoxMaster)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(635, 749)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(635, 776)
        Me.ToolStripContainer1.TabIndex = 21
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip1)
        '
        'GroupBoxMaster
        '
        Me.GroupBoxMaster.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxMaster.BackgroundImage = My.Resources.Resources.Waterperlmatt1
        Me.GroupBoxMaster.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.GroupBoxMaster.Controls.Add(Me.PanelImportFields)
        Me.GroupBoxMaster.Controls.Add(Me.PanelInventoryFelder)
        Me.GroupBoxMaster.Controls.Add(Me.Label3)
        Me.GroupBoxMaster.Controls.Add(Me.Label2)
        Me.GroupBoxMaster.Controls.Add(Me.ButtonDelZuord)
        Me.GroupBoxMaster.Controls.Add(Me.ButtonDD)
        Me.GroupBoxMaster.Controls.Add(Me.Label1)
        Me.GroupBoxMaster.Location = New System.Drawing.Point(8, 3)
        Me.GroupBoxMaster.Name = "GroupBoxMaster"
        Me.GroupBoxMaster.Size = New System.Drawing.Size(615, 734)
        Me.GroupBoxMaster.TabIndex = 21
        Me.GroupBoxMaster.TabStop = False
        '
        'PanelImportFields
        '
        Me.PanelImportFields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PanelImportFields.AutoScroll = True
        Me.PanelImportFields.BackColor = System.Drawing.Color.Transparent
        Me.PanelImportFields.Location = New System.Drawing.Point(14, 65)
        Me.PanelImportFields.Name = "PanelImportFields"
        Me.PanelImportFields.Size = New System.Drawing.Size(216, 663)
        Me.PanelImportFields.TabIndex = 21
        '
        'PanelInventoryFelder
        '
        Me.PanelInventoryFelder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.PanelInventoryFelder.AutoScroll = True
        Me.PanelInventoryFelder.BackColor = System.Drawing.Color.Transparent
        Me.PanelInventoryFelder.Location = New System.Drawing.Point(374, 65)
        Me.PanelInventoryFelder.Name = "PanelInventoryFelder"
        Me.PanelInventoryFelder.Size = New System.Drawing.Size(235, 663)
        Me.PanelInventoryFelder.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(345, 43)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(199, 27)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "Inventory-Ziel-Felder"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(15, 43)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(199, 27)
        Me.Label2.TabIndex = 22
        Me.Label2.Text = "Excel-Import-Felder"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButtonDatendatei, Me.ToolStripComboBoxImportArt, Me.ToolStripButtonStartImport, Me.ToolStripButtonHelp})
        Me.ToolStrip1.Location = New System.Drawing.Point(3, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(251, 27)
        Me.ToolStrip1.TabIndex = 0
        '
        'ToolStripButtonDatendatei
        '
        Me.ToolStripButtonDatendatei.Image = CType(resources.GetObject("ToolStripButtonDatendatei.Image"), System.Drawing.Image)
        Me.ToolStripButtonDatendatei.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonDatendatei.Name = "ToolStripButtonDatendatei"
        Me.ToolStripButtonDatendatei.Size = New System.Drawing.Size(133, 24)
        Me.ToolStripButtonDatendatei.Text = "Datendatei auswählen"
        Me.ToolStripButtonDatendatei.Visible = False
        '
        'ToolStripComboBoxImportArt
        '
        Me.ToolStripComboBoxImportArt.Items.AddRange(New Object() {"Lehrerdaten", "Klassendaten", "Schülerdaten", "Lernmitteldaten"})
        Me.ToolStripComboBoxImportArt.Name = "ToolStripComboBoxImportArt"
        Me.ToolStripComboBoxImportArt.Size = New System.Drawing.Size(121, 27)
        Me.ToolStripComboBoxImportArt.Visible = False
        '
        'ToolStripButtonStartImport
        '
        Me.ToolStripButtonStartImport.BackColor = System.Drawing.Color.Transparent
        Me.ToolStripButtonStartImport.BackgroundImage = My.Resources.Resources.Waterperlmatt1
        Me.ToolStripButtonStartImport.Enabled = False
        Me.ToolStripButtonStartImport.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.ToolStripButtonStartImport.Image = CType(resources.GetObject("ToolStripButtonStartImport.Image"), System.Drawing.Image)
        Me.ToolStripButtonStartImport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonStartImport.Name = "ToolStripButtonStartImport"
        Me.ToolStripButtonStartImport.Size = New System.Drawing.Size(216, 24)
        Me.ToolStripButtonStartImport.Text = "Zuordnung fertigstellen"
        '
        'ToolStripButtonHelp
        '
        Me.ToolStripButtonHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButtonHelp.Image = CType(resources.GetObject("ToolStripButtonHelp.Image"), System.Drawing.Image)
        Me.ToolStripButtonHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButtonHelp.Name = "ToolStripButtonHelp"
        Me.ToolStripButtonHelp.Size = New System.Drawing.Size(23, 24)
        Me.ToolStripButtonHelp.Text = "ToolStripButton1"
        '
        'ImportZuordnung
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(635, 776)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ImportZuordnung"
        Me.Text = "Excel-Datenimport "
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.GroupBoxMaster.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ButtonDD As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ButtonDelZuord As System.Windows.Forms.Button
    Friend WithEvents ToolStripContainer1 As System.Windows.Forms.ToolStripContainer
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButtonDatendatei As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButtonStartImport As System.Windows.Forms.ToolStripButton
    Friend WithEvents GroupBoxMaster As System.Windows.Forms.GroupBox
    Friend WithEvents LabelFachrichtung25 As System.Windows.Forms.Label
    Friend WithEvents ToolStripButtonHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents PanelInventoryFelder As System.Windows.Forms.Panel
    Friend WithEvents PanelImportFields As System.Windows.Forms.Panel
    Friend WithEvents ToolStripComboBoxImportArt As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
End Class
