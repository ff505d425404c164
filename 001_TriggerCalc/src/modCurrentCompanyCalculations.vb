' Evaluates a calculation stored in an ini file against the current company record and writes the
' result into one company target field. ProcessCurrentCompanyCalc reads the settings and the
' target's current value. It swaps each [Table.Field] token for that field's quoted value and
' passes the text through modParenthesis and modEval. It then hands the result to
' WriteCompanyData, which calls WriteDataToField to convert the text to the field's type. Values
' are read and written on the module-level cCurrentCompany record, and the current target value
' travels through the module-level sCurrentTargetFieldValue.
Option Strict On
Option Explicit On 

Imports Microsoft.Win32
Imports System.Text.RegularExpressions

Imports Act.Framework
Imports Act.Framework.Database
Imports Act.Framework.Companies
Imports Act.Framework.MutableEntities

Module modCurrentCompanyCalculations

    ''' <summary>
    ''' Runs one calculation trigger. Work stops early when the target descriptor cannot be found,
    ''' when the evaluator sets bAborted or bFunctionWithoutResult, or when the result is empty.
    ''' Evaluation happens only when the target is empty or Overwrite is anything other than Never,
    ''' so a Never trigger leaves a filled field untouched. Reads and writes go through
    ''' cCurrentCompany rather than the Company parameter.
    ''' </summary>
    Public Sub ProcessCurrentCompanyCalc(ByVal Company As Company, ByVal Target As Module1.Target, ByVal TriggerFile As FileInfoExt, ByVal iniCalc As IniReader)
        ' All four settings come from the [Calculation] section of the trigger's ini file. A
        ' missing TargetField or Calc reads as "".
        Dim TargetField As String = iniCalc.GetKeyValue("Calculation", "TargetField", "")
        Dim sCalc As String = iniCalc.GetKeyValue("Calculation", "Calc", "")
        ' Overwrite is stored as the enum's number. The String-to-enum conversion parses that
        ' number, so a non-numeric entry throws here before anything is read or written; a
        ' missing one means Never (0), as the wizard reads it.
        Dim Overwrite As Module1.Overwrite = CType(iniCalc.GetKeyValue("Calculation", "Overwrite", "0"), Module1.Overwrite)
        Dim AppendChar As String = iniCalc.GetKeyValue("Calculation", "Append", "")

        ' Each trace block swallows its own exceptions, so a failing trace file never interrupts
        ' the calculation.
        If bTracingOn Then
            Try
                swTraceFile.WriteLine("TargetField: " & TargetField)
                swTraceFile.WriteLine("Calculation: " & sCalc)
                swTraceFile.WriteLine("Overwrite: " & CStr(Overwrite))
                swTraceFile.WriteLine("Append: " & AppendChar)
                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If

        'Get info about target field
        Dim Field As CompanyFieldDescriptor
        ' GetCompanyFieldDescriptor resolves the stored name into a descriptor. If it throws, the
        ' user is told and nothing is evaluated or written.
        Try
            Field = ACTAPP.ActFramework.Companies.GetCompanyFieldDescriptor(TargetField)
        Catch ex As Exception
            MessageBox.Show("Unable to get field description for company target field!" & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        If bTracingOn Then
            Try
                swTraceFile.WriteLine("TargetField:" & Field.TableName & "." & Field.ColumnName)
                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If

        'Get current value of target field
        Try
            ' sCurrentTargetFieldValue is module-level, not local. The Append branch of
            ' WriteCompanyData reads it directly, so it must be set before writing. If this read
            ' fails, it is emptied, not left from an earlier run.
            sCurrentTargetFieldValue = GetFieldValue(Field)
        Catch ex As Exception
            MessageBox.Show("Unable to retrieve current value of field " & TargetField & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            sCurrentTargetFieldValue = Nothing
        End Try
        If bTracingOn Then
            Try
                swTraceFile.WriteLine("CurrentValue: " & sCurrentTargetFieldValue)
                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If
        'If data in target field can be overwritten
        If sCurrentTargetFieldValue = "" Or Not Overwrite = Module1.Overwrite.Never Then
            'First, remove comments from calculation
            sCalc = Trim(modRemoveComments.RemoveComments(sCalc))

            'Check for fields in calc
            Dim m As Match
            ' Matches a bracketed "word.word" pair, such as [Company.City]. \w excludes spaces and
            ' punctuation, so a token whose table or field name contains them is left in the
            ' calculation untouched. Both parts may be empty, so "[.]" also matches.
            Dim r As Regex = New Regex("\[{1}\w*\.\w*\]{1}")
            Dim mc As MatchCollection = r.Matches(sCalc)
            For Each m In mc
                ' Each token becomes a quoted literal, so the evaluator sees field values as
                ' strings. String.Replace swaps every copy at once, so when a field is used twice
                ' the later replace finds nothing left to change. An unknown field shows a message
                ' and becomes "". Example: [Company.City] & "x" becomes "Paris" & "x" when City
                ' holds Paris. Quotes in the value are doubled, so it stays one literal.
                sCalc = sCalc.Replace(m.Value, """" & Replace(GetFieldValue(m.Value.Replace("[", "").Replace("]", "")), """", """""") & """")
            Next
            If bTracingOn Then
                Try
                    swTraceFile.WriteLine("Real Calc:" & sCalc)
                    swTraceFile.Flush()
                Catch ex As Exception
                End Try
            End If
            ' Tokens are substituted before TreatParenthesis and Eval run, so both of those see
            ' only literals and never field references.
            sCalc = modParenthesis.TreatParenthesis(sCalc)
            Dim Result As String = modEval.Eval(sCalc, True)
            If bTracingOn Then
                Try
                    swTraceFile.WriteLine("Result :" & Result)
                    swTraceFile.Flush()
                Catch ex As Exception
                End Try
            End If
            ' bAborted and bFunctionWithoutResult are module-level flags, checked right after
            ' Eval. Each is cleared before exiting, so the next trigger does not inherit it.
            ' sMsgBox supplies the reason shown for an abort.
            If bAborted Then
                MessageBox.Show("No data was written to the target field." & vbCr & vbCr & "Cause: " & sMsgBox, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                bAborted = False
                Exit Sub
            End If
            If bFunctionWithoutResult Then
                bFunctionWithoutResult = False
                Exit Sub
            End If
            ' sData is only assigned when a write is attempted. On an empty result it stays
            ' Nothing, so the trace prints "Written :" with nothing after it and the registry step
            ' is skipped.
            Dim sData As String
            ' For strings, VB's = Nothing is also true for "", so an empty result never reaches
            ' WriteCompanyData.
            If Not Result = Nothing Then
                sData = WriteCompanyData(Field, Overwrite, Result, sCurrentTargetFieldValue, AppendChar)
            End If
            If bTracingOn Then
                Try
                    swTraceFile.WriteLine("Written :" & sData)
                    swTraceFile.Flush()
                Catch ex As Exception
                End Try
            End If
            ' A failed or skipped write returns Nothing, which also compares equal to "" here, so
            ' only a real written value is recorded. The value is stored under
            ' HKCU\<cAppKey>\TempValues, named after the target field, using the shared Key
            ' variable.
            If Not sData = Nothing Then
                Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\TempValues")
                Key.SetValue(TargetField, sData)
                Key.Close()
                Try
                    ' The on-screen control for the field is updated only if it still shows the
                    ' pre-calculation value. A control the user has already changed is left alone.
                    ' Any failure here is ignored, since the database write has already happened.
                    Dim oFieldCombo As New clsLayoutComboBox(Field)
                    If oFieldCombo.Text = sCurrentTargetFieldValue AndAlso oFieldCombo.Text <> sData Then
                        oFieldCombo.Text = sData
                    End If
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies the Overwrite mode and returns the text now held by the field. It returns oldValue
    ''' when the field is kept, and Nothing when the write fails or the mode matches no case. CStr
    ''' turns WriteDataToField's typed return, such as a Decimal or Boolean, into text for the
    ''' caller.
    ''' </summary>
    Public Function WriteCompanyData(ByVal Field As CompanyFieldDescriptor, ByVal Overwrite As Module1.Overwrite, _
                                     ByVal NewValue As String, ByVal oldValue As String, ByVal AppendChar As String) As String
        Select Case Overwrite
            ' Never and Always both write directly. Never only reaches this point from
            ' ProcessCurrentCompanyCalc when the target was empty, so nothing gets overwritten.
            Case Module1.Overwrite.Never, Module1.Overwrite.Always
                'write data to field (overwrite current data if any)
                Try
                    WriteCompanyData = CStr(WriteDataToField(Field, NewValue))
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            ' An empty result keeps the field as it was. The old value is returned, so the caller
            ' still records and displays it.
            Case Module1.Overwrite.OnlyIfNotEmpty
                'write data if calc result is not " or vbnullstring (else keep current data)
                If Not NewValue = "" Then
                    'write data to field
                    Try
                        WriteCompanyData = CStr(WriteDataToField(Field, NewValue))
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    'keep current data
                    WriteCompanyData = oldValue
                End If
            ' Example: with the field holding "A", AppendChar "; " and result "B", the field
            ' becomes "A; B". The emptiness test reads the module-level sCurrentTargetFieldValue
            ' rather than oldValue, so the two must agree.
            Case Module1.Overwrite.Append
                'append data to current data and write it to field
                'write data if current data is vbnullstring or " and write data

                'Append : Les champs sont :
                '   - sCurrentTargetFieldValue : contient la valeur presente dans le champ cible avant le calcul
                '   - NewValue    : contient le resultat du calcul
                '   - AppendChar : contient le ou les caracteres a ajouter entre les deux resultats pour gerer la concatenation
                If Not sCurrentTargetFieldValue = "" Then
                    'Appending TO EXISTING data
                    Try
                        WriteCompanyData = CStr(WriteDataToField(Field, oldValue & AppendChar & NewValue))
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & oldValue & AppendChar & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    'Appending WHILE no previous data in field
                    Try
                        WriteCompanyData = CStr(WriteDataToField(Field, NewValue))
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
        End Select
    End Function

    ''' <summary>
    ''' Converts the result text to the target field's type and calls SetValue on cCurrentCompany.
    ''' Conversion failures and SetValue failures are reported by MessageBox and leave the return as
    ''' Nothing.
    ''' </summary>
    Private Function WriteDataToField(ByVal Field As CompanyFieldDescriptor, ByVal NewValue As String) As Object

        ' Types are matched by their FieldDataType. Returns the value as written,
        ' formatted for display, or Nothing when nothing was written. Types not listed fall
        ' through and write nothing.
        Select Case Field.ACTFieldType

            ' Dates are returned in the short date pattern "d". utDateTime below uses "g" and utTime
            ' uses "t", all in the current culture.
            Case FieldDataType.utDate, FieldDataType.utMoneyDate
                ' IsDate and CDate parse with the current culture, so the same text can succeed or
                ' fail depending on the user's regional settings.
                If IsDate(NewValue) Then
                    Dim dValue As Date = CDate(NewValue)
                    Try
                        Field.SetValue(cCurrentCompany, dValue)
                        WriteDataToField = dValue.ToString("d")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & dValue.ToString("d") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    ' An empty result clears the field. This SetValue call sits outside any Try,
                    ' so a failure here propagates to WriteCompanyData's handler.
                    If NewValue = "" Then
                        Field.SetValue(cCurrentCompany, "")
                        WriteDataToField = ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only date values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            ' Text, memo and edit fields take the result exactly as evaluated, with no length
            ' check or trimming.
            Case FieldDataType.utTextUnbound, FieldDataType.utTextFixed, FieldDataType.utMemoUnbound, FieldDataType.utMemoFixed, FieldDataType.utMemo2Unbound, FieldDataType.utMemo2Fixed, FieldDataType.utEditUnbound
                Try
                    Field.SetValue(cCurrentCompany, NewValue)
                    WriteDataToField = NewValue
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            ' IsNumeric and CDec follow the current culture's decimal and group separators.
            Case FieldDataType.utCurrency
                If IsNumeric(NewValue) Then
                    ' -1 marks "decimal places unknown". It survives only when GetDecimalAttribute
                    ' throws, because that exception is swallowed.
                    Dim nAttribute As Integer = -1
                    Try
                        nAttribute = GetDecimalAttribute(Field)
                    Catch ex As Exception
                    End Try
                    Dim dDecimalData As Decimal
                    If Not nAttribute = -1 Then
                        ' Rounds to the field's decimal places. With nAttribute = 2 the
                        ' pattern is "0.00" and 3.14159 is stored as 3.14. If the lookup
                        ' failed, nAttribute stays -1 and the value is stored unrounded.
                        dDecimalData = CDec(Format(CDec(NewValue), "0." & StrDup(nAttribute, "0")))
                    Else
                        dDecimalData = CDec(NewValue)
                    End If
                    Try
                        Field.SetValue(cCurrentCompany, dDecimalData)
                        WriteDataToField = dDecimalData
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentCompany, "")
                        WriteDataToField = ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (currency) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            ' Same flow as the date case, but the value is echoed back with the general short
            ' date-and-time pattern.
            Case FieldDataType.utDateTime
                If IsDate(NewValue) Then
                    Dim aData As Date = CDate(NewValue)
                    Try
                        Field.SetValue(cCurrentCompany, aData)
                        WriteDataToField = aData.ToString("g")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & aData.ToString("g") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentCompany, "")
                        WriteDataToField = ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only datetime values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            Case FieldDataType.utDecimal
                If IsNumeric(NewValue) Then
                    Dim nAttribute As Integer = -1
                    Try
                        nAttribute = GetDecimalAttribute(Field)
                    Catch ex As Exception
                    End Try
                    Dim dDecimalData As Decimal
                    If Not nAttribute = -1 Then
                        ' Same rounding as the currency case. With 1 decimal place the pattern is
                        ' "0.0", so 2.46 is stored as 2.5.
                        dDecimalData = CDec(Format(CDec(NewValue), "0." & StrDup(nAttribute, "0")))
                    Else
                        dDecimalData = CDec(NewValue)
                    End If
                    Try
                        Field.SetValue(cCurrentCompany, dDecimalData)
                        WriteDataToField = dDecimalData
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentCompany, "")
                        WriteDataToField = ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            Case FieldDataType.utInteger
                If IsNumeric(NewValue) Then
                    Dim dData As Decimal = CDec(NewValue)
                    ' Rounds through a "0" format string. That formatting rounds halves away from
                    ' zero, so 2.5 becomes 3 and -2.5 becomes -3. A value outside Integer range
                    ' makes CInt throw before the Try, and the exception reaches the caller.
                    Dim nData As Integer = CInt(dData.ToString("0"))
                    Try
                        Field.SetValue(cCurrentCompany, nData)
                        WriteDataToField = nData.ToString
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & nData.ToString & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentCompany, "")
                        WriteDataToField = ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            Case FieldDataType.utPhone
                ' Strips parentheses, hyphens and dots before the numeric test. Example:
                ' "555-123.4567" becomes "5551234567", and that stripped string is what gets
                ' stored and returned.
                Dim sData As String = NewValue.Replace("(", "").Replace(")", "").Replace("-", "").Replace(".", "")
                If IsNumeric(sData) Then
                    Try
                        Field.SetValue(cCurrentCompany, sData)
                        WriteDataToField = sData
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & sData & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    ' The emptiness test uses the original NewValue, but the rejection message
                    ' shows the stripped sData.
                    If NewValue = "" Then
                        Field.SetValue(cCurrentCompany, "")
                        WriteDataToField = ""
                    Else
                        MessageBox.Show("Unable to write the value '" & sData & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            ' Image fields are never written. The user is told, and the function returns Nothing.
            Case FieldDataType.utImageBlob
                MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only images.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)

            Case FieldDataType.utTime
                If IsDate(NewValue) Then
                    Dim dValue As Date = CDate(NewValue)
                    Try
                        Field.SetValue(cCurrentCompany, dValue)
                        WriteDataToField = dValue.ToString("t")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & dValue.ToString("t") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentCompany, "")
                        WriteDataToField = ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only time values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            Case FieldDataType.utBitBoolean
                Dim bValue As Boolean
                Try
                    ' CBool accepts "True" or "False" and numeric text, where zero is False and
                    ' any other number is True. Other text, including "", throws and ends the
                    ' function with Nothing.
                    bValue = CBool(NewValue)
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only Yes/No values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End Try
                Try
                    Field.SetValue(cCurrentCompany, bValue)
                    WriteDataToField = bValue
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

        End Select

    End Function

    ''' <summary>
    ''' Used for tokens taken from the calculation, as in "Company.City" from [Company.City]. When
    ''' the descriptor cannot be found, the user is told and the function returns Nothing. The token
    ''' is then replaced by an empty quoted literal.
    ''' </summary>
    Public Function GetFieldValue(ByVal FieldName As String) As String
        Dim Field As CompanyFieldDescriptor
        Try
            Field = ACTAPP.ActFramework.Companies.GetCompanyFieldDescriptor(FieldName)
        Catch ex As Exception
            MessageBox.Show("Unable to retrieve the descriptor for company field '" & FieldName & "'." & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
        Return GetFieldValue(Field)
    End Function

    ''' <summary>
    ''' Looks first in HKCU\&lt;cAppKey&gt;\FieldHandles for an entry named after the field.
    ''' CreateSubKey opens the key, or creates it if it does not exist yet.
    ''' </summary>
    Private Function GetFieldValue(ByVal Field As CompanyFieldDescriptor) As String
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\FieldHandles")
        Dim sData As String = CType(Key.GetValue(Field.Name), String)
        Key.Close()
        ' When there is no stored entry, or HandleExists(CInt(sData)) is false, the value comes
        ' from the company record itself. Otherwise a numeric entry is passed to GetValue as a
        ' handle. CInt runs before the IsNumeric check, so a non-numeric entry throws at this
        ' line.
        If sData Is Nothing OrElse Not HandleExists(CInt(sData)) Then
            Return CStr(Field.GetValue(cCurrentCompany))
        Else
            If IsNumeric(sData) Then
                Return GetValue(CInt(sData))
            End If
        End If
    End Function

End Module
