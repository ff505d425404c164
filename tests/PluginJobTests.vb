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

    <Fact>
    Public Sub LoadAddsTheEntriesAndLogoffRemovesThem()
        Registry.CurrentUser.CreateSubKey("Software\Fenmelix\TriggerCalc\TempValues").SetValue("Contact.Total", "1")
        Using s As New HostSession
            Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Fenmelix\TriggerCalc\TempValues"))
            Assert.NotNull(s.BarEntry("Connected Menus"))
            Assert.NotNull(s.BarEntry("Contact Detail Toolbar"))
            Assert.Null(s.BarEntry("Company Detail Toolbar"))
            Using oClient As New TcpClient("127.0.0.1", 55712)
            End Using
            s.Window.Shutdown()
            Assert.Null(s.BarEntry("Connected Menus"))
            Assert.Null(s.BarEntry("Contact Detail Toolbar"))
        End Using
    End Sub
    <Fact>
    Public Sub OpeningAsksForThePasswordOnceThenShowsTheTrialAndTheTriggers()
        Using s As New HostSession(False, "Sales", "secret")
            s.WriteDataFile("CONT_Totals.trg", "DB", "Path", s.DatabasePath)
            s.WriteDataFile("CONT_Elsewhere.trg", "DB", "Path", "/other.pad")
            HostSession.OnNext(Of FormLogon)(Sub(f)
                                                 HostSession.Find(Of TextBox)(f, "txtPassword").Text = "secret"
                                                 HostSession.Find(Of Button)(f, "btnOK").PerformClick()
                                             End Sub)
            Dim sMessage As String = Nothing
            HostSession.OnNextMessage(Sub(m) sMessage = m)
            s.OpenTriggerCalc()
            Assert.StartsWith("Unable to logon", sMessage)
            Assert.NotEqual("secret", Registry.CurrentUser.OpenSubKey("Software\Fenmelix\DBs\DB0").GetValue("Sales"))

            Dim bTrial As Boolean
            Dim Listed As New List(Of String)
            HostSession.OnNext(Of FormTrial)(Sub(f)
                                                 bTrial = True
                                                 HostSession.Find(Of Button)(f, "btnContinue").PerformClick()
                                             End Sub)
            HostSession.OnNext(Of FormMain)(Sub(f)
                                                For Each Item As Object In f.cboTriggers.Items
                                                    Listed.Add(Item.TruncatedFileName)
                                                Next
                                                f.Close()
                                            End Sub)
            s.OpenTriggerCalc()
            Assert.True(bTrial)
            Assert.Equal({"Totals"}, Listed)
            Assert.True(Module1.ACTFM.IsLoggedOn)
        End Using
    End Sub

    ''' <summary>
    ''' Runs a trigger from the TriggerCalc window on the target chosen there.
    ''' </summary>
    Private Shared Sub RunFromWindow(ByVal s As HostSession, ByVal Trigger As String, ByVal Target As String)
        HostSession.OnNext(Of FormMain)(Sub(f)
                                            For Each Item As Object In f.cboTriggers.Items
                                                If Item.TruncatedFileName = Trigger Then f.cboTriggers.SelectedItem = Item
                                            Next
                                            HostSession.Find(Of RadioButton)(f, Target).Checked = True
                                            f.btnRun.PerformClick()
                                        End Sub)
        s.OpenTriggerCalc()
    End Sub

    <Fact>
    Public Sub TriggerWritesTheCurrentContactByOverwriteRuleAndType()
        Using s As New HostSession
            s.WriteDataFile("CONT_Total.cal", "Calculation", "TargetField", "Contact.Total", "Calculation", "Overwrite", "3",
                            "Calculation", "Calc", "' amount" & vbCrLf & "[Contact.Quantity] * [Contact.UnitPrice]")
            s.WriteDataFile("CONT_Label.cal", "Calculation", "TargetField", "Contact.Company", "Calculation", "Overwrite", "1",
                            "Calculation", "Append", "/", "Calculation", "Calc", "[Contact.Total]")
            s.WriteDataFile("CONT_Totals.trg", "Calculations", "Calc0", "Total", "Calculations", "Calc1", "Label", "DB", "Path", s.DatabasePath)
            RunFromWindow(s, "Totals", "rbCurRecord")
            Assert.Equal("238.80", s.Value("Contact.Total"))
            Assert.Equal("Northwind Tools/238.80", s.Value("Contact.Company"))
        End Using
    End Sub

    ''' <summary>
    ''' Writes a calculation Total = Quantity * Unit Price and a trigger Totals running it on the
    ''' current record, with its program (a copy of Trigger.exe) beside it.
    ''' </summary>
    Private Shared Sub WriteTotalsTrigger(ByVal s As HostSession)
        s.WriteDataFile("CONT_Total.cal", "Calculation", "TargetField", "Contact.Total", "Calculation", "Overwrite", "3",
                        "Calculation", "Calc", "[Contact.Quantity] * [Contact.UnitPrice]")
        s.WriteDataFile("CONT_Totals.trg", "Target", "Modify", "0", "Calculations", "Calc0", "Total", "DB", "Path", s.DatabasePath)
        File.Copy(Path.Combine(Module1.cAppPath, "Trigger.exe"), Path.Combine(s.DataPath, "CONT_Totals.exe"))
    End Sub

    ''' <summary>
    ''' Assigns a trigger to run when a contact field changes, through the TriggerCalc window's
    ''' Assign menu, and returns the View all report.
    ''' </summary>
    Private Shared Function AssignOnChange(ByVal s As HostSession, ByVal Field As String, ByVal Trigger As String) As String
        Dim sNotice As String = Nothing
        HostSession.OnNext(Of FormMain)(
            Sub(m)
                HostSession.OnNext(Of frmChooseField)(
                    Sub(c)
                        For Each d As Object In c.CboTargetField.Items
                            If d.Name = Field Then c.CboTargetField.SelectedItem = d
                        Next
                        HostSession.OnNext(Of frmAssignment)(
                            Sub(a)
                                For Each t As Object In a.cboTriggers.Items
                                    If TypeOf t Is FileInfoExt AndAlso t.TruncatedFileName = Trigger Then a.cboTriggers.SelectedItem = t
                                Next
                                a.rbChangeTrigger.Checked = True
                                a.btnOK.PerformClick()
                            End Sub)
                        c.btnAssign.PerformClick()
                        Try
                            c.btnViewAll.PerformClick()
                        Catch ex As System.ComponentModel.Win32Exception
                            ' No program here opens .txt files; the report is written all the same.
                        End Try
                        HostSession.OnNextMessage(Sub(t) sNotice = t)
                        c.btnClose.PerformClick()
                    End Sub)
                m.mnuAssign.PerformClick()
                m.Close()
            End Sub)
        s.OpenTriggerCalc()
        Assert.StartsWith("You need to close and re-start", sNotice)
        Return File.ReadAllText(Path.Combine(Module1.cAppPath, "FieldAssignments.txt"))
    End Function

    <Fact>
    Public Sub AssigningATriggerSetsTheFieldProgramsAndIsReported()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            Dim sReport As String = AssignOnChange(s, "Contact.Quantity", "Totals")
            Assert.Contains("Quantity - On Change: Totals", sReport)
            Dim Events As Act.Framework.MutableEntities.FieldEventsAttribute = New clsTrigger(s.App.ActFramework.Contacts.GetContactFieldDescriptor("Contact.Quantity")).FieldEvents
            Assert.Equal("File://" & Module1.cAppPath & "\EntryTrigger.exe", Events.FieldEnter)
            Assert.Equal("File://" & Path.Combine(s.DataPath, "CONT_Totals.exe"), Events.FieldChange)
            Assert.Equal("None://", Events.FieldLeave)
        End Using
    End Sub

    ''' <summary>
    ''' The current view's field control of that field.
    ''' </summary>
    Private Shared Function FieldControl(ByVal s As HostSession, ByVal Field As String) As Control
        Dim Found As Control = Nothing
        Dim Walk As Action(Of Control) = Sub(Parent)
                                             For Each c As Control In Parent.Controls
                                                 If TypeOf c Is Act.UI.PickList.NuPicklistControl AndAlso CType(c, Act.UI.PickList.NuPicklistControl).ContactFieldDescriptor.Name = Field Then Found = c
                                                 Walk(c)
                                             Next
                                         End Sub
        Walk(s.App.CurrentView)
        Return Found
    End Function

    <Fact>
    Public Sub EnteringAnAssignedFieldRecordsItsHandle()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            AssignOnChange(s, "Contact.Quantity", "Totals")
            s.Window.Activate()
            FieldControl(s, "Contact.Quantity").Focus()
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
            Quantity.Text = "10"
            FieldControl(s, "Contact.Phone").Focus()
            Assert.True(HostSession.WaitFor(Function() s.Value("Contact.Total") = "199.00"))
        End Using
    End Sub

    <Fact>
    Public Sub LayoutButtonRunsItsTrigger()
        Using s As New HostSession
            WriteTotalsTrigger(s)
            Dim Button As Button = Nothing
            Dim Walk As Action(Of Control) = Sub(Parent)
                                                 For Each c As Control In Parent.Controls
                                                     If TypeOf c Is Button AndAlso c.Text = "Recalc" Then Button = c
                                                     Walk(c)
                                                 Next
                                             End Sub
            Walk(s.App.CurrentView)
            Assert.Equal("CONT_Totals", Button.Tag)
            Button.PerformClick()
            Assert.Equal("238.80", s.Value("Contact.Total"))
        End Using
    End Sub
End Class
