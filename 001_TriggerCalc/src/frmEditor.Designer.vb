Partial Class frmEditor
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang der Basisklasse, um Komponenten zu bereinigen.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Die Schulung wird durch den Komponenten-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich
    'Kann mit dem Windows Form-Designer modifiziert werden.  
    'Das Bearbeiten innerhalb der Prozedur mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmEditor))
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.tlbCut = New System.Windows.Forms.ToolBarButton
        Me.tlbCopy = New System.Windows.Forms.ToolBarButton
        Me.tlbPaste = New System.Windows.Forms.ToolBarButton
        Me.tlbSep1 = New System.Windows.Forms.ToolBarButton
        Me.tlbComments = New System.Windows.Forms.ToolBarButton
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuCut = New System.Windows.Forms.MenuItem
        Me.mnuCopy = New System.Windows.Forms.MenuItem
        Me.mnuPaste = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mnuInsertField = New System.Windows.Forms.MenuItem
        Me.mnuInsertFunction = New System.Windows.Forms.MenuItem
        Me.mnuInsertOperator = New System.Windows.Forms.MenuItem
        Me.mnuInsertComment = New System.Windows.Forms.MenuItem
        Me.mnuPopup = New System.Windows.Forms.ContextMenu
        Me.mnuPopCut = New System.Windows.Forms.MenuItem
        Me.mnuPopCopy = New System.Windows.Forms.MenuItem
        Me.mnuPopPaste = New System.Windows.Forms.MenuItem
        Me.cboFunctions = New System.Windows.Forms.ComboBox
        Me.cboOperators = New System.Windows.Forms.ComboBox
        Me.CboACTFields = New CboACTFields
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.rtbSyntax = New RTextSyntax
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ToolBar1
        '
        Me.ToolBar1.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.tlbCut, Me.tlbCopy, Me.tlbPaste, Me.tlbSep1, Me.tlbComments})
        Me.ToolBar1.ButtonSize = New System.Drawing.Size(20, 20)
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.ImageList = Me.ImageList1
        Me.ToolBar1.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(682, 32)
        Me.ToolBar1.TabIndex = 0
        '
        'tlbCut
        '
        Me.tlbCut.ImageIndex = 0
        Me.tlbCut.Tag = "Cut"
        Me.tlbCut.ToolTipText = "Cut"
        '
        'tlbCopy
        '
        Me.tlbCopy.ImageIndex = 2
        Me.tlbCopy.Tag = "Copy"
        Me.tlbCopy.ToolTipText = "Copy"
        '
        'tlbPaste
        '
        Me.tlbPaste.ImageIndex = 4
        Me.tlbPaste.Tag = "Paste"
        Me.tlbPaste.ToolTipText = "Paste"
        '
        'tlbSep1
        '
        Me.tlbSep1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        'tlbComments
        '
        Me.tlbComments.ImageIndex = 9
        Me.tlbComments.Tag = "Comments"
        Me.tlbComments.ToolTipText = "Insert a comment"
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(20, 20)
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2, Me.MenuItem5})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuExit})
        Me.MenuItem1.Text = "&File"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 0
        Me.mnuExit.Text = "&Exit"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCut, Me.mnuCopy, Me.mnuPaste})
        Me.MenuItem2.Text = "&Edit"
        '
        'mnuCut
        '
        Me.mnuCut.Index = 0
        Me.mnuCut.Text = "Cu&t"
        '
        'mnuCopy
        '
        Me.mnuCopy.Index = 1
        Me.mnuCopy.Text = "&Copy"
        '
        'mnuPaste
        '
        Me.mnuPaste.Index = 2
        Me.mnuPaste.Text = "&Paste"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 2
        Me.MenuItem5.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuInsertField, Me.mnuInsertFunction, Me.mnuInsertOperator, Me.mnuInsertComment})
        Me.MenuItem5.Text = "&Insert"
        '
        'mnuInsertField
        '
        Me.mnuInsertField.Index = 0
        Me.mnuInsertField.Text = "&Insert field"
        '
        'mnuInsertFunction
        '
        Me.mnuInsertFunction.Index = 1
        Me.mnuInsertFunction.Text = "Insert &function"
        '
        'mnuInsertOperator
        '
        Me.mnuInsertOperator.Index = 2
        Me.mnuInsertOperator.Text = "Insert &operator"
        '
        'mnuInsertComment
        '
        Me.mnuInsertComment.Index = 3
        Me.mnuInsertComment.Text = "Insert &comment"
        '
        'mnuPopup
        '
        Me.mnuPopup.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuPopCut, Me.mnuPopCopy, Me.mnuPopPaste})
        '
        'mnuPopCut
        '
        Me.mnuPopCut.Index = 0
        Me.mnuPopCut.Text = "Cut"
        '
        'mnuPopCopy
        '
        Me.mnuPopCopy.Index = 1
        Me.mnuPopCopy.Text = "Copy"
        '
        'mnuPopPaste
        '
        Me.mnuPopPaste.Index = 2
        Me.mnuPopPaste.Text = "Paste"
        '
        'cboFunctions
        '
        Me.cboFunctions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFunctions.Location = New System.Drawing.Point(411, 5)
        Me.cboFunctions.Name = "cboFunctions"
        Me.cboFunctions.Size = New System.Drawing.Size(134, 21)
        Me.cboFunctions.Sorted = True
        Me.cboFunctions.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.cboFunctions, "Insert a function")
        '
        'cboOperators
        '
        Me.cboOperators.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOperators.Location = New System.Drawing.Point(615, 5)
        Me.cboOperators.Name = "cboOperators"
        Me.cboOperators.Size = New System.Drawing.Size(57, 21)
        Me.cboOperators.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.cboOperators, "Insert an operator")
        '
        'CboACTFields
        '
        Me.CboACTFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboACTFields.Location = New System.Drawing.Point(172, 5)
        Me.CboACTFields.Name = "CboACTFields"
        Me.CboACTFields.ShowAnnualEventFields = True
        Me.CboACTFields.ShowCalculatedFields = True
        Me.CboACTFields.ShowCharacterFields = True
        Me.CboACTFields.ShowCurrencyFields = True
        Me.CboACTFields.ShowDateFields = True
        Me.CboACTFields.ShowDateTimeFields = True
        Me.CboACTFields.ShowDecimalFields = True
        Me.CboACTFields.ShowDropDownFieldsOnly = False
        Me.CboACTFields.ShowEMailFields = True
        Me.CboACTFields.ShowInitialCapsFields = True
        Me.CboACTFields.ShowLowercaseFields = True
        Me.CboACTFields.ShowMemoFields = True
        Me.CboACTFields.ShowNumberFields = True
        Me.CboACTFields.ShowPhoneFields = True
        Me.CboACTFields.ShowPictureFields = True
        Me.CboACTFields.ShowUppercaseFields = True
        Me.CboACTFields.ShowURLFields = True
        Me.CboACTFields.ShowYesNoFields = True
        Me.CboACTFields.Size = New System.Drawing.Size(169, 21)
        Me.CboACTFields.Sorted = True
        Me.CboACTFields.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.CboACTFields, "Insert a field")
        Me.CboACTFields.TypeOfField = TriggerCalc.CboACTFields.ACTFieldType.Unknown
        '
        'rtbSyntax
        '
        Me.rtbSyntax.Anchor = (CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles))
        Me.rtbSyntax.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbSyntax.Location = New System.Drawing.Point(-1, 31)
        Me.rtbSyntax.Name = "rtbSyntax"
        Me.rtbSyntax.Size = New System.Drawing.Size(689, 244)
        Me.rtbSyntax.TabIndex = 8
        Me.rtbSyntax.Text = ""
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Location = New System.Drawing.Point(133, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 16)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Fields:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label2.Location = New System.Drawing.Point(354, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 16)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Functions:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label3.Location = New System.Drawing.Point(557, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(58, 16)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Operators:"
        '
        'frmEditor
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(682, 266)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.rtbSyntax)
        Me.Controls.Add(Me.CboACTFields)
        Me.Controls.Add(Me.cboOperators)
        Me.Controls.Add(Me.cboFunctions)
        Me.Controls.Add(Me.ToolBar1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mnuMain
        Me.Name = "frmEditor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Syntax Editor"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents tlbCut As System.Windows.Forms.ToolBarButton
    Friend WithEvents tlbCopy As System.Windows.Forms.ToolBarButton
    Friend WithEvents tlbPaste As System.Windows.Forms.ToolBarButton
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents tlbSep1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents tlbComments As System.Windows.Forms.ToolBarButton
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPaste As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInsertField As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInsertFunction As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInsertOperator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuInsertComment As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPopPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuPopup As System.Windows.Forms.ContextMenu
    Friend WithEvents cboOperators As System.Windows.Forms.ComboBox
    Friend WithEvents CboACTFields As CboACTFields
    Friend WithEvents cboFunctions As System.Windows.Forms.ComboBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents rtbSyntax As RTextSyntax
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label

End Class
