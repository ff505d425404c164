' Replacement for the maker's shared library (Fenmelix.Act.Controls): a plain INI file read and
' written key by key.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' Each call goes to the file itself, the way the profile-string functions do: ReadString reads
    ''' it afresh and Write saves at once. The file's format is IniReader's.
    ''' </summary>
    Public Class IniReaderOld

        Private ReadOnly m_Path As String

        Public Sub New(ByVal Path As String)
            m_Path = Path
        End Sub

        ''' <summary>
        ''' The value of Key in SectionName, or "" when the file, section or key is missing.
        ''' </summary>
        Public Function ReadString(ByVal SectionName As String, ByVal Key As String) As String
            Return New IniReader(m_Path).GetKeyValue(SectionName, Key, "")
        End Function

        Public Sub Write(ByVal SectionName As String, ByVal Key As String, ByVal Value As String)
            Dim Ini As New IniReader(m_Path)
            Ini.SetKeyValue(SectionName, Key, Value, True)
        End Sub

    End Class

End Namespace
