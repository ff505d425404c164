Partial Public Class frmChooseField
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
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents CboTargetField As TriggerCalc.CboACTFields
    Friend WithEvents btnAssign As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnViewAll As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmChooseField))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnAssign = New System.Windows.Forms.Button
        Me.CboTargetField = New CboACTFields
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnViewAll = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.btnAssign)
        Me.GroupBox1.Controls.Add(Me.CboTargetField)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.GroupBox1.Location = New System.Drawing.Point(16, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(264, 160)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Select a field:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 96)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(244, 48)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Assign a calculation trigger to a field to have the calculation trigger be run by" & _
            " ACT! whenever you change the value of the field or every time you exit the fiel" & _
            "d."
        '
        'btnAssign
        '
        Me.btnAssign.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAssign.Location = New System.Drawing.Point(104, 56)
        Me.btnAssign.Name = "btnAssign"
        Me.btnAssign.Size = New System.Drawing.Size(64, 24)
        Me.btnAssign.TabIndex = 6
        Me.btnAssign.Text = "Assign..."
        '
        'CboTargetField
        '
        Me.CboTargetField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboTargetField.ItemHeight = 13
        Me.CboTargetField.Location = New System.Drawing.Point(8, 24)
        Me.CboTargetField.Name = "CboTargetField"
        Me.CboTargetField.ShowAnnualEventFields = True
        Me.CboTargetField.ShowCalculatedFields = True
        Me.CboTargetField.ShowCharacterFields = True
        Me.CboTargetField.ShowCurrencyFields = True
        Me.CboTargetField.ShowDateFields = True
        Me.CboTargetField.ShowDateTimeFields = True
        Me.CboTargetField.ShowDecimalFields = True
        Me.CboTargetField.ShowDropDownFieldsOnly = False
        Me.CboTargetField.ShowEMailFields = True
        Me.CboTargetField.ShowInitialCapsFields = True
        Me.CboTargetField.ShowLowercaseFields = True
        Me.CboTargetField.ShowMemoFields = True
        Me.CboTargetField.ShowNumberFields = True
        Me.CboTargetField.ShowPhoneFields = True
        Me.CboTargetField.ShowPictureFields = True
        Me.CboTargetField.ShowUppercaseFields = True
        Me.CboTargetField.ShowURLFields = True
        Me.CboTargetField.ShowYesNoFields = False
        Me.CboTargetField.Size = New System.Drawing.Size(248, 21)
        Me.CboTargetField.Sorted = True
        Me.CboTargetField.TabIndex = 5
        Me.CboTargetField.TypeOfField = TriggerCalc.CboACTFields.ACTFieldType.Contact
        '
        'btnClose
        '
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnClose.Location = New System.Drawing.Point(304, 24)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(56, 24)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        '
        'btnViewAll
        '
        Me.btnViewAll.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnViewAll.Location = New System.Drawing.Point(80, 184)
        Me.btnViewAll.Name = "btnViewAll"
        Me.btnViewAll.Size = New System.Drawing.Size(128, 24)
        Me.btnViewAll.TabIndex = 8
        Me.btnViewAll.Text = "Assignment Report"
        '
        'frmChooseField
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(376, 224)
        Me.Controls.Add(Me.btnViewAll)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmChooseField"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Calculation Assignment"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
