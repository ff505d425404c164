''' <summary>
''' Takes the executable's path, strips the startup directory and every ".exe" occurrence, and sends
''' the result with the word "ChangeTrigger" as a two-element request under the id "Remote". An
''' empty name ends the program without sending. Connect sets the port before connecting, so it must
''' run before the request is sent. If it fails, an error box is shown instead.
''' </summary>
Module Trigger
	Public WithEvents Messenger As New Messaging.Messenger
	Private Const cPort As Integer = 55712
	Private lPort As Long
	Private cAppName As String = "TriggerCalc Remote"
	Private sTriggerName As String

	Public Sub Main()
		sTriggerName = System.Windows.Forms.Application.ExecutablePath.Replace(System.Windows.Forms.Application.StartupPath & IO.Path.DirectorySeparatorChar, "").Replace(".exe", "")
		Dim sInput(1) As String
		sInput(0) = "ChangeTrigger"
		sInput(1) = sTriggerName

		If sInput(1) = "" Then Exit Sub
		If Connect() Then
			Messenger.SendRequest("Remote", Messaging.MessageTopic.ATopic, sInput)
		Else
			System.Windows.Forms.MessageBox.Show("Unable to communicate with TriggerCalc!", cAppName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
		End If
	End Sub

	Private Function Connect() As Boolean
		Dim oPatron As Messaging.Host
		oPatron.Id = "Remote"
		oPatron.Address = ""

		Messenger.Port = cPort
		Return Messenger.MakeConnection(oPatron)
	End Function

End Module
