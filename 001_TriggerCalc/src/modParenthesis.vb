Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Strings

Module modParenthesis
    ''' <summary>
    ''' Marks each ";" with one backslash per nesting level above the first, so separators of nested
    ''' calls differ from outer ones. Example: "f(a;g(b;c))" becomes "f(a;g(b\;c))".
    ''' </summary>
    Public Function TreatParenthesis(ByVal Calc As String) As String
        Dim intPrefix As Integer
        Dim Char_Renamed As String
        intPrefix = 0
        ' Strips earlier marks first, so a second pass gives the same result instead of doubling
        ' them.
        If Calc.IndexOf("\;") > -1 Then Calc = RemoveAllSlashes(Calc) 'in case the sub is called twice !
        For Cnt As Integer = 1 To Calc.Length
            Char_Renamed = Mid(Calc, Cnt, 1)
            Select Case Char_Renamed
                Case "("
                    intPrefix += 1
                Case ")"
                    intPrefix -= 1
                Case ";"
                    ' A depth below 2, including a negative depth after an extra ")", adds
                    ' nothing.
                    Char_Renamed = AddSlashes(intPrefix) & Char_Renamed
            End Select
            TreatParenthesis = TreatParenthesis & Char_Renamed
        Next Cnt
    End Function

    ''' <summary>
    ''' Returns Count - 1 backslashes, so 3 gives "\\".
    ''' </summary>
    Private Function AddSlashes(ByVal Count As Integer)
        For Cnt As Integer = 2 To Count
            AddSlashes = AddSlashes & "\"
        Next Cnt
    End Function

    ''' <summary>
    ''' Drops a backslash only when a backslash or ";" follows it, so "\\;" becomes ";". A backslash
    ''' before any other character is kept.
    ''' </summary>
    Private Function RemoveAllSlashes(ByVal str As String) As String
        Dim Char_Renamed, NextChar As String
        For Cnt As Integer = 1 To str.Length
            Char_Renamed = Mid(str, Cnt, 1)
            Select Case Char_Renamed
                Case "\"
                    NextChar = Mid(str, Cnt + 1, 1)
                    Select Case NextChar
                        Case "\", ";"
                            Char_Renamed = ""
                        Case Else
                    End Select
                Case Else
            End Select
            RemoveAllSlashes = RemoveAllSlashes & Char_Renamed
        Next Cnt
    End Function
End Module
