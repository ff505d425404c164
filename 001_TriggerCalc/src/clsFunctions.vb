''' <summary>
''' One entry of the editor's function list: the name it shows and the template it inserts.
''' </summary>
Public Class clsFunctions
    Private m_DisplayName As String
    Private m_FunctionDescription As String

    Public Sub New(ByVal DisplayName As String, ByVal FunctionDescription As String)
        m_DisplayName = DisplayName
        m_FunctionDescription = FunctionDescription
    End Sub

    Public ReadOnly Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
    End Property

    Public ReadOnly Property FunctionDescription() As String
        Get
            Return m_FunctionDescription
        End Get
    End Property
End Class
