' Wraps a string or byte array behind a common base that records which kind it holds, so a caller
' can branch on ArrayType before casting Value. The base stores the array as Object and indexes it
' late-bound. Each subclass sets the type tag in its constructor and hides Value and Item with
' typed versions over the same storage. The byte form can also be loaded from a whole file.
Imports System.IO

Namespace Messaging

    Public MustInherit Class ArrayMessage

        ''' <summary>
        ''' Item and Length depend on this holding an array at run time, so a non-array or empty
        ''' Value makes them throw.
        ''' </summary>
        Protected LValue As Object
        ''' <summary>
        ''' Only subclass constructors set this; otherwise it keeps the enum default, StringArray.
        ''' </summary>
        Protected LArrayType As MessageType

        Public Sub New()
        End Sub

        Public ReadOnly Property ArrayType() As MessageType
            Get
                Return LArrayType
            End Get
        End Property

        Property Value() As Object
            Get
                Return LValue
            End Get
            Set(ByVal Value As Object)
                LValue = Value
            End Set
        End Property

        Default Property Item(ByVal Index As Integer) As Object
            Get
                Return LValue(Index)
            End Get
            Set(ByVal Value As Object)
                LValue(Index) = Value
            End Set
        End Property

        ReadOnly Property Length() As Integer
            Get
                Return CType(LValue, Array).Length
            End Get
        End Property

    End Class

    Public Class StringArrayMessage
        Inherits ArrayMessage

        ''' <summary>
        ''' Overloads hides by name, so code holding an ArrayMessage reference gets the Object Value
        ''' instead, which reads the same field.
        ''' </summary>
        Overloads Property Value() As String()
            Get
                Return CType(MyBase.LValue, String())
            End Get
            Set(ByVal Value As String())
                MyBase.LValue = Value
            End Set
        End Property

        Default Overloads Property Item(ByVal Index As Integer) As String
            Get
                Return CType(MyBase.LValue(Index), String)
            End Get
            Set(ByVal Value As String)
                MyBase.LValue(Index) = Value
            End Set
        End Property

        Public Sub New()
            LArrayType = MessageType.StringArray
        End Sub

        Public Sub New(ByVal ParamArray Value As String())
            ' Runs first so the type tag is set before the array is stored.
            Me.New()
            MyBase.LValue = Value
        End Sub
    End Class

    Public Class ByteArrayMessage
        Inherits ArrayMessage

        Overloads Property Value() As Byte()
            Get
                Return CType(MyBase.LValue, Byte())
            End Get
            Set(ByVal Value As Byte())
                MyBase.LValue = Value
            End Set
        End Property

        Default Overloads Property Item(ByVal Index As Integer) As Byte
            Get
                Return CType(MyBase.LValue(Index), Byte)
            End Get
            Set(ByVal Value As Byte)
                MyBase.LValue(Index) = Value
            End Set
        End Property


        Public Sub New()
            MyBase.New()
            LArrayType = MessageType.ByteArray
        End Sub

        Public Sub New(ByVal ParamArray Value() As Byte)
            Me.New()
            MyBase.LValue = Value
        End Sub

        Public Sub New(ByVal File As String)
            Me.New()
            ' The file is closed once read, also when the read throws.
            Using FS As FileStream = System.IO.File.OpenRead(File)
                ' The bound is FS.Length - 1, so a 10-byte file gives Data(9), which is ten bytes.
                ' An empty file gives Data(-1), an empty array.
                Dim Data(CType(FS.Length - 1, Integer)) As Byte
                FS.Read(Data, 0, CType(FS.Length, Integer))
                MyBase.LValue = Data
            End Using
        End Sub

    End Class

End Namespace
