' Replacement for the maker's shared library (Fenmelix.Act.Controls): the settings files of
' calculations (.cal) and triggers (.trg).
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' An INI file held in memory: [Section] lines, then Key=Value lines. Sections and keys keep
    ''' file order and are matched without regard to case; lines before any section, lines without
    ''' "=" and lines starting with ";" are skipped. SetKeyValue changes the copy in memory and Update
    ''' writes it back. A value with a line break, a tab, a leading or trailing space, or a leading
    ''' double quote (a multi-line formula, say) is written on one line between double quotes, with
    ''' \\, \", \r, \n and \t escapes, so it reads back exactly; any other value is written as it is.
    ''' </summary>
    Public Class IniReader

        Private Class Section
            Public Name As String
            Public ReadOnly Keys As New List(Of String)
            Public ReadOnly Values As New List(Of String)
        End Class

        Private ReadOnly m_Path As String
        Private ReadOnly m_Sections As New List(Of Section)
        Private m_Loaded As Boolean

        ''' <summary>
        ''' Reads the file when it exists. A missing file starts empty, and counts as loaded when it
        ''' can be created (it is created and removed again to find out).
        ''' </summary>
        Public Sub New(ByVal Path As String)
            m_Path = Path
            Try
                If File.Exists(Path) Then
                    Parse(File.ReadAllLines(Path))
                Else
                    File.Create(Path).Close()
                    File.Delete(Path)
                End If
                m_Loaded = True
            Catch ex As Exception
                m_Sections.Clear()
                m_Loaded = False
            End Try
        End Sub

        Private Sub Parse(ByVal Lines() As String)
            Dim Current As Section = Nothing
            For Each RawLine As String In Lines
                Dim Line As String = RawLine.Trim()
                If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                    Current = FindSection(Line.Substring(1, Line.Length - 2).Trim(), True)
                ElseIf Current IsNot Nothing AndAlso Not Line.StartsWith(";") AndAlso Line.IndexOf("="c) > 0 Then
                    Dim i As Integer = Line.IndexOf("="c)
                    SetValue(Current, Line.Substring(0, i).Trim(), Decode(Line.Substring(i + 1).Trim()))
                End If
            Next
        End Sub

        Private Function FindSection(ByVal Name As String, ByVal Create As Boolean) As Section
            For Each s As Section In m_Sections
                If String.Equals(s.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return s
            Next
            If Not Create Then Return Nothing
            Dim NewSection As New Section
            NewSection.Name = Name
            m_Sections.Add(NewSection)
            Return NewSection
        End Function

        Private Shared Function FindKey(ByVal s As Section, ByVal Key As String) As Integer
            For i As Integer = 0 To s.Keys.Count - 1
                If String.Equals(s.Keys(i), Key, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Shared Sub SetValue(ByVal s As Section, ByVal Key As String, ByVal Value As String)
            Dim i As Integer = FindKey(s, Key)
            If i < 0 Then
                s.Keys.Add(Key)
                s.Values.Add(Value)
            Else
                s.Values(i) = Value
            End If
        End Sub

        ''' <summary>
        ''' The stored value, or Nothing when the section or key is missing.
        ''' </summary>
        Private Function Lookup(ByVal SectionName As String, ByVal Key As String) As String
            Dim s As Section = FindSection(SectionName, False)
            If s Is Nothing Then Return Nothing
            Dim i As Integer = FindKey(s, Key)
            If i < 0 Then Return Nothing
            Return s.Values(i)
        End Function

        ''' <summary>
        ''' The value of Key in SectionName, or DefaultValue when either is missing.
        ''' </summary>
        Public Function GetKeyValue(ByVal SectionName As String, ByVal Key As String, ByVal DefaultValue As String) As String
            Dim Value As String = Lookup(SectionName, Key)
            If Value Is Nothing Then Return DefaultValue
            Return Value
        End Function

        ''' <summary>
        ''' The value of Key as a number, or DefaultValue when it is missing or not a whole number.
        ''' </summary>
        Public Function GetKeyValue(ByVal SectionName As String, ByVal Key As String, ByVal DefaultValue As Integer) As Integer
            Dim Number As Integer
            If Integer.TryParse(Lookup(SectionName, Key), Number) Then Return Number
            Return DefaultValue
        End Function

        ''' <summary>
        ''' Sets Key in SectionName, adding either at the end when missing. With UpdateNow the file
        ''' is written at once; otherwise Update writes it.
        ''' </summary>
        Public Sub SetKeyValue(ByVal SectionName As String, ByVal Key As String, ByVal Value As String, ByVal UpdateNow As Boolean)
            SetValue(FindSection(SectionName, True), Key, If(Value, ""))
            If UpdateNow Then Update()
        End Sub

        ''' <summary>
        ''' The keys of SectionName in file order, or Nothing when there is no such section.
        ''' </summary>
        Public Function GetKeys(ByVal SectionName As String) As String()
            Dim s As Section = FindSection(SectionName, False)
            If s Is Nothing Then Return Nothing
            Return s.Keys.ToArray()
        End Function

        ''' <summary>
        ''' Writes every section and key back to the file.
        ''' </summary>
        Public Sub Update()
            Dim Text As New System.Text.StringBuilder
            For Each s As Section In m_Sections
                If Text.Length > 0 Then Text.Append(vbCrLf)
                Text.Append("[" & s.Name & "]" & vbCrLf)
                For i As Integer = 0 To s.Keys.Count - 1
                    Text.Append(s.Keys(i) & "=" & Encode(s.Values(i)) & vbCrLf)
                Next
            Next
            File.WriteAllText(m_Path, Text.ToString(), New System.Text.UTF8Encoding(False))
            m_Loaded = True
        End Sub

        ''' <summary>
        ''' Writes the file first when Save is True, then lets the contents go.
        ''' </summary>
        Public Sub Close(ByVal Save As Boolean)
            If Save Then Update()
            m_Sections.Clear()
            m_Loaded = False
        End Sub

        ''' <summary>
        ''' True when the file was read, or is missing but can be created.
        ''' </summary>
        Public Function isLoaded() As Boolean
            Return m_Loaded
        End Function

        ''' <summary>
        ''' The file's path.
        ''' </summary>
        Public Function GetLocation() As String
            Return m_Path
        End Function

        Private Shared Function Encode(ByVal Value As String) As String
            If Value = "" Then Return ""
            If Value.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}) < 0 _
               AndAlso Value.Trim() = Value AndAlso Not Value.StartsWith("""") Then Return Value
            Dim Text As New System.Text.StringBuilder("""")
            For Each c As Char In Value
                Select Case c
                    Case "\"c : Text.Append("\\")
                    Case """"c : Text.Append("\""")
                    Case ControlChars.Cr : Text.Append("\r")
                    Case ControlChars.Lf : Text.Append("\n")
                    Case ControlChars.Tab : Text.Append("\t")
                    Case Else : Text.Append(c)
                End Select
            Next
            Return Text.Append("""").ToString()
        End Function

        Private Shared Function Decode(ByVal Value As String) As String
            If Value.Length < 2 OrElse Not Value.StartsWith("""") OrElse Not Value.EndsWith("""") Then Return Value
            Dim Text As New System.Text.StringBuilder
            Dim i As Integer = 1
            While i < Value.Length - 1
                Dim c As Char = Value(i)
                If c = "\"c AndAlso i < Value.Length - 2 Then
                    i += 1
                    Select Case Value(i)
                        Case "r"c : Text.Append(ControlChars.Cr)
                        Case "n"c : Text.Append(ControlChars.Lf)
                        Case "t"c : Text.Append(ControlChars.Tab)
                        Case Else : Text.Append(Value(i))
                    End Select
                Else
                    Text.Append(c)
                End If
                i += 1
            End While
            Return Text.ToString()
        End Function

    End Class

End Namespace
