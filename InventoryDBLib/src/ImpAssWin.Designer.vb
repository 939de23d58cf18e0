<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImpAssWin
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ImpAssWin))
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonExecImport = New System.Windows.Forms.Button()
        Me.GroupBoxAction = New System.Windows.Forms.GroupBox()
        Me.PictureBoxLehrer = New System.Windows.Forms.PictureBox()
        Me.ToolStrip4 = New System.Windows.Forms.ToolStrip()
        Me.Lehrer = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripProgressBarLehrer = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStrip3 = New System.Windows.Forms.ToolStrip()
        Me.Bestand = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripProgressBarBestand = New System.Windows.Forms.ToolStripProgressBar()
        Me.PictureBoxSchueler = New System.Windows.Forms.PictureBox()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.Schueler = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripProgressBarSchueler = New System.Windows.Forms.ToolStripProgressBar()
        Me.PictureBoxBestand = New System.Windows.Forms.PictureBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LabelHeader = New System.Windows.Forms.Label()
        Me.GroupBoxAction.SuspendLayout()
        CType(Me.PictureBoxLehrer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip4.SuspendLayout()
        Me.ToolStrip3.SuspendLayout()
        CType(Me.PictureBoxSchueler, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip2.SuspendLayout()
        CType(Me.PictureBoxBestand, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonCancel
        '
        Me.ButtonCancel.BackColor = System.Drawing.Color.Transparent
        Me.ButtonCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonCancel.Location = New System.Drawing.Point(80, 238)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(171, 44)
        Me.ButtonCancel.TabIndex = 23
        Me.ButtonCancel.Text = "Abbrechen"
        Me.ButtonCancel.UseVisualStyleBackColor = False
        '
        'ButtonExecImport
        '
        Me.ButtonExecImport.BackColor = System.Drawing.Color.Transparent
        Me.ButtonExecImport.Enabled = False
        Me.ButtonExecImport.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonExecImport.Location = New System.Drawing.Point(254, 202)
        Me.ButtonExecImport.Name = "ButtonExecImport"
        Me.ButtonExecImport.Size = New System.Drawing.Size(243, 79)
        Me.ButtonExecImport.TabIndex = 22
        Me.ButtonExecImport.Text = "Import ausführen"
        Me.ButtonExecImport.UseVisualStyleBackColor = False
        '
        'GroupBoxAction
        '
        Me.GroupBoxAction.BackColor = System.Drawing.Color.Transparent
        Me.GroupBoxAction.Controls.Add(Me.ButtonCancel)
        Me.GroupBoxAction.Controls.Add(Me.PictureBoxLehrer)
        Me.GroupBoxAction.Controls.Add(Me.ButtonExecImport)
        Me.GroupBoxAction.Controls.Add(Me.ToolStrip4)
        Me.GroupBoxAction.Controls.Add(Me.ToolStrip3)
        Me.GroupBoxAction.Controls.Add(Me.PictureBoxSchueler)
        Me.GroupBoxAction.Controls.Add(Me.ToolStrip2)
        Me.GroupBoxAction.Controls.Add(Me.PictureBoxBestand)
        Me.GroupBoxAction.Controls.Add(Me.Label4)
        Me.GroupBoxAction.Controls.Add(Me.Label2)
        Me.GroupBoxAction.Controls.Add(Me.Label3)
        Me.GroupBoxAction.Location = New System.Drawing.Point(11, 82)
        Me.GroupBoxAction.Name = "GroupBoxAction"
        Me.GroupBoxAction.Size = New System.Drawing.Size(499, 284)
        Me.GroupBoxAction.TabIndex = 21
        Me.GroupBoxAction.TabStop = False
        Me.GroupBoxAction.Text = "Vorbereitung"
        '
        'PictureBoxLehrer
        '
        Me.PictureBoxLehrer.BackgroundImage = My.Resources.Resources.pencil
        Me.PictureBoxLehrer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBoxLehrer.ImageLocation = ""
        Me.PictureBoxLehrer.Location = New System.Drawing.Point(29, 120)
        Me.PictureBoxLehrer.Name = "PictureBoxLehrer"
        Me.PictureBoxLehrer.Size = New System.Drawing.Size(48, 36)
        Me.PictureBoxLehrer.TabIndex = 3
        Me.PictureBoxLehrer.TabStop = False
        Me.PictureBoxLehrer.Visible = True
        '
        'ToolStrip4
        '
        Me.ToolStrip4.BackgroundImage = CType(resources.GetObject("ToolStrip4.BackgroundImage"), System.Drawing.Image)
        Me.ToolStrip4.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip4.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Lehrer, Me.ToolStripProgressBarLehrer})
        Me.ToolStrip4.Location = New System.Drawing.Point(216, 128)
        Me.ToolStrip4.Name = "ToolStrip4"
        Me.ToolStrip4.Size = New System.Drawing.Size(247, 25)
        Me.ToolStrip4.TabIndex = 16
        Me.ToolStrip4.Visible = False
        '
        'Lehrer
        '
        Me.Lehrer.Image = CType(resources.GetObject("Lehrer.Image"), System.Drawing.Image)
        Me.Lehrer.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Lehrer.Name = "Lehrer"
        Me.Lehrer.Size = New System.Drawing.Size(133, 22)
        Me.Lehrer.Text = "Datendatei auswählen"
        Me.Lehrer.Visible = False
        '
        'ToolStripProgressBarLehrer
        '
        Me.ToolStripProgressBarLehrer.Name = "ToolStripProgressBarLehrer"
        Me.ToolStripProgressBarLehrer.Size = New System.Drawing.Size(100, 22)
        '
        'ToolStrip3
        '
        Me.ToolStrip3.BackgroundImage = CType(resources.GetObject("ToolStrip3.BackgroundImage"), System.Drawing.Image)
        Me.ToolStrip3.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Bestand, Me.ToolStripProgressBarBestand})
        Me.ToolStrip3.Location = New System.Drawing.Point(216, 87)
        Me.ToolStrip3.Name = "ToolStrip3"
        Me.ToolStrip3.Size = New System.Drawing.Size(247, 25)
        Me.ToolStrip3.TabIndex = 15
        '
        'Bestand
        '
        Me.Bestand.Image = CType(resources.GetObject("Bestand.Image"), System.Drawing.Image)
        Me.Bestand.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Bestand.Name = "Bestand"
        Me.Bestand.Size = New System.Drawing.Size(133, 22)
        Me.Bestand.Text = "Datendatei auswählen"
        '
        'ToolStripProgressBarBestand
        '
        Me.ToolStripProgressBarBestand.Name = "ToolStripProgressBarBestand"
        Me.ToolStripProgressBarBestand.Size = New System.Drawing.Size(100, 22)
        '
        'PictureBoxSchueler
        '
        Me.PictureBoxSchueler.BackgroundImage = CType(resources.GetObject("PictureBoxSchueler.BackgroundImage"), System.Drawing.Image)
        Me.PictureBoxSchueler.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBoxSchueler.Location = New System.Drawing.Point(29, 37)
        Me.PictureBoxSchueler.Name = "PictureBoxSchueler"
        Me.PictureBoxSchueler.Size = New System.Drawing.Size(48, 36)
        Me.PictureBoxSchueler.TabIndex = 5
        Me.PictureBoxSchueler.TabStop = False
        '
        'ToolStrip2
        '
        Me.ToolStrip2.BackgroundImage = CType(resources.GetObject("ToolStrip2.BackgroundImage"), System.Drawing.Image)
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Schueler, Me.ToolStripProgressBarSchueler})
        Me.ToolStrip2.Location = New System.Drawing.Point(216, 45)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(247, 25)
        Me.ToolStrip2.TabIndex = 14
        '
        'Schueler
        '
        Me.Schueler.Image = CType(resources.GetObject("Schueler.Image"), System.Drawing.Image)
        Me.Schueler.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Schueler.Name = "Schueler"
        Me.Schueler.Size = New System.Drawing.Size(133, 22)
        Me.Schueler.Text = "Datendatei auswählen"
        '
        'ToolStripProgressBarSchueler
        '
        Me.ToolStripProgressBarSchueler.Name = "ToolStripProgressBarSchueler"
        Me.ToolStripProgressBarSchueler.Size = New System.Drawing.Size(100, 22)
        '
        'PictureBoxBestand
        '
        Me.PictureBoxBestand.BackgroundImage = CType(resources.GetObject("PictureBoxBestand.BackgroundImage"), System.Drawing.Image)
        Me.PictureBoxBestand.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBoxBestand.Location = New System.Drawing.Point(29, 79)
        Me.PictureBoxBestand.Name = "PictureBoxBestand"
        Me.PictureBoxBestand.Size = New System.Drawing.Size(48, 36)
        Me.PictureBoxBestand.TabIndex = 6
        Me.PictureBoxBestand.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(83, 87)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(118, 20)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Bestandsdaten"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(83, 128)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 20)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Lehrerdaten"
        Me.Label2.Visible = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(83, 45)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(104, 20)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Schülerdaten"
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.LabelHeader)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 11)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(499, 69)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Importart"
        '
        'LabelHeader
        '
        Me.LabelHeader.AutoSize = True
        Me.LabelHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelHeader.Location = New System.Drawing.Point(25, 27)
        Me.LabelHeader.Name = "LabelHeader"
        Me.LabelHeader.Size = New System.Drawing.Size(66, 24)
        Me.LabelHeader.TabIndex = 0
        Me.LabelHeader.Text = "no text"
        '
        'ImpAssWin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.Waterperlmatt1
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(522, 378)
        Me.Controls.Add(Me.GroupBoxAction)
        Me.Controls.Add(Me.GroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ImpAssWin"
        Me.Text = "Excel Datenimport"
        Me.GroupBoxAction.ResumeLayout(False)
        Me.GroupBoxAction.PerformLayout()
        CType(Me.PictureBoxLehrer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip4.ResumeLayout(False)
        Me.ToolStrip4.PerformLayout()
        Me.ToolStrip3.ResumeLayout(False)
        Me.ToolStrip3.PerformLayout()
        CType(Me.PictureBoxSchueler, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        CType(Me.PictureBoxBestand, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ButtonExecImport As System.Windows.Forms.Button
    Friend WithEvents GroupBoxAction As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBoxLehrer As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStrip4 As System.Windows.Forms.ToolStrip
    Friend WithEvents Lehrer As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripProgressBarLehrer As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ToolStrip3 As System.Windows.Forms.ToolStrip
    Friend WithEvents Bestand As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripProgressBarBestand As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents PictureBoxSchueler As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents Schueler As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripProgressBarSchueler As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents PictureBoxBestand As System.Windows.Forms.PictureBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LabelHeader As System.Windows.Forms.Label
End Class
