Option Strict On
Option Explicit On
Imports EntryTrigger.Messaging
Module Module1
    Public cAppName As String = "TriggerCalcEntry"
    Public cAppKey As String = "Software\Fenmelix\" & cAppName
    Public WithEvents Messenger As New Messaging.Messenger

    Private ACThwnd As Integer
    Private sTriggerName As String

    'Add Declarations for Messenger Object
    Private Const cPort As Integer = 55712
    Private lPort As Long

    Private lFieldHandle As Integer

    <STAThread()> _
    Public Sub Main()
        Dim sInput(1) As String
        ' Read first, before connecting, so the handle is the window that was in front when this
        ' helper started.
        ACThwnd = modGetControl.GetForegroundWindow()
        sInput(0) = "EntryTrigger"
        ' Sent as decimal text, which is "0" when no focused field inside that window was found.
        sInput(1) = CType(modGetControl.GetHandleOfActiveField(ACThwnd), String)
        'Call Connect to create address
        If Connect() Then
            'Add Request
            Messenger.SendRequest("EntryTrigger", MessageTopic.ATopic, sInput)
        End If
        End
    End Sub

    Private Function Connect() As Boolean
        Dim Address As Host
        'Set Address of Host we want to Call
        Address.Id = "EntryTrigger"
        Address.Address = ""
        ' Set before MakeConnection so that the connection uses cPort.
        Messenger.Port = cPort

        'Add Connect Subroutine
        Return Messenger.MakeConnection(Address)

    End Function

End Module
