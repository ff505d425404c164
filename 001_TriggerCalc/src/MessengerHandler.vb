Imports TriggerCalc.Messaging

Module MessengerHandler
#Region "Public"

#Region "Listen"
  ''' <summary>
  ''' Declared WithEvents so that its RequestReceived event reaches Messenger_RequestReceived below.
  ''' </summary>
  Public WithEvents Messenger As New Messenger
  Private Const cPort As Integer = 55712

  Public Sub Listen()
    ' The port has to be assigned before Listen is switched on, so the messenger opens on this
    ' fixed port.
    Messenger.Port = cPort
    Messenger.Listen = True
  End Sub
#End Region

#End Region

#Region "Private"

#Region "Events"

  Private Sub Messenger_RequestReceived(ByVal HostId As String, _
                                        ByVal Topic As MessageTopic, _
                                        ByVal Message As ArrayMessage, _
                                        ByRef Reply As ArrayMessage) Handles Messenger.RequestReceived
#Region "Switch-Case: Message.Topic or Message(0)"
    ' Reply is set before dispatch, so every request gets "OK", including unknown commands and
    ' ignored arguments.
    Reply(0) = "OK"
    Select Case Message(0)
      Case "ChangeTrigger"
        LaunchIt(Plugin.ACTAPP, CStr(Message(1)))
      Case "EntryTrigger"
        ' A non-numeric handle is skipped without an error, so CInt never sees text it cannot
        ' convert.
        If IsNumeric(Message(1)) Then
          TreatHandle(Plugin.ACTAPP, CInt(Message(1)))
        End If
    End Select
#End Region

  End Sub

#End Region

#End Region

End Module
