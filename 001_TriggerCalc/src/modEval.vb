Imports System.IO
Imports System.Windows.Forms

Module modEval

    ''' <summary>
    ''' Set by the first "&amp;" operator in any nested evaluation. It switches Eval's final result
    ''' to string concatenation and stops Token from turning its text into numbers or dates.
    ''' </summary>
    Dim bAmpersand As Boolean
    ''' <summary>
    ''' Once any step sets this, Eval returns at its next check and Token leaves at once, with
    ''' sMsgBox holding the reason. Nested Eval calls pass Reset=False, so the flag carries out to
    ''' the outermost caller.
    ''' </summary>
    Public bAborted As Boolean
    Public sMsgBox As String
    ''' <summary>
    ''' Space-padded list of function names that are blocked outside the Pro version. Token tests
    ''' names against it with a case-insensitive substring search.
    ''' </summary>
    Const FUNC_OBJ As String = " Now Time Day Weekday Weekdayname Month " & _
    "Monthname Year Hour Minute Second Ucase Lcase Trim Ltrim Rtrim Len Space Val " & _
    "Abs Sign Sqrt Int If Min MinC Max MaxC Count CountC CountBlank CountIf " & _
    "Avg Large Small Cos Sin Tan Exp Atan Log Left Right Mid DateDiff " & _
    "DateAdd DatePart Format Fv Ipmt Nper Pmt Pv Rate Round Mod String Run Age Replace ReplaceWord "
    ''' <summary>
    ''' Set by the "run" function. Nothing in this module reads it or clears it.
    ''' </summary>
    Public bFunctionWithoutResult As Boolean
    ''' <summary>
    ''' Decimal separator of the current culture. Financial_Function uses it to build its default
    ''' rate guess, "0" &amp; sDecimal &amp; "1".
    ''' </summary>
    Public sDecimal As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    ''' <summary>
    ''' Splits the expression into an additive total and a current term. lTotal collects the terms
    ''' already ended by "+", "-" or "&amp;". oValue holds the term being built, so "*", "/", "\",
    ''' "^", comparisons and logical operators act only on oValue. This gives "*" and "/" precedence
    ''' over "+" and "-". Trace for "2+3*4": oValue=2; at "+", lTotal="2" and oValue=3; at "*",
    ''' oValue=12; the final sum is 14.
    ''' </summary>
    Public Function Eval(ByVal expr As String, ByVal Reset As Boolean) As String
        Dim lpos As Integer = 1
        Dim lTotal As String
        Dim lcnt As Integer
        Dim ltok As String
        Dim oNext As Object, oValue As Object

        ' Only the outermost caller should reset. Token and the helper functions call Eval(…,
        ' False) so that the abort state and the ampersand and format flags survive across the
        ' recursion.
        If Reset Then
            Reset = False
            bAmpersand = False
            bAborted = False
            sMsgBox = ""
            bFormatFunction = False
        End If

        ' Tracing is optional, and a failed trace write is swallowed so that it cannot stop an
        ' evaluation.
        Try
            If bTracingOn Then
                swTraceFile.WriteLine("Eval_Expr: " & expr)
                swTraceFile.Flush()
            End If
        Catch ex As Exception

        End Try

        ' Line feeds and tabs are removed, not replaced with spaces, so tokens split across lines
        ' are joined together.
        expr = Trim(expr.Replace(vbLf, "").Replace(vbTab, ""))

        ' The 1000-pass cap guards against a scan that never advances. An expression that needs
        ' 1000 or more passes gives "#ERR" instead of a value.
        While lpos <= Len(expr) And lcnt <> 1000
            lcnt += 1
            ' Word operators are matched on the three (or two) letters at the current position
            ' before the character switch below, so the same pass goes on to handle the character
            ' after the keyword.
            Dim sWord As String = LCase(Mid(expr, lpos, 3))

            If sWord = "not" _
                Or sWord = "and" _
                Or sWord = "xor" _
                Or sWord = "eqv" _
                Or sWord = "imp" Then
                ltok = LCase(Mid(expr, lpos, 3))
                lpos += 3
            ElseIf LCase(Mid(expr, lpos, 2)) = "or" Then
                ltok = "or"
                lpos += 2
            End If

            ' Spaces and operator characters only set ltok. Any other character starts an operand,
            ' which the Case Else branch combines with the previous result according to ltok.
            Dim sChar As String = LCase(Mid(expr, lpos, 1))

            Select Case sChar
                Case " "
                    lpos += 1
                Case "&", "+", "-", "*", "/", "\", "^"
                    ltok = LCase(Mid(expr, lpos, 1))
                    lpos += 1
                Case ">", "<", "="
                    ' One character of look-ahead forms two-character operators such as ">=",
                    ' "<=", "<>", "==", "=>" and "=<" from any pair of the characters < > =.
                    Select Case Mid(expr, lpos + 1, 1)
                        Case ">", "<", "="
                            ltok = LCase(Mid(expr, lpos, 2))
                            lpos += 2
                        Case Else
                            ltok = LCase(Mid(expr, lpos, 1))
                            lpos += 1
                    End Select
                Case Else
                    Select Case ltok
                        ' With no operator seen yet, the first operand becomes the current term.
                        Case "" '#FIRST RUN
                            oValue = Token(expr, lpos)

                        Case "&"
                            ' The current term is moved into lTotal as text, and bAmpersand makes
                            ' the final step concatenate. For "a"&"b": oValue="a", then lTotal="a"
                            ' and oValue="b", giving "ab".
                            lTotal = lTotal & oValue
                            oValue = Token(expr, lpos)
                            bAmpersand = True

                        Case "+"
                            ' Adds with Decimal arithmetic only when both sides are numeric.
                            ' Before the first additive operator lTotal is Nothing, which is not
                            ' numeric, so the first term goes through the late-bound "+" and is
                            ' stored as its text.
                            If IsNumeric(oValue) AndAlso IsNumeric(lTotal) Then
                                lTotal = CDec(oValue) + CDec(lTotal)
                            Else
                                lTotal = lTotal + oValue
                            End If

                            oValue = Token(expr, lpos)

                        ' Subtraction folds the current term into lTotal exactly as "+" does, then
                        ' negates the next operand. Trace for "10-4": lTotal="10", oValue=-4, and
                        ' the final sum is 6.
                        Case "-"
                            If IsNumeric(oValue) AndAlso IsNumeric(lTotal) Then
                                lTotal = CDec(oValue) + CDec(lTotal)
                            Else
                                lTotal = lTotal + oValue
                            End If

                            oValue = Token(expr, lpos)
                            Try
                                ' Text that cannot be multiplied by -1 makes the Catch append it
                                ' to lTotal as text instead of negating it.
                                oValue = (-1) * oValue
                            Catch
                                lTotal = lTotal & oValue
                            End Try

                        Case "*"
                            ' A missing right operand, where Token read nothing, leaves the term
                            ' at 0 through either branch, because CDec(Nothing) is 0.
                            oNext = Token(expr, lpos)

                            If Not oNext Is Nothing Then
                                If oValue Is Nothing And IsNumeric(oNext) Then
                                    oValue = 0
                                Else
                                    oValue = CDec(oNext) * CDec(oValue)
                                End If
                            Else
                                If Not oValue Is Nothing And IsNumeric(oValue) Then
                                    oValue = CDec(oNext) * CDec(oValue)
                                Else
                                    oValue = 0
                                End If
                            End If

                        ' "/" and "\" are both treated as Decimal division; "\" does no integer
                        ' division here.
                        Case "\", "/"
                            oNext = Token(expr, lpos)

                            If Not oValue Is Nothing Then
                                If Not oNext Is Nothing Then
                                    If IsNumeric(oValue) And IsNumeric(oNext) Then
                                        ' The divisor is compared with the text "0". A zero
                                        ' divisor gives 0 instead of raising an exception.
                                        If (oNext <> "0") Then
                                            oValue = CDec(oValue) / CDec(oNext)
                                        Else
                                            oValue = 0
                                        End If
                                    Else
                                        ' Non-numeric operands abort the whole evaluation. The
                                        ' message is left for the caller in sMsgBox.
                                        bAborted = True
                                        sMsgBox = "Invalid division: one or both arguments are not numeric"
                                    End If
                                Else
                                    oValue = 0
                                End If
                            Else
                                oValue = 0
                            End If

                        Case "^"
                            oNext = Token(expr, lpos)

                            If Not oValue Is Nothing Then
                                If Not oNext Is Nothing Then
                                    If IsNumeric(oValue) And IsNumeric(oNext) Then
                                        oValue = CDec(oValue) ^ CDec(oNext)
                                    Else
                                        bAborted = True
                                        sMsgBox = "Invalid operation: one or both arguments are not numeric"
                                    End If
                                Else
                                    oValue = 0
                                End If
                            Else
                                oValue = 0
                            End If

                        ' The late-bound equality result (True/False) replaces the current term.
                        ' If the comparison throws, the term becomes an empty string.
                        Case "=", "=="

                            Try
                                oValue = oValue = Token(expr, lpos)
                            Catch
                                oValue = ""
                            End Try

                        Case ">"
                            oNext = Token(expr, lpos)

                            ' Ordering is tried first as numbers, then as dates, then as a
                            ' late-bound comparison. Any exception in the last step gives False.
                            ' The same three-step rule is used for "<", ">=" and "<=".
                            If IsNumeric(oValue) AndAlso IsNumeric(oNext) Then
                                oValue = CDec(oValue) > CDec(oNext)
                            ElseIf IsDate(oValue) AndAlso IsDate(oNext) Then
                                oValue = CDate(oValue) > CDate(oNext)
                            Else
                                Try
                                    oValue = (oValue > oNext)
                                Catch
                                    oValue = False
                                End Try
                            End If

                        Case "<"
                            oNext = Token(expr, lpos)

                            If IsNumeric(oValue) AndAlso IsNumeric(oNext) Then
                                oValue = CDec(oValue) < CDec(oNext)
                            ElseIf IsDate(oValue) AndAlso IsDate(oNext) Then
                                oValue = CDate(oValue) < CDate(oNext)
                            Else
                                Try
                                    oValue = (oValue < oNext)
                                Catch
                                    oValue = False
                                End Try
                            End If

                        Case ">=", "=>"
                            oNext = Token(expr, lpos)

                            If IsNumeric(oValue) AndAlso IsNumeric(oNext) Then
                                oValue = CDec(oValue) >= CDec(oNext)
                            ElseIf IsDate(oValue) AndAlso IsDate(oNext) Then
                                oValue = CDate(oValue) >= CDate(oNext)
                            Else
                                Try
                                    oValue = (oValue >= oNext)
                                Catch
                                    oValue = False

                                End Try
                            End If

                        Case "<=", "=<"
                            oNext = Token(expr, lpos)

                            If IsNumeric(oValue) AndAlso IsNumeric(oNext) Then
                                oValue = CDec(oValue) <= CDec(oNext)

                            ElseIf IsDate(oValue) AndAlso IsDate(oNext) Then
                                oValue = CDate(oValue) <= CDate(oNext)

                            Else
                                Try
                                    oValue = (oValue <= oNext)
                                Catch
                                    oValue = False
                                End Try
                            End If

                        Case "<>"
                            ' Unlike "=", this comparison has no Try, so an exception here goes up
                            ' to the caller.
                            oValue = Not (oValue = Token(expr, lpos))

                        Case "not"
                            ' "not" ignores the previous term and replaces it with the negation of
                            ' the next operand converted with CBool.
                            oValue = Not CBool(Token(expr, lpos))

                        Case "and"
                            oValue = CBool(oValue) And CBool(Token(expr, lpos))

                        Case "or"
                            oValue = CBool(oValue) Or CBool(Token(expr, lpos))

                        Case "xor"
                            oValue = CBool(oValue) Xor CBool(Token(expr, lpos))

                        Case "eqv"
                            oValue = CBool(oValue) = CBool(Token(expr, lpos))

                        Case "imp"
                            ' Implication: Not applies to the left operand only, so the result is
                            ' False only when the left is True and the right is False.
                            oValue = Not CBool(oValue) Or CBool(Token(expr, lpos))

                    End Select

                    ' On abort, Eval returns whatever lTotal holds so far, without the failing
                    ' term.
                    If bAborted Then Return lTotal

            End Select
        End While

        If lcnt = 1000 Then
            Eval = "#ERR"
        Else

            ' Once "&" has appeared anywhere, including in a nested call, the result is plain
            ' concatenation of lTotal and the last term.
            If bAmpersand Then 'This would mean the string contains &
                Eval = lTotal & oValue
                Return Eval
            Else
                Try
                    If Not bFormatFunction Then

                        ' Both parts numeric: the sum is rounded to 8 decimal places. A single
                        ' term with no "+" or "-" leaves lTotal as Nothing, which is not numeric,
                        ' so it is returned through the branch below without rounding.
                        If IsNumeric(lTotal) And IsNumeric(oValue) Then
                            Eval = Math.Round(CDec(lTotal) + CDec(oValue), 8)
                            Return Eval
                        Else
                            If lTotal Is Nothing AndAlso oValue Is Nothing Then
                                Eval = ""
                            Else
                                Eval = lTotal + oValue
                            End If

                            Return Eval
                        End If

                    Else
                        ' In format mode the parts are joined with late-bound "+", so formatted
                        ' text such as "0012" is kept and not converted back to a number.
                        Eval = lTotal + oValue
                        Return Eval
                    End If

                Catch ex As Exception
                    Eval = lTotal & oValue
                    Return Eval
                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads one operand starting at pos. pos is ByRef and shared with Eval, so on return it points
    ''' at the delimiter that stopped the scan, or just past a closing ")" or quote. The result is
    ''' always text, even after the numeric or date conversion at the end.
    ''' </summary>
    Private Function Token(ByVal expr As Object, ByRef pos As Object) As String
        Dim iDepth As Integer, iStart As Integer, sChar As String
        Dim sFunctionName As String, sArguments As String, sString As String

        While Not pos > Len(expr)

            sChar = Mid(expr, pos, 1) ' Get token.

            Select Case sChar

                ' Delimiters end the operand without being consumed, so Eval's scan sees the
                ' operator. "(" and quote characters are not delimiters, which lets a name run
                ' straight into its argument list.
                Case "&", "+", "-", "/", "\", "*", "^", " ", "<", ">", "="

                    Exit While

                Case "(" 'search for another paramters

                    ' Depth counting finds the ")" that matches this "(" and ignores nested pairs.
                    ' pos ends one past it, and sArguments is the text between the outer
                    ' parentheses. For "abs(-2)" that is "-2".
                    iDepth = 1
                    pos += 1
                    iStart = pos

                    While Not (iDepth = 0 Or pos > Len(expr))

                        sChar = Mid(expr, pos, 1)

                        Select Case sChar
                            Case "("
                                iDepth += 1
                            Case ")"
                                iDepth -= 1
                        End Select

                        pos += 1
                    End While

                    sArguments = Mid(expr, iStart, ((pos - iStart) - 1))

                    ' The characters collected before "(" form the function name. An empty name
                    ' makes the parentheses a plain group.
                    sFunctionName = Trim(LCase(Token))

                    Try
                        ' Only in the Pro version are function calls computed. In other versions,
                        ' names found in FUNC_OBJ abort, and any other name is returned as its own
                        ' text.
                        If Module1.Version = Module1.VersionType.Pro Then
                            Select Case sFunctionName

                                Case "abs"
                                    ' Most single-argument functions evaluate their whole argument
                                    ' text with Eval and apply the matching VB or Math routine to
                                    ' the result.
                                    Token = Math.Abs(CDbl(Eval(sArguments, False)))

                                Case "sign"
                                    Token = Math.Sign(CDbl(Eval(sArguments, False)))

                                Case "sqrt"
                                    Token = Math.Sqrt(Eval(sArguments, False))

                                Case "int"
                                    Token = Int(Eval(sArguments, False))

                                Case "day"
                                    Token = Microsoft.VisualBasic.DateAndTime.Day(Eval(sArguments, False))

                                Case "month"
                                    Token = Microsoft.VisualBasic.DateAndTime.Month(Eval(sArguments, False))

                                Case "monthname"
                                    Token = MonthName(Microsoft.VisualBasic.DateAndTime.Month(Eval(sArguments, False)))

                                Case "year"
                                    Token = Microsoft.VisualBasic.DateAndTime.Year(Eval(sArguments, False))

                                Case "weekday"
                                    Token = Microsoft.VisualBasic.DateAndTime.Weekday(Eval(sArguments, False))

                                Case "weekdayname"
                                    Token = WeekdayName(Microsoft.VisualBasic.DateAndTime.Weekday(Eval(sArguments, False)))

                                Case "hour"
                                    Token = Microsoft.VisualBasic.DateAndTime.Hour(Eval(sArguments, False))

                                Case "minute"
                                    Token = Microsoft.VisualBasic.DateAndTime.Minute(Eval(sArguments, False))

                                Case "second"
                                    Token = Microsoft.VisualBasic.DateAndTime.Second(Eval(sArguments, False))

                                Case "date"
                                    ' "date", "time" and "now" ignore any argument text and use
                                    ' the current clock, formatted as short date or short time, or
                                    ' converted to text for "now".
                                    Token = Format$(Now, "short date")

                                Case "time"
                                    Token = Format$(Now, "Short time")

                                Case "now"
                                    Token = Now

                                Case "len"
                                    Token = Len(Eval(sArguments, False))

                                Case "trim"
                                    Token = Trim(Eval(sArguments, False))

                                Case "ltrim"
                                    Token = LTrim(Eval(sArguments, False))

                                Case "rtrim"
                                    Token = RTrim(Eval(sArguments, False))

                                Case "ucase"
                                    Token = UCase(Eval(sArguments, False))

                                Case "lcase"
                                    Token = LCase(Eval(sArguments, False))

                                Case "fcase"
                                    Token = FCase(Eval(sArguments, False))

                                Case "val"
                                    Token = Val(Eval(sArguments, False))

                                Case "chr"
                                    Token = Chr(CInt(Eval(sArguments, False)))

                                Case "asc"
                                    Token = Asc(Eval(sArguments, False))

                                Case "space"
                                    Token = Space(CInt(Eval(sArguments, False)))

                                Case "fv"
                                    ' The two numbers are the highest argument index that will be
                                    ' filled and the smallest highest index the user must give.
                                    ' For example, "fv" needs at least 3 arguments and is padded
                                    ' to 5.
                                    Token = Financial_Function(sFunctionName, sArguments, 4, 2)

                                Case "ipmt"
                                    Token = Financial_Function(sFunctionName, sArguments, 5, 3)

                                Case "nper"
                                    Token = Financial_Function(sFunctionName, sArguments, 4, 2)

                                Case "pmt"
                                    Token = Financial_Function(sFunctionName, sArguments, 4, 2)

                                Case "pv"
                                    Token = Financial_Function(sFunctionName, sArguments, 4, 2)

                                Case "rate"
                                    Token = Financial_Function(sFunctionName, sArguments, 5, 2)

                                ' "if" and the aggregate functions get the raw argument text,
                                ' because they split it on ";" themselves.
                                Case "if"
                                    Token = If_Function(sArguments)

                                Case "min"
                                    Token = Minimum(sArguments)

                                Case "minc"
                                    Token = MinimumC(sArguments)

                                Case "max"
                                    Token = Maximum(sArguments)

                                Case "maxc"
                                    Token = MaximumC(sArguments)

                                Case "count"
                                    Token = Count_Val(sArguments, 1)

                                Case "countc"
                                    Token = Count_Val(sArguments, 0)

                                Case "countblank"
                                    Token = Count_Val(sArguments, 2)

                                Case "countif"
                                    Token = CountIf(sArguments)

                                Case "avg"
                                    Token = Average(sArguments)

                                Case "large"
                                    Token = GetXthValue(sArguments, True)

                                Case "small"
                                    Token = GetXthValue(sArguments, False)

                                Case "sin"
                                    Token = Math.Sin(Eval(sArguments, False))

                                Case "cos"
                                    Token = Math.Cos(Eval(sArguments, False))

                                Case "tan"
                                    Token = Math.Tan(Eval(sArguments, False))

                                Case "exp"
                                    Token = Math.Exp(Eval(sArguments, False))

                                Case "log"
                                    Token = Math.Log(Eval(sArguments, False))

                                Case "atan"
                                    Token = Math.Atan(Eval(sArguments, False))

                                Case "mod"
                                    Token = Mod_Function(sArguments)

                                Case "round"
                                    Token = RoundIT(sArguments)

                                Case "right"
                                    Token = Function_Right(sArguments)

                                Case "left"
                                    Token = Function_Left(sArguments)

                                Case "mid"
                                    Token = Function_Mid(sArguments)

                                Case "format"
                                    Token = Function_Format(sArguments)

                                Case "string"
                                    ' "string" turns on format mode before evaluating its
                                    ' argument. Numeric or date-like results then stay as text.
                                    ' The flag stays on until Eval is called with Reset=True.
                                    bFormatFunction = True
                                    Token = Eval(sArguments, False)

                                Case "replace"
                                    Token = Function_Replace(sArguments)

                                Case "replaceword"
                                    Token = Function_ReplaceWord(sArguments)

                                Case "datediff"
                                    Token = Function_DateDiff(sArguments)

                                Case "datepart"
                                    Token = Function_DatePart(sArguments)

                                Case "dateadd"
                                    Token = Function_DateAdd(sArguments)

                                Case "age"
                                    Token = Function_Age(sArguments)

                                Case "run"
                                    ' "run" has no value of its own. It starts the file named by
                                    ' the evaluated argument and sets bFunctionWithoutResult.
                                    ProcessIt(Eval(sArguments, False))
                                    bFunctionWithoutResult = True

                                Case Else
                                    ' An empty or unknown name evaluates the bracketed text as a
                                    ' sub-expression. For "(2+3)*4" this gives 5, and then Eval
                                    ' multiplies to get 20.
                                    Token = Eval(sArguments, False)
                            End Select
                        Else
                            ' The search finds the name anywhere inside the space-padded list,
                            ' matched case-insensitively.
                            If InStr(FUNC_OBJ, sFunctionName, CompareMethod.Text) > 0 Then
                                MessageBox.Show("Some of the calculations to be performed require the Pro version of TriggerCalc!", Module1.cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                bAborted = True
                                Exit Function
                            End If
                        End If

                    Catch ex As Exception
                        ' Any exception from a function, such as a bad conversion or an index out
                        ' of range, becomes the abort message.
                        sMsgBox = ex.Message
                        bAborted = True
                    End Try

                    ' After an abort, Token returns what it holds at that moment, and Eval stops
                    ' at its own bAborted check.
                    If bAborted Then Exit Function
                    Exit While

                Case """"

                    ' Reads a quoted literal. Two quote marks in a row stand for one literal
                    ' quote, so "say ""hi""" becomes say "hi". Without a closing quote the scan
                    ' ends at the end of expr.
                    iDepth = 1
                    pos += 1
                    iStart = pos

                    While Not (iDepth = 0 Or pos > Len(expr))

                        sChar = Mid(expr, pos, 1)
                        pos += 1

                        If sChar = """" Then

                            If Mid(expr, pos, 1) = """" Then
                                sString += """"
                                pos += 1

                            Else
                                Exit While

                            End If

                        Else
                            sString += sChar

                        End If

                    End While

                    Token = sString
                    Exit While

                Case Else
                    Token = Token & sChar
                    pos += 1
            End Select
        End While

        ' Unless "&" or format mode is active, numeric text is passed through CDec and date text
        ' through CDate. Token is a String, so each value is converted back to text, which
        ' normalises it: "007" becomes "7".
        If bAmpersand = False Then
            If IsNumeric(Token) AndAlso Not bFormatFunction Then
                Token = CDec(Token)
            ElseIf IsDate(Token) AndAlso Not IsNumeric(Token) AndAlso Not bFormatFunction Then
                Token = CDate(Token)
            End If
        End If

        Return Token

    End Function

    ''' <summary>
    ''' Three arguments are required. Each is evaluated first, and then every occurrence of the
    ''' second is replaced by the third in the first.
    ''' </summary>
    Private Function Function_Replace(ByVal Value As String) As String

        Dim sParams() As String = Split_It(Value)

        If sParams.GetUpperBound(0) <> 2 Then
            sMsgBox = "Invalid number of arguments in the Replace function."
            bAborted = True
            Exit Function
        End If

        sParams(0) = Eval(sParams(0), False)
        sParams(1) = Eval(sParams(1), False)
        sParams(2) = Eval(sParams(2), False)

        Return Replace(sParams(0), sParams(1), sParams(2))

    End Function

    Private Function Function_ReplaceWord(ByVal Value As String) As String

        Dim sParams() As String = Split_It(Value)

        If sParams.GetUpperBound(0) <> 2 Then
            sMsgBox = "Invalid number of arguments in the ReplaceWord function."
            bAborted = True
            Exit Function
        End If

        sParams(0) = Eval(sParams(0), False)
        sParams(1) = Eval(sParams(1), False)
        sParams(2) = Eval(sParams(2), False)

        ' Words are split on single spaces, and only exact whole-word matches are swapped. "a cat
        ' cat" with "cat" to "dog" becomes "a dog dog". Join puts the words back together with
        ' single spaces.
        Dim words() As String = sParams(0).Split(" ")

        Dim i As Integer

        For i = 0 To words.GetUpperBound(0)
            If words(i) = sParams(1) Then
                words(i) = sParams(2)
            End If
        Next

        Return Join(words)

    End Function

    ''' <summary>
    ''' Requires exactly two numeric arguments and applies Mod on Doubles, so 7 and 3 give 1 and 7.5
    ''' and 2 give 1.5. Wrong input sets the abort flag and returns Nothing.
    ''' </summary>
    Private Function Mod_Function(ByVal value As String) As String

        Dim sParams() As String = Split_It(value)

        If sParams.GetUpperBound(0) <> 1 Then
            sMsgBox = "Invalid number of arguments in the Mod function."
            bAborted = True
            Exit Function
        End If

        sParams(0) = Eval(sParams(0), False)
        sParams(1) = Eval(sParams(1), False)

        If IsNumeric(sParams(0)) AndAlso IsNumeric(sParams(1)) Then

            Mod_Function = CDbl(sParams(0)) Mod CDbl(sParams(1))

        Else
            sMsgBox = "The arguments of the Mod need to be numeric!"
            bAborted = True
        End If

    End Function

    ''' <summary>
    ''' Splits function arguments on ";". A separator written as "\;" is first swapped for a
    ''' placeholder, so it survives the split and is restored as a plain ";" inside its argument.
    ''' For example "a;b\;c" gives "a" and "b;c".
    ''' </summary>
    Private Function Split_It(ByVal Value As String) As String()
        Dim sParams() As String
        Dim i As Integer

        Value = Value.Replace("\;", "^^éé")

        If Value.IndexOf(";") > -1 Then

            ' The split does not look at parentheses or quotes, so every unescaped ";" in the text
            ' starts a new argument.
            sParams = Value.Split(";")

            For i = 0 To sParams.GetUpperBound(0)
                sParams(i) = sParams(i).Replace("^^éé", ";")
            Next

        Else
            Value = Value.Replace("^^éé", ";")
            ' A single argument whose separators all lie inside its own parentheses stays whole.
            Dim sBefore As String = Value.Substring(0, Math.Max(Value.IndexOf(";"), 0))
            ' The restored semicolons have lost their backslashes. If the text before the first
            ' one has as many "(" as ")", the string goes through Split_It again and is now split
            ' on those semicolons. Otherwise, and whenever there is no semicolon, a one-element
            ' array is returned.
            If Value.IndexOf(";") = -1 OrElse sBefore.Split("("c).Length <> sBefore.Split(")"c).Length Then Return New String() {Value}
            Return Split_It(Value)

        End If

        Return sParams

    End Function

    ''' <summary>
    ''' Capitalises the first character of each space-separated word and lowercases the rest: "hELLO
    ''' wORLD" becomes "Hello World".
    ''' </summary>
    Private Function FCase(ByVal Value As String)
        Dim i As Integer
        Dim c() As String = Value.Split(" ")

        For i = 0 To c.GetUpperBound(0)
            c(i) = CStr(Left(c(i), 1)).ToUpper & CStr(Mid(c(i), 2)).ToLower
        Next

        Return Join(c, " ")

    End Function

    ''' <summary>
    ''' The value is evaluated, but the pattern has its quotes stripped and is used as written.
    ''' Setting format mode keeps the result as text: with pattern "0000", 12 stays "0012" instead
    ''' of being turned back into 12. A value that is neither numeric nor a date returns Nothing
    ''' without aborting.
    ''' </summary>
    Private Function Function_Format(ByVal Value As String)

        Dim sParams() As String = Split_It(Value)

        If sParams.GetUpperBound(0) <> 1 Then
            sMsgBox = "Invalid number of arguments in the Format function."
            bAborted = True
            Exit Function
        End If

        sParams(0) = Eval(sParams(0), False)
        sParams(1) = sParams(1).Replace("""", "")

        bFormatFunction = True

        If IsNumeric(sParams(0)) Then

            Return Format(CDec(sParams(0)), sParams(1))

        ElseIf IsDate(sParams(0)) Then
            Return Format(CDate(sParams(0)), sParams(1))

        Else
            Exit Function

        End If

    End Function

    ''' <summary>
    ''' Needs at least interval, count and date. Every argument is evaluated, and any after the
    ''' third is ignored.
    ''' </summary>
    Private Function Function_DateAdd(ByVal sValue As String)

        Dim iCount As Integer
        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) < 2 Then
            sMsgBox = "Invalid number of arguments in the DateAdd Function."
            bAborted = True
            Exit Function
        End If

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        ' The interval is accepted when its text occurs inside the pipe-separated list, compared
        ' without regard to case.
        If InStr(1, "|yyyy|q|m|y|d|w|ww|h|n|s|", sParams(0), CompareMethod.Text) = 0 Then
            sMsgBox = "The 1st argument of the DateAdd function is invalid!"
            bAborted = True
            Exit Function
        End If

        If Not IsNumeric(sParams(1)) Then
            sMsgBox = "The 2nd argument of the DateAdd function is not numeric!"
            bAborted = True
            Exit Function
        End If

        If Not IsDate(sParams(2)) Then
            sMsgBox = "The 3rd argument of the DateAdd function is not a date!"
            bAborted = True
            Exit Function
        End If

        Return DateAdd(sParams(0), CDec(sParams(1)), CDate(sParams(2)))

    End Function

    ''' <summary>
    ''' Checks the date before the interval. Missing optional arguments default to 1, which is
    ''' FirstDayOfWeek.Sunday and FirstWeekOfYear.Jan1.
    ''' </summary>
    Private Function Function_DatePart(ByVal sValue As String)

        Dim iCount As Integer
        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) < 1 Then
            sMsgBox = "Invalid number of arguments in the DatePart Function."
            bAborted = True
            Exit Function
        End If

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        If Not IsDate(sParams(1)) Then
            sMsgBox = "The 2nd argument of the DatePart function is not a date!"
            bAborted = True
            Exit Function
        End If

        If InStr(1, "|yyyy|q|m|y|d|w|ww|h|n|s|", sParams(0), CompareMethod.Text) = 0 Then
            sMsgBox = "The 1st argument of the DatePart function is not a valid interval!"
            bAborted = True
            Exit Function
        End If

        If UBound(sParams) > 1 Then
            If Not IsNumeric(sParams(2)) Then
                sMsgBox = "The 3rd argument of the DatePart function is not numeric!"
                bAborted = True
                Exit Function
            End If

            ' Only the upper bounds of the two option values are checked here.
            If CDbl(sParams(2)) > 7 Then
                sMsgBox = "The 3rd argument of the DatePart function should be between 1 and 7!"
                bAborted = True
                Exit Function
            End If

        Else
            ReDim Preserve sParams(2)
            sParams(2) = 1
        End If

        If UBound(sParams) > 2 Then
            If Not IsNumeric(sParams(3)) Then
                sMsgBox = "The 4th argument of the DatePart function is invalid!"
                bAborted = True
                Exit Function
            End If

            If CDbl(sParams(3)) > 3 Then
                sMsgBox = "The 4th argument of the DatePart function should be either 1,2 or 3!"
                bAborted = True
                Exit Function
            End If

        Else
            ReDim Preserve sParams(3)
            sParams(3) = 1
        End If

        Return DatePart(sParams(0), CDate(sParams(1)), CType(CInt(sParams(2)), FirstDayOfWeek), CType(CInt(sParams(3)), FirstWeekOfYear))

    End Function

    ''' <summary>
    ''' Needs at least interval, start date and end date, with the same validation and defaults as
    ''' DatePart for the optional arguments.
    ''' </summary>
    Private Function Function_DateDiff(ByVal sValue As String)

        Dim iCount As Integer
        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) < 2 Then
            sMsgBox = "Invalid number of arguments in the DateDiff Function."
            bAborted = True
            Exit Function
        End If

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        If Not IsDate(sParams(1)) Then
            sMsgBox = "The 2nd argument of the DateDiff function is not a date!"
            bAborted = True
            Exit Function
        End If

        If Not IsDate(sParams(2)) Then
            sMsgBox = "The 3rd argument of the DateDiff function is not a date!"
            bAborted = True
            Exit Function
        End If

        If InStr(1, "|yyyy|q|m|y|d|w|ww|h|n|s|", sParams(0), CompareMethod.Text) = 0 Then
            sMsgBox = "The 1st argument of the DateDiff function is not a valid interval!"
            bAborted = True
            Exit Function
        End If

        If UBound(sParams) > 2 Then
            If Not IsNumeric(sParams(3)) Then
                sMsgBox = "The 4th argument of the DateDiff function is invalid!"
                bAborted = True
                Exit Function
            End If

            If CDbl(sParams(3)) > 7 Then
                sMsgBox = "The 4th argument of the DateDiff function should be between 1 and 7!"
                bAborted = True
                Exit Function
            End If

        Else
            ReDim Preserve sParams(3)
            sParams(3) = 1
        End If

        If UBound(sParams) > 3 Then
            If Not IsNumeric(sParams(4)) Then
                sMsgBox = "The 5th argument of the DateDiff function is invalid!"
                bAborted = True
                Exit Function
            End If

            If CDbl(sParams(4)) > 3 Then
                sMsgBox = "The 5th argument of the DateDiff function should be either 1,2 or 3!"
                bAborted = True
                Exit Function
            End If

        Else
            ReDim Preserve sParams(4)
            sParams(4) = 1

        End If

        ' DateDiff counts calendar boundaries crossed. The Select below reduces "yyyy" and "m"
        ' results so that only completed periods are counted.
        Function_DateDiff = DateDiff(sParams(0), CObj(sParams(1)), CObj(sParams(2)), CType(CInt(sParams(3)), FirstDayOfWeek), CType(CInt(sParams(4)), FirstWeekOfYear))

        ' The match is exact and case-sensitive, so only lowercase "yyyy" and "m" are adjusted.
        Select Case sParams(0)
            Case "yyyy"
                ' The end date is compared with the start date's month and day moved into the end
                ' year. From 31 December to 1 January of the next year, DateDiff gives 1, and the
                ' adjustment makes it 0.
                If CDate(sParams(2)) < DateSerial(Year(CDate(sParams(2))), Month(CDate(sParams(1))), Microsoft.VisualBasic.DateAndTime.Day(CDate(sParams(1)))) Then
                    Function_DateDiff -= 1
                End If

            Case "m"
                ' Months count only once the day of month is reached: from the 31st of one month
                ' to the 1st of the next gives 1, adjusted to 0.
                If Microsoft.VisualBasic.DateAndTime.Day(CDate(sParams(2))) < Microsoft.VisualBasic.DateAndTime.Day(CDate(sParams(1))) Then
                    Function_DateDiff -= 1
                End If

        End Select

    End Function

    ''' <summary>
    ''' Completed years between the evaluated date and today. The year difference drops by 1 while
    ''' this year's birthday is still ahead. Born on the 15th of June and checked on the 14th of
    ''' June, the result is one less than the year difference. An empty value returns Nothing
    ''' without aborting.
    ''' </summary>
    Private Function Function_Age(ByVal sValue As String)
        Dim dDate As Date

        sValue = Eval(sValue, False)
        If sValue <> "" Then

            If IsDate(sValue) Then
                dDate = CDate(sValue)

                If Microsoft.VisualBasic.DateAndTime.Month(Now) < Microsoft.VisualBasic.DateAndTime.Month(dDate) OrElse (Microsoft.VisualBasic.DateAndTime.Month(Now) = Microsoft.VisualBasic.DateAndTime.Month(dDate) AndAlso Microsoft.VisualBasic.DateAndTime.Day(Now) < Microsoft.VisualBasic.DateAndTime.Day(dDate)) Then
                    Function_Age = Microsoft.VisualBasic.DateAndTime.Year(Now) - Microsoft.VisualBasic.DateAndTime.Year(dDate) - 1
                Else
                    Function_Age = Microsoft.VisualBasic.DateAndTime.Year(Now) - Microsoft.VisualBasic.DateAndTime.Year(dDate)
                End If

            Else
                sMsgBox = "The argument of the Age function is not a date!"
                bAborted = True
                Exit Function
            End If
        End If

    End Function


    ''' <summary>
    ''' Two or three arguments: text, 1-based start, and an optional length. Empty text, or a start
    ''' past its end, gives "".
    ''' </summary>
    Private Function Function_Mid(ByVal sValue As String)

        Dim iCount As Integer

        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) <> 1 And UBound(sParams) <> 2 Then
            sMsgBox = "Invalid number of arguments in the Mid Function."
            bAborted = True
            Exit Function
        End If

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        If Not IsNumeric(sParams(1)) Then
            sMsgBox = "The 2nd argument of the Mid function is not numeric!"
            bAborted = True
            Exit Function
        End If

        If UBound(sParams) = 2 Then
            If Not IsNumeric(sParams(2)) Then
                sMsgBox = "The 3rd argument of the Mid function is not numeric!"
                bAborted = True
                Exit Function
            End If
        End If

        If sParams(0) <> "" Then
            If UBound(sParams) = 2 Then

                If CInt(sParams(1)) > Len(sParams(0)) Then
                    Function_Mid = ""
                Else
                    ' When the requested length runs past the end, the remainder from start is
                    ' taken instead. Mid("abcdef";5;3) gives "ef".
                    If CInt(sParams(1)) + CInt(sParams(2)) <= Len(sParams(0)) Then
                        Function_Mid = Mid(sParams(0), CInt(sParams(1)), CInt(sParams(2)))
                    Else
                        Function_Mid = Mid(sParams(0), CInt(sParams(1)))
                    End If
                End If

            Else
                If CInt(sParams(1)) > Len(sParams(0)) Then
                    Function_Mid = ""
                Else
                    Function_Mid = Mid(sParams(0), CInt(sParams(1)))
                End If
            End If
        Else
            Function_Mid = ""
        End If

    End Function

    ''' <summary>
    ''' A count at or above the text length returns the whole text. An empty first argument gives
    ''' "".
    ''' </summary>
    Private Function Function_Right(ByVal sValue As String)

        Dim iCount As Integer

        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) <> 1 Then
            sMsgBox = "Invalid number of arguments in the Right Function."
            bAborted = True
            Exit Function
        End If

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        If Not IsNumeric(sParams(1)) Then
            sMsgBox = "The 2nd argument of the Right function is not numeric!"
            bAborted = True
            Exit Function
        End If

        If sParams(0) <> "" Then
            If CInt(sParams(1)) >= Len(sParams(0)) Then
                Function_Right = sParams(0)
            Else
                Function_Right = Right(sParams(0), CInt(sParams(1)))
            End If
        Else
            Function_Right = ""
        End If

    End Function


    ''' <summary>
    ''' Same rules as Function_Right, but characters are taken from the start of the text.
    ''' </summary>
    Private Function Function_Left(ByVal sValue As String)

        Dim iCount As Integer

        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) <> 1 Then
            sMsgBox = "Invalid number of arguments in the Left Function."
            bAborted = True
            Exit Function
        End If

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        If Not IsNumeric(sParams(1)) Then
            sMsgBox = "The 2nd argument of the Left function is not numeric!"
            bAborted = True
            Exit Function
        End If

        If sParams(0) <> "" Then
            If CInt(sParams(1)) >= Len(sParams(0)) Then
                Function_Left = sParams(0)
            Else
                Function_Left = Left(sParams(0), CInt(sParams(1)))
            End If
        Else
            Function_Left = ""
        End If


    End Function

    ''' <summary>
    ''' The first argument is a position k, used as written without evaluation, and must be zero or
    ''' positive. The other arguments are evaluated, converted to Decimal and sorted ascending.
    ''' Large returns the k-th highest and Small the k-th lowest. Large(2;5;1;9) sorts to 1,5,9 and
    ''' picks index 3-2=1, which is 5.
    ''' </summary>
    Private Function GetXthValue(ByVal sValue As String, ByVal Upper As Boolean) As String
        Dim iCount As Integer

        Dim sParams() As String = Split_It(sValue)

        If Not IsNumeric(sParams(0)) Then
            sMsgBox = "Invalid position specified: " & sParams(0)
            bAborted = True
            Exit Function
        End If

        If Math.Abs(CDbl(sParams(0))) <> CDbl(sParams(0)) Then
            sMsgBox = "Invalid position specified: " & sParams(0)
            bAborted = True
            Exit Function
        End If

        Dim dValues(UBound(sParams) - 1) As Decimal
        For iCount = 1 To UBound(sParams)
            dValues(iCount - 1) = CDec(Eval(sParams(iCount), False))
        Next

        Array.Sort(dValues)

        If Upper Then
            ' A position outside 1 to the count of values throws an out-of-range exception, which
            ' Token's Catch turns into an abort.
            GetXthValue = dValues(dValues.Length - CInt(sParams(0)))
        Else
            GetXthValue = dValues(CInt(sParams(0)) - 1)
        End If


    End Function


    ''' <summary>
    ''' Averages the numeric arguments only; others are skipped. With no numeric argument the
    ''' divisor stays 0, and the Decimal division throws, which Token reports as an abort.
    ''' </summary>
    Private Function Average(ByVal sValue As String) As String
        Dim iCount As Integer
        Dim dTotal As Decimal
        Dim iDivisor As Integer


        Dim sParams() As String = Split_It(sValue)

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        For iCount = 0 To UBound(sParams)
            If IsNumeric(sParams(iCount)) Then
                iDivisor += 1
                dTotal += CDec(sParams(iCount))
            End If
        Next

        Return CStr(dTotal / iDivisor)

    End Function

    ''' <summary>
    ''' The first argument is a condition fragment, evaluated once, such as the quoted string
    ''' "&gt;3". It is appended to each evaluated value and the result is evaluated as a Boolean.
    ''' CountIf("&gt;3";5;2) tests "5&gt;3" and "2&gt;3" and returns 1.
    ''' </summary>
    Private Function CountIf(ByVal sValue As String) As String
        Dim iCount As Integer
        Dim iFound As Integer

        Dim sParams() As String = Split_It(sValue)

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        For iCount = 1 To UBound(sParams)
            If CBool(Eval(sParams(iCount) & sParams(0), False)) Then
                iFound += 1
            End If

        Next

        Return CStr(iFound)

    End Function

    ''' <summary>
    ''' iType 0 counts non-empty results, 1 counts numeric ones, and 2 counts empty ones, after
    ''' every argument is evaluated.
    ''' </summary>
    Private Function Count_Val(ByVal sValue As String, ByVal iType As Integer) As String
        Dim iCount As Integer
        Dim iFound As Integer

        Dim sParams() As String = Split_It(sValue)

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        Select Case iType
            Case 0
                'CountC
                For iCount = 0 To UBound(sParams)
                    If sParams(iCount) <> "" Then
                        iFound += 1

                    End If

                Next

            Case 1
                'Count
                For iCount = 0 To UBound(sParams)
                    If IsNumeric(sParams(iCount)) Then
                        iFound += 1
                    End If

                Next

            Case 2
                'CountBlank
                For iCount = 0 To UBound(sParams)
                    If sParams(iCount) = "" Then
                        iFound += 1
                    End If

                Next

        End Select

        Return CStr(iFound)

    End Function


    Private Function Maximum(ByVal sValue As String) As String
        Dim iCount As Integer

        ' The odd constant marks "no numeric value seen yet". If no argument is numeric, that
        ' constant is returned as text.
        Dim dHighest As Decimal = -98347874.234234D

        Dim sParams() As String = Split_It(sValue)

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        For iCount = 0 To UBound(sParams)

            If IsNumeric(sParams(iCount)) Then
                If dHighest <> -98347874.234234D Then
                    If CDec(sParams(iCount)) > dHighest Then
                        dHighest = CDec(sParams(iCount))
                    End If
                Else
                    dHighest = CDec(sParams(iCount))
                End If
            End If
        Next

        Return CStr(dHighest)

    End Function

    ''' <summary>
    ''' Compares as numbers when both sides are numeric and as strings otherwise. The result starts
    ''' as Nothing, which equals "" here, so the first argument is taken as is, and any later value
    ''' replaces an empty result.
    ''' </summary>
    Private Function MaximumC(ByVal sValue As String) As String
        Dim iCount As Integer

        Dim sParams() As String = Split_It(sValue)

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        For iCount = 0 To UBound(sParams)
            If MaximumC <> "" Then
                If IsNumeric(sParams(iCount)) AndAlso IsNumeric(MaximumC) Then
                    If CDec(sParams(iCount)) > CDec(MaximumC) Then
                        MaximumC = sParams(iCount)
                    End If

                Else

                    If sParams(iCount) > MaximumC Then
                        MaximumC = sParams(iCount)
                    End If
                End If
            Else
                MaximumC = sParams(iCount)

            End If

        Next

        Return MaximumC

    End Function


    Private Function Minimum(ByVal sValue As String) As String
        Dim iCount As Integer
        ' Uses the same "nothing seen yet" constant as Maximum, and returns it as text when no
        ' argument is numeric.
        Dim dLowest As Decimal = -98347874.234234D

        Dim sParams() As String = Split_It(sValue)

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        For iCount = 0 To UBound(sParams)
            If IsNumeric(sParams(iCount)) Then
                If dLowest <> -98347874.234234D Then
                    If CDec(sParams(iCount)) < dLowest Then
                        dLowest = CDec(sParams(iCount))
                    End If
                Else
                    dLowest = CDec(sParams(iCount))
                End If
            End If

        Next

        Return CStr(dLowest)

    End Function

    ''' <summary>
    ''' Mirror of MaximumC, but keeps the lower value under the same numeric-or-string comparison.
    ''' </summary>
    Private Function MinimumC(ByVal sValue As String) As String
        Dim iCount As Integer

        Dim sParams() As String = Split_It(sValue)

        For iCount = 0 To UBound(sParams)
            sParams(iCount) = Eval(sParams(iCount), False)
        Next

        For iCount = 0 To UBound(sParams)
            If MinimumC <> "" Then
                If IsNumeric(sParams(iCount)) AndAlso IsNumeric(MinimumC) Then
                    If CDec(sParams(iCount)) < CDec(MinimumC) Then
                        MinimumC = sParams(iCount)
                    End If

                Else

                    If sParams(iCount) < MinimumC Then
                        MinimumC = sParams(iCount)
                    End If
                End If
            Else
                MinimumC = sParams(iCount)


            End If

        Next

        Return MinimumC

    End Function

    ''' <summary>
    ''' Rounds by formatting with a pattern of "0." followed by one zero per requested decimal, so
    ''' 3.14159 with 2 gives "3.14". The second argument is evaluated only after the first proves
    ''' numeric.
    ''' </summary>
    Private Function RoundIT(ByVal sValue As String) As String
        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) <> 1 Then
            sMsgBox = "The Round function requires 2 arguments."
            bAborted = True
            Exit Function
        End If

        sParams(0) = Eval(sParams(0), False)

        If Not IsNumeric(sParams(0)) Then
            sMsgBox = "The first argument of the Round function needs to be numeric."
            bAborted = True
            Exit Function
        Else
            sParams(1) = Eval(sParams(1), False)

            If Not IsNumeric(sParams(1)) Then
                sMsgBox = "The second argument of the Round function needs to be numeric."
                bAborted = True
                Exit Function
            Else
                Return Format(CDec(sParams(0)), "0." & StrDup(CInt(sParams(1)), "0"))
            End If
        End If
    End Function

    ''' <summary>
    ''' Missing or empty then/else arguments are replaced with sCurrentTargetFieldValue. The chosen
    ''' branch is then run through Eval, so that value is treated as an expression. Only the branch
    ''' the condition picks is evaluated.
    ''' </summary>
    Private Function If_Function(ByVal sValue As String) As String
        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) < 1 Then
            sMsgBox = "The if function requires at least 2 arguments."
            bAborted = True
            Exit Function
        End If

        If UBound(sParams) < 2 Then
            ReDim Preserve sParams(2)
            sParams(2) = sCurrentTargetFieldValue
        End If

        If sParams(1) = "" Then
            sParams(1) = sCurrentTargetFieldValue
        End If

        If sParams(2) = "" Then
            sParams(2) = sCurrentTargetFieldValue
        End If

        Try
            If CBool(Eval(sParams(0), False)) Then
                If_Function = Eval(sParams(1), False)
            Else
                If sParams(2) <> "" Then
                    If_Function = Eval(sParams(2), False)
                End If
            End If

        Catch ex As Exception
            sMsgBox = sParams(0) & " is an invalid condition for the If function."
            bAborted = True
            Exit Function
        End Try
        Return If_Function
    End Function

    ''' <summary>
    ''' iMinArg is the smallest highest index the user must give, and iArgCount is the highest index
    ''' filled. Missing slots come from ReDim Preserve as Nothing, which equals "", so they become
    ''' 0, except the sixth argument of "rate", which defaults to 0.1 in the local decimal notation.
    ''' For "pmt" with rate, periods and present value, the future value and due flag are set to 0.
    ''' </summary>
    Private Function Financial_Function(ByVal sFn As String, ByVal sValue As String, ByVal iArgCount As Integer, ByVal iMinArg As Integer) As String
        Dim iCount As Integer

        Dim sParams() As String = Split_It(sValue)

        If UBound(sParams) < iMinArg Then
            sMsgBox = "The " & sFn & " function requires at least " & iMinArg + 1 & " arguments."
            bAborted = True
            Exit Function
        End If

        If UBound(sParams) < iArgCount Then
            ReDim Preserve sParams(iArgCount)
        End If

        For iCount = 0 To UBound(sParams)
            If sParams(iCount) <> "" Then
                sParams(iCount) = Eval(sParams(iCount), False)
            Else
                If iCount = 5 And sFn = "rate" Then
                    sParams(iCount) = "0" & sDecimal & "1"
                Else
                    sParams(iCount) = 0
                End If
            End If
        Next

        ' Every argument, defaults included, must be numeric. The message names the first argument
        ' that is not, counting from 1.
        For iCount = 0 To UBound(sParams)
            If Not IsNumeric(sParams(iCount)) Then
                bAborted = True
                sMsgBox = "all arguments of the " & sFn & " function need to be numeric." & ControlChars.Cr & _
                          "Argument #" & iCount + 1 & " is not."
                Exit Function
            End If
        Next

        Select Case sFn
            Case "pv"
                Financial_Function = fPV(sParams)
            Case "fv"
                Financial_Function = fFV(sParams)
            Case "ipmt"
                Financial_Function = fIPMT(sParams)
            Case "nper"
                Financial_Function = fNPER(sParams)
            Case "pmt"
                Financial_Function = fPMT(sParams)
            Case "rate"
                Financial_Function = fRATE(sParams)
        End Select

        ' The result is formatted with two decimals, so -1234.5678 becomes "-1234.57".
        Financial_Function = Roundup(Financial_Function, 2)

    End Function

    ''' <summary>
    ''' The fixed positions map straight onto the Financial routine's parameters. The last one is
    ''' converted with CInt into the due-date setting.
    ''' </summary>
    Private Function fPV(ByVal sValue) As String
        fPV = Microsoft.VisualBasic.Financial.PV(CDbl(sValue(0)), CDbl(sValue(1)), CDbl(sValue(2)), CDbl(sValue(3)), CInt(sValue(4)))
    End Function

    Private Function fFV(ByVal sValue) As String
        fFV = Microsoft.VisualBasic.Financial.FV(CDbl(sValue(0)), CDbl(sValue(1)), CDbl(sValue(2)), CDbl(sValue(3)), CInt(sValue(4)))
    End Function

    Private Function fIPMT(ByVal sValue) As String
        fIPMT = Microsoft.VisualBasic.Financial.IPmt(CDbl(sValue(0)), CDbl(sValue(1)), CDbl(sValue(2)), CDbl(sValue(3)), CDbl(sValue(4)), CInt(sValue(5)))
    End Function

    Private Function fNPER(ByVal sValue) As String
        fNPER = Microsoft.VisualBasic.Financial.NPer(CDbl(sValue(0)), CDbl(sValue(1)), CDbl(sValue(2)), CDbl(sValue(3)), CInt(sValue(4)))
    End Function

    Private Function fPMT(ByVal sValue) As String
        fPMT = Microsoft.VisualBasic.Financial.Pmt(CDbl(sValue(0)), CDbl(sValue(1)), CDbl(sValue(2)), CDbl(sValue(3)), CInt(sValue(4)))
    End Function

    Private Function fRATE(ByVal sValue) As String
        fRATE = Microsoft.VisualBasic.Financial.Rate(CDbl(sValue(0)), CDbl(sValue(1)), CDbl(sValue(2)), CDbl(sValue(3)), CInt(sValue(4)), CDbl(sValue(5)))
    End Function

    Private Function Roundup(ByVal sVal As String, ByVal iDecimal As Integer)
        Return Format$(CDbl(sVal), "0." & StrDup(iDecimal, "0"))

    End Function

    ''' <summary>
    ''' Opens the evaluated path with the shell only if the file exists. A missing file or a Nothing
    ''' argument aborts. A failure to start the process only sets sMsgBox, and evaluation continues.
    ''' </summary>
    Private Sub ProcessIt(ByVal sVal As String)

        If Not sVal Is Nothing Then
            Dim f As FileInfo = New FileInfo(sVal)

            If (f.Exists) Then

                Try
                    Process.Start(f.FullName)
                Catch ex As Exception
                    sMsgBox = "Unable to run/open " & f.FullName
                    Exit Sub
                End Try

            Else
                bAborted = True
                sMsgBox = "The file specified as an argument of the Run function is invalid." & ControlChars.Cr & _
                        f.FullName
            End If

        Else
            bAborted = True
            sMsgBox = "No file specified in the Run function." & ControlChars.Cr & _
                    "Make sure you enclose the file path in-between brackets."
        End If

    End Sub

End Module
