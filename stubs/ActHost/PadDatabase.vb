' Stand-in for the host CRM's database: a plain text file (its format is in the README), shared in memory by every framework logged on to it.
Imports System.Globalization
Imports System.Text
Imports Act.Framework.MutableEntities

Namespace Act.Framework

    Friend Class FieldDef
        Public Db As PadDatabase
        Public Type As RecordType
        ''' <summary>"Table.Column".</summary>
        Public Name As String
        Public DisplayName As String
        Public Code As Integer
        Public Decimals As Integer
        ''' <summary>Enter, change and exit program paths ("" for none), by FieldProperty.</summary>
        Public Programs() As String = {"", "", ""}

        Public ReadOnly Property Table As String
            Get
                Return Name.Split("."c)(0)
            End Get
        End Property
        Public ReadOnly Property Column As String
            Get
                Return Name.Substring(Name.IndexOf("."c) + 1)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Sections: [Users] (user=password), [Contact Fields] / [Company Fields] / [Group Fields]
    ''' (Table.Column=display name|type code|decimals|enter|change|exit), one [Contact] / [Company]
    ''' / [Group] section per record (ID=guid, Table.Column=value) and [Layout Contact Detail] etc.
    ''' (Label=text, one per layout label).
    ''' </summary>
    Friend Class PadDatabase
        Private Shared ReadOnly Cache As New Dictionary(Of String, PadDatabase)
        Private Shared ReadOnly TypeNames() As String = {"Contact", "Company", "Group"}
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
        Private m_Refs As Integer
        Private ReadOnly m_Header As New List(Of String)
        Public ReadOnly Path As String
        Public ReadOnly Users As New List(Of KeyValuePair(Of String, String))
        Public ReadOnly Fields() As List(Of FieldDef) = {New List(Of FieldDef), New List(Of FieldDef), New List(Of FieldDef)}
        Public ReadOnly Records() As List(Of MutableEntity) = {New List(Of MutableEntity), New List(Of MutableEntity), New List(Of MutableEntity)}
        ''' <summary>Label texts by view title ("Contact Detail", "Group List", ...).</summary>
        Public ReadOnly Layouts As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The file's database, read once while any framework has it open.</summary>
        Public Shared Function Open(ByVal File As String) As PadDatabase
            Dim full As String = IO.Path.GetFullPath(File)
            SyncLock Cache
                Dim d As PadDatabase = Nothing
                If Not Cache.TryGetValue(full, d) Then
                    d = New PadDatabase(full)
                    Cache(full) = d
                End If
                d.m_Refs += 1
                Return d
            End SyncLock
        End Function

        Public Sub Close()
            SyncLock Cache
                m_Refs -= 1
                If m_Refs <= 0 Then Cache.Remove(Path)
            End SyncLock
        End Sub

        Public Shared Function FirstUser(ByVal File As String) As String
            Dim d As PadDatabase = Open(File)
            d.Close()
            Return If(d.Users.Count > 0, d.Users(0).Key, "")
        End Function

        Private Sub New(ByVal File As String)
            Path = File
            Dim section As String = Nothing
            Dim rec As MutableEntity = Nothing
            Dim layout As List(Of String) = Nothing
            For Each raw As String In IO.File.ReadAllLines(File)
                Dim line As String = raw.Trim()
                If line = "" OrElse line.StartsWith(";") OrElse line.StartsWith("#") Then
                    If section Is Nothing AndAlso line <> "" Then m_Header.Add(raw)
                    Continue For
                End If
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2).Trim()
                    rec = Nothing
                    layout = Nothing
                    Dim t As Integer = TypeIndex(section)
                    If t >= 0 Then
                        rec = MutableEntity.Create(Me, CType(t, RecordType))
                        Records(t).Add(rec)
                    ElseIf section.StartsWith("Layout ", StringComparison.OrdinalIgnoreCase) Then
                        layout = New List(Of String)
                        Layouts(section.Substring(7).Trim()) = layout
                    End If
                    Continue For
                End If
                Dim eq As Integer = line.IndexOf("="c)
                Dim key As String = If(eq < 0, line, line.Substring(0, eq)).Trim()
                Dim value As String = If(eq < 0, "", line.Substring(eq + 1)).Trim()
                If rec IsNot Nothing Then
                    If key.Equals("ID", StringComparison.OrdinalIgnoreCase) Then rec.ID = New Guid(value) Else rec.Values(key) = value
                ElseIf layout IsNot Nothing Then
                    layout.Add(value)
                ElseIf String.Equals(section, "Users", StringComparison.OrdinalIgnoreCase) Then
                    Users.Add(New KeyValuePair(Of String, String)(key, value))
                ElseIf section IsNot Nothing AndAlso section.EndsWith(" Fields", StringComparison.OrdinalIgnoreCase) AndAlso TypeIndex(section.Substring(0, section.Length - 7)) >= 0 Then
                    Dim t As Integer = TypeIndex(section.Substring(0, section.Length - 7))
                    Dim p() As String = value.Split("|"c)
                    Dim f As New FieldDef With {.Db = Me, .Type = CType(t, RecordType), .Name = key,
                        .DisplayName = If(p(0).Trim() = "", key, p(0).Trim()),
                        .Code = If(p.Length > 1 AndAlso p(1).Trim() <> "", CInt(p(1)), 1),
                        .Decimals = If(p.Length > 2 AndAlso p(2).Trim() <> "", CInt(p(2)), 0)}
                    For i As Integer = 0 To 2
                        If p.Length > i + 3 Then f.Programs(i) = p(i + 3).Trim()
                    Next
                    Fields(t).Add(f)
                End If
            Next
        End Sub

        Private Shared Function TypeIndex(ByVal Name As String) As Integer
            Return Array.FindIndex(TypeNames, Function(n) n.Equals(Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function CheckUser(ByVal UserName As String, ByVal Password As String) As Boolean
            Return Users.Any(Function(u) u.Key.Equals(If(UserName, ""), StringComparison.OrdinalIgnoreCase) AndAlso u.Value = If(Password, ""))
        End Function

        Public Function GetField(ByVal Type As RecordType, ByVal Name As String) As FieldDef
            Dim f As FieldDef = Fields(Type).Find(Function(d) d.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
            If f Is Nothing Then Throw New ArgumentException("Unknown " & TypeNames(Type).ToLower() & " field: " & Name)
            Return f
        End Function

        ''' <summary>Writes the whole file again; only the comment lines at its top are kept.</summary>
        Public Sub Save()
            SyncLock Me
                Dim sb As New StringBuilder
                For Each h As String In m_Header
                    sb.AppendLine(h)
                Next
                sb.AppendLine("[Users]")
                For Each u In Users
                    sb.AppendLine(u.Key & "=" & u.Value)
                Next
                For t As Integer = 0 To 2
                    sb.AppendLine().AppendLine("[" & TypeNames(t) & " Fields]")
                    For Each f As FieldDef In Fields(t)
                        sb.AppendLine((f.Name & "=" & String.Join("|", f.DisplayName, f.Code, If(f.Decimals = 0, "", CStr(f.Decimals)), f.Programs(0), f.Programs(1), f.Programs(2))).TrimEnd("|"c))
                    Next
                    For Each r As MutableEntity In Records(t)
                        r.Changed = False
                        sb.AppendLine().AppendLine("[" & TypeNames(t) & "]").AppendLine("ID=" & r.ID.ToString())
                        For Each v In r.Values
                            If v.Value <> "" Then sb.AppendLine(v.Key & "=" & v.Value)
                        Next
                    Next
                Next
                For Each l In Layouts
                    sb.AppendLine().AppendLine("[Layout " & l.Key & "]")
                    For Each s As String In l.Value
                        sb.AppendLine("Label=" & s)
                    Next
                Next
                IO.File.WriteAllText(Path, sb.ToString())
            End SyncLock
        End Sub

        ''' <summary>
        ''' The file's text of a value: Yes/No, numbers with ".", dates yyyy-MM-dd, date-times
        ''' yyyy-MM-dd HH:mm, times HH:mm. Strings are read in the current culture.
        ''' </summary>
        Public Shared Function ToText(ByVal Code As Integer, ByVal Value As Object) As String
            If Value Is Nothing OrElse TypeOf Value Is DBNull OrElse CStr(Value).Trim() = "" Then Return ""
            Select Case Code
                Case 0
                    Dim s As String = CStr(Value).Trim().ToLowerInvariant()
                    Return If(s = "yes" OrElse (s <> "no" AndAlso CBool(Value)), "Yes", "No")
                Case 7 : Return CShort(Value).ToString(Inv)
                Case 8, 9 : Return CDec(Value).ToString(Inv)
                Case 10, 13 : Return CDate(Value).ToString("yyyy-MM-dd", Inv)
                Case 11 : Return CDate(Value).ToString("HH:mm", Inv)
                Case 12 : Return CDate(Value).ToString("yyyy-MM-dd HH:mm", Inv)
                Case Else : Return CStr(Value)
            End Select
        End Function

        ''' <summary>The typed value of a file text; text that doesn't read as its kind is returned as it is.</summary>
        Public Shared Function FromText(ByVal Code As Integer, ByVal Text As String) As Object
            If String.IsNullOrEmpty(Text) Then Return ""
            Try
                Select Case Code
                    Case 0 : Return Text.Equals("Yes", StringComparison.OrdinalIgnoreCase) OrElse Text.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse Text = "1"
                    Case 7 : Return Short.Parse(Text, Inv)
                    Case 8, 9 : Return Decimal.Parse(Text, NumberStyles.Number, Inv)
                    Case 10, 12, 13 : Return Date.Parse(Text, Inv)
                    Case 11 : Return Date.MinValue.Add(TimeSpan.Parse(Text, Inv))
                End Select
            Catch ex As FormatException
            Catch ex As OverflowException
            End Try
            Return Text
        End Function
    End Class
End Namespace
