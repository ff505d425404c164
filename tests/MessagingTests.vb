Imports System.IO
Imports System.Threading
Imports Xunit
Imports Trigger.Messaging

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Trigger.exe and EntryTrigger.exe, started as the host starts a field's programs, reach a
''' Messenger listening on the plug-in's port.
''' </summary>
Public Class MessagingTests
    Public Shared ReadOnly AppPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins", "Fenmelix", "TriggerCalc")

    ''' <summary>
    ''' Runs a program of the run folder under mono, copied first under another name when one is
    ''' given, with a Messenger listening on 55712 that answers OK; returns what it received.
    ''' </summary>
    Private Function RunAgainstListener(ByVal Program As String, ByVal Optional CopyAs As String = Nothing) As String()
        Dim sExe As String = Path.Combine(AppPath, Program)
        If CopyAs IsNot Nothing Then
            Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(sDir)
            File.Copy(sExe, Path.Combine(sDir, CopyAs))
            sExe = Path.Combine(sDir, CopyAs)
        End If
        Dim oReceived As String() = Nothing
        Dim oListener As New Messenger
        AddHandler oListener.RequestReceived,
            Sub(HostId As String, Topic As MessageTopic, Message As ArrayMessage, ByRef Reply As ArrayMessage)
                oReceived = CType(Message, StringArrayMessage).Value
                Reply(0) = "OK"
            End Sub
        oListener.Port = 55712
        oListener.Listen = True
        Try
            Using oProcess As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """") With {.UseShellExecute = False})
                Assert.True(oProcess.WaitForExit(60000))
                Assert.Equal(0, oProcess.ExitCode)
            End Using
        Finally
            oListener.Listen = False
        End Try
        Return oReceived
    End Function

    <Fact>
    Public Sub TriggerCopySendsItsOwnName()
        Assert.Equal({"ChangeTrigger", "CONT_Totals"}, RunAgainstListener("Trigger.exe", "CONT_Totals.exe"))
    End Sub

    <Fact>
    Public Sub EntryTriggerSendsTheActiveFieldHandle()
        ' The stand-in user32 knows no windows, so the handle found is 0.
        Assert.Equal({"EntryTrigger", "0"}, RunAgainstListener("EntryTrigger.exe"))
    End Sub

    <Fact>
    Public Sub SendRequestReturnsTheListenersReply()
        Dim oListener As New Messenger With {.Port = 55712}
        AddHandler oListener.RequestReceived,
            Sub(HostId As String, Topic As MessageTopic, Message As ArrayMessage, ByRef Reply As ArrayMessage)
                Reply(0) = HostId & ":" & Message(1)
            End Sub
        Dim oSender As New Messenger With {.Port = 55712}
        Assert.False(oSender.MakeConnection(New Host With {.Id = "Remote", .Address = ""}))
        oListener.Listen = True
        Try
            Assert.True(oSender.MakeConnection(New Host With {.Id = "Remote", .Address = ""}))
            Dim oReply As ArrayMessage = oSender.SendRequest("Remote", MessageTopic.ATopic, {"ChangeTrigger", "GRP_Sum"})
            Assert.Equal({"Remote:GRP_Sum"}, CType(oReply, StringArrayMessage).Value)
        Finally
            oListener.Listen = False
        End Try
    End Sub
End Class
