Imports System.IO

''' <summary>
''' The calculation-trigger wizard: page 1 the name (new) or the trigger to edit, page 2 the
''' records to modify, page 3 the ordered calculations to run.
''' </summary>
Public Class frmWizardTrigger
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' DefaultTrigger is the name without prefix or extension that Populate_cboTrigger preselects
	''' when editing. FieldType chooses the prefix that every trigger and calculation file name of
	''' this wizard carries.
	''' </summary>
	Public Sub New(ByVal FieldType As FieldType, ByVal DefaultTrigger As String)
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		m_DefaultFile = DefaultTrigger
		m_FieldType = FieldType
		Me.StartPosition = FormStartPosition.CenterScreen
	End Sub

	''' <summary>
	''' The values index Prefixes, so each record type reads and writes only the files that carry
	''' its own prefix.
	''' </summary>
	Public Enum FieldType
		Contact = 0
		Group = 1
		Company = 2
	End Enum

	Private m_DefaultFile As String
	Private m_FieldType As FieldType
	''' <summary>
	''' This is set once the user agrees to overwrite an existing trigger. Going back to page 1 and
	''' pressing Next again then does not ask a second time, and it stays set whatever name is typed
	''' later.
	''' </summary>
	Private bNameExistsOkay As Boolean
	''' <summary>
	''' SwitchP1P2 uses this to read an existing trigger file and SaveData uses it to write one;
	''' each opens it anew.
	''' </summary>
	Private iniFileTrigger As IniReader
	''' <summary>
	''' SaveData sets this to the prefix plus the name, with no extension, and only when the save
	''' succeeds.
	''' </summary>
	Public ReturnedValue As String

	Private Sub frmWizardTrigger_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		If bNewTrigger Then
			lbltitle.Text = sTitlesT(0)
			lblDesc.Text = sDescrsT(0)
			txtTrigger.Visible = True
			cboTrigger.Visible = False
		Else
			lbltitle.Text = sTitlesT(1)
			lblDesc.Text = sDescrsT(1)
			txtTrigger.Visible = False
			cboTrigger.Visible = True
			Populate_cboTrigger()
		End If
	End Sub

	Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
		' Page 1 advances only when SwitchP1P2 accepts the input and has filled pages 2 and 3; on
		' page 3 the Next button saves.
		Select Case tcWizard.SelectedTab.Name
			Case "P1"
				If SwitchP1P2() Then
					tcWizard.SelectedTab = P2
					btnPrevious.Enabled = True
					lbltitle.Text = sTitlesT(2)
					lblDesc.Text = sDescrsT(2)
				End If
			Case "P2"
				tcWizard.SelectedTab = P3
				btnNext.Text = "Save"
				lbltitle.Text = sTitlesT(3)
				lblDesc.Text = sDescrsT(3)
			Case "P3"
				SaveData()
		End Select
	End Sub

	Private Sub btnPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrevious.Click
		Select Case tcWizard.SelectedTab.Name
			Case "P2"
				tcWizard.SelectedTab = P1
				btnPrevious.Enabled = False
				' Index 0 is the new-trigger text and 1 the edit text, the same choice Load makes.
				lbltitle.Text = sTitlesT(If(bNewTrigger, 0, 1))
				lblDesc.Text = sDescrsT(If(bNewTrigger, 0, 1))
			Case "P3"
				tcWizard.SelectedTab = P2
				btnNext.Text = "Next >"
				lbltitle.Text = sTitlesT(2)
				lblDesc.Text = sDescrsT(2)
		End Select
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Me.Close()
	End Sub

	''' <summary>
	''' Moves the selected calculation one place up (Tag -1) or down (Tag 1) in the run order.
	''' </summary>
	Private Sub btnMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click, btnDown.Click
		Dim i As Integer = clbCalcs.SelectedIndex
		' Tag is read late-bound. With three items, moving down from index 2 gives j = 3, which is
		' not below the count of 3, so nothing moves; moving up from index 0 gives j = -1 and also
		' exits.
		Dim j As Integer = i + CInt(sender.Tag)
		If i < 0 OrElse j < 0 OrElse j >= clbCalcs.Items.Count Then Exit Sub
		Dim Item As Object = clbCalcs.Items(i)
		' The check state is read before RemoveAt and set again after Insert, so a moved
		' calculation keeps its check.
		Dim bChecked As Boolean = clbCalcs.GetItemChecked(i)
		clbCalcs.Items.RemoveAt(i)
		clbCalcs.Items.Insert(j, Item)
		clbCalcs.SetItemChecked(j, bChecked)
		clbCalcs.SelectedIndex = j
	End Sub

	''' <summary>
	''' Checks the name or the chosen trigger, then fills pages 2 and 3: an existing trigger's
	''' settings first, in their order, and after them the other calculations of this record type.
	''' </summary>
	Private Function SwitchP1P2() As Boolean
		Dim sName As String
		If bNewTrigger Then
			sName = txtTrigger.Text
			If sName = "" Then
				MessageBox.Show("You need to enter a name for your calculation trigger", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
				txtTrigger.Focus()
				Return False
			End If
			If File.Exists(TriggerPath(sName)) AndAlso Not bNameExistsOkay Then
				If MessageBox.Show("A calculation trigger with that name already exists. Do you want to overwrite it?", cAppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
					txtTrigger.Focus()
					Return False
				End If
				bNameExistsOkay = True
			End If
		Else
			If cboTrigger.SelectedItem Is Nothing Then
				MessageBox.Show("You need to select a calculation trigger before continuing!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
				cboTrigger.Focus()
				Return False
			End If
			sName = CType(cboTrigger.SelectedItem, FileInfoExt).TruncatedFileName
		End If

		' A new trigger keeps this empty array, so the loop that lists saved calculations adds
		' nothing.
		Dim sChosen() As String = {}
		Dim iTarget As Integer = 0
		If File.Exists(TriggerPath(sName)) Then
			iniFileTrigger = New IniReader(TriggerPath(sName))
			iTarget = CInt(iniFileTrigger.GetKeyValue("Target", "Modify", "0"))
			Dim sKeys() As String = iniFileTrigger.GetKeys("Calculations")
			If Not sKeys Is Nothing Then
				' Values are read as Calc0 to CalcN, sized by the key count; for example, three
				' keys give Calc0, Calc1 and Calc2. This relies on SaveData numbering the keys
				' without gaps.
				ReDim sChosen(sKeys.GetUpperBound(0))
				For i As Integer = 0 To sKeys.GetUpperBound(0)
					sChosen(i) = iniFileTrigger.GetKeyValue("Calculations", "Calc" & i, "")
				Next
			End If
			iniFileTrigger.Close(False)
		End If

		For Each ctl As Control In gbTarget.Controls
			' Only the radio button whose Tag equals the saved target is checked; if none matches,
			' none stays checked.
			If TypeOf ctl Is RadioButton Then CType(ctl, RadioButton).Checked = (CInt(ctl.Tag) = iTarget)
		Next

		clbCalcs.Items.Clear()
		For Each sCalc As String In sChosen
			' Saved calculations come first, checked and in their saved run order; those whose
			' file is gone are dropped.
			If File.Exists(sDataPath & "\" & Prefixes(m_FieldType) & sCalc & cExtensionCalcFile) Then clbCalcs.Items.Add(sCalc, True)
		Next
		For Each f As String In Directory.GetFiles(sDataPath)
			Dim d As New FileInfoExt(f, Prefixes)
			' Every other calculation file of this prefix is added after them, unchecked; the
			' Contains check keeps a saved one from appearing twice.
			If d.Extension = cExtensionCalcFile AndAlso d.GetPrefix = Prefixes(m_FieldType) AndAlso Not clbCalcs.Items.Contains(d.TruncatedFileName) Then
				clbCalcs.Items.Add(d.TruncatedFileName, False)
			End If
		Next
		Return True
	End Function

	Private Function TriggerPath(ByVal Name As String) As String
		Return sDataPath & "\" & Prefixes(m_FieldType) & Name & cExtensionTriggerFile
	End Function

	''' <summary>
	''' Lists this record type's triggers of the open database and preselects the default one.
	''' </summary>
	Private Sub Populate_cboTrigger()
		cboTrigger.Items.Clear()
		cboTrigger.DisplayMember = "TruncatedFileName"
		For Each f As String In Directory.GetFiles(sDataPath)
			Dim d As New FileInfoExt(f, Prefixes)
			If d.Extension = cExtensionTriggerFile AndAlso d.GetPrefix = Prefixes(m_FieldType) Then
				Dim ini As New IniReader(d.Fullname)
				' Only triggers saved for the currently open database are offered.
				If ini.GetKeyValue("DB", "Path", "") = sDatabasePath Then
					Dim i As Integer = cboTrigger.Items.Add(d)
					If d.TruncatedFileName = m_DefaultFile Then cboTrigger.SelectedIndex = i
				End If
				ini.Close(False)
			End If
		Next
	End Sub

	''' <summary>
	''' Writes the trigger file anew, with the checked calculations as Calc0, Calc1, ... in list
	''' order, and puts a copy of Trigger.exe under the trigger's name beside it.
	''' </summary>
	Private Sub SaveData()
		Dim sName As String = If(bNewTrigger, txtTrigger.Text, CType(cboTrigger.SelectedItem, FileInfoExt).TruncatedFileName)
		Dim sPath As String = TriggerPath(sName)
		Try
			' Deleting first means the new IniReader starts without a file, so Calc keys from an
			' earlier, longer list cannot remain.
			File.Delete(sPath)
			iniFileTrigger = New IniReader(sPath)
			For Each ctl As Control In gbTarget.Controls
				If TypeOf ctl Is RadioButton AndAlso CType(ctl, RadioButton).Checked Then
					iniFileTrigger.SetKeyValue("Target", "Modify", CStr(ctl.Tag), False)
				End If
			Next
			' CheckedItems follows list order, so the order shown on page 3 becomes the run order
			' Calc0, Calc1 and so on.
			For i As Integer = 0 To clbCalcs.CheckedItems.Count - 1
				iniFileTrigger.SetKeyValue("Calculations", "Calc" & i, clbCalcs.CheckedItems(i), False)
			Next
			iniFileTrigger.SetKeyValue("DB", "Path", sDatabasePath, False)
			iniFileTrigger.Update()
			' The copy is named prefix plus name plus .exe, and an existing copy is overwritten.
			' GetAssignedTriggerFile maps such an .exe back to its trigger file by swapping .exe
			' for the trigger extension.
			File.Copy(cAppPath & "\Trigger.exe", sDataPath & "\" & Prefixes(m_FieldType) & sName & ".exe", True)
		Catch ex As Exception
			' On any failure the form stays open and ReturnedValue is left unset.
			MessageBox.Show("Unable to save the calculation trigger!" & vbCr & ex.Message, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Exit Sub
		End Try
		ReturnedValue = Prefixes(m_FieldType) & sName
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	Private Sub txtTrigger_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtTrigger.Validating
		' Each of the five characters is refused. Next stays disabled until the name is corrected,
		' which keeps page 1 from advancing.
		If txtTrigger.Text.IndexOfAny(".:?\/*") <> -1 Then
			ErrorProvider1.SetError(txtTrigger, "Invalid character used: .:?\/*")
			btnNext.Enabled = False
		Else
			ErrorProvider1.SetError(txtTrigger, "")
			btnNext.Enabled = True
		End If
	End Sub
End Class
