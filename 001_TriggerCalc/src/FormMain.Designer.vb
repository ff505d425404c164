<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuManual As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPreferences As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuIntegrate As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents rbAll As System.Windows.Forms.RadioButton
    Friend WithEvents rbCurLookup As System.Windows.Forms.RadioButton
    Friend WithEvents rbCurRecord As System.Windows.Forms.RadioButton
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNewT As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditT As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDeleteT As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.MenuItem
    Friend WithEvents cboTriggers As System.Windows.Forms.ComboBox
    Friend WithEvents gbTarget As System.Windows.Forms.GroupBox
    Friend WithEvents gbSelect As System.Windows.Forms.GroupBox
    Friend WithEvents mnuAssign As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FormMain))
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.mnuNewT = New System.Windows.Forms.MenuItem()
        Me.mnuEditT = New System.Windows.Forms.MenuItem()
        Me.mnuDeleteT = New System.Windows.Forms.MenuItem()
        Me.MenuItem9 = New System.Windows.Forms.MenuItem()
        Me.mnuNew = New System.Windows.Forms.MenuItem()
        Me.mnuEdit = New System.Windows.Forms.MenuItem()
        Me.mnuDelete = New System.Windows.Forms.MenuItem()
        Me.MenuItem12 = New System.Windows.Forms.MenuItem()
        Me.mnuAssign = New System.Windows.Forms.MenuItem()
        Me.MenuItem6 = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuPreferences = New System.Windows.Forms.MenuItem()
        Me.MenuItem8 = New System.Windows.Forms.MenuItem()
        Me.mnuIntegrate = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.mnuManual = New System.Windows.Forms.MenuItem()
        Me.MenuItem5 = New System.Windows.Forms.MenuItem()
        Me.mnuAbout = New System.Windows.Forms.MenuItem()
        Me.gbSelect = New System.Windows.Forms.GroupBox()
        Me.cboTriggers = New System.Windows.Forms.ComboBox()
        Me.gbTarget = New System.Windows.Forms.GroupBox()
        Me.rbAll = New System.Windows.Forms.RadioButton()
        Me.rbCurLookup = New System.Windows.Forms.RadioButton()
        Me.rbCurRecord = New System.Windows.Forms.RadioButton()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.gbSelect.SuspendLayout()
        Me.gbTarget.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem3})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuNewT, Me.mnuEditT, Me.mnuDeleteT, Me.MenuItem9, Me.mnuNew, Me.mnuEdit, Me.mnuDelete, Me.MenuItem12, Me.mnuAssign, Me.MenuItem6, Me.mnuExit})
        Me.MenuItem1.Text = "&File"
        '
        'mnuNewT
        '
        Me.mnuNewT.Index = 0
        Me.mnuNewT.Text = "&New Calculation Trigger..."
        '
        'mnuEditT
        '
        Me.mnuEditT.Index = 1
        Me.mnuEditT.Text = "&Edit Calculation Trigger..."
        '
        'mnuDeleteT
        '
        Me.mnuDeleteT.Index = 2
        Me.mnuDeleteT.Text = "&Delete Calculation Trigger..."
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 3
        Me.MenuItem9.Text = "-"
        '
        'mnuNew
        '
        Me.mnuNew.Index = 4
        Me.mnuNew.Text = "Ne&w Calculation..."
        '
        'mnuEdit
        '
        Me.mnuEdit.Index = 5
        Me.mnuEdit.Text = "Ed&it Calculation..."
        '
        'mnuDelete
        '
        Me.mnuDelete.Index = 6
        Me.mnuDelete.Text = "De&lete Calculation..."
        '
        'MenuItem12
        '
        Me.MenuItem12.Index = 7
        Me.MenuItem12.Text = "-"
        '
        'mnuAssign
        '
        Me.mnuAssign.Index = 8
        Me.mnuAssign.Text = "Assign Calculation Triggers to Fields..."
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 9
        Me.MenuItem6.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 10
        Me.mnuExit.Text = "Exi&t"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuPreferences, Me.MenuItem8, Me.mnuIntegrate})
        Me.MenuItem2.Text = "&Options"
        '
        'mnuPreferences
        '
        Me.mnuPreferences.Index = 0
        Me.mnuPreferences.Text = "&Preferences..."
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 1
        Me.MenuItem8.Text = "-"
        '
        'mnuIntegrate
        '
        Me.mnuIntegrate.Index = 2
        Me.mnuIntegrate.Text = "&Integrate with ACT!..."
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 2
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuManual, Me.MenuItem5, Me.mnuAbout})
        Me.MenuItem3.Text = "&Help"
        '
        'mnuManual
        '
        Me.mnuManual.Index = 0
        Me.mnuManual.Text = "&User's manual"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 1
        Me.MenuItem5.Text = "-"
        '
        'mnuAbout
        '
        Me.mnuAbout.Index = 2
        Me.mnuAbout.Text = "&About..."
        '
        'gbSelect
        '
        Me.gbSelect.Controls.Add(Me.cboTriggers)
        Me.gbSelect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbSelect.Location = New System.Drawing.Point(16, 16)
        Me.gbSelect.Name = "gbSelect"
        Me.gbSelect.Size = New System.Drawing.Size(320, 64)
        Me.gbSelect.TabIndex = 0
        Me.gbSelect.TabStop = False
        Me.gbSelect.Text = "Select a calculation trigger:"
        '
        'cboTriggers
        '
        Me.cboTriggers.Location = New System.Drawing.Point(16, 26)
        Me.cboTriggers.Name = "cboTriggers"
        Me.cboTriggers.Size = New System.Drawing.Size(280, 21)
        Me.cboTriggers.TabIndex = 2
        '
        'gbTarget
        '
        Me.gbTarget.Controls.Add(Me.rbAll)
        Me.gbTarget.Controls.Add(Me.rbCurLookup)
        Me.gbTarget.Controls.Add(Me.rbCurRecord)
        Me.gbTarget.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbTarget.Location = New System.Drawing.Point(16, 88)
        Me.gbTarget.Name = "gbTarget"
        Me.gbTarget.Size = New System.Drawing.Size(320, 104)
        Me.gbTarget.TabIndex = 1
        Me.gbTarget.TabStop = False
        Me.gbTarget.Text = "Choose the records the calculation trigger should modify:"
        '
        'rbAll
        '
        Me.rbAll.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbAll.Location = New System.Drawing.Point(32, 72)
        Me.rbAll.Name = "rbAll"
        Me.rbAll.Size = New System.Drawing.Size(120, 20)
        Me.rbAll.TabIndex = 11
        Me.rbAll.Tag = "2"
        Me.rbAll.Text = "&All records"
        '
        'rbCurLookup
        '
        Me.rbCurLookup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbCurLookup.Location = New System.Drawing.Point(32, 48)
        Me.rbCurLookup.Name = "rbCurLookup"
        Me.rbCurLookup.Size = New System.Drawing.Size(120, 22)
        Me.rbCurLookup.TabIndex = 10
        Me.rbCurLookup.Tag = "1"
        Me.rbCurLookup.Text = "Current &lookup"
        '
        'rbCurRecord
        '
        Me.rbCurRecord.Checked = True
        Me.rbCurRecord.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbCurRecord.Location = New System.Drawing.Point(32, 24)
        Me.rbCurRecord.Name = "rbCurRecord"
        Me.rbCurRecord.Size = New System.Drawing.Size(120, 24)
        Me.rbCurRecord.TabIndex = 9
        Me.rbCurRecord.TabStop = True
        Me.rbCurRecord.Tag = "0"
        Me.rbCurRecord.Text = "Current &record"
        '
        'btnRun
        '
        Me.btnRun.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnRun.Location = New System.Drawing.Point(360, 24)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(64, 23)
        Me.btnRun.TabIndex = 2
        Me.btnRun.Text = "&Run"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(360, 56)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "&Close"
        '
        'FormMain
        '
        Me.AcceptButton = Me.btnRun
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(440, 203)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnRun)
        Me.Controls.Add(Me.gbTarget)
        Me.Controls.Add(Me.gbSelect)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "FormMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TriggerCalc Pro"
        Me.gbSelect.ResumeLayout(False)
        Me.gbTarget.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
