Imports System.IO
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit
Imports TriggerCalc
Imports Fenmelix.Act.Controls

''' <summary>
''' The plug-in's jobs, run in the host stand-in as a user runs them.
''' </summary>
Public Class PluginJobTests

    ''' <summary>
    ''' Loading the plug-in must add its entry to the connected menus and to the contact detail
    ''' toolbar, open the messaging port, and a logoff must take both entries away again.
    ''' </summary>
    <Fact>
    Public Sub LoadAddsTheEntriesAndLogoffRemovesThem()
        Registry.CurrentUser.CreateSubKey("Software\Fenmelix\TriggerCalc\TempValues").SetValue("Contact.Total", "1")
        Using s As New HostSession
            Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Fenmelix\TriggerCalc\TempValues"))
            ' BarEntry returns Nothing for a bar that holds no control with the plug-in's Urn, so
            ' the company detail toolbar stays without the entry until Integrate adds it there.
            Assert.NotNull(s.BarEntry("Connected Menus"))
            Assert.NotNull(s.BarEntry("Contact Detail Toolbar"))
            Assert.Null(s.BarEntry("Company Detail Toolbar"))
            ' The TcpClient constructor connects at once and throws when nothing listens on 55712,
            ' so getting past it proves the plug-in's Messenger is listening; the connection is
            ' closed again straight away.
            Using oClient As New TcpClient("127.0.0.1", 55712)
            End Using
            ' Shutdown is the host's logoff; Dispose calls it again when the Using block ends.
            s.Window.Shutdown()
            Assert.Null(s.BarEntry("Connected Menus"))
            Assert.Null(s.BarEntry("Contact Detail Toolbar"))
        End Using
    End Sub
    <Fact>
    Public Sub OpeningAsksForThePasswordOnceThenShowsTheTrialAndTheTriggers()
        ' The trial is not pre-accepted and the host logs on as Sales with the password secret, so
        ' the first opening goes through the logon form and the later one through the trial form.
        Using s As New HostSession(False, "Sales", "secret")
            s.WriteDatabaseFiles("CONT_Totals.trg")
            ' This trigger names another database, so it must not appear in the window's list,
            ' which is expected to hold Totals only.
            s.WriteDataFile("CONT_Elsewhere.trg", "DB", "Path", "/other.pad")
            ' Handlers are queued before the click that opens TriggerCalc: each one is a timer
            ' that polls every 100 ms from the message loop and acts once, on the first visible
            ' form that matches.
            HostSession.OnNext(Of FormLogon)(Sub(f)
                                                 HostSession.Find(Of TextBox)(f, "txtPassword").Text = "secret"
                                                 HostSession.Find(Of Button)(f, "btnOK").PerformClick()
                                             End Sub)
            Dim sMessage As String = Nothing
            ' Even with the right password typed into the logon form, the expected outcome of this
            ' first opening is a message starting "Unable to logon".
            HostSession.OnNextMessage(Sub(m) sMessage = m)
            s.OpenTriggerCalc()
            Assert.StartsWith("Unable to logon", sMessage)
            ' The DBs\DB0 key must exist for GetValue to be reached; the value for Sales may be
            ' missing or anything except the password as typed.
            Assert.NotEqual("secret", Registry.CurrentUser.OpenSubKey("Software\Fenmelix\DBs\DB0").GetValue("Sales"))

            ' No FormLogon handler is queued for this second opening, so it is expected to go to
            ' the trial form and the main window without showing the logon form again.
            Dim bTrial As Boolean
            Dim Listed As New List(Of String)
            HostSession.OnNext(Of FormTrial)(Sub(f)
                                                 bTrial = True
                                                 HostSession.Find(Of Button)(f, "btnContinue").PerformClick()
                                             End Sub)
            s.InTriggerCalc(Sub(f)
                                For Each Item As Object In f.cboTriggers.Items
                                    ' The items are late-bound; TruncatedFileName is expected to
                                    ' turn the file CONT_Totals.trg into the listed name Totals.
                                    Listed.Add(Item.TruncatedFileName)
                                Next
                            End Sub)
            Assert.True(bTrial)
            Assert.Equal({"Totals"}, Listed)
            ' ACTFM is the framework instance HostSession created; after the second opening it
            ' must be logged on.
            Assert.True(Module1.ACTFM.IsLoggedOn)
        End Using
    End Sub

    ''' <summary>
    ''' Runs a trigger from the TriggerCalc window on the target chosen there.
    ''' </summary>
    Private Shared Sub RunFromWindow(ByVal s As HostSession, ByVal Trigger As String, ByVal Target As String)
        ' Queued before OpenTriggerCalc so the timer can drive the main window once it is visible;
        ' Trigger is the listed name, e.g. Totals, and Target the name of a radio button such as
        ' rbCurRecord, rbAll or rbCurLookup.
        HostSession.OnNext(Of FormMain)(Sub(f)
                                            HostSession.Pick(f.cboTriggers, Trigger)
                                            HostSession.Find(Of RadioButton)(f, Target).Checked = True
                                            f.btnRun.PerformClick()
                                        End Sub)
        s.OpenTriggerCalc()
    End Sub

    <Fact>
    Public Sub TriggerWritesTheCurrentContactByOverwriteRuleAndType()
        Using s As New HostSession
            ' Overwrite 3 replaces whatever the field held. The formula's first line starts with
            ' an apostrophe and is expected to be skipped, so for the current contact 12 * 19.90
            ' gives 238.80.
            s.WriteDataFile("CONT_Total.cal", "Calculation", "TargetField", "Contact.Total", "Calculation", "Overwrite", "3",
                            "Calculation", "Calc", "' amount" & vbCrLf & "[Contact.Quantity] * [Contact.UnitPrice]")
            ' Rule 1 with Append "/" keeps the field's text and adds the result after the
            ' separator: Northwind Tools + "/" + 238.80. The formula reads Total, so it relies on
            ' Total being computed earlier in the same run.
            s.WriteDataFile("CONT_Label.cal", "Calculation", "TargetField", "Contact.Company", "Calculation", "Overwrite", "1",
                            "Calculation", "Append", "/", "Calculation", "Calc", "[Contact.Total]")
            ' The name holds double quotes; its value must be taken as text, so the result is the
            ' name as stored with "!" after it.
            s.WriteDataFile("CONT_Nick.cal", "Calculation", "TargetField", "Contact.Name", "Calculation", "Overwrite", "3",
                            "Calculation", "Calc", "[Contact.Name] & ""!""")
            ' Calc0 to Calc2 fix the running order: Total first, then Label, which reads the new
            ' Total, then Nick.
            s.WriteDataFile("CONT_Totals.trg", "Calculations", "Calc0", "Total", "Calculations", "Calc1", "Label", "Calculations", "Calc2", "Nick", "DB", "Path", s.DatabasePath)
            ' A value's own quotes stay text.
            s.App.ActFramework.Contacts.GetContactFieldDescriptor("Contact.Name").SetValue(s.App.ApplicationState.CurrentContact, "Anna ""Annie"" Berg")
            ' rbCurRecord runs the trigger on the current contact only.
            RunFromWindow(s, "Totals", "rbCurRecord")
            Assert.Equal("238.80", s.Value("Contact.Total"))
            Assert.Equal("Northwind Tools/238.80", s.Value("Contact.Company"))
            Assert.Equal("Anna ""Annie"" Berg!", s.Value("Contact.Name"))
        End Using
    End Sub

    ''' <summary>
    ''' Writes a calculation Total = Quantity * Unit Price and a trigger Totals running it on the
    ''' current record, with its program (a copy of Trigger.exe) beside it.
    ''' </summary>
    Private Shared Sub WriteTotalsTrigger(ByVal s As HostSession)
        s.WriteDataFile("CONT_Total.cal", "Calculation", "TargetField", "Contact.Total", "Calculation", "Overwrite", "3",
                        "Calculation", "Calc", "[Contact.Quantity] * [Contact.UnitPrice]")
        ' Modify 0 with a single calculation; as the layout button test shows, such a trigger
        ' changes the current contact.
        s.WriteDataFile("CONT_Totals.trg", "Target", "Modify", "0", "Calculations", "Calc0", "Total", "DB", "Path", s.DatabasePath)
        ' The copy is named after the trigger; as MessagingTests shows, a copy of Trigger.exe
        ' sends its own file name, so running CONT_Totals.exe asks for this trigger.
        File.Copy(Path.Combine(Module1.cAppPath, "Trigger.exe"), Path.Combine(s.DataPath, "CONT_Totals.exe"))
    End Sub

    ''' <summary>
    ''' Assigns a trigger to run when a contact field changes, through the TriggerCalc window's
    ''' Assign menu, and returns the View all report.
    ''' </summary>
    Private Shared Function AssignOnChange(ByVal s As HostSession, ByVal Field As String, ByVal Trigger As String) As String
        ' Filled from the message box that appears when the chooser is closed.
        Dim sNotice As String = Nothing
        ' The handlers nest because each form is opened from inside the previous one: the chooser
        ' from the main window's Assign menu, the assignment form from the chooser's Assign
        ' button; each handler is queued before the click that shows its form.
        s.InTriggerCalc(
            Sub(m)
                HostSession.OnNext(Of frmChooseField)(
                    Sub(c)
                        For Each d As Object In c.CboTargetField.Items
                            ' Picks the field descriptor whose Name matches, e.g.
                            ' Contact.Quantity; when none matches the selection is left unchanged.
                            If d.Name = Field Then c.CboTargetField.SelectedItem = d
                        Next
                        HostSession.OnNext(Of frmAssignment)(
                            Sub(a)
                                HostSession.Pick(a.cboTriggers, Trigger)
                                a.rbChangeTrigger.Checked = True
                                a.btnOK.PerformClick()
                            End Sub)
                        c.btnAssign.PerformClick()
                        Try
                            c.btnViewAll.PerformClick()
                        Catch ex As System.ComponentModel.Win32Exception
                            ' No program here opens .txt files; the report is written all the same.
                        End Try
                        ' Closing the chooser shows a notice that the host must be restarted, so
                        ' its handler is queued before the close.
                        HostSession.OnNextMessage(Sub(t) sNotice = t)
                        c.btnClose.PerformClick()
                    End Sub)
                m.mnuAssign.PerformClick()
            End Sub)
        Assert.StartsWith("You need to close and re-start", sNotice)
        ' The report lives in the program folder, not in the data folder.
        Return File.ReadAllText(Path.Combine(Module1.cAppPath, "FieldAssignments.txt"))
    End Function

    <Fact>
    Public Sub AssigningATriggerSetsTheFieldProgramsAndIsReported()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            Dim sReport As String = AssignOnChange(s, "Contact.Quantity", "Totals")
            Assert.Contains("Quantity - On Change: Totals", sReport)
            ' clsTrigger reads the field's three program properties as the plug-in sees them.
            Dim Events As Act.Framework.MutableEntities.FieldEventsAttribute = New clsTrigger(s.App.ActFramework.Contacts.GetContactFieldDescriptor("Contact.Quantity")).FieldEvents
            Assert.Equal("File://" & Module1.cAppPath & "\EntryTrigger.exe", Events.FieldEnter)
            Assert.Equal("File://" & Path.Combine(s.DataPath, "CONT_Totals.exe"), Events.FieldChange)
            Assert.Equal("None://", Events.FieldLeave)
            ' Set in the host: the change program is another one, the exit program the trigger.
            Dim Quantity As Act.Framework.Database.FieldDescriptor = s.App.ActFramework.Fields.GetFields(Act.Framework.RecordType.Contact).First(Function(d) d.ColumnName = "Quantity")
            ' The plain Trigger.exe carries no trigger name, while the exit program is the copy
            ' named after Totals.
            s.App.ActFramework.Fields.SetFieldProperty(Quantity, Act.Framework.Database.FieldProperty.ChangeTrigger, Path.Combine(Module1.cAppPath, "Trigger.exe"))
            s.App.ActFramework.Fields.SetFieldProperty(Quantity, Act.Framework.Database.FieldProperty.ExitTrigger, Path.Combine(s.DataPath, "CONT_Totals.exe"))
            ' The report written after assigning a different field still lists Quantity, so it
            ' covers fields other than the one just assigned, and it names the exit trigger from
            ' the copy's file name.
            Assert.Contains("Quantity - On Exit: Totals", AssignOnChange(s, "Contact.Phone", "Totals"))
        End Using
    End Sub

    ''' <summary>
    ''' The current view's control that Match picks.
    ''' </summary>
    Private Shared Function InView(ByVal s As HostSession, ByVal Match As Func(Of Control, Boolean)) As Control
        ' Holds the last match: the walk visits every control depth-first and overwrites Found, so
        ' with several matches the last one visited wins, and with none the result is Nothing.
        Dim Found As Control = Nothing
        ' Walk calls itself through its own variable, which the lambda captures and which is
        ' assigned before the first call.
        Dim Walk As Action(Of Control) = Sub(Parent)
                                             For Each c As Control In Parent.Controls
                                                 If Match(c) Then Found = c
                                                 Walk(c)
                                             Next
                                         End Sub
        ' CurrentView itself is never tested against Match, only the controls below it.
        Walk(s.App.CurrentView)
        Return Found
    End Function

    ''' <summary>
    ''' The current view's field control of that field.
    ''' </summary>
    Private Shared Function FieldControl(ByVal s As HostSession, ByVal Field As String) As Control
        ' Matches picklist controls by their contact field name, so only contact fields can be
        ' found this way.
        Return InView(s, Function(c) TypeOf c Is Act.UI.PickList.NuPicklistControl AndAlso CType(c, Act.UI.PickList.NuPicklistControl).ContactFieldDescriptor.Name = Field)
    End Function

    <Fact>
    Public Sub EnteringAnAssignedFieldRecordsItsHandle()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            AssignOnChange(s, "Contact.Quantity", "Totals")
            ' The host window must be active for the focus change to reach the field.
            s.Window.Activate()
            FieldControl(s, "Contact.Quantity").Focus()
            ' EntryTrigger.exe runs as a separate process, so the registry is polled for up to ten
            ' seconds; the ?. keeps a missing FieldHandles key from throwing.
            Assert.True(HostSession.WaitFor(Function() Registry.CurrentUser.OpenSubKey("Software\Fenmelix\TriggerCalc\FieldHandles")?.GetValue("Contact.Quantity") IsNot Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub ChangingAnAssignedFieldRunsItsTrigger()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            AssignOnChange(s, "Contact.Quantity", "Totals")
            s.Window.Activate()
            Dim Quantity As Control = FieldControl(s, "Contact.Quantity")
            Quantity.Focus()
            ' Typing 10 and then moving the focus to Phone is what makes the host run the change
            ' program; 10 * 19.90 gives the expected 199.00.
            Quantity.Text = "10"
            FieldControl(s, "Contact.Phone").Focus()
            ' Polled because the trigger program runs in its own process and reaches the plug-in
            ' through messaging.
            Assert.True(HostSession.WaitFor(Function() s.Value("Contact.Total") = "199.00"))
        End Using
    End Sub

    <Fact>
    Public Sub LayoutButtonRunsItsTrigger()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            ' Recalc is a button on the contact layout; its Tag holds the trigger's file name
            ' without extension.
            Dim Button As Button = LayoutButton(s, "Recalc")
            Assert.Equal("CONT_Totals", Button.Tag)
            ' Clicked as a user clicks it: the button takes the focus.
            HostSession.Activate(s.Window)
            Button.Focus()
            Button.PerformClick()
            ' Checked right after the click, with no waiting, so the click runs the trigger before
            ' it returns.
            Assert.Equal("238.80", s.Value("Contact.Total"))
            ' The host saves the record it leaves.
            s.Window.MoveNext()
            ' The saved text holds 238.8 while the field shows 238.80, so the file keeps the
            ' number without the two display decimals.
            Assert.Contains("Contact.Total=238.8", File.ReadAllText(s.DatabasePath))
        End Using
    End Sub

    ''' <summary>
    ''' The three settings every calculation file in these tests carries: target field, overwrite
    ''' rule and formula.
    ''' </summary>
    Private Shared Sub WriteCalc(ByVal s As HostSession, ByVal Name As String, ByVal Target As String, ByVal Overwrite As String, ByVal Formula As String)
        s.WriteDataFile(Name & ".cal", "Calculation", "TargetField", Target, "Calculation", "Overwrite", Overwrite, "Calculation", "Calc", Formula)
    End Sub

    ''' <summary>
    ''' Calcs become Calc0, Calc1, ... in argument order, which is the order the trigger runs them.
    ''' Modify, as these tests use it: 0 changes the current record, 2 all records without asking, 3
    ''' asks through FormLookup.
    ''' </summary>
    Private Shared Sub WriteTrigger(ByVal s As HostSession, ByVal Name As String, ByVal Modify As String, ByVal ParamArray Calcs() As String)
        Dim Values As New List(Of String) From {"Target", "Modify", Modify, "DB", "Path", s.DatabasePath}
        For i As Integer = 0 To Calcs.Length - 1
            Values.AddRange({"Calculations", "Calc" & i, Calcs(i)})
        Next
        s.WriteDataFile(Name & ".trg", Values.ToArray)
    End Sub

    <Fact>
    Public Sub TriggerWritesEachFieldTypeByItsOverwriteRule()
        Using s As New HostSession
            ' The date literals go through CStr below, so the expected text follows the current
            ' culture's date format.
            WriteCalc(s, "CONT_Birthday", "Contact.Birthday", "3", """2001-02-03""")
            WriteCalc(s, "CONT_LastMeeting", "Contact.LastMeeting", "3", """2024-03-01 10:30""")
            WriteCalc(s, "CONT_CallTime", "Contact.CallTime", "3", """14:05""")
            ' 1 / 8 = 0.125 is expected as 0.13 and 7.6 as 8, so each field's type shapes the
            ' result: two decimals for Discount, a whole number for Quantity.
            WriteCalc(s, "CONT_Discount", "Contact.Discount", "3", "1 / 8")
            WriteCalc(s, "CONT_Quantity", "Contact.Quantity", "3", "7.6")
            ' The phone number is expected as 5550199, its digits only.
            WriteCalc(s, "CONT_Phone", "Contact.Phone", "3", """555-0199""")
            ' A comparison yields a Boolean, stored as False.
            WriteCalc(s, "CONT_Customer", "Contact.Customer", "3", "1 > 2")
            ' Under rule 0 the name Anna Berg stays; Total, also rule 0, is still written, and its
            ' 16.00 = 8 * 2 uses the Quantity of 8 that the Quantity calculation set earlier in
            ' this run, not the 12 before it.
            WriteCalc(s, "CONT_Name", "Contact.Name", "0", """Nobody""")
            WriteCalc(s, "CONT_Total", "Contact.Total", "0", "[Contact.Quantity] * 2")
            ' Rule 2 with an empty result leaves Northwind Tools in place.
            WriteCalc(s, "CONT_Company", "Contact.Company", "2", """""")
            WriteTrigger(s, "CONT_Types", "0", "Birthday", "LastMeeting", "CallTime", "Discount", "Quantity", "Phone", "Customer", "Name", "Total", "Company")
            RunFromWindow(s, "Types", "rbCurRecord")
            Assert.Equal({CStr(#2/3/2001#), CStr(#3/1/2024 10:30:00 AM#), CStr(#2:05:00 PM#), "0.13", "8", "5550199", "False", "Anna Berg", "16.00", "Northwind Tools"},
                         {"Birthday", "LastMeeting", "CallTime", "Discount", "Quantity", "Phone", "Customer", "Name", "Total", "Company"}.Select(Function(f) s.Value("Contact." & f)).ToArray)
        End Using
    End Sub

    ''' <summary>
    ''' Closes the next progress window once its run is over showing Expected (a worker, which runs
    ''' contact lists and all companies or groups, brings the window to the top when done); Seen
    ''' tells whether it did.
    ''' </summary>
    Private Shared Sub OnProgressDone(ByVal Expected As String, ByVal Seen As Action(Of Boolean), Optional ByVal Worker As Boolean = True)
        ' WaitFor keeps pumping messages while the progress window works; done means the button
        ' reads Close, the message equals Expected and, for a worker, the window is TopMost. Seen
        ' gets False if that does not happen within ten seconds, and the window is closed either
        ' way.
        HostSession.OnNext(Of frmCalc)(Sub(f)
                                           Seen(HostSession.WaitFor(Function() f.btnClose.Text = "Close" AndAlso f.lblMessage.Text = Expected AndAlso (f.TopMost OrElse Not Worker)))
                                           f.btnClose.PerformClick()
                                       End Sub)
    End Sub

    ''' <summary>
    ''' Runs a trigger on a list from the TriggerCalc window; True when its run ended showing Expected.
    ''' </summary>
    Private Shared Function RunOnList(ByVal s As HostSession, ByVal Trigger As String, ByVal Target As String, ByVal Expected As String) As Boolean
        Dim bSeen As Boolean
        ' Only the rbAll target counts as a worker here, so runs on a lookup are not required to
        ' end TopMost.
        OnProgressDone(Expected, Sub(b) bSeen = b, Target = "rbAll")
        ' bSeen is read right after RunFromWindow returns, so the progress handler must have run
        ' during it.
        RunFromWindow(s, Trigger, Target)
        Return bSeen
    End Function

    <Fact>
    Public Sub TriggerRunsOnAllContactsAndCountsThem()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            ' The totals below are read by walking with MoveNext from the current contact; the
            ' first is 12 * 19.90 = 238.80.
            Assert.True(RunOnList(s, "Totals", "rbAll", "3 contacts processed out of 3"))
            Dim Totals As New List(Of String)
            For i As Integer = 1 To 3
                Totals.Add(s.Value("Contact.Total"))
                s.Window.MoveNext()
            Next
            Assert.Equal({"238.80", "750.00", "190.00"}, Totals)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the company trigger Staff (Employees + 1) and the group trigger Members (Members * 2),
    ''' with the records that each modifies.
    ''' </summary>
    Private Shared Sub WriteStaffAndMembers(ByVal s As HostSession, ByVal CompanyModify As String, ByVal GroupModify As String)
        ' Each company's employees rise by one and each group's members double; the tests expect
        ' 120 and 35 to become 121 and 36, and 2 and 1 to become 4 and 2.
        WriteCalc(s, "COMP_Staff", "Company.Employees", "3", "[Company.Employees] + 1")
        WriteTrigger(s, "COMP_Staff", CompanyModify, "Staff")
        WriteCalc(s, "GRP_Members", "Group.Members", "3", "[Group.Members] * 2")
        WriteTrigger(s, "GRP_Members", GroupModify, "Members")
    End Sub

    <Fact>
    Public Sub TriggerRunsOnTheCompanyAndGroupLookups()
        Using s As New HostSession
            WriteStaffAndMembers(s, "1", "1")
            ' The list view, with the focus on its list box, makes the companies listed there the
            ' current lookup.
            s.Window.ShowView("Act.UI.ICompanyListView")
            ' The user's click in the list of companies.
            HostSession.Activate(s.Window)
            InView(s, Function(c) TypeOf c Is ListBox).Focus()
            Assert.True(RunOnList(s, "Staff", "rbCurLookup", "2 companies processed out of 2"))
            ' Leaving the view saves the changed companies, so the file already holds the new
            ' counts.
            s.Window.ShowView("Act.UI.IGroupListView")
            Dim sSaved As String = File.ReadAllText(s.DatabasePath)
            Assert.Contains("Company.Employees=121", sSaved)
            Assert.Contains("Company.Employees=36", sSaved)
            Assert.True(RunOnList(s, "Members", "rbCurLookup", "2 groups processed out of 2"))
            Dim Values As New List(Of String)
            For Each View As String In {"Act.UI.ICompanyDetailView", "Act.UI.IGroupDetailView"}
                s.Window.ShowView(View)
                s.Window.MoveFirst()
                Values.Add(s.Value(If(View.Contains("Company"), "Company.Employees", "Group.Members")))
                s.Window.MoveNext()
                Values.Add(s.Value(If(View.Contains("Company"), "Company.Employees", "Group.Members")))
            Next
            Assert.Equal({"121", "36", "4", "2"}, Values)
            ' Lookups that found nothing.
            For Each View As String In {"Company", "Group"}
                s.Window.ShowView("Act.UI.I" & View & "ListView")
                ' An empty lookup must still finish, reporting 0 out of 0.
                s.App.ApplicationState.SetLookup(If(View = "Company", Act.Framework.RecordType.Company, Act.Framework.RecordType.Group), {})
                Assert.True(RunOnList(s, If(View = "Company", "Staff", "Members"), "rbCurLookup", "0 " & If(View = "Company", "companies", "groups") & " processed out of 0"))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Runs a trigger's program (Trigger.exe under the trigger's name), as the host runs a field's
    ''' program, and pumps messages until Done.
    ''' </summary>
    Private Shared Sub RunTriggerProgram(ByVal s As HostSession, ByVal Trigger As String, ByVal Done As Func(Of Boolean))
        ' Named after the trigger so the program asks for that trigger.
        Dim sExe As String = Path.Combine(s.DataPath, Trigger & ".exe")
        File.Copy(Path.Combine(Module1.cAppPath, "Trigger.exe"), sExe)
        ' The process is not waited for and its handle is released at once; WaitFor then keeps
        ' this thread's message loop running, which the plug-in needs to take the program's
        ' request and run the trigger.
        Process.Start(New ProcessStartInfo("mono", """" & sExe & """") With {.UseShellExecute = False}).Dispose()
        Assert.True(HostSession.WaitFor(Done))
    End Sub

    <Fact>
    Public Sub TriggerProgramsRunOnAllCompaniesAndGroupsUntilCancelled()
        Using s As New HostSession
            ' Modify 2 runs all companies without a prompt; Modify 3 makes the group run ask
            ' through FormLookup.
            WriteStaffAndMembers(s, "2", "3")
            s.Window.ShowView("Act.UI.ICompanyDetailView")
            Dim bSeen As Boolean
            OnProgressDone("2 companies processed out of 2", Sub(b) bSeen = b)
            ' Done once the progress handler above has seen the run end.
            RunTriggerProgram(s, "COMP_Staff", Function() bSeen)
            Dim sSaved As String = File.ReadAllText(s.DatabasePath)
            Assert.Contains("Company.Employees=121", sSaved)
            Assert.Contains("Company.Employees=36", sSaved)
            ' Asked for the records, the user takes all groups, then cancels once the first is done;
            ' the window shows the progress on its own thread.
            s.Window.ShowView("Act.UI.IGroupDetailView")
            Dim Progress As frmCalc = Nothing
            Dim bOffThread As Boolean
            HostSession.OnNext(Of FormLookup)(Sub(l)
                                                  ' The progress window is already open when the
                                                  ' lookup form shows, so First finds it.
                                                  Progress = Application.OpenForms.OfType(Of frmCalc).First()
                                                  AddHandler Progress.lblMessage.TextChanged,
                                                      Sub()
                                                          ' Records whether any label change arrived off the
                                                          ' window's thread; the test expects none.
                                                          bOffThread = bOffThread OrElse Progress.InvokeRequired
                                                          ' Invoke puts the click on the window's thread;
                                                          ' closing at "1 groups processed out of 2" cancels
                                                          ' the run after the first group.
                                                          If Progress.lblMessage.Text = "1 groups processed out of 2" Then Progress.Invoke(New MethodInvoker(AddressOf Progress.btnClose.PerformClick))
                                                      End Sub
                                                  HostSession.Find(Of RadioButton)(l, "rbAllRecords").Checked = True
                                                  HostSession.Find(Of Button)(l, "btnOK").PerformClick()
                                              End Sub)
            ' TopMost marks the end of the cancelled run.
            RunTriggerProgram(s, "GRP_Members", Function() Progress IsNot Nothing AndAlso Progress.TopMost)
            Assert.False(bOffThread)
            sSaved = File.ReadAllText(s.DatabasePath)
            Assert.Contains("Group.Members=4", sSaved)
            ' The first group doubled from 2 to 4; the second kept 1 because the run stopped
            ' before it.
            Assert.Contains("Group.Members=1", sSaved)
        End Using
    End Sub

    ''' <summary>
    ''' The current view's button of that caption.
    ''' </summary>
    Private Shared Function LayoutButton(ByVal s As HostSession, ByVal Caption As String) As Button
        ' Finds the button by its caption in the current view; Nothing when there is none.
        Return CType(InView(s, Function(c) TypeOf c Is Button AndAlso c.Text = Caption), Button)
    End Function

    <Fact>
    Public Sub PromptMeAsksForTheRecords()
        Using s As New HostSession
            WriteCalc(s, "CONT_Total", "Contact.Total", "3", "[Contact.Quantity] * [Contact.UnitPrice]")
            WriteTrigger(s, "CONT_Totals", "3", "Total")
            ' With Modify 3 the click asks for the records; choosing all records runs the trigger
            ' on every contact.
            HostSession.OnNext(Of FormLookup)(Sub(f)
                                                  HostSession.Find(Of RadioButton)(f, "rbAllRecords").Checked = True
                                                  HostSession.Find(Of Button)(f, "btnOK").PerformClick()
                                              End Sub)
            Dim bSeen As Boolean
            OnProgressDone("3 contacts processed out of 3", Sub(b) bSeen = b)
            LayoutButton(s, "Recalc").PerformClick()
            ' Checked with no waiting, so the button's click returns only after the progress
            ' window was closed.
            Assert.True(bSeen)
            s.Window.MoveLast()
            ' The last of the three contacts gets 190.00.
            Assert.Equal("190.00", s.Value("Contact.Total"))
        End Using
    End Sub

    <Fact>
    Public Sub PreferencesMoveTheDataFolderAndTurnTracingOn()
        Using s As New HostSession
            ' A sibling of the data folder inside the session's temp folder.
            Dim sOther As String = Path.Combine(s.DataPath, "..", "Other")
            Dim sRefused As String = Nothing
            Dim bStayed As Boolean
            Directory.CreateDirectory(sOther)
            WriteTotalsTrigger(s)
            ' Moving every file, the trigger's program copy included, leaves the registered data
            ' folder empty, so Totals can only be listed once the new folder is taken.
            For Each f As String In Directory.GetFiles(s.DataPath)
                File.Move(f, Path.Combine(sOther, Path.GetFileName(f)))
            Next
            ' File.Delete raises no error when the log is not there.
            File.Delete(Path.Combine(Module1.cAppPath, "Trace.log"))
            Dim Listed As New List(Of String)
            s.InTriggerCalc(Sub(f)
                            HostSession.OnNext(Of FormBrowseForFolder)(Sub(b)
                                                                           ' A folder that isn't there is refused, and can be corrected.
                                                                           b.txtLocation.Text = Path.Combine(sOther, "Missing")
                                                                           HostSession.OnNextMessage(Sub(m) sRefused = m)
                                                                           b.btnOK.PerformClick()
                                                                           ' Activate pumps messages until the browse form is
                                                                           ' active again after the message box; it must still
                                                                           ' be visible, meaning the OK was refused.
                                                                           HostSession.Activate(b)
                                                                           bStayed = b.Visible
                                                                           b.txtLocation.Text = sOther
                                                                           HostSession.OnNextMessage(Sub(m) Assert.StartsWith("Tracing has been enable", m))
                                                                           ' Checking the box shows a message at once, answered
                                                                           ' by the handler queued just before.
                                                                           b.chkTracingOn.Checked = True
                                                                           ' After the message box, as a user clicks the window first.
                                                                           HostSession.Activate(b)
                                                                           b.btnOK.PerformClick()
                                                                       End Sub)
                            f.mnuPreferences.PerformClick()
                            For Each Item As Object In f.cboTriggers.Items
                                Listed.Add(Item.TruncatedFileName)
                            Next
                        End Sub)
            Assert.Equal("This file does not exist!", sRefused)
            Assert.True(bStayed)
            ' The list is read after Preferences closes, so it comes from the new folder.
            Assert.Equal({"Totals"}, Listed)
            RunFromWindow(s, "Totals", "rbCurRecord")
            Dim sTrace As String = File.ReadAllText(Path.Combine(Module1.cAppPath, "Trace.log"))
            ' The trace shows the field values as quoted text before the multiplication: 12 times
            ' 19.90, giving 238.80.
            Assert.Contains("Calculation before parentheses: ""12"" * ""19.90""", sTrace)
            Assert.Contains("Result: 238.80", sTrace)
        End Using
    End Sub

    <Fact>
    Public Sub IntegrateAddsTheButtonOnceToCompanyAndGroupViews()
        Using s As New HostSession
            s.InTriggerCalc(Sub(f)
                            HostSession.OnNext(Of FormIntegrate)(Sub(i)
                                                                     HostSession.Find(Of CheckBox)(i, "chkCompany").Checked = True
                                                                     HostSession.Find(Of CheckBox)(i, "chkGroup").Checked = True
                                                                     HostSession.Find(Of Button)(i, "btnOK").PerformClick()
                                                                 End Sub)
                            f.mnuIntegrate.PerformClick()
                        End Sub)
            ' The company list is shown twice, so a second visit to a view must not add the button
            ' again.
            For Each View As String In {"Act.UI.ICompanyListView", "Act.UI.IGroupListView", "Act.UI.ICompanyDetailView", "Act.UI.IGroupDetailView", "Act.UI.ICompanyListView"}
                s.Window.ShowView(View)
            Next
            ' Exactly one control with the plug-in's Urn is expected on each of the four toolbars.
            Assert.Equal({1, 1, 1, 1}, {"Company List", "Group List", "Company Detail", "Group Detail"}.Select(
                         Function(b) s.App.Explorer.CommandBarCollection(b & " Toolbar").ControlCollection.Count(Function(c) c.Urn = HostSession.Urn)))
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheEditionAndRefusesACode()
        ' The trial is not pre-accepted, so the trial form comes first and the About window must
        ' show the unregistered edition.
        Using s As New HostSession(TrialAccepted:=False)
            HostSession.OnNext(Of FormTrial)(Sub(t) HostSession.Find(Of Button)(t, "btnContinue").PerformClick())
            Dim sStatus As String = Nothing
            Dim sMessage As String = Nothing
            Dim iShownAgain As Integer
            s.InTriggerCalc(Sub(f)
                            HostSession.OnNext(Of FormAboutReg)(
                                Sub(a)
                                    sStatus = HostSession.Find(Of Label)(a, "lblStatus").Text
                                    HostSession.Find(Of TextBox)(a, "txtUserName").Text = "Admin"
                                    HostSession.Find(Of TextBox)(a, "txtRegCode").Text = "12345678901234"
                                    ' Shown again, the window is counted and closed.
                                    AddHandler a.VisibleChanged, Sub()
                                                                     If a.Visible Then
                                                                         iShownAgain += 1
                                                                         ' BeginInvoke defers the close until the
                                                                         ' VisibleChanged handler has returned.
                                                                         a.BeginInvoke(New MethodInvoker(AddressOf a.Close))
                                                                     End If
                                                                 End Sub
                                    ' The refusal message box is answered with its default button.
                                    HostSession.OnNextMessage(Sub(m) sMessage = m)
                                    HostSession.Find(Of Button)(a, "btnRegister").PerformClick()
                                End Sub)
                            f.mnuAbout.PerformClick()
                        End Sub)
            Assert.StartsWith("Unregistered", sStatus)
            Assert.Equal("Sorry. This is not a valid registration code!", sMessage)
            ' After a refused code the window must not be shown again.
            Assert.Equal(0, iShownAgain)
            ' OpenSubKey returns Nothing for a missing key, so the Registration key has to exist
            ' for this check, and it must hold no value for Admin.
            Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Fenmelix\TriggerCalc\Registration").GetValue("Admin"))
        End Using
    End Sub

    <Fact>
    Public Sub ManualThatIsMissingIsReported()
        Using s As New HostSession
            Dim sMessage As String = Nothing
            s.InTriggerCalc(Sub(f)
                            HostSession.OnNextMessage(Sub(m) sMessage = m)
                            f.mnuManual.PerformClick()
                        End Sub)
            ' No manual is installed in the run folder, so the missing-manual message is expected.
            Assert.StartsWith("Either you don't have Acrobat Reader installed", sMessage)
        End Using
    End Sub
End Class
