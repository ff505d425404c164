<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWizardTrigger
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmWizardTrigger))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblDesc = New System.Windows.Forms.Label()
        Me.lbltitle = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.btnPrevious = New System.Windows.Forms.Button()
        Me.tcWizard = New System.Windows.Forms.TabControl()
        Me.P1 = New System.Windows.Forms.TabPage()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.txtTrigger = New System.Windows.Forms.TextBox()
        Me.cboTrigger = New System.Windows.Forms.ComboBox()
        Me.P2 = New System.Windows.Forms.TabPage()
        Me.gbTarget = New System.Windows.Forms.GroupBox()
        Me.rbCurRecord = New System.Windows.Forms.RadioButton()
        Me.rbCurLookup = New System.Windows.Forms.RadioButton()
        Me.rbAll = New System.Windows.Forms.RadioButton()
        Me.rbPromptMe = New System.Windows.Forms.RadioButton()
        Me.P3 = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.clbCalcs = New System.Windows.Forms.CheckedListBox()
        Me.btnUp = New System.Windows.Forms.Button()
        Me.btnDown = New System.Windows.Forms.Button()
        Me.ErrorProvider1 = New System.Windows.Forms.ErrorProvider()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.tcWizard.SuspendLayout()
        Me.P1.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.P2.SuspendLayout()
        Me.gbTarget.SuspendLayout()
        Me.P3.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.White
        Me.GroupBox1.Controls.Add(Me.lblDesc)
        Me.GroupBox1.Controls.Add(Me.lbltitle)
        Me.GroupBox1.Location = New System.Drawing.Point(-68, -11)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(568, 92)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        '
        'lblDesc
        '
        Me.lblDesc.Location = New System.Drawing.Point(88, 48)
        Me.lblDesc.Name = "lblDesc"
        Me.lblDesc.Size = New System.Drawing.Size(384, 40)
        Me.lblDesc.TabIndex = 1
        Me.lblDesc.Text = "Description"
        '
        'lbltitle
        '
        Me.lbltitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbltitle.Location = New System.Drawing.Point(88, 24)
        Me.lbltitle.Name = "lbltitle"
        Me.lbltitle.Size = New System.Drawing.Size(384, 24)
        Me.lbltitle.TabIndex = 0
        Me.lbltitle.Text = "Title"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnCancel)
        Me.GroupBox2.Controls.Add(Me.btnNext)
        Me.GroupBox2.Controls.Add(Me.btnPrevious)
        Me.GroupBox2.Location = New System.Drawing.Point(-116, 337)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(680, 64)
        Me.GroupBox2.TabIndex = 7
        Me.GroupBox2.TabStop = False
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(424, 24)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "&Cancel"
        '
        'btnNext
        '
        Me.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnNext.Location = New System.Drawing.Point(336, 24)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.TabIndex = 3
        Me.btnNext.Text = "Next >"
        '
        'btnPrevious
        '
        Me.btnPrevious.Enabled = False
        Me.btnPrevious.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnPrevious.Location = New System.Drawing.Point(248, 24)
        Me.btnPrevious.Name = "btnPrevious"
        Me.btnPrevious.TabIndex = 2
        Me.btnPrevious.Text = "< Previous"
        '
        'tcWizard
        '
        Me.tcWizard.Controls.Add(Me.P1)
        Me.tcWizard.Controls.Add(Me.P2)
        Me.tcWizard.Controls.Add(Me.P3)
        Me.tcWizard.Location = New System.Drawing.Point(-5, 45)
        Me.tcWizard.Name = "tcWizard"
        Me.tcWizard.SelectedIndex = 0
        Me.tcWizard.Size = New System.Drawing.Size(488, 300)
        Me.tcWizard.TabIndex = 8
        '
        'P1
        '
        Me.P1.Controls.Add(Me.GroupBox4)
        Me.P1.Location = New System.Drawing.Point(4, 22)
        Me.P1.Name = "P1"
        Me.P1.Size = New System.Drawing.Size(480, 274)
        Me.P1.TabIndex = 0
        Me.P1.Text = "P1"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.txtTrigger)
        Me.GroupBox4.Controls.Add(Me.cboTrigger)
        Me.GroupBox4.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox4.Location = New System.Drawing.Point(24, 40)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(384, 72)
        Me.GroupBox4.TabIndex = 7
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Calculation trigger name:"
        '
        'txtTrigger
        '
        Me.txtTrigger.Location = New System.Drawing.Point(16, 32)
        Me.txtTrigger.Name = "txtTrigger"
        Me.txtTrigger.Size = New System.Drawing.Size(336, 20)
        Me.txtTrigger.TabIndex = 1
        '
        'cboTrigger
        '
        Me.cboTrigger.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTrigger.Location = New System.Drawing.Point(16, 32)
        Me.cboTrigger.Name = "cboTrigger"
        Me.cboTrigger.Size = New System.Drawing.Size(336, 21)
        Me.cboTrigger.Sorted = True
        Me.cboTrigger.TabIndex = 0
        '
        'P2
        '
        Me.P2.Controls.Add(Me.gbTarget)
        Me.P2.Location = New System.Drawing.Point(4, 22)
        Me.P2.Name = "P2"
        Me.P2.Size = New System.Drawing.Size(480, 274)
        Me.P2.TabIndex = 1
        Me.P2.Text = "P2"
        '
        'gbTarget
        '
        Me.gbTarget.Controls.Add(Me.rbPromptMe)
        Me.gbTarget.Controls.Add(Me.rbAll)
        Me.gbTarget.Controls.Add(Me.rbCurLookup)
        Me.gbTarget.Controls.Add(Me.rbCurRecord)
        Me.gbTarget.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbTarget.Location = New System.Drawing.Point(24, 40)
        Me.gbTarget.Name = "gbTarget"
        Me.gbTarget.Size = New System.Drawing.Size(384, 124)
        Me.gbTarget.TabIndex = 0
        Me.gbTarget.TabStop = False
        Me.gbTarget.Text = "Records to be modified:"
        '
        'rbCurRecord
        '
        Me.rbCurRecord.Checked = True
        Me.rbCurRecord.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbCurRecord.Location = New System.Drawing.Point(33, 20)
        Me.rbCurRecord.Name = "rbCurRecord"
        Me.rbCurRecord.Size = New System.Drawing.Size(200, 20)
        Me.rbCurRecord.TabIndex = 0
        Me.rbCurRecord.TabStop = True
        Me.rbCurRecord.Tag = "0"
        Me.rbCurRecord.Text = "Current record"
        '
        'rbCurLookup
        '
        Me.rbCurLookup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbCurLookup.Location = New System.Drawing.Point(33, 44)
        Me.rbCurLookup.Name = "rbCurLookup"
        Me.rbCurLookup.Size = New System.Drawing.Size(200, 20)
        Me.rbCurLookup.TabIndex = 1
        Me.rbCurLookup.Tag = "1"
        Me.rbCurLookup.Text = "Current lookup"
        '
        'rbAll
        '
        Me.rbAll.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbAll.Location = New System.Drawing.Point(33, 68)
        Me.rbAll.Name = "rbAll"
        Me.rbAll.Size = New System.Drawing.Size(200, 20)
        Me.rbAll.TabIndex = 2
        Me.rbAll.Tag = "2"
        Me.rbAll.Text = "All records"
        '
        'rbPromptMe
        '
        Me.rbPromptMe.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbPromptMe.Location = New System.Drawing.Point(33, 92)
        Me.rbPromptMe.Name = "rbPromptMe"
        Me.rbPromptMe.Size = New System.Drawing.Size(200, 20)
        Me.rbPromptMe.TabIndex = 3
        Me.rbPromptMe.Tag = "3"
        Me.rbPromptMe.Text = "Prompt me"
        '
        'P3
        '
        Me.P3.Controls.Add(Me.GroupBox5)
        Me.P3.Location = New System.Drawing.Point(4, 22)
        Me.P3.Name = "P3"
        Me.P3.Size = New System.Drawing.Size(480, 274)
        Me.P3.TabIndex = 2
        Me.P3.Text = "P3"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.clbCalcs)
        Me.GroupBox5.Controls.Add(Me.btnUp)
        Me.GroupBox5.Controls.Add(Me.btnDown)
        Me.GroupBox5.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox5.Location = New System.Drawing.Point(16, 24)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(416, 224)
        Me.GroupBox5.TabIndex = 0
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Check the calculations to run, in order:"
        '
        'clbCalcs
        '
        Me.clbCalcs.CheckOnClick = True
        Me.clbCalcs.Location = New System.Drawing.Point(12, 24)
        Me.clbCalcs.Name = "clbCalcs"
        Me.clbCalcs.Size = New System.Drawing.Size(304, 184)
        Me.clbCalcs.TabIndex = 0
        '
        'btnUp
        '
        Me.btnUp.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnUp.Location = New System.Drawing.Point(328, 24)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.TabIndex = 1
        Me.btnUp.Tag = "-1"
        Me.btnUp.Text = "&Up"
        '
        'btnDown
        '
        Me.btnDown.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDown.Location = New System.Drawing.Point(328, 56)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.TabIndex = 2
        Me.btnDown.Tag = "1"
        Me.btnDown.Text = "&Down"
        '
        'ErrorProvider1
        '
        Me.ErrorProvider1.ContainerControl = Me
        '
        'frmWizardTrigger
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(448, 390)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.tcWizard)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWizardTrigger"
        Me.ShowInTaskbar = False
        Me.Text = "Calculation Trigger Wizard"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.tcWizard.ResumeLayout(False)
        Me.P1.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.P2.ResumeLayout(False)
        Me.gbTarget.ResumeLayout(False)
        Me.P3.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblDesc As System.Windows.Forms.Label
    Friend WithEvents lbltitle As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnPrevious As System.Windows.Forms.Button
    Friend WithEvents tcWizard As System.Windows.Forms.TabControl
    Friend WithEvents P1 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents txtTrigger As System.Windows.Forms.TextBox
    Friend WithEvents cboTrigger As System.Windows.Forms.ComboBox
    Friend WithEvents P2 As System.Windows.Forms.TabPage
    Friend WithEvents gbTarget As System.Windows.Forms.GroupBox
    Friend WithEvents rbCurRecord As System.Windows.Forms.RadioButton
    Friend WithEvents rbCurLookup As System.Windows.Forms.RadioButton
    Friend WithEvents rbAll As System.Windows.Forms.RadioButton
    Friend WithEvents rbPromptMe As System.Windows.Forms.RadioButton
    Friend WithEvents P3 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents clbCalcs As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents ErrorProvider1 As System.Windows.Forms.ErrorProvider
End Class
