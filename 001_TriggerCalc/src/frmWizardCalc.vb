' A three-page wizard that creates a named calculation or edits an existing one, each kept as an
' ini file in the data folder. Page P1 takes a new name or an existing file. SwitchP1P2 then reads
' the record type from the target radio buttons and either checks the name or loads the file's
' keys into the controls. P2 requires a target field, and on P3 SaveData writes the Calculation
' and DB keys and closes the form with OK. The form-level iniFileCalc reader links these steps:
' SwitchP1P2 or SaveData opens it before SaveData writes to it.
Imports System.IO

Public Class frmWizardCalc
	Inherits System.Windows.Forms.Form

#Region " Constructors "

	''' <summary>
	''' Centres the form, and the empty default leaves the calculation list with nothing
	''' preselected.
	''' </summary>
	Public Sub New(ByVal FieldType As FieldType)
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

        m_DefaultFile = ""
		m_FieldType = FieldType

		Me.StartPosition = FormStartPosition.CenterScreen

    End Sub

    ''' <summary>
    ''' Puts the form at the caller's coordinates; DefaultCalc is matched against TruncatedFileName
    ''' in Populate_cboCalc to preselect an existing calculation.
    ''' </summary>
    Public Sub New(ByVal FieldType As FieldType, ByVal DefaultCalc As String, ByVal LeftPos As Integer, ByVal TopPos As Integer)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_DefaultFile = DefaultCalc
        m_FieldType = FieldType

        Me.Left = LeftPos
        Me.Top = TopPos

    End Sub

#End Region

#Region " Private properties "

	Private m_DefaultFile As String
	Private m_FieldType As FieldType
    Private FileInfo As FileInfo
    ''' <summary>
    ''' Shared loop variables, reused by SwitchP1P2 and SaveData when scanning the radio-button
    ''' groups.
    ''' </summary>
    Private ctl As Control
	Private rb As RadioButton
    ''' <summary>
    ''' FieldType number of the checked target button, set in SwitchP1P2; it picks the file prefix,
    ''' the field-list type and the descriptor cast in SaveData.
    ''' </summary>
    Private iTargetRecords As Integer
	''' <summary>
	''' Together with bAlreadyPopulated, decides whether the target field list must be rebuilt on
	''' the next P1 to P2 step.
	''' </summary>
	Private iPreviousTargetRecords As Integer = 1
	Private sIniFile As String
	Private bAlreadyPopulated As Boolean
	''' <summary>
	''' Set once the user accepts overwriting an existing name, so later passes through P1 skip the
	''' question.
	''' </summary>
	Private bNameExistsOkay As Boolean

#End Region

#Region " Enumerated values "

    Public Enum FieldType
        Contact = 0
        Group = 1
        Company = 2
    End Enum

#End Region

#Region " Global/public variables to be returned "

	''' <summary>
	''' Reader for the calculation file; opened by OpenIniFile, written by SaveData, dropped when
	''' the form closes.
	''' </summary>
	Private iniFileCalc As IniReader
	''' <summary>
	''' Holds the calculation name, but only when the name-based OpenIniFile overload runs, that is,
	''' for new calculations.
	''' </summary>
	Public ReturnedValue As String

#End Region

#Region " Form events: Load,... "

	Private Sub frmWizardCalc_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim ctl As Control
		Dim rb As RadioButton
		' The button whose Tag equals the caller's FieldType is checked, and every button is
		' disabled, so the record type cannot be changed in the wizard.
		For Each ctl In gbTarget.Controls
			If TypeOf ctl Is RadioButton Then
				rb = CType(ctl, RadioButton)
				rb.Checked = (rb.Tag = m_FieldType)
				rb.Enabled = False
			End If
		Next

		' A new calculation takes a free name in txtCalc, while an edit offers existing files of
		' this type and also locks the target group.
		If bNewCalc Then
			lbltitle.Text = sTitles(0)
			lblDesc.Text = sDescrs(0)
			txtCalc.Visible = True
			cboCalc.Visible = False
		Else
			lbltitle.Text = sTitles(1)
			lblDesc.Text = sDescrs(1)
			txtCalc.Visible = False
			cboCalc.Visible = True
			Populate_cboCalc(m_DefaultFile, m_FieldType)
			gbTarget.Enabled = False
		End If
    End Sub

	Private Sub frmWizardCalc_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
		' Runs on every activation so the whole name is selected for retyping; any exception is
		' ignored.
		Try
			txtCalc.SelectionStart = 0
			txtCalc.SelectionLength = txtCalc.Text.Length
			txtCalc.Focus()
		Catch ex As Exception

		End Try
	End Sub

#End Region

#Region " Buttons events: Next, Previous, Cancel,... "

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        ' Dispatches on the current tab's name: P1 moves on only if SwitchP1P2 succeeds, P2 needs
        ' a target field, and the button reads Save on P3, where it saves.
        Select Case tcWizard.SelectedTab.Name
            Case "P1"
                If SwitchP1P2() Then		'Reads ini file if alter calculation

                    tcWizard.SelectedTab = P2
                    btnPrevious.Enabled = True

                    lbltitle.Text = sTitles(2)
                    lblDesc.Text = sDescrs(2)

                End If

            Case "P2"
                If CboTargetField.Text = "" Then
                    MessageBox.Show("You need to select a target field before continuing!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    CboTargetField.Focus()
                Else
                    tcWizard.SelectedTab = P3
                    btnNext.Text = "Save"

                    lbltitle.Text = sTitles(3)
                    lblDesc.Text = sDescrs(3)

                End If

            Case "P3"
                SaveData()

        End Select

    End Sub

    ''' <summary>
    ''' Walks back one page, restoring the P1 texts for the current mode or the P2 texts and the
    ''' Next caption.
    ''' </summary>
    Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevious.Click

        Select Case tcWizard.SelectedTab.Name
            Case "P2"
                tcWizard.SelectedTab = P1
                btnPrevious.Enabled = False

                If bNewCalc Then
                    lbltitle.Text = sTitles(0)
                    lblDesc.Text = sDescrs(0)
                Else
                    lbltitle.Text = sTitles(1)
                    lblDesc.Text = sDescrs(1)
                End If

            Case "P3"
                tcWizard.SelectedTab = P2
                btnPrevious.Enabled = True
                btnNext.Text = "Next >"

                lbltitle.Text = sTitles(2)
                lblDesc.Text = sDescrs(2)

        End Select

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    	Me.Close()
    End Sub

    Private Sub btnEditor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditor.Click
    	' The editor gets the current target type and syntax, and its text is copied back only
    	' when it closes with OK.
    	Dim frmEd As New frmEditor(CType(iTargetRecords, TriggerCalc.FieldType))
    	frmEd.rtbSyntax.Text = Me.rtbSyntax.Text
    	If frmEd.ShowDialog = DialogResult.OK Then
    		Me.rtbSyntax.Text = frmEd.rtbSyntax.Text
    	End If
    End Sub

#End Region

#Region " User-defined functions: DataToFields, FieldsToData,... "

	Private Function SwitchP1P2() As Boolean

        'Tests
        '  Is it a new calc or an alter calc ?
        '  New calc -- Calc name entered
        '  New calc -- Calc already exists -- Overwrite check
        '  Alter calc -- calc selected
        '  Select targets
        '  Load fields from ini file if altering calculation
        '  Passes back True if everything is OK

        For Each ctl In gbTarget.Controls
			' The first checked button's Tag becomes iTargetRecords.
			If TypeOf ctl Is RadioButton Then
				rb = CType(ctl, RadioButton)
				If rb.Checked Then
					iTargetRecords = CInt(rb.Tag)
					If iPreviousTargetRecords = -1 Then iPreviousTargetRecords = iTargetRecords
					Exit For
				End If
			End If
		Next

		If bNewCalc Then
			If txtCalc.Text = "" Then
                MessageBox.Show("You need to enter a name for your calculation", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                txtCalc.Focus()
				Return False
			End If

			' Existence is tested on the prefixed file path for the current type; answering No
			' keeps the user on P1 with the name selected.
			If NameExists(txtCalc.Text) AndAlso Not bNameExistsOkay Then
                If MessageBox.Show("A calculation with that name already exists. Do you want to overwrte it?", cAppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
                    txtCalc.SelectionStart = 0
                    txtCalc.SelectionLength = txtCalc.Text.Length
                    txtCalc.Focus()
                    Return False
                End If
                bNameExistsOkay = True
            End If

            ' Rebuilds the field list only on the first pass or after the type changed, clearing
            ' the syntax at the same time. For example, going back and forward with the same type
            ' skips this block, keeping both the field choice and the formula.
            If Not bAlreadyPopulated OrElse iTargetRecords <> iPreviousTargetRecords Then
                CboTargetField.TypeOfField = CType(iTargetRecords, CboACTFields.ACTFieldType)
                CboTargetField.Populate(ACTAPP)
                rtbSyntax.Text = ""
                bAlreadyPopulated = True
                iPreviousTargetRecords = iTargetRecords
            End If
            Return True

        Else
            If cboCalc.Text = "" Then
                MessageBox.Show("You need to select a calculation before continuing!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                cboCalc.Focus()
                Return False
            End If

            Dim n As String
            Dim fciSelected As FileInfoExt = CType(cboCalc.SelectedItem, FileInfoExt)
            ' Opens the chosen file by its full path; every key below is read with a default when
            ' it is absent.
            If Not OpenIniFile(fciSelected) Then
                MessageBox.Show("Unable to open the settings file!" & vbCr & _
                                "Please verify that the data folder is accessible.", _
                            cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' TargetField, stored by SaveData as TableName.ColumnName, is given to Populate after
            ' TypeOfField is set for the current type.
            n = iniFileCalc.GetKeyValue("Calculation", "TargetField", "")
            CboTargetField.TypeOfField = CType(iTargetRecords, CboACTFields.ACTFieldType)
            CboTargetField.Populate(ACTAPP, n)

            ' CInt throws if the stored value is not numeric. If no button Tag matches the value,
            ' the current check state stays.
            Dim OverwriteValue As Integer = CInt(iniFileCalc.GetKeyValue("Calculation", "Overwrite", "0"))
            For Each ctl In gbOverwrite.Controls
                If TypeOf ctl Is RadioButton Then
                    rb = CType(ctl, RadioButton)
                    If rb.Tag = OverwriteValue Then
                        rb.Checked = True
                        Exit For
                    End If
                End If
            Next
            txtAppend.Text = iniFileCalc.GetKeyValue("Calculation", "Append", "")
            rtbSyntax.Text = iniFileCalc.GetKeyValue("Calculation", "Calc", "")
            Return True

        End If

    End Function

    Private Function NameExists(ByVal Name As String) As Boolean
        ' Path is sDataPath, a backslash, the type's prefix, the name, then cExtensionCalcFile,
        ' the same layout used by the name-based OpenIniFile.
        Dim fi As New FileInfo(sDataPath & "\" & Prefixes(iTargetRecords) & Name & cExtensionCalcFile)
        Return fi.Exists
    End Function

    Private Sub chkSpecific_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    	' Rebuilds the list and clears the text so no earlier selection remains.
    	Populate_cboCalc(m_DefaultFile, m_FieldType)
		cboCalc.Text = ""
	End Sub

    Private Sub Populate_cboCalc(ByVal DefaultName As String, ByVal FieldType As FieldType)

        'Récupère tous les fichiers *_C_T *.ini

        Dim d As FileInfoExt
        Dim f As String
        Dim i As Integer

        ' Each file in the data folder is kept when its extension equals cExtensionCalcFile and
        ' its CoreFileName contains the type's prefix anywhere, because the test uses IndexOf.
        cboCalc.Items.Clear()

        For Each f In Directory.GetFiles(sDataPath)
			d = New FileInfoExt(f, Prefixes)
            If d.Extension = cExtensionCalcFile Then
                If d.CoreFileName.IndexOf(Prefixes(FieldType)) > -1 Then
                    cboCalc.Items.Add(d)
                End If
            End If
        Next
        cboCalc.DisplayMember = "TruncatedFileName"

        ' With no default name the list is left with nothing selected.
        If DefaultName = "" Then Exit Sub

        'sets the index of the default calculation
		For i = 0 To cboCalc.Items.Count - 1
            ' Selects the first item whose TruncatedFileName equals the default; with no match,
            ' nothing is selected.
            d = CType(cboCalc.Items(i), FileInfoExt)
            If d.TruncatedFileName = DefaultName Then
                cboCalc.SelectedIndex = i
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the prefixed path from a name and a type number; success is whatever isLoaded reports
    ''' for that path.
    ''' </summary>
    Private Function OpenIniFile(ByVal Name As String, ByVal TargetRecords As Integer) As Boolean

        ReturnedValue = Name
		Dim n As String = sDataPath & "\" & Prefixes(TargetRecords) & Name & cExtensionCalcFile
        iniFileCalc = New IniReader(n)
        Return iniFileCalc.isLoaded()


	End Function

    ''' <summary>
    ''' Edit path: opens the exact file picked in cboCalc.
    ''' </summary>
    Private Function OpenIniFile(ByVal File As FileInfoExt) As Boolean

        iniFileCalc = New IniReader(File.Fullname)
        Return iniFileCalc.isLoaded()

    End Function

	Private Sub SaveData()

		' Only a new calculation opens a reader here; an edit keeps the reader SwitchP1P2 opened,
		' so the save goes back to the loaded file.
		If bNewCalc Then
			If Not OpenIniFile(txtCalc.Text, iTargetRecords) Then
                MessageBox.Show("Unable to open the settings file!" & vbCr & _
                                "Please verify that the data folder is accessible.", _
                            cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        Dim n As String
        ' iTargetRecords holds a FieldType number. The cast has
        ' to match the descriptor type that CboTargetField was populated with for that
        ' TypeOfField. The P2 step refuses an empty target field, so SelectedItem is set here.
        Select Case iTargetRecords
            ' Every branch stores the field as TableName.ColumnName; table T with column C gives
            ' "T.C".
            Case FieldType.Contact
                Dim fd As Act.Framework.Contacts.ContactFieldDescriptor = CType(CboTargetField.SelectedItem, Act.Framework.Contacts.ContactFieldDescriptor)
                n = fd.TableName & "." & fd.ColumnName
                iniFileCalc.SetKeyValue("Calculation", "TargetField", n, False)
            Case FieldType.Company
                Dim fd As Act.Framework.Companies.CompanyFieldDescriptor = CType(CboTargetField.SelectedItem, Act.Framework.Companies.CompanyFieldDescriptor)
                n = fd.TableName & "." & fd.ColumnName
                iniFileCalc.SetKeyValue("Calculation", "TargetField", n, False)
            Case FieldType.Group
                Dim fd As Act.Framework.Groups.GroupFieldDescriptor = CType(CboTargetField.SelectedItem, Act.Framework.Groups.GroupFieldDescriptor)
                n = fd.TableName & "." & fd.ColumnName
                iniFileCalc.SetKeyValue("Calculation", "TargetField", n, False)
        End Select

        ' Stores the Tag of the first checked Overwrite button; if none is checked, the key keeps
        ' its previous value.
        For Each ctl In gbOverwrite.Controls
            If TypeOf ctl Is RadioButton Then
                rb = CType(ctl, RadioButton)
                If rb.Checked Then
                    iniFileCalc.SetKeyValue("Calculation", "Overwrite", CStr(rb.Tag), False)
                    Exit For
                End If
            End If
        Next
        iniFileCalc.SetKeyValue("Calculation", "Append", txtAppend.Text, False)

        iniFileCalc.SetKeyValue("Calculation", "Calc", rtbSyntax.Text, False)

        ' Records the current database path next to the calculation.
        iniFileCalc.SetKeyValue("DB", "Path", sDatabasePath, False)

        'Save the key/value pairs back to file
        iniFileCalc.Update()

        ' Runs after Update has written the pairs; the OK result tells the caller that the save
        ' went through.
        Me.DialogResult = DialogResult.OK
        Me.Close()

	End Sub

#End Region

    Private Sub frmWizardCalc_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Drops the reader so the form keeps no reference to the file after closing.
        iniFileCalc = Nothing
    End Sub

	#Region " Fenmelix syntax verifications "

    Private Sub txtCalc_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtCalc.Validating
        ' The string converts to a Char array, so any one of these characters counts. For example,
        ' "a.b" gives index 1, which shows the error and disables Next until the name is fixed.
        If txtCalc.Text.IndexOfAny(".:?\/*") <> -1 Then
            ErrorProvider1.SetError(txtCalc, "Invalid character used: .:?\/*")
            btnNext.Enabled = False
        Else
            ErrorProvider1.SetError(txtCalc, "")
            btnNext.Enabled = True
        End If
    End Sub

    Private Sub txtCalc_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCalc.Enter
        ' Entering the box re-enables Next; Validating checks the name again on leaving.
        btnNext.Enabled = True
    End Sub

	#End Region

End Class
