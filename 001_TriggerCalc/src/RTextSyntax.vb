Imports System.Text.RegularExpressions

''' <summary>
''' The formula box: colours [Table.Field] references Fuchsia, the function names that modEval
''' knows Red and comments (from ' to the end of the line) Green, and keeps them coloured as the
''' text changes.
''' </summary>
Public Class RTextSyntax
    Inherits System.Windows.Forms.RichTextBox

    Private Shared ReadOnly Functions As String = "abs|sign|sqrt|int|day|month|monthname|year|weekday|weekdayname|hour|minute|second|date|time|now|len|trim|ltrim|rtrim|ucase|lcase|fcase|val|chr|asc|space|fv|ipmt|nper|pmt|pv|rate|if|min|minc|max|maxc|count|countc|countblank|countif|avg|large|small|sin|cos|tan|exp|log|atan|mod|round|right|left|mid|format|string|replace|replaceword|datediff|datepart|dateadd|age|run"
    Private Shared ReadOnly Syntax As New Regex("(?<field>\[[^\]\r\n]*\])|(?<comment>'[^\r\n]*)|\b(?<function>" & Functions & ")\b(?=\s*\()", RegexOptions.IgnoreCase)
    Private bColouring As Boolean

    Public Sub HighlightRefresh()
        If bColouring Then Exit Sub
        bColouring = True
        Dim iStart As Integer = SelectionStart
        Dim iLength As Integer = SelectionLength
        SelectAll()
        SelectionColor = ForeColor
        For Each m As Match In Syntax.Matches(Text)
            [Select](m.Index, m.Length)
            If m.Groups("field").Success Then
                SelectionColor = Color.Fuchsia
            ElseIf m.Groups("comment").Success Then
                SelectionColor = Color.Green
            Else
                SelectionColor = Color.Red
            End If
        Next
        [Select](iStart, iLength)
        bColouring = False
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        HighlightRefresh()
        MyBase.OnTextChanged(e)
    End Sub
End Class
