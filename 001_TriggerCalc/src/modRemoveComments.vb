' Strips apostrophe remarks from a multi-line expression. The text is split on line feeds, and on
' each line the match from the first apostrophe to the end of the line is removed. The lines are
' then joined with no separator, so the line breaks are dropped too.
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions

Module modRemoveComments
    Public Function RemoveComments(ByVal Expression As String) As String
        Dim Cnt As Integer
        Dim str() As String
        Dim Res As MatchCollection
        str = Expression.Split(New Char() {Microsoft.VisualBasic.Constants.vbLf})
        For Cnt = 0 To str.GetUpperBound(0)
            Res = GetComments(str(Cnt))
            If Res.Count = 1 Then str(Cnt) = str(Cnt).Replace(Res(0).ToString, "")
        Next Cnt
        RemoveComments = String.Join("", str)
    End Function
    Private Function GetComments(ByVal Expression As String) As MatchCollection
        Dim RegCheckComments As Regex
        'check for remark => truncate before
        RegCheckComments = New Regex("'{1}.*")
        GetComments = RegCheckComments.Matches(Expression)
    End Function
End Module
