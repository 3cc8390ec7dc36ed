Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents rdoTerse As System.Windows.Forms.RadioButton
    Friend WithEvents miAbout As System.Windows.Forms.MenuItem
    Friend WithEvents miInstructions As System.Windows.Forms.MenuItem
    Friend WithEvents rdoVerbose As System.Windows.Forms.RadioButton
    Friend WithEvents btnFolder As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblDir As System.Windows.Forms.Label
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblSOI As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnSeq As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnGo As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblGo As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form1))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblDir = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnFolder = New System.Windows.Forms.Button()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.miAbout = New System.Windows.Forms.MenuItem()
        Me.miInstructions = New System.Windows.Forms.MenuItem()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblSOI = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnSeq = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblGo = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnGo = New System.Windows.Forms.Button()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.rdoTerse = New System.Windows.Forms.RadioButton()
        Me.rdoVerbose = New System.Windows.Forms.RadioButton()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblDir, Me.Label1, Me.btnFolder})
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(296, 100)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Data files"
        '
        'lblDir
        '
        Me.lblDir.Location = New System.Drawing.Point(8, 72)
        Me.lblDir.Name = "lblDir"
        Me.lblDir.Size = New System.Drawing.Size(208, 24)
        Me.lblDir.TabIndex = 2
        Me.lblDir.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(272, 32)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Press the 'Folder' button and select a file in the folder containing the ABI '*.p" & _
        "hd.1' files."
        '
        'btnFolder
        '
        Me.btnFolder.Location = New System.Drawing.Point(216, 72)
        Me.btnFolder.Name = "btnFolder"
        Me.btnFolder.TabIndex = 0
        Me.btnFolder.Text = "Folder"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.miAbout, Me.miInstructions})
        Me.MenuItem1.Text = "Help"
        '
        'miAbout
        '
        Me.miAbout.Index = 0
        Me.miAbout.Text = "About"
        '
        'miInstructions
        '
        Me.miInstructions.Index = 1
        Me.miInstructions.Text = "Instructions"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblSOI, Me.Label3, Me.btnSeq})
        Me.GroupBox2.Location = New System.Drawing.Point(8, 112)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(296, 100)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Region of interest"
        '
        'lblSOI
        '
        Me.lblSOI.Location = New System.Drawing.Point(8, 72)
        Me.lblSOI.Name = "lblSOI"
        Me.lblSOI.Size = New System.Drawing.Size(208, 24)
        Me.lblSOI.TabIndex = 2
        Me.lblSOI.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(272, 32)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Press the 'Sequence' button and select a text file that contains the sequence of " & _
        "the region of interest."
        '
        'btnSeq
        '
        Me.btnSeq.Enabled = False
        Me.btnSeq.Location = New System.Drawing.Point(216, 72)
        Me.btnSeq.Name = "btnSeq"
        Me.btnSeq.TabIndex = 0
        Me.btnSeq.Text = "Sequence"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblGo, Me.Label5, Me.btnGo})
        Me.GroupBox3.Location = New System.Drawing.Point(8, 216)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(296, 100)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Analysis"
        '
        'lblGo
        '
        Me.lblGo.Location = New System.Drawing.Point(8, 72)
        Me.lblGo.Name = "lblGo"
        Me.lblGo.Size = New System.Drawing.Size(208, 24)
        Me.lblGo.TabIndex = 2
        Me.lblGo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(272, 40)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Press the 'Analyse' button and enter the minimum average Phred score across the r" & _
        "egion of interest needed for the sequence to pass.  "
        '
        'btnGo
        '
        Me.btnGo.Enabled = False
        Me.btnGo.Location = New System.Drawing.Point(216, 72)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.TabIndex = 0
        Me.btnGo.Text = "Analyse"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnExport, Me.rdoTerse, Me.rdoVerbose, Me.Label7})
        Me.GroupBox4.Location = New System.Drawing.Point(8, 320)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(296, 100)
        Me.GroupBox4.TabIndex = 3
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Format output"
        '
        'btnExport
        '
        Me.btnExport.Enabled = False
        Me.btnExport.Location = New System.Drawing.Point(216, 72)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.TabIndex = 0
        Me.btnExport.Text = "Export"
        '
        'rdoTerse
        '
        Me.rdoTerse.Checked = True
        Me.rdoTerse.Location = New System.Drawing.Point(120, 72)
        Me.rdoTerse.Name = "rdoTerse"
        Me.rdoTerse.TabIndex = 3
        Me.rdoTerse.TabStop = True
        Me.rdoTerse.Text = "No alignment"
        '
        'rdoVerbose
        '
        Me.rdoVerbose.Location = New System.Drawing.Point(8, 72)
        Me.rdoVerbose.Name = "rdoVerbose"
        Me.rdoVerbose.TabIndex = 2
        Me.rdoVerbose.Text = "With alignment"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(16, 24)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(272, 40)
        Me.Label7.TabIndex = 1
        Me.Label7.Text = "Press the 'Export' button and select the ffile to save the data too. If the file " & _
        "exists the data will be added to the end of it."
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(307, 431)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox4, Me.GroupBox3, Me.GroupBox2, Me.GroupBox1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "Form1"
        Me.Text = "ROI (from www.fenvolia.co.uk)"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
