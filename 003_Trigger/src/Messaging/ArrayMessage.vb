' Wraps an array payload together with a MessageType tag. The base class holds the array untyped
' and gives late-bound element access and a length. Each subclass sets its tag in its
' parameterless constructor, which its other constructors call first, and adds typed access to the
' same stored array. Reading elements or Length before an array is stored throws.
Imports System

Namespace Messaging
	Public MustInherit Class ArrayMessage

#Region "Fields"
		Protected LValue As Object
		Protected LArrayType As MessageType
#End Region

		Public ReadOnly Property ArrayType() As MessageType
			Get
				Return LArrayType
			End Get
		End Property

		Public Property Value() As Object
			Get
				Return LValue
			End Get
			Set(ByVal Value As Object)
				LValue = Value
			End Set
		End Property

		''' <summary>
		''' Indexing an Object is resolved by late binding at run time, so an index outside the
		''' stored array throws.
		''' </summary>
		Default Public Property Item(ByVal Index As Integer) As Object
			Get
				Return LValue(Index)
			End Get
			Set(ByVal Value As Object)
				LValue(Index) = Value
			End Set
		End Property

		Public ReadOnly Property Length() As Integer
			Get
				Return DirectCast(LValue, Array).Length
			End Get
		End Property
	End Class

	Public Class StringArrayMessage : Inherits ArrayMessage
		''' <summary>
		''' Shadows hides the base Value only through a StringArrayMessage reference. Through an
		''' ArrayMessage reference, the untyped property reads the same field.
		''' </summary>
		Public Shadows Property Value() As String()
			Get
				Return DirectCast(MyBase.LValue, String())
			End Get
			Set(ByVal Value As String())
				MyBase.LValue = Value
			End Set
		End Property

		Default Public Overloads Property Item(ByVal Index As Integer) As String
			Get
				Return CStr(MyBase.LValue(Index))
			End Get
			Set(ByVal Value As String)
				MyBase.LValue(Index) = Value
			End Set
		End Property

		Public Sub New()
			MyBase.LArrayType = MessageType.StringArray
		End Sub

		''' <summary>
		''' A call with no arguments resolves to New() instead, which leaves no array stored.
		''' </summary>
		Public Sub New(ByVal ParamArray Value() As String)
			Me.New()
			MyBase.LValue = Value
		End Sub
	End Class

	Public Class ByteArrayMessage : Inherits ArrayMessage
		Public Overloads Property Value() As Byte()
			Get
				Return DirectCast(MyBase.LValue, Byte())
			End Get
			Set(ByVal Value() As Byte)
				MyBase.LValue = Value
			End Set
		End Property

		Default Public Overloads Property Item(ByVal Index As Integer) As Byte
			Get
				Return CByte(MyBase.LValue(Index))
			End Get
			Set(ByVal Value As Byte)
				MyBase.LValue(Index) = Value
			End Set
		End Property

		Public Sub New()
			MyBase.LArrayType = MessageType.ByteArray
		End Sub

		Public Sub New(ByVal ParamArray Value() As Byte)
			Me.New()
			MyBase.LValue = Value
		End Sub

		''' <summary>
		''' Reads the whole file into memory. An empty file gives an empty array. Files over
		''' Integer.MaxValue bytes make CInt throw. The file is closed once read, also when the read
		''' throws.
		''' </summary>
		Public Sub New(ByVal File As String)
			Me.New()
			Using oStream As System.IO.FileStream = System.IO.File.OpenRead(File)
				' The upper bound is the length minus one, so a 10-byte file gives Byte(9), which
				' holds ten elements, all filled by the next line.
				Dim bBuffer() As Byte = New Byte(CInt(oStream.Length - 1)) {}
				oStream.Read(bBuffer, 0, CInt(oStream.Length))
				MyBase.LValue = bBuffer
			End Using
		End Sub
	End Class
End Namespace
