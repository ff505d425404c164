Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Messaging
	''' <summary>
	''' The peer a Messenger talks to. An empty Address means this machine.
	''' </summary>
	Public Structure Host
		Public Id As String
		Public Address As String
	End Structure

	Public Enum MessageTopic
		ATopic
	End Enum

	Public Enum MessageType
		StringArray
		ByteArray
	End Enum

	''' <summary>
	''' Request and reply over a local TCP port. Each request is the sender's host id, the topic and
	''' an array message; the listener answers each one with the Reply its handler filled in.
	''' </summary>
	Public Class Messenger
		Public Event RequestReceived(ByVal HostId As String, ByVal Topic As MessageTopic, ByVal Message As ArrayMessage, ByRef Reply As ArrayMessage)

		Public Port As Integer
		Private oListener As TcpListener
		Private oContext As SynchronizationContext
		Private oConnections As New Dictionary(Of String, TcpClient)

		''' <summary>
		''' Setting True listens on the loopback address; requests are then raised on the thread that
		''' set it when that thread has a SynchronizationContext (a UI thread), else on the listener's.
		''' </summary>
		Public Property Listen() As Boolean
			Get
				Return oListener IsNot Nothing
			End Get
			Set(ByVal Value As Boolean)
				If Value = (oListener IsNot Nothing) Then Exit Property
				If Value Then
					oContext = SynchronizationContext.Current
					oListener = New TcpListener(IPAddress.Loopback, Port)
					oListener.Start()
					Dim oThread As New Thread(AddressOf AcceptLoop)
					oThread.IsBackground = True
					oThread.Start(oListener)
				Else
					oListener.Stop()
					oListener = Nothing
				End If
			End Set
		End Property

		''' <summary>
		''' Connects to the listener at the host's address and Port; False when none answers.
		''' </summary>
		Public Function MakeConnection(ByVal Patron As Host) As Boolean
			Dim sAddress As String = If(String.IsNullOrEmpty(Patron.Address), "127.0.0.1", Patron.Address)
			Dim oClient As New TcpClient
			Try
				oClient.Connect(sAddress, Port)
			Catch ex As SocketException
				oClient.Close()
				Return False
			End Try
			If oConnections.ContainsKey(Patron.Id) Then oConnections(Patron.Id).Close()
			oConnections(Patron.Id) = oClient
			Return True
		End Function

		''' <summary>
		''' Sends the strings to the host connected under HostId and returns its reply.
		''' </summary>
		Public Function SendRequest(ByVal HostId As String, ByVal Topic As MessageTopic, ByVal Value() As String) As ArrayMessage
			Dim oStream As NetworkStream = oConnections(HostId).GetStream()
			WriteMessage(New BinaryWriter(oStream), HostId, Topic, New StringArrayMessage(Value))
			Dim sReplyHost As String = Nothing
			Return ReadMessage(New BinaryReader(oStream), sReplyHost, Topic)
		End Function

		Private Sub AcceptLoop(ByVal State As Object)
			Dim oOwn As TcpListener = State
			Do
				Dim oClient As TcpClient
				Try
					oClient = oOwn.AcceptTcpClient()
				Catch ex As Exception
					Exit Do
				End Try
				Dim oThread As New Thread(AddressOf Serve)
				oThread.IsBackground = True
				oThread.Start(oClient)
			Loop
		End Sub

		''' <summary>
		''' Answers the requests of one connection until the other side closes it.
		''' </summary>
		Private Sub Serve(ByVal State As Object)
			Dim oClient As TcpClient = State
			Using oClient
				Dim oStream As NetworkStream = oClient.GetStream()
				Dim oReader As New BinaryReader(oStream)
				Dim oWriter As New BinaryWriter(oStream)
				Do
					Dim sHostId As String = Nothing
					Dim eTopic As MessageTopic
					Dim oMessage As ArrayMessage
					Try
						oMessage = ReadMessage(oReader, sHostId, eTopic)
					Catch ex As IOException
						Exit Do
					End Try
					Dim oReply As ArrayMessage = New StringArrayMessage(New String(0) {})
					Dim Raise As SendOrPostCallback = Sub(Unused) RaiseEvent RequestReceived(sHostId, eTopic, oMessage, oReply)
					If oContext Is Nothing Then
						Raise(Nothing)
					Else
						oContext.Send(Raise, Nothing)
					End If
					WriteMessage(oWriter, sHostId, eTopic, oReply)
				Loop
			End Using
		End Sub

		Private Shared Sub WriteMessage(ByVal Writer As BinaryWriter, ByVal HostId As String, ByVal Topic As MessageTopic, ByVal Message As ArrayMessage)
			Writer.Write(If(HostId, ""))
			Writer.Write(CInt(Topic))
			Writer.Write(CInt(Message.ArrayType))
			If Message.ArrayType = MessageType.ByteArray Then
				Dim bValue() As Byte = Message.Value
				Writer.Write(bValue.Length)
				Writer.Write(bValue)
			Else
				Dim sValue() As String = Message.Value
				Writer.Write(sValue.Length)
				For Each s As String In sValue
					Writer.Write(If(s, ""))
				Next
			End If
			Writer.Flush()
		End Sub

		Private Shared Function ReadMessage(ByVal Reader As BinaryReader, ByRef HostId As String, ByRef Topic As MessageTopic) As ArrayMessage
			HostId = Reader.ReadString()
			Topic = Reader.ReadInt32()
			Dim eType As MessageType = Reader.ReadInt32()
			Dim iLength As Integer = Reader.ReadInt32()
			If eType = MessageType.ByteArray Then
				Return New ByteArrayMessage(Reader.ReadBytes(iLength))
			End If
			Dim sValue(iLength - 1) As String
			For i As Integer = 0 To iLength - 1
				sValue(i) = Reader.ReadString()
			Next
			Return New StringArrayMessage(sValue)
		End Function
	End Class
End Namespace
