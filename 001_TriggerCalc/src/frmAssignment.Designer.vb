Option Explicit On 

Partial Public Class frmAssignment
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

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
    Friend WithEvents rbChangeTrigger As System.Windows.Forms.RadioButton
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents rbExitTrigger As System.Windows.Forms.RadioButton
    Friend WithEvents gbAssign As System.Windows.Forms.GroupBox
    Friend WithEvents cboTriggers As System.Windows.Forms.ComboBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmAssignment))
        Me.gbAssign = New System.Windows.Forms.GroupBox
        Me.rbExitTrigger = New System.Windows.Forms.RadioButton
        Me.rbChangeTrigger = New System.Windows.Forms.RadioButton
        Me.cboTriggers = New System.Windows.Forms.ComboBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.gbAssign.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbAssign
        '
        Me.gbAssign.Controls.Add(Me.rbExitTrigger)
        Me.gbAssign.Controls.Add(Me.rbChangeTrigger)
        Me.gbAssign.Controls.Add(Me.cboTriggers)
        Me.gbAssign.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbAssign.Location = New System.Drawing.Point(16, 16)
        Me.gbAssign.Name = "gbAssign"
        Me.gbAssign.Size = New System.Drawing.Size(272, 104)
        Me.gbAssign.TabIndex = 10
        Me.gbAssign.TabStop = False
        Me.gbAssign.Text = "Pick a calculation trigger to be assigned to the field:"
        '
        'rbExitTrigger
        '
        Me.rbExitTrigger.Location = New System.Drawing.Point(149, 67)
        Me.rbExitTrigger.Name = "rbExitTrigger"
        Me.rbExitTrigger.TabIndex = 2
        Me.rbExitTrigger.Text = "Run on Exit"
        '
        'rbChangeTrigger
        '
        Me.rbChangeTrigger.Checked = True
        Me.rbChangeTrigger.Location = New System.Drawing.Point(18, 66)
        Me.rbChangeTrigger.Name = "rbChangeTrigger"
        Me.rbChangeTrigger.Size = New System.Drawing.Size(116, 24)
        Me.rbChangeTrigger.TabIndex = 1
        Me.rbChangeTrigger.TabStop = True
        Me.rbChangeTrigger.Text = "Run on Change"
        '
        'cboTriggers
        '
        Me.cboTriggers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTriggers.Location = New System.Drawing.Point(19, 36)
        Me.cboTriggers.Name = "cboTriggers"
        Me.cboTriggers.Size = New System.Drawing.Size(225, 21)
        Me.cboTriggers.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(81, 136)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(64, 23)
        Me.btnOK.TabIndex = 9
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(161, 136)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 23)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "&Cancel"
        '
        'frmAssignment
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(306, 176)
        Me.Controls.Add(Me.gbAssign)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAssignment"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmAssignment"
        Me.gbAssign.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
