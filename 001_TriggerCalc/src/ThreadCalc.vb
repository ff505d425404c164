' Runs a set of calculation files over a list of contacts, companies or groups on a worker thread
' while a form on the UI thread shows progress. The caller fills the public fields (form controls,
' View, the matching list, Calculations, TriggerFile, tTarget and curRecordID) and then calls Go.
' Start picks the loop for View; each loop clears the TempValues registry key, runs every
' calculation file against each record through a fresh IniReader, saves the record and reports
' progress through uiContext.Send. OperationCancelled is read only after a record is saved, so
' cancelling always finishes the current record.
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

Public Class ThreadCalc
    ''' <summary>
    ''' Passed unchanged to each record's calculation as tTarget.
    ''' </summary>
    Public Enum Target
        NA = -1
        CurrentRecord = 0
        CurrentLookup = 1
        All = 2
        PromptMe = 3
    End Enum
    Public Shared Count As Integer
    Dim workerThread As Thread
    ''' <summary>
    ''' The form's thread, which shows the progress: its controls are changed only there.
    ''' </summary>
    Dim uiContext As SynchronizationContext
    Public frm As Form
    Public lblMessage As Label
    Public pbProgress As ProgressBar
    Public btnCancel As Button
    Public View As FieldType
    Public ListContact As Act.Framework.Contacts.ContactList
    Public ListCompany As Act.Framework.Companies.CompanyList
    Public ListGroup As Act.Framework.Groups.GroupList
    Public Calculations() As FileInfoExt
    Public TriggerFile As FileInfoExt
    Public tTarget As Target
    Public curRecordID As String
    Public Enum Overwrite
        Never
        Append
        OnlyIfNotEmpty
        Always
    End Enum

    Public Sub Go()

        ' Go must run on the form's thread, since SynchronizationContext.Current is captured here
        ' and is Nothing on a thread without a context.
        uiContext = SynchronizationContext.Current
        workerThread = New Thread(AddressOf Me.Start)
        workerThread.Start()

    End Sub

    Private Sub Start()

        ' For any other View no loop runs, but the form is still switched to its Close state.
        Select Case View
            Case FieldType.Contact
                ModifyContactList()
            Case FieldType.Group
                ModifyGroupList()
            Case FieldType.Company
                ModifyCompanyList()
        End Select
        ' Send blocks until the UI thread has run the lambda.
        uiContext.Send(Sub(State)
                           frm.Cursor = Cursors.Default
                           btnCancel.Text = "Close"
                           btnCancel.Visible = True
                           frm.TopMost = True
                       End Sub, Nothing)


    End Sub
    Private Sub ModifyContactList()
        Dim i As Integer
        Dim iRecCount As Integer = ListContact.Count
        uiContext.Send(Sub(State) btnCancel.Text = "Cancel", Nothing)
        For i = 0 To iRecCount - 1
            Try
                Dim index As Integer
                Dim oIniReader As IniReader
                Dim RecordID As Guid = ListContact.Item(i).ID
                ' Skips the record whose ID equals curRecordID; Guid.ToString gives the lowercase
                ' hyphenated form, so curRecordID must use that form to match.
                If Not RecordID.ToString = curRecordID Then
                    ' TempValues is cleared once per contact, so values can pass between the
                    ' calculations of one contact but not between contacts.
                    Key = Registry.CurrentUser.CreateSubKey(cAppKey)
                    Key.DeleteSubKey("TempValues", False)
                    Key.Close()
                    If bTracingOn Then
                        Try
                            swTraceFile.WriteLine("Contact: " & ListContact.Item(i).FullName)
                            swTraceFile.Flush()
                        Catch ex As Exception
                        End Try
                    End If
                    For index = 0 To Calculations.GetUpperBound(0)
                        oIniReader = New IniReader(Calculations(index).Fullname)
                        ProcessContactCalc(ListContact.Item(i), tTarget, TriggerFile, oIniReader)
                        oIniReader.Close(False)
                    Next
                End If
            Catch ex As Exception
            End Try
            ' Because Send is synchronous the lambda reads the current i: record 3 of 8 gives 100
            ' * 3 / 8 = 37.5, stored as 38.
            uiContext.Send(Sub(State)
                               pbProgress.Value = 100 * (i + 1) / iRecCount
                               lblMessage.Text = i + 1 & " contacts processed out of " & iRecCount
                           End Sub, Nothing)
            ' Update runs outside the Try, even for a skipped record or one whose calculation
            ' failed.
            ListContact.Item(i).Update()
            If OperationCancelled Then Exit For
        Next
    End Sub

    Private Sub ModifyCompanyList()
        Dim i As Integer
        Dim iRecCount As Integer = ListCompany.Count
        uiContext.Send(Sub(State) btnCancel.Text = "Cancel", Nothing)
        For i = 0 To iRecCount - 1
            Dim index As Integer
            Dim oIniReader As IniReader
            For index = 0 To Calculations.GetUpperBound(0)
                ' Here TempValues is cleared before each calculation file, so nothing carries over
                ' even between files for the same company.
                Key = Registry.CurrentUser.CreateSubKey(cAppKey)
                Key.DeleteSubKey("TempValues", False)
                Key.Close()
                oIniReader = New IniReader(Calculations(index).Fullname)
                ProcessCompanyCalc(ListCompany.Item(i), tTarget, TriggerFile, oIniReader)
                oIniReader.Close(False)
            Next
            uiContext.Send(Sub(State)
                               pbProgress.Value = 100 * (i + 1) / iRecCount
                               lblMessage.Text = i + 1 & " companies processed out of " & iRecCount
                           End Sub, Nothing)
            ListCompany.Item(i).Update()
            If OperationCancelled Then Exit For
        Next
    End Sub
    Private Sub ModifyGroupList()
        Dim i As Integer
        Dim iRecCount As Integer = ListGroup.Count
        uiContext.Send(Sub(State) btnCancel.Text = "Cancel", Nothing)
        For i = 0 To iRecCount - 1
            Dim index As Integer
            Dim oIniReader As IniReader
            ' As for companies, each calculation file starts with an empty TempValues key.
            For index = 0 To Calculations.GetUpperBound(0)
                Key = Registry.CurrentUser.CreateSubKey(cAppKey)
                Key.DeleteSubKey("TempValues", False)
                Key.Close()
                oIniReader = New IniReader(Calculations(index).Fullname)
                ProcessGroupCalc(ListGroup.Item(i), tTarget, TriggerFile, oIniReader)
                oIniReader.Close(False)
            Next
            uiContext.Send(Sub(State)
                               pbProgress.Value = 100 * (i + 1) / iRecCount
                               lblMessage.Text = i + 1 & " groups processed out of " & iRecCount
                           End Sub, Nothing)
            ListGroup.Item(i).Update()
            If OperationCancelled Then Exit For
        Next
    End Sub

End Class
