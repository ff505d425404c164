' Replacement for the maker's shared library (Fenmelix.Act.Controls): the registration (licence)
' check. It makes no key and refuses every code.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' A user name and registration code to be checked for one edition. The maker's code scheme is
    ''' not part of this replacement, so no code is ever accepted: Registered is always False and the
    ''' program runs as the unregistered edition.
    ''' </summary>
    Public Class FenmelixRegistrationInfo

        Public Property Username As String = ""
        Public Property RegCode As String = ""

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The arguments describe an edition's code layout (code length, its pattern, the product
        ''' name); with no scheme to check them against, they are not kept.
        ''' </summary>
        Public Sub New(ByVal Version As Integer, ByVal CodeLength As Integer, ByVal FreeChars As Integer, ByVal Pattern As String, ByVal Product As String)
        End Sub

        ''' <summary>
        ''' Always False: every code is refused.
        ''' </summary>
        Public ReadOnly Property Registered() As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
