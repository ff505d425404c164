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
End Class
