' Runs a set of calculation files against Act.Framework contact, company or group records, picking
' the record type from the current view name and the scope from a Target value. The constructor
' only stores the calculation files, the target and the trigger file. The first Activated event
' picks the view type, captures the current record into shared variables and calls the matching
' Process_*Calcs method. That method resolves NA from the trigger file and PromptMe from a lookup
' dialog, writes the result back to m_iTarget, and then does one of three things: runs every
' calculation file on the current record, walks the current lookup on the UI, or hands the whole
' list to ThreadCalc. Total and the resolved m_iTarget then decide the closing message and whether
' the form closes itself.
Imports System.ComponentModel
Imports Act.Framework.Extensions
Imports Act.Framework
Imports Act.Framework.Groups
Imports Act.Framework.Contacts
Imports Act.Framework.Activities
Imports Act.Framework.Companies
Imports Act.Framework.Lookups
Imports Act.Framework.Personas
Public Class frmCalc
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Scope of records a run touches. NA (-1) means read the scope from the trigger file and
    ''' PromptMe means ask the user. The rest take the implicit values 0, 1 and 2, so an ini value
    ''' of 0 maps to CurrentRecord.
    ''' </summary>
    Public Enum Target
        NA = -1
        CurrentRecord
        CurrentLookup
        All
        PromptMe
    End Enum

    ''' <summary>
    ''' Only stores its arguments and touches no records; all work waits for the first Activated
    ''' event. An empty Calculations array gives GetUpperBound(0) = -1, so every calculation loop
    ''' runs zero times.
    ''' </summary>
    Public Sub New(ByVal Calculations() As FileInfoExt, _
                   ByVal Target As Target, ByVal TriggerFile As FileInfoExt)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        m_fCalculations = Calculations
        ' May still be NA or PromptMe here; the Process_*Calcs methods replace it with the
        ' resolved scope.
        m_iTarget = Target
        m_TriggerFile = TriggerFile

    End Sub

#Region "Member Variables"
    ''' <summary>
    ''' Starts as the constructor's target and is overwritten once NA or PromptMe is resolved, so
    ''' Activated's closing checks and ThreadCalc both see the resolved scope.
    ''' </summary>
    Private m_iTarget As Target

    Private m_fCalculations() As FileInfoExt
    Private m_TriggerFile As FileInfoExt
    Public sCurrentTargetFieldValue As String
    Private iRealTarget As Target

    Private curViewType As FieldType
    ''' <summary>
    ''' True from Load until the first Activated, so processing runs once even though Activated
    ''' fires each time the form regains focus.
    ''' </summary>
    Private bLoading As Boolean
    Private CurrentID As String
    Private TickCount As Integer
    Private bDone As Boolean
    ''' <summary>
    ''' Set to the count of the list being processed and shown as both numbers of the closing
    ''' message; it stays 0 when no list is fetched.
    ''' </summary>
    Public Total As Integer
#End Region

#Region "Form Load and Activate Event Handlers"
    ''' <summary>
    ''' Only prepares the form: wait cursor, cleared cancel flag and a Cancel button. The real work
    ''' waits for Activated, when the form exists.
    ''' </summary>
    Private Sub frmCalc_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        bLoading = True

        Cursor = System.Windows.Forms.Cursors.WaitCursor

        ' OperationCancelled is shared and set by btnClose_Click; clearing it here keeps an
        ' earlier cancel from carrying into this run.
        OperationCancelled = False

        btnClose.Text = "Cancel"

        If bTracingOn Then
            ' Trace write failures are swallowed so tracing can never stop the run.
            Try
                swTraceFile.WriteLine("frmCalc loaded" & m_TriggerFile.Fullname)
                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub frmCalc_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If bLoading Then
            bLoading = False

            ' CurrentRecord, NA and PromptMe start hidden. The Process methods make NA and
            ' PromptMe visible only if they resolve to something other than CurrentRecord, so a
            ' single-record run never shows the form.
            Visible = ((m_iTarget = Target.CurrentLookup) Or (m_iTarget = Target.All))

            ' Substrings are tested in the order Contact, Group, Company, so a view name holding
            ' more than one word takes the first match. Each branch stores the current record in a
            ' shared variable that the Process methods read. On failure it shows a message and
            ' returns without processing, leaving the form open with its Cancel button.
            If sCurrentViewName.IndexOf("Contact") > -1 Then
                curViewType = FieldType.Contact
                Try
                    cCurrentContact = ACTAPP.ApplicationState.CurrentContact
                Catch ex As System.Exception
                    MessageBox.Show("Unable to get the current contact record!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            ElseIf sCurrentViewName.IndexOf("Group") > -1 Then
                curViewType = FieldType.Group
                Try
                    cCurrentGroup = ACTAPP.ApplicationState.CurrentGroup
                Catch ex As System.Exception
                    MessageBox.Show("Unable to get the current group record!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            ElseIf sCurrentViewName.IndexOf("Company") > -1 Then
                curViewType = FieldType.Company
                Try
                    cCurrentCompany = ACTAPP.ApplicationState.CurrentCompany
                Catch ex As System.Exception
                    MessageBox.Show("Unable to get the current company record!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End Try
            Else
                MessageBox.Show("Unable to determine the type of view!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            Select Case curViewType
                Case FieldType.Contact
                    Process_ContactCalcs(m_iTarget, m_TriggerFile)
                    ' For contacts, only CurrentRecord refreshes the view before closing. A lookup
                    ' or All run leaves the form open with Total as both counts: a list of 40
                    ' shows "40 contacts processed out of 40", and the button becomes Close.
                    If m_iTarget = Target.CurrentRecord Then
                        Try
                            ACTAPP.CurrentView.RefreshView()
                        Catch ex As Exception
                            MessageBox.Show("Unable to refresh current view.", cAppName, MessageBoxButtons.OK)
                        End Try
                        Close()
                    Else
                        If m_iTarget = Target.CurrentRecord Then
                            Close()
                        Else
                            ProgressBar1.Value = 100
                            lblMessage.Text = Total & " contacts processed out of " & Total
                            btnClose.Text = "Close"
                            Cursor = System.Windows.Forms.Cursors.Default
                        End If
                    End If

                Case FieldType.Company
                    ' Company and group views are refreshed for every scope, unlike contacts.
                    Process_CompanyCalcs(m_iTarget, m_TriggerFile)
                    Try
                        ACTAPP.CurrentView.RefreshView()
                    Catch ex As Exception
                        MessageBox.Show("Unable to refresh current view.", cAppName, MessageBoxButtons.OK)
                    End Try
                    If m_iTarget = Target.CurrentRecord Then
                        Close()
                    Else
                        ProgressBar1.Value = 100
                        lblMessage.Text = Total & " companies processed out of " & Total
                        btnClose.Text = "Close"
                        Cursor = System.Windows.Forms.Cursors.Default
                    End If

                Case FieldType.Group
                    Process_GroupCalcs(m_iTarget, m_TriggerFile)
                    Try
                        ACTAPP.CurrentView.RefreshView()
                    Catch ex As Exception
                        MessageBox.Show("Unable to refresh current view.", cAppName, MessageBoxButtons.OK)
                    End Try
                    If m_iTarget = Target.CurrentRecord Then
                        Close()
                    Else
                        ProgressBar1.Value = 100
                        lblMessage.Text = Total & " groups processed out of " & Total
                        btnClose.Text = "Close"
                        Cursor = System.Windows.Forms.Cursors.Default
                    End If
            End Select
        End If

    End Sub
#End Region

#Region "Contacts: Process Calculation"
    ''' <summary>
    ''' Resolves the scope, then either calculates the current contact alone or calculates it and
    ''' passes the whole list to the thread.
    ''' </summary>
    Private Sub Process_ContactCalcs(ByVal Target As Target, ByVal TriggerFile As FileInfoExt)
        Dim ContactList As ContactList

        Dim clContact As ContactLookup
        Dim cc As CriteriaColumn
        Dim i As Integer

        If bTracingOn Then
            Try
                swTraceFile.WriteLine("Target: " & Target.ToString)
                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If

        ' The scope comes from the trigger file, with a default of 0 (CurrentRecord); an ini value
        ' of 2 gives All and makes the form visible. Here Target names the parameter, so
        ' frmCalc.Target is used to reach the enum type itself.
        If Target = Target.NA Then
            Dim iniread As New IniReader(TriggerFile.Fullname)
            Target = CType(iniread.GetKeyValue("Target", "Modify", 0), Target)
            m_iTarget = Target
            If Target <> frmCalc.Target.CurrentRecord Then
                Visible = True
            End If
        End If

        ' If the dialog is not confirmed, Target stays PromptMe, which no Case below matches.
        ' Nothing is processed, and Activated takes its non-CurrentRecord branch with Total still
        ' 0.
        If Target = Target.PromptMe Then
            Dim frmLook As New FormLookup(Icon, "Target records", "Select the target records:")
            If frmLook.ShowDialog = DialogResult.OK Then
                Target = frmLook.ReturnedValue
                m_iTarget = Target
                If Target <> frmCalc.Target.CurrentRecord Then
                    Visible = True
                End If
            End If
        End If

        ' Showing all contacts first makes CurrentContactList, read below, hold every contact
        ' rather than the current lookup.
        If Target = Target.All Then
            ACTAPP.UIContactManager.ShowAllContacts()
        End If

        Select Case Target
            Case Target.CurrentRecord
                For i = 0 To m_fCalculations.GetUpperBound(0)
                    Dim inFile As New IniReader(m_fCalculations(i).Fullname)
                    ProcessCurrentContactCalc(cCurrentContact, Target, TriggerFile, inFile)
                Next
            ' The current contact is calculated directly before the list is fetched, and its ID
            ' then goes to the thread along with the full list.
            Case frmCalc.Target.All, frmCalc.Target.CurrentLookup
                For i = 0 To m_fCalculations.GetUpperBound(0)
                    Dim inFile As New IniReader(m_fCalculations(i).Fullname)
                    ProcessCurrentContactCalc(cCurrentContact, Target, TriggerFile, inFile)
                Next
                Try
                    ContactList = ACTAPP.ApplicationState.CurrentContactList
                Catch ex As Exception
                    MessageBox.Show("Unable to retrieve current list of contacts.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' Exit Select skips setting Total and launching the thread, so Total keeps its
                    ' earlier value.
                    Exit Select
                End Try
                ' Total feeds the "contacts processed" message shown once this returns.
                Total = ContactList.Count
                LaunchCalcContactThread(ContactList, cCurrentContact.ID.ToString)
        End Select

    End Sub

    ''' <summary>
    ''' Copies everything ThreadCalc is given into it before calling Go: this form, its button,
    ''' progress bar and label, the list, the calculation files, the resolved target, the trigger
    ''' file and the current contact's ID. Each field must be set before Go is called.
    ''' </summary>
    Private Sub LaunchCalcContactThread(ByVal List As ContactList, ByVal CurrentContactID As String)
        Dim tcc As New ThreadCalc
        tcc.frm = Me
        tcc.btnCancel = btnClose
        tcc.View = FieldType.Contact
        tcc.pbProgress = ProgressBar1
        tcc.lblMessage = lblMessage
        tcc.ListContact = List
        tcc.Calculations = m_fCalculations
        tcc.tTarget = m_iTarget
        tcc.TriggerFile = m_TriggerFile
        tcc.curRecordID = CurrentContactID

        tcc.Go()
    End Sub
#End Region

#Region "Companies: Process Calculation"
    ''' <summary>
    ''' Same scope resolution as contacts. Here a CurrentLookup run walks the lookup on the UI
    ''' thread, and only All uses ThreadCalc.
    ''' </summary>
    Private Sub Process_CompanyCalcs(ByVal Target As Target, ByVal TriggerFile As FileInfoExt)

        Dim CompanyList As CompanyList
        Dim clCompany As CompanyLookup
        Dim cc As CriteriaColumn
        Dim i As Integer

        If Target = Target.NA Then
            Dim iniread As New IniReader(TriggerFile.Fullname)
            Target = CType(iniread.GetKeyValue("Target", "Modify", 0), Target)
            m_iTarget = Target
            If Target <> frmCalc.Target.CurrentRecord Then
                Visible = True
            End If
        End If

        If Target = Target.PromptMe Then
            Dim frmLook As New FormLookup(Icon, "Target records", "Select the target records:")
            If frmLook.ShowDialog = DialogResult.OK Then
                Target = frmLook.ReturnedValue
                m_iTarget = Target
                If Target <> frmCalc.Target.CurrentRecord Then
                    Visible = True
                End If
            End If
        End If

        Select Case Target
            Case Target.CurrentRecord
                For i = 0 To m_fCalculations.GetUpperBound(0)
                    Dim iniread As New IniReader(m_fCalculations(i).Fullname)
                    ' m_iTarget already equals the resolved local Target at this point, so either
                    ' could be passed.
                    ProcessCurrentCompanyCalc(cCurrentCompany, m_iTarget, m_TriggerFile, iniread)
                Next
            Case Target.CurrentLookup
                Try
                    CompanyList = ACTAPP.ApplicationState.CurrentCompanyList
                Catch ex As Exception
                    MessageBox.Show("Unable to retrieve current list of contacts.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Select
                End Try
                Dim sRecordID As String

                Total = CompanyList.Count
                ' The first company is shown before the loop starts; an empty list shows none.
                If CompanyList.Count > 0 Then ACTAPP.UICompanyManager.ShowCompany(CompanyList.Item(0))
                ' For each company, shows it and then polls until it becomes current. On a match,
                ' every calculation file runs once and the poll ends. After 100 misses the company
                ' is skipped. Total is the list count, not the number calculated, so a 3-company
                ' list with one skipped still reports 3.
                For r As Integer = 0 To CompanyList.Count - 1
                    sRecordID = CompanyList.Item(r).ID.ToString
                    ACTAPP.UICompanyManager.ShowCompany(CompanyList.Item(r))
                    Dim iChecks As Integer = 0
                    Dim bCalculated As Boolean = False
                    Do
                        ' Re-read on every pass because the current company may still be the
                        ' previous one just after ShowCompany.
                        cCurrentCompany = ACTAPP.ApplicationState.CurrentCompany
                        If cCurrentCompany.ID.ToString = sRecordID Then
                            For i = 0 To m_fCalculations.GetUpperBound(0)
                                Dim iniread As New IniReader(m_fCalculations(i).Fullname)
                                ProcessCurrentCompanyCalc(cCurrentCompany, m_iTarget, m_TriggerFile, iniread)
                            Next
                            bCalculated = True
                        Else
                            iChecks = iChecks + 1
                        End If
                    Loop Until iChecks = 100 Or bCalculated
                Next
            ' Showing all companies first makes CurrentCompanyList hold every company, and that
            ' list goes to ThreadCalc.
            Case Target.All
                ' Every company, on the worker thread.
                ACTAPP.UICompanyManager.ShowAllCompanies()
                CompanyList = ACTAPP.ApplicationState.CurrentCompanyList
                Total = CompanyList.Count
                LaunchCalcCompanyThread(CompanyList)
        End Select

    End Sub

    ''' <summary>
    ''' Like the contact launcher, but it passes no current record ID, since the current company is
    ''' not calculated separately first.
    ''' </summary>
    Private Sub LaunchCalcCompanyThread(ByVal List As CompanyList)
        Dim tcc As New ThreadCalc
        tcc.frm = Me
        tcc.btnCancel = btnClose
        tcc.View = FieldType.Company
        tcc.pbProgress = ProgressBar1
        tcc.lblMessage = lblMessage
        tcc.ListCompany = List
        tcc.Calculations = m_fCalculations
        tcc.tTarget = m_iTarget
        tcc.TriggerFile = m_TriggerFile
        tcc.Go()
    End Sub
#End Region

#Region "Groups: Process Calculation"

    ''' <summary>
    ''' Mirrors Process_CompanyCalcs for groups: file or prompt resolution, single-record run,
    ''' polled walk of the lookup, or the whole list to ThreadCalc.
    ''' </summary>
    Private Sub Process_GroupCalcs(ByVal Target As Target, ByVal TriggerFile As FileInfoExt)


        Dim GroupList As GroupList
        Dim clGroup As GroupLookup
        Dim cc As CriteriaColumn
        Dim i As Integer

        If Target = Target.NA Then
            Dim iniread As New IniReader(TriggerFile.Fullname)
            Target = CType(iniread.GetKeyValue("Target", "Modify", 0), Target)
            m_iTarget = Target
            If Target <> frmCalc.Target.CurrentRecord Then
                Visible = True
            End If
        End If

        If Target = Target.PromptMe Then
            Dim frmLook As New FormLookup(Icon, "Target records", "Select the target records:")
            If frmLook.ShowDialog = DialogResult.OK Then
                Target = frmLook.ReturnedValue
                m_iTarget = Target
                If Target <> frmCalc.Target.CurrentRecord Then
                    Visible = True
                End If
            End If
        End If

        Select Case Target
            Case Target.CurrentRecord
                For i = 0 To m_fCalculations.GetUpperBound(0)
                    Dim iniread As New IniReader(m_fCalculations(i).Fullname)
                    ProcessCurrentGroupCalc(cCurrentGroup, m_iTarget, m_TriggerFile, iniread)
                Next

            Case Target.CurrentLookup
                Try
                    GroupList = ACTAPP.ApplicationState.CurrentGroupList
                Catch ex As Exception
                    MessageBox.Show("Unable to retrieve current list of contacts.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Select

                End Try
                Dim sRecordID As String

                ' The first group is shown before the loop starts; an empty list shows none.
                Total = GroupList.Count
                If GroupList.Count > 0 Then ACTAPP.UIGroupManager.ShowGroup(GroupList.Item(0))
                For r As Integer = 0 To GroupList.Count - 1
                    sRecordID = GroupList.Item(r).ID.ToString
                    ACTAPP.UIGroupManager.ShowGroup(GroupList.Item(r))
                    Dim iChecks As Integer = 0
                    Dim bCalculated As Boolean = False
                    ' Same polling as for companies. The current group is re-read up to 100 times
                    ' until its ID matches the group just shown, and otherwise the group is
                    ' skipped.
                    Do
                        cCurrentGroup = ACTAPP.ApplicationState.CurrentGroup
                        If cCurrentGroup.ID.ToString = sRecordID Then
                            For i = 0 To m_fCalculations.GetUpperBound(0)
                                Dim iniread As New IniReader(m_fCalculations(i).Fullname)
                                ProcessCurrentGroupCalc(cCurrentGroup, m_iTarget, m_TriggerFile, iniread)
                            Next
                            bCalculated = True
                        Else
                            iChecks = iChecks + 1
                        End If
                    Loop Until iChecks = 100 Or bCalculated
                Next
            ' Showing all groups first makes CurrentGroupList hold every group before it is handed
            ' to ThreadCalc.
            Case Target.All
                ' Every group, on the worker thread.
                ACTAPP.UIGroupManager.ShowAllGroups()
                GroupList = ACTAPP.ApplicationState.CurrentGroupList
                Total = GroupList.Count
                LaunchCalcGroupThread(GroupList)

        End Select

    End Sub

    ''' <summary>
    ''' Fills ThreadCalc with the group list and this form's controls and settings, then calls Go.
    ''' No current record ID is passed.
    ''' </summary>
    Private Sub LaunchCalcGroupThread(ByVal List As GroupList)
        Dim tcc As New ThreadCalc
        tcc.frm = Me
        tcc.btnCancel = btnClose
        tcc.View = FieldType.Group
        tcc.pbProgress = ProgressBar1
        tcc.lblMessage = lblMessage
        tcc.ListGroup = List
        tcc.Calculations = m_fCalculations
        tcc.tTarget = m_iTarget
        tcc.TriggerFile = m_TriggerFile
        tcc.Go()
    End Sub
#End Region

    ''' <summary>
    ''' The button reads Cancel while a run is in progress and Close afterwards. Either way it sets
    ''' the shared OperationCancelled flag, which the next Load clears, and closes the form.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        OperationCancelled = True
        Close()
    End Sub
End Class
