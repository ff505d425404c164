' Replacement for the maker's shared library (Fenmelix.Act.Controls): file names of the data files.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' A file path and the parts of its name. Data files are named prefix + name + extension, where
    ''' the prefix (one of Prefixes, e.g. "CONT_") gives the record type: "...\Data\CONT_Totals.trg"
    ''' has CoreFileName "CONT_Totals", GetPrefix "CONT_" and TruncatedFileName "Totals". Paths may
    ''' use "\" or "/" as separator.
    ''' </summary>
    Public Class FileInfoExt

        Private ReadOnly m_Path As String
        Private ReadOnly m_Prefixes() As String

        Public Sub New(ByVal Path As String, ByVal Prefixes() As String)
            ' Like a FileInfo, no empty path is taken.
            If Path Is Nothing Then Throw New ArgumentNullException("Path")
            If Path.Trim() = "" Then Throw New ArgumentException("The path is empty.", "Path")
            m_Path = Path
            m_Prefixes = If(Prefixes, New String() {})
        End Sub

        ''' <summary>
        ''' The path as given. Late-bound reads of FullName land here too.
        ''' </summary>
        Public ReadOnly Property Fullname() As String
            Get
                Return m_Path
            End Get
        End Property

        Public ReadOnly Property Exists() As Boolean
            Get
                Return File.Exists(m_Path)
            End Get
        End Property

        ''' <summary>
        ''' The file name without its folder, split off at the last "\" or "/".
        ''' </summary>
        Private ReadOnly Property FileName() As String
            Get
                Return m_Path.Substring(m_Path.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
            End Get
        End Property

        ''' <summary>
        ''' The extension with its dot (".trg"), or "" when the name has none.
        ''' </summary>
        Public ReadOnly Property Extension() As String
            Get
                Dim i As Integer = FileName.LastIndexOf("."c)
                If i < 0 Then Return ""
                Return FileName.Substring(i)
            End Get
        End Property

        ''' <summary>
        ''' The file name without folder and extension; the prefix is kept.
        ''' </summary>
        Public ReadOnly Property CoreFileName() As String
            Get
                Return FileName.Substring(0, FileName.Length - Extension.Length)
            End Get
        End Property

        ''' <summary>
        ''' The core name less its record-type prefix (the whole core name when it has none).
        ''' </summary>
        Public ReadOnly Property TruncatedFileName() As String
            Get
                Return CoreFileName.Substring(GetPrefix().Length)
            End Get
        End Property

        ''' <summary>
        ''' The first of Prefixes that the core name starts with, or "".
        ''' </summary>
        Public Function GetPrefix() As String
            For Each Prefix As String In m_Prefixes
                If Not String.IsNullOrEmpty(Prefix) AndAlso CoreFileName.StartsWith(Prefix, StringComparison.Ordinal) Then
                    Return Prefix
                End If
            Next
            Return ""
        End Function

    End Class

End Namespace
