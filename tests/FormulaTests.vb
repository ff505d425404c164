Imports Xunit
Imports TriggerCalc

''' <summary>
''' The formula language: comments, parentheses and Eval, as the calculations run them.
''' </summary>
Public Class FormulaTests
    Private Shared Function Calc(ByVal Formula As String) As String
        Return modEval.Eval(modParenthesis.TreatParenthesis(Trim(modRemoveComments.RemoveComments(Formula))), True)
    End Function

    <Fact>
    Public Sub ArithmeticFollowsPrecedence()
        Assert.Equal("7", Calc("1 + 2 * 3"))
    End Sub
End Class
