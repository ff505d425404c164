' Drives the main window of a calculation tool. It adapts its wording and target-record options to
' the record view it was opened from, and lists the trigger files in the data folder that match
' that record type and the current database. Running a trigger reads its list of calculations,
' resolves each to a calculation file and hands them to frmCalc. It remembers the last trigger in
' the registry. Menu items open the wizards, delete, preferences, integration and registration
' dialogs, and most of them rebuild the trigger list afterwards so the combo box matches the files
' on disk.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.Win32


Public Class FormMain

    ''' <summary>
    ''' View is the view type name the window was opened from; frmMain_Load reads it through m_sView
    ''' to pick the record type, so it must be stored before the form loads.
    ''' </summary>
    Public Sub New(ByVal View As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_sView = View

        ' Any other Version value keeps the caption set by the designer.
        Select Case Version
            Case VersionType.Pro
                Me.Text = "TriggerCalc Pro"
            Case VersionType.Regular
                Me.Text = "TriggerCalc"
        End Select


    End Sub

    ''' <summary>
    ''' Record type the window works on; it indexes Prefixes and is cast to the FieldType enums of
    ''' the other forms, so its numeric values must stay in step with theirs.
    ''' </summary>
    Private fFieldType As FieldType

    Private m_sView As String

    ''' <summary>
    ''' Set only after a run has been launched, so code holding this form can tell a run apart from
    ''' a cancel or close.
    ''' </summary>
    Public bFinished As Boolean

    Public Enum FieldType     ' same order as in frmWizardTrigger.vb
        Contact = 0
        Group = 1
        Company = 2
    End Enum

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LastTrigger As String
        Dim sType As String

        ' CreateSubKey opens the key or creates it on first use; GetValue gives Nothing when
        ' LastTrigger was never saved, and PopulateTriggersList treats that as no default.
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
        LastTrigger = Key.GetValue("LastTrigger")
        Key.Close()

        ' Adjust the form's controls to reflect the triggering record type
        Select Case m_sView
            ' Contact views leave all target options as designed. Detail views of companies and
            ' groups allow only the current record, and their list views allow only the current
            ' lookup, which is checked for them.
            Case "Act.UI.IContactDetailView", "Act.UI.IContactListView"
                sType = "Contact"
                fFieldType = FieldType.Contact
            Case "Act.UI.ICompanyDetailView"
                sType = "Company"
                fFieldType = FieldType.Company
                rbCurLookup.Enabled = False
                rbAll.Enabled = False
            Case "Act.UI.ICompanyListView"
                sType = "Company"
                fFieldType = FieldType.Company
                rbCurRecord.Enabled = False
                rbCurLookup.Checked = True
                rbAll.Enabled = False
            Case "Act.UI.IGroupDetailView"
                sType = "Group"
                fFieldType = FieldType.Group
                rbCurLookup.Enabled = False
                rbAll.Enabled = False
            Case "Act.UI.IGroupListView"
                sType = "Group"
                fFieldType = FieldType.Group
                rbCurRecord.Enabled = False
                rbCurLookup.Checked = True
                rbAll.Enabled = False

        End Select
        ' If the view name matched no case, sType stays Nothing, so the labels read "Select a
        ' Calculation Trigger:" and fFieldType keeps its default of Contact.
        gbSelect.Text = "Select a " & sType & " Calculation Trigger:"
        mnuNewT.Text = "New " & sType & " Calculation Trigger..."
        mnuEditT.Text = "Edit " & sType & " Calculation Trigger..."
        mnuDeleteT.Text = "Delete " & sType & " Calculation Trigger..."
        mnuNew.Text = "New " & sType & " Calculation..."
        mnuEdit.Text = "Edit " & sType & " Calculation..."
        mnuDelete.Text = "Delete " & sType & " Calculation..."

        ' Populate the list of calculations triggers...
        PopulateTriggersList(LastTrigger, fFieldType)

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Close()

    End Sub

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        Dim ctl As System.Windows.Forms.Control
        Dim tmpFileInfo, CalculationTrigger As FileInfoExt
        Dim i As Integer
        Dim iRadio As Integer = -1
        Dim rChoice As RadioButton
        Dim objException As Exception
        Dim Calculations() As String
        Dim CalculationsFiles() As FileInfoExt
        Dim formCalc As frmCalc

        ' Check that a calculation trigger was selected
        If cboTriggers.Text = "" Then
            MessageBox.Show("You need to select a calculation trigger!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            cboTriggers.Focus()
            Exit Sub

        End If
        Cursor = Cursors.WaitCursor

        ' Find what target records were selected

        For Each ctl In gbTarget.Controls
            If TypeOf ctl Is RadioButton Then
                rChoice = CType(ctl, RadioButton)
                If rChoice.Checked Then
                    iRadio = rChoice.Tag
                    Exit For
                End If
            End If
        Next

        ' Open the calculation trigger files, the calculation files, and run the calculation

        CalculationTrigger = CType(cboTriggers.SelectedItem, FileInfoExt)
        If bTracingOn Then
            Try
                swTraceFile.WriteLine("File" & i & ": " & CalculationTrigger.Fullname)
                swTraceFile.Flush()
            Catch objException
            End Try
        End If
        ' The selected item can point at a file that was removed since the list was filled, so
        ' existence is checked before the file is read.
        If CalculationTrigger.Exists Then
            IniFile = New IniReader(CalculationTrigger.Fullname)

            ' Only the number of keys in the Calculations section is used; values are then read by
            ' the names Calc0, Calc1 and so on, so three keys give reads of Calc0 to Calc2
            ' whatever the keys are called.
            Calculations = IniFile.GetKeys("Calculations")
            If Not Calculations Is Nothing AndAlso Calculations.Length > 0 Then
                ReDim CalculationsFiles(Calculations.GetUpperBound(0))
                For i = 0 To CalculationsFiles.GetUpperBound(0)
                    ' Builds the file path as data folder, record-type prefix, calculation name
                    ' and extension. A missing file leaves its slot Nothing, so frmCalc can
                    ' receive an array with gaps.
                    tmpFileInfo = _
                        New FileInfoExt( _
                                        sDataPath & "\" & _
                                        GetRealFileName(IniFile.GetKeyValue("Calculations", "Calc" & i.ToString, ""), fFieldType) & _
                                        cExtensionCalcFile, _
                                        Prefixes)
                    If tmpFileInfo.Exists Then
                        CalculationsFiles(i) = tmpFileInfo
                        If bTracingOn Then
                            Try
                                swTraceFile.WriteLine("Calculation" & i & ": " & tmpFileInfo.Fullname)
                                swTraceFile.Flush()
                            Catch objException
                            End Try
                        End If
                    End If
                Next i

                ' The main window is hidden while the modal calculation window runs and is closed
                ' once it returns.
                Me.Hide()

                formCalc = New frmCalc(CalculationsFiles, iRadio, CalculationTrigger)
                formCalc.ShowDialog()
            Else
                MessageBox.Show("There is no calculation to run in this calculation trigger.", _
                                cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Cursor = Cursors.Default
        Else
            Cursor = Cursors.Default
            MessageBox.Show("Unknown calculation trigger name: " & cboTriggers.Text, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' The last trigger is saved and bFinished is set on both branches, including when the
        ' trigger file no longer exists.
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
        ' SelectedItem is an Object, so CoreFileName is resolved at run time, which needs Option
        ' Strict Off.
        Key.SetValue("LastTrigger", cboTriggers.SelectedItem.CoreFileName)
        Key.Close()

        bFinished = True
        Close()

    End Sub

    ''' <summary>
    ''' TargetRecords indexes Prefixes directly; for example Name "Total" with TargetRecords 0 gives
    ''' Prefixes(0) followed by "Total".
    ''' </summary>
    Private Function GetRealFileName(ByVal Name As String, ByVal TargetRecords As Integer) As String

        GetRealFileName = Prefixes(TargetRecords) & Name

    End Function

    Private Sub mnuNewT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewT.Click
        Dim NewT As frmWizardTrigger
        Dim sCalcTrigName As String

        ' The shared flag tells the trigger wizard to start a new trigger rather than load one.
        bNewTrigger = True

        ' Show new calculation trigger wizard...
        NewT = New frmWizardTrigger(DirectCast(fFieldType, frmWizardTrigger.FieldType), _
                                    "")
        ' The list is rebuilt only on OK, with the wizard's returned name as the default so the
        ' new trigger is selected.
        If NewT.ShowDialog() = DialogResult.OK Then
            ' Update the list of calculations triggers...
            sCalcTrigName = NewT.ReturnedValue
            PopulateTriggersList(sCalcTrigName, fFieldType)
        End If

    End Sub

    Private Sub mnuEditT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditT.Click
        Dim WizardT As frmWizardTrigger
        Dim sCalcTrigName As String

        ' Edit mode passes the current combo text so the wizard loads that trigger.
        bNewTrigger = False

        ' Show calculation trigger wizard...
        WizardT = New frmWizardTrigger(DirectCast(fFieldType, frmWizardTrigger.FieldType), _
                                    cboTriggers.Text)

        If WizardT.ShowDialog() = DialogResult.OK Then
            ' Update the list of calculations triggers...
            sCalcTrigName = WizardT.ReturnedValue
            PopulateTriggersList(sCalcTrigName, fFieldType)
        End If

    End Sub

    Private Sub mnuDeleteT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteT.Click
        Dim formDelete As frmDelete

        ' True asks the delete form for triggers; mnuDelete passes False for calculations. The
        ' list is refreshed whatever the dialog result, as files may have been deleted.
        formDelete = New frmDelete(DirectCast(fFieldType, frmDelete.FieldType), True)
        formDelete.ShowDialog()

        ' Refresh the list of calculations triggers...
        PopulateTriggersList("", fFieldType)

    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click

        Close()

    End Sub

    Private Sub mnuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNew.Click
        Dim NewCalculation As frmWizardCalc

        ' mnuNew and mnuEdit open the same wizard and differ only in this shared flag, which the
        ' wizard reads to choose its mode.
        bNewCalc = True

        NewCalculation = New frmWizardCalc(DirectCast(fFieldType, frmWizardCalc.FieldType))
        NewCalculation.ShowDialog()

    End Sub

    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        Dim NewCalculation As frmWizardCalc

        bNewCalc = False

        NewCalculation = New frmWizardCalc(DirectCast(fFieldType, frmWizardCalc.FieldType))
        NewCalculation.ShowDialog()

    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Dim formDelete As frmDelete

        formDelete = New frmDelete(DirectCast(fFieldType, frmDelete.FieldType), False)
        formDelete.ShowDialog()

        ' Refresh the list of calculations triggers...
        PopulateTriggersList("", fFieldType)

    End Sub

    Private Sub mnuPreferences_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPreferences.Click
        Dim BrowseFolder As FormBrowseForFolder

        BrowseFolder = New FormBrowseForFolder _
                    ("Preferences", Icon, "Choose a directory for your data files:", sDataPath, "Select the directory in which your data files reside:")

        BrowseFolder.ShowDialog()
        ' Only a changed folder is saved under DataFile, and the list is rebuilt with no default
        ' because the old selection belongs to the previous folder.
        If sDataPath <> BrowseFolder.ReturnedLocation Then
            sDataPath = BrowseFolder.ReturnedLocation
            Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
            Key.SetValue("DataFile", sDataPath)
            Key.Close()

            ' Refresh the list of calculations triggers...
            PopulateTriggersList(Nothing, fFieldType)
        End If

    End Sub

    Private Sub mnuIntegrate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuIntegrate.Click
        Dim Integrate As FormIntegrate

        ' The application key is passed so the integration dialog works under the same registry
        ' branch.
        Integrate = New FormIntegrate(Icon, cAppKey)
        Integrate.ShowDialog()

    End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Dim bOlderVersion As Boolean
        Dim formAbout As FormAboutReg

        ' Registration state is read before the dialog, which can change the username and code on
        ' ExpReg.
        bOlderVersion = ExpReg.Registered

        formAbout = New FormAboutReg( _
                    cAppName, cAppVersion, ExpReg)
        formAbout.ShowDialog()

        ' For an unregistered copy, OK (result 1) tries the entered code: a code of length 17 is
        ' checked with ExpRegPro, any other length with ExpRegStd, and only a valid code is
        ' written under Registration with the username as the value name.
        If bOlderVersion = False Then
            If formAbout.DialogResult = 1 Then
                If ExpReg.RegCode.Length = 17 Then
                    ExpRegPro.Username = ExpReg.Username
                    ExpRegPro.RegCode = ExpReg.RegCode
                    ExpRegTemp = ExpRegPro
                    If ExpRegTemp.Registered Then
                        MessageBox.Show("Congratulations! You have now registered TriggerCalc Pro." & Chr(13) & Chr(10) & _
                                        "Please restart the program and enjoy it!")
                        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Registration")
                        Key.SetValue(ExpRegTemp.Username, ExpRegTemp.RegCode)
                    Else
                        MessageBox.Show("Sorry. This is not a valid registration code!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                Else
                    ExpRegStd.Username = ExpReg.Username
                    ExpRegStd.RegCode = ExpReg.RegCode
                    ExpRegTemp = ExpRegStd
                    If ExpRegTemp.Registered Then
                        MessageBox.Show("Congratulations. You have now registered TriggerCalc." & Chr(13) & Chr(10) & _
                                        "Please restart the program and enjoy it!")
                        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Registration")
                        Key.SetValue(ExpRegTemp.Username, ExpRegTemp.RegCode)
                    Else
                        MessageBox.Show("Sorry. This is not a valid registration code!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            End If

        Else
            ' For an already registered copy, the regular version tries any code whose length is
            ' not 14 as a Pro code, and the Pro version tries any code whose length is not 17 as a
            ' standard code; other lengths do nothing.
            If Version = VersionType.Regular Then
                If ExpReg.RegCode.Length <> 14 Then
                    ExpRegPro.Username = ExpReg.Username
                    ExpRegPro.RegCode = ExpReg.RegCode
                    ExpRegTemp = ExpRegPro
                    If ExpRegTemp.Registered Then
                        MessageBox.Show("Congratulations! You have now registered TriggerCalc Pro." & Chr(13) & Chr(10) & _
                                        "Please restart the program and enjoy it!")
                        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Registration")
                        Key.SetValue(ExpRegTemp.Username, ExpRegTemp.RegCode)
                    Else
                        MessageBox.Show("Sorry. This is not a valid registration code!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            Else
                If ExpReg.RegCode.Length <> 17 Then
                    ExpRegStd.Username = ExpReg.Username
                    ExpRegStd.RegCode = ExpReg.RegCode
                    ExpRegTemp = ExpRegStd
                    If ExpRegTemp.Registered Then
                        MessageBox.Show("Congratulations! You have now registered TriggerCalc." & Chr(13) & Chr(10) & _
                                        "Please restart the program and enjoy it!")
                        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Registration")
                        Key.SetValue(ExpRegTemp.Username, ExpRegTemp.RegCode)
                    Else
                        MessageBox.Show("Sorry. This is not a valid registration code!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the combo from the files in sDataPath and selects the one whose CoreFileName equals
    ''' DefaultTrigger; if none match, nothing is selected.
    ''' </summary>
    Private Sub PopulateTriggersList(ByVal DefaultTrigger As String, ByVal FieldType As FieldType)
        Dim CalculationTrigger As FileInfoExt
        Dim FileName As String
        Dim CalcTriggerFile As IniReader
        Dim iIndex As Integer

        If DefaultTrigger Is Nothing Then DefaultTrigger = ""
        cboTriggers.SuspendLayout()
        cboTriggers.Items.Clear()
        ' Clearing the text as well as the items keeps a stale name from staying in the combo when
        ' no default matches.
        cboTriggers.ResetText()

        ' Items are FileInfoExt objects; the combo shows their TruncatedFileName while the object
        ' itself is kept for btnRun_Click.
        cboTriggers.DisplayMember = "TruncatedFileName"

        For Each FileName In Directory.GetFiles(sDataPath)
            CalculationTrigger = New FileInfoExt(FileName, Prefixes)
            If CalculationTrigger.Extension = cExtensionTriggerFile Then
                ' IndexOf accepts the prefix anywhere in the core name, not only at its start.
                If (CalculationTrigger.CoreFileName.IndexOf(Prefixes(FieldType)) > -1) Then
                    CalcTriggerFile = New IniReader(CalculationTrigger.Fullname)
                    ' Only triggers recorded for the currently open database path are listed; a
                    ' file with no DB Path reads as an empty string.
                    If CalcTriggerFile.GetKeyValue("DB", "Path", "") = sDatabasePath Then
                        iIndex = cboTriggers.Items.Add(CalculationTrigger)
                        If CalculationTrigger.CoreFileName = DefaultTrigger Then
                            cboTriggers.SelectedIndex = iIndex
                        End If
                    End If
                    ' Each reader is closed whether or not the trigger was listed; the False
                    ' argument is passed on to IniReader.Close.
                    CalcTriggerFile.Close(False)
                End If
            End If
        Next

        cboTriggers.ResumeLayout()


    End Sub

    Private Sub mnuManual_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuManual.Click

        Try
            ' Process.Start opens the manual with the program the shell associates with it; any
            ' failure, such as a missing file or no associated reader, ends in the same message.
            Process.Start(cAppPath & "\Manual_TriggerCalc2005.pdf")
        Catch ex As Exception
            MessageBox.Show("Either you don't have Acrobat Reader installed on your machine or thee User's manual is missing.", _
                            cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub chkSpecific_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Rebuilds the list with no default, then clears the selection and text so no earlier
        ' choice stays shown.
        PopulateTriggersList("", fFieldType)
        cboTriggers.SelectedIndex = -1
        cboTriggers.Text = ""
    End Sub

    Private Sub mnuAssign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAssign.Click
        Dim formChooseField As frmChooseField

        ' Casts the record type to the FieldType enum the field chooser expects, which relies on
        ' the same numeric values.
        formChooseField = New frmChooseField(DirectCast(fFieldType, TriggerCalc.FieldType))
        formChooseField.ShowDialog()
    End Sub


End Class
