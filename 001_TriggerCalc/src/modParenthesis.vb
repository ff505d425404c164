' Puts backslashes before each semicolon in a calculation expression to record how deeply it sits
' inside parentheses. TreatParenthesis walks the string once, keeping a count of opened minus
' closed parentheses. It adds depth minus one backslashes before each ';' and first strips earlier
' markers, so a second call does not double them.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Strings

Module modParenthesis
    Public Function TreatParenthesis(ByVal Calc As String) As String
        Dim intPrefix As Integer
        Dim sChar As String
        intPrefix = 0
        If Calc.IndexOf("\;") > -1 Then Calc = RemoveAllSlashes(Calc) 'in case the sub is called twice !
        For Cnt As Integer = 1 To Calc.Length
            sChar = Mid(Calc, Cnt, 1)
            Select Case sChar
                Case "("
                    intPrefix += 1
                Case ")"
                    intPrefix -= 1
                Case ";"
                    ' For example, in "a(b(c;d);e)" the first ';' is at depth 2 and becomes "\;",
                    ' while the second is at depth 1 and stays bare. A depth of 1 or less adds
                    ' nothing.
                    sChar = AddSlashes(intPrefix) & sChar
            End Select
            TreatParenthesis = TreatParenthesis & sChar
        Next Cnt
    End Function

    Private Function AddSlashes(ByVal Count As Integer)
        For Cnt As Integer = 2 To Count
            AddSlashes = AddSlashes & "\"
        Next Cnt
    End Function

    ''' <summary>
    ''' Drops every backslash that is followed by another backslash or a semicolon, so "\\;" becomes
    ''' ";". Other backslashes are kept.
    ''' </summary>
    Private Function RemoveAllSlashes(ByVal str As String) As String
        Dim sChar, NextChar As String
        For Cnt As Integer = 1 To str.Length
            sChar = Mid(str, Cnt, 1)
            Select Case sChar
                Case "\"
                    NextChar = Mid(str, Cnt + 1, 1)
                    Select Case NextChar
                        Case "\", ";"
                            sChar = ""
                        Case Else
                    End Select
                Case Else
            End Select
            RemoveAllSlashes = RemoveAllSlashes & sChar
        Next Cnt
    End Function
End Module
