Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Xunit
Imports TriggerCalc

''' <summary>
''' The formula language: comments, parentheses and Eval, as the calculations run them. The tests run
''' in the Pro edition, except where a test sets another; the process culture is the invariant one.
''' </summary>
Public Class FormulaTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts in the Pro edition whatever
    ''' the previous one left behind.
    ''' </summary>
    Public Sub New()
        Module1.Version = Module1.VersionType.Pro
    End Sub

    ''' <summary>
    ''' Version and sCurrentTargetFieldValue are shared module state; putting them back here keeps a
    ''' test that changes them (the Regular-edition test, the If test) from affecting the next one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Module1.Version = Module1.VersionType.Regular
        Module1.sCurrentTargetFieldValue = Nothing
    End Sub

    ''' <summary>
    ''' Runs a formula as the calculation modules do: comments out, each [Table.Field] replaced by its
    ''' value (given as pairs of name and value) in double quotes, parentheses treated, then Eval.
    ''' </summary>
    Private Shared Function Calc(ByVal Formula As String, ByVal ParamArray Fields() As String) As String
        ' Comments are removed before field values are put in, so an apostrophe inside a value is
        ' never taken as the start of a comment.
        Dim sCalc As String = Trim(modRemoveComments.RemoveComments(Formula))
        ' Only references of the form [word.word] match. Each one is replaced by the item after
        ' its name in Fields: with Fields {"Contact.Age", "41"}, "[Contact.Age] + 1" becomes
        ' """41"" + 1".
        For Each mMatch As Match In New Regex("\[{1}\w*\.\w*\]{1}").Matches(sCalc)
            sCalc = sCalc.Replace(mMatch.Value, """" & Fields(Array.IndexOf(Fields, mMatch.Value.Trim("["c, "]"c)) + 1) & """")
        Next
        Return modEval.Eval(modParenthesis.TreatParenthesis(sCalc), True)
    End Function

    ''' <summary>
    ''' Asserts each formula (even items) gives its result (odd items) without aborting.
    ''' </summary>
    Private Shared Sub Check(ByVal ParamArray Cases() As String)
        ' Cases alternates formula and expected result, so it needs an even count. The formula is
        ' part of both asserted strings, so a failure shows which case broke.
        For i As Integer = 0 To Cases.Length - 1 Step 2
            Assert.Equal(Cases(i) & " = " & Cases(i + 1), Cases(i) & " = " & Calc(Cases(i)))
            ' bAborted is a shared flag left by the last Eval; checking it after each case catches
            ' a formula that stopped with an error.
            Assert.False(modEval.bAborted, Cases(i))
        Next
    End Sub

    <Fact>
    Public Sub ArithmeticFollowsPrecedenceAndSigns()
        ' Division by zero gives 0 rather than stopping the calculation.
        Check("1 + 2 * 3", "7", "1 - 2 * 3", "-5", "-5 + 3", "-2", "10 / 4", "2.5", "2 ^ 3", "8", "1 / 0", "0")
    End Sub

    <Fact>
    Public Sub ComparisonsGiveTrueAsMinusOne()
        ' True is -1 and False is 0. Quoted numbers compare as numbers, so "10" > "9" holds, where
        ' text order would put "10" first; ISO dates compare in date order.
        Check("3 > 2", "-1", "2 >= 3", "0", "3 <= 3", "-1", "2 < 3", "-1", "3 = 3", "-1", "3 <> 3", "0",
              """10"" > ""9""", "-1", """abc"" < ""abd""", "-1", """2024-03-05"" > ""2024-02-28""", "-1")
    End Sub

    <Fact>
    Public Sub LogicOperators()
        ' Imp is false only for true implies false: 1 imp 0 gives 0, 0 imp 0 gives -1.
        Check("true and false", "0", "true or false", "-1", "true xor true", "0", "not (1 > 2)", "-1",
              "1 eqv 1", "-1", "1 eqv 0", "0", "1 imp 0", "0", "0 imp 0", "-1")
    End Sub

    <Fact>
    Public Sub TextJoinsAndQuotedNumbersCompute()
        ' With two texts, + joins like &, but a quoted number still computes: "7" + 1 gives 8. A
        ' doubled quote inside a quoted string stands for one quote.
        Check("""ab"" & ""cd""", "abcd", """ab"" + ""cd""", "abcd", """Total: "" & 5 * 2", "Total: 10",
              """say """"hi""""""", "say ""hi""", """7"" + 1", "8")
    End Sub

    <Fact>
    Public Sub NestedParenthesesAndArguments()
        Check("(1 + 2) * 3", "9", "2 * (3 + (4 - 1) * 2)", "18", "Max(1;Min(7;Max(2;5));3)", "5")
        ' Each ";" gets one backslash per level below the first; a second pass gives the same.
        Dim sMarked As String = modParenthesis.TreatParenthesis("f(a;g(b;h(c;d)))")
        ' The outer f's ";" is left bare, g's gets one backslash and h's gets two.
        Assert.Equal("f(a;g(b\;h(c\\;d)))", sMarked)
        ' A second pass must not add backslashes to separators that are already marked.
        Assert.Equal(sMarked, modParenthesis.TreatParenthesis(sMarked))
    End Sub

    <Fact>
    Public Sub CommentsEndEachLine()
        ' A comment runs only to its line break: "' two" goes, and the "+ 3" on the next line is
        ' kept, giving 1 + 2 + 3.
        Check("1 + 2 ' the sum", "3", "1 +" & vbLf & "2 ' two" & vbLf & "+ 3", "6")
    End Sub

    <Fact>
    Public Sub FieldReferencesBecomeQuotedValues()
        Assert.Equal("42", Calc("[Contact.Age] + 1", "Contact.Age", "41"))
        Assert.Equal("Paris, France", Calc("[Contact.City] & "", "" & [Contact.Country]", "Contact.City", "Paris", "Contact.Country", "France"))
        ' Comments go before the values come in, so an apostrophe in a value stays.
        Assert.Equal("7", Calc("Len([Contact.Name]) ' length", "Contact.Name", "O'Brien"))
    End Sub

    <Fact>
    Public Sub DateFunctions()
        ' 2024-03-05 is a Tuesday, so Weekday gives 3 when Sunday counts as 1.
        Dim d As String = """2024-03-05 14:25:36"""
        ' DateDiff counts whole intervals: 2000-06-15 to 2024-03-01 gives 23 years, not 24
        ' calendar-year boundaries. Adding a month to 2024-01-31 stops at February's last day,
        ' 02/29/2024. Age is 29 for a birth date one day short of 30 years.
        Check("Day(" & d & ")", "5", "Weekday(" & d & ")", "3", "Weekdayname(" & d & ")", "Tuesday",
              "Month(" & d & ")", "3", "Monthname(" & d & ")", "March", "Year(" & d & ")", "2024",
              "Hour(" & d & ")", "14", "Minute(" & d & ")", "25", "Second(" & d & ")", "36",
              "DateDiff(""d"";""2024-02-27"";""2024-03-01"")", "3",
              "DateDiff(""yyyy"";""2000-06-15"";""2024-03-01"")", "23",
              "DateDiff(""m"";""2024-01-31"";""2024-03-15"")", "1",
              "DateAdd(""d"";10;""2024-02-25"")", "03/06/2024", "DateAdd(""m"";1;""2024-01-31"")", "02/29/2024",
              "DatePart(""q"";""2024-08-15"")", "3", "DatePart(""ww"";""2024-01-07"")", "2",
              "Age(""" & Today.AddYears(-30).ToString("yyyy-MM-dd") & """)", "30",
              "Age(""" & Today.AddYears(-30).AddDays(1).ToString("yyyy-MM-dd") & """)", "29")
        ' Now() is parsed with the invariant culture and must fall between 5 seconds before and 1
        ' second after the test's own clock.
        Assert.InRange((Date.Parse(Calc("Now()"), Globalization.CultureInfo.InvariantCulture) - Now).TotalSeconds, -5, 1)
    End Sub

    <Fact>
    Public Sub FormatAndStringKeepTheirText()
        ' Format and String keep their text as it is, while a bare quoted "00123" is read as the
        ' number 123.
        Check("Format(3.5;""0.00"")", "3.50", "Format(""2024-03-05"";""yyyy-MM-dd"")", "2024-03-05",
              "String(""00123"")", "00123", """00123""", "123")
    End Sub

    <Fact>
    Public Sub TextFunctions()
        ' Left past the end gives the whole text, and Mid from just past the end gives "".
        Check("Ucase(""Ab c"")", "AB C", "Lcase(""Ab C"")", "ab c", """|"" & Trim(""  x  "") & ""|""", "|x|",
              """|"" & LTrim(""  x  "") & ""|""", "|x  |", """|"" & RTrim(""  x  "") & ""|""", "|  x|",
              "Len(""hello"")", "5", """a"" & Space(2) & ""b""", "a  b", "Val(""12abc"")", "12",
              "Left(""abcdef"";2)", "ab", "Right(""abcdef"";2)", "ef", "Left(""abcdef"";9)", "abcdef",
              "Mid(""abcdef"";2;3)", "bcd", "Mid(""abcdef"";6;1)", "f", "Mid(""abcdef"";3)", "cdef", "Mid(""abcdef"";7)", "",
              "Replace(""a-b-c"";""-"";""+"")", "a+b+c", "ReplaceWord(""the cat the end"";""the"";""a"")", "a cat a end")
    End Sub

    <Fact>
    Public Sub NumericFunctions()
        ' Int rounds down (-2.5 gives -3), and Round(2.5;0) gives 3, so halves go up here.
        Check("Abs(-2.5)", "2.5", "Sign(-3)", "-1", "Sqrt(16)", "4", "Int(-2.5)", "-3", "Mod(7;3)", "1",
              "Round(2.345;2)", "2.35", "Round(2.5;0)", "3", "Cos(0)", "1", "Sin(0)", "0", "Tan(0)", "0",
              "Exp(0)", "1", "Log(1)", "0", "Atan(1) * 4 + 0", "3.14159265")
    End Sub

    <Fact>
    Public Sub RoundingKeepsItsDecimalsWhereTheCultureWritesAComma()
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' With nl-NL the comma is the decimal sign and ";" still separates arguments, so
        ' Round(2,345;2) has two arguments.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("nl-NL")
        ' sDecimal is shared state that is set apart from the culture, so both are changed here
        ' and both are put back in Finally for the tests that follow.
        modEval.sDecimal = ","
        Try
            Check("Round(2,345;2)", "2,35", "Fv(0,01;12;-100)", "1268,25")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
            modEval.sDecimal = oCulture.NumberFormat.NumberDecimalSeparator
        End Try
    End Sub

    <Fact>
    Public Sub AggregateAndIfFunctions()
        ' Max skips text. Count counts numbers only (1 and 2), CountC counts non-blank items (3),
        ' and CountBlank counts the "". Large(2;...) is the second largest of 5, 30, 9, 1, which
        ' is 9; Small(2;...) is the second smallest, 5.
        Check("Min(4;-2;7)", "-2", "Max(4;""x"";7)", "7", "MinC(""pear"";""apple"";""fig"")", "apple",
              "MaxC(""pear"";""apple"";""fig"")", "pear", "MinC(10;9;30)", "9",
              "Count(1;""a"";2;"""")", "2", "CountC(1;""a"";2;"""")", "3", "CountBlank(1;""a"";2;"""")", "1",
              "CountIf("">2"";1;3;5)", "2", "Avg(2;4;9)", "5", "Large(2;5;30;9;1)", "9", "Small(2;5;30;9;1)", "5",
              "If(3 > 2;""yes"";""no"")", "yes", "If(3 < 2;""yes"";""no"")", "no")
        ' Without a value for false, If keeps the target field's current value.
        Module1.sCurrentTargetFieldValue = "old"
        ' With no false branch, If returns sCurrentTargetFieldValue, so a false condition leaves
        ' the field as it was.
        Check("If(1 > 2;""new"")", "old")
    End Sub

    <Fact>
    Public Sub FinancialFunctionsRoundToCents()
        ' Results come out with two decimals, and trailing zeros are kept, as in Ipmt's -10.00.
        Check("Fv(0.01;12;-100)", "1268.25", "Pmt(0.01;12;1000)", "-88.85", "Pv(0.01;12;-100)", "1125.51",
              "Nper(0.01;-100;1000)", "10.59", "Ipmt(0.01;1;12;1000)", "-10.00", "Rate(10;-1000;6000)", "0.11")
    End Sub

    <Fact>
    Public Sub ArgumentErrorsStopWithTheirMessage()
        ' Pairs of formula and the exact message expected in sMsgBox; some messages hold a vbCr
        ' between their two parts.
        Dim sCases() As String = {
            """a"" / 2", "Invalid division: one or both arguments are not numeric",
            "Left(""abc"")", "Invalid number of arguments in the Left Function.",
            "Right(""abc"";""x"")", "The 2nd argument of the Right function is not numeric!",
            "Mid(""abc"";1;""x"")", "The 3rd argument of the Mid function is not numeric!",
            "Round(1.5;""a"")", "The second argument of the Round function needs to be numeric.",
            "Mod(""a"";2)", "The arguments of the Mod need to be numeric!",
            "Replace(""a"";""b"")", "Invalid number of arguments in the Replace function.",
            "Format(1)", "Invalid number of arguments in the Format function.",
            "Fv(0.01;12)", "The fv function requires at least 3 arguments.",
            "Fv(0.01;""x"";-100)", "all arguments of the fv function need to be numeric." & vbCr & "Argument #2 is not.",
            "DateAdd(""d"";1;""x"")", "The 3rd argument of the DateAdd function is not a date!",
            "DatePart(""x"";""2024-01-01"")", "The 1st argument of the DatePart function is not a valid interval!",
            "DateDiff(""d"";""2024-01-01"";""2024-01-02"";8)", "The 4th argument of the DateDiff function should be between 1 and 7!",
            "Age(""x"")", "The argument of the Age function is not a date!",
            "Large(-1;1;2)", "Invalid position specified: -1",
            "If(""abc"";1;2)", """abc"" is an invalid condition for the If function.",
            "Run(""/no/such/file"")", "The file specified as an argument of the Run function is invalid." & vbCr & "/no/such/file"}
        For i As Integer = 0 To sCases.Length - 1 Step 2
            ' The result is ignored; only the abort flag and the message left by this Eval are
            ' checked.
            Calc(sCases(i))
            Assert.True(modEval.bAborted, sCases(i))
            Assert.Equal(sCases(i + 1), modEval.sMsgBox)
        Next
    End Sub

    <Fact>
    Public Sub RegularEditionRefusesEveryListedFunction()
        Module1.Version = Module1.VersionType.Regular
        ' In the Regular edition, plain operators still compute.
        Check("1 + 2 * 3", "7", """a"" & ""b""", "ab")
        Dim sShown As String = Nothing
        ' Each refusal shows a modal message box. This Windows Forms timer still ticks during the
        ' box's message loop, finds the form with a private msgbox_text field, records its title
        ' and text, and closes it so the test does not hang.
        Dim oTimer As New Timer With {.Interval = 20}
        AddHandler oTimer.Tick,
            Sub()
                For Each oForm As Form In Application.OpenForms
                    Dim oText As FieldInfo = oForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If oText Is Nothing Then Continue For
                    sShown = oForm.Text & ": " & CStr(oText.GetValue(oForm))
                    oForm.Close()
                    Exit For
                Next
            End Sub
        oTimer.Start()
        Try
            For Each sName As String In ("Now Time Day Weekday Weekdayname Month Monthname Year Hour Minute Second " &
                    "Ucase Lcase Trim Ltrim Rtrim Len Space Val Abs Sign Sqrt Int If Min MinC Max MaxC Count CountC " &
                    "CountBlank CountIf Avg Large Small Cos Sin Tan Exp Atan Log Left Right Mid DateDiff DateAdd " &
                    "DatePart Format Fv Ipmt Nper Pmt Pv Rate String Run Round Age Mod Replace ReplaceWord").Split(" "c)
                ' Cleared for each name, so a function that shows no box leaves Nothing and fails
                ' the assert below.
                sShown = Nothing
                Calc(sName & "(1)")
                Assert.True(modEval.bAborted, sName)
                ' The name is prefixed to both sides so a failing assert shows which function it
                ' was.
                Assert.Equal(sName & ": TriggerCalc: Some of the calculations to be performed require the Pro version of TriggerCalc!", sName & ": " & sShown)
            Next
        Finally
            ' Disposed in Finally so the timer never keeps closing forms after this test ends.
            oTimer.Dispose()
        End Try
    End Sub
End Class
