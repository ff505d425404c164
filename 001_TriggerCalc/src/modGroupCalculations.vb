' Runs one calculation trigger against a Group. It reads the target field, formula, overwrite mode
' and append separator from the trigger's ini settings, replaces bracketed field references in the
' formula with quoted current values, evaluates the formula and writes the result back to the
' target field. ProcessGroupCalc drives the run: GetFieldValue supplies field values,
' WriteGroupData applies the overwrite mode, and WriteDataToField converts the text result to the
' field's data type. Written values are also cached per user in the registry under TempValues, and
' GetFieldValue prefers that cache to the live field, so later calculations read what earlier ones
' wrote. Most failures are reported in message boxes and end the step without writing.
Imports System
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Imports Act.Framework
Imports Act.Framework.Groups
Imports Act.Framework.MutableEntities

Module modGroupCalculations

    ''' <summary>
    ''' Current value of the target field for the group being processed. ProcessGroupCalc sets it
    ''' and the Append branch of WriteGroupData reads it, so that branch depends on ProcessGroupCalc
    ''' having run first for the same group, and runs for different groups must not overlap.
    ''' </summary>
    Private sTargetFieldValue As String

    ''' <summary>
    ''' Reads the Calculation section, then works in a fixed order: resolve the target descriptor,
    ''' read its value, stop if the Never rule applies, fill in field references, evaluate, and
    ''' write. The evaluator reports through the globals bAborted, bFunctionWithoutResult and
    ''' sMsgBox, and this method resets those flags after reading them so the next run in a loop
    ''' starts clean.
    ''' </summary>
    Public Sub ProcessGroupCalc(ByVal Group As Group, ByVal Target As Target, ByVal TriggerFile As FileInfoExt, ByVal iniCalc As IniReader)
        '
        'Performs the calculations of the fields of Groups
        '
        Dim sTargetField As String, sCalc As String, Overwrite As Overwrite, sAppend As String
        Dim sNewValue As String

        sTargetField = iniCalc.GetKeyValue("Calculation", "TargetField", "")
        sCalc = iniCalc.GetKeyValue("Calculation", "Calc", "")
        ' The Overwrite key holds the numeric value of the Overwrite enum and defaults to 0 when
        ' missing. A non-numeric entry makes this conversion throw.
        Overwrite = CType(iniCalc.GetKeyValue("Calculation", "Overwrite", "0"), Overwrite)
        sAppend = iniCalc.GetKeyValue("Calculation", "Append", "")

        'Get a field descriptor for the target field
        Dim TargetFieldDescriptor As GroupFieldDescriptor
        Try
            TargetFieldDescriptor = ACTAPP.ActFramework.Groups.GetGroupFieldDescriptor(sTargetField)
        Catch ex As Exception
            MessageBox.Show("Unable to get field description for Group target field!" & vbCr _
            & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            ' Without a descriptor nothing can be read or written, so the whole calculation is
            ' skipped.
            Exit Sub
        End Try

        Try
            sTargetFieldValue = GetFieldValue(TargetFieldDescriptor, Group)
        Catch ex As Exception
            ' On failure the run continues with no value, not one of an earlier group.
            MessageBox.Show("Unable to retrieve current value of field " & sTargetField & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            sTargetFieldValue = Nothing
        End Try

        ' VB's = and <> treat Nothing as equal to an empty string, so a failed read counts as an
        ' empty field here and the Never mode still goes on to write.
        If (sTargetFieldValue <> "" And Overwrite = Module1.Overwrite.Never) Then
            Exit Sub
        End If

        sCalc = Trim(RemoveComments(sCalc))

        'replace the references of fields with their values
        Dim oRegex As New Regex("\[{1}\w*\.\w*\]{1}") 'This regex returns all field names specified in the calculation string
        Dim oMatches As MatchCollection
        Dim oMatch As Match
        oMatches = oRegex.Matches(sCalc)
        ' Each reference becomes a quoted string literal for Eval, with embedded quotes doubled: a
        ' value of Say "Hi" becomes "Say ""Hi""". String.Replace swaps every occurrence, so a
        ' reference used twice is filled on its first match, and the later match finds nothing
        ' left to replace.
        For Each oMatch In oMatches
            'replace the fields in the calc string with their current value
            sCalc = sCalc.Replace(oMatch.Value, """" & Replace(GetFieldValue(oMatch.Value.Replace("[", "").Replace("]", ""), Group), """", """""") & """")
        Next

        ' bFormatFunction is a global flag shared with the parser, and it is cleared before each
        ' evaluation so an earlier formula cannot leave it set.
        bFormatFunction = False
        sCalc = TreatParenthesis(sCalc)
        sNewValue = Eval(sCalc, True)
        ' An aborted parse leaves its reason in the global sMsgBox. bAborted is reset after the
        ' message so the next trigger starts unaborted.
        If (bAborted) Then
            MessageBox.Show("No data was written to the target field." & vbCr & vbCr & "Cause: " & sMsgBox, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            bAborted = False
            Exit Sub
        ElseIf (bFunctionWithoutResult) Then
            'clear up the global variable bFunctionWithoutResult used in the parsing to avoid conflicts during an execution in a loop
            bFunctionWithoutResult = False
            Exit Sub
        End If

        Dim sValueToWrite As String, sFieldName As String
        ' A Nothing result from Eval means nothing is written and nothing is cached.
        If sNewValue Is Nothing = False Then
            sValueToWrite = WriteGroupData(Group, TargetFieldDescriptor, Overwrite, sNewValue, sTargetFieldValue, sAppend)
            sFieldName = sTargetField
            ' WriteGroupData returns Nothing when it catches a write error or the mode matches no
            ' case, and then the registry cache is left untouched.
            If Not sValueToWrite Is Nothing Then
                ' The written value is cached under the target field name from the ini file, in
                ' HKEY_CURRENT_USER, and the key is created if needed. GetFieldValue reads the
                ' same key.
                Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\TempValues")
                Key.SetValue(sFieldName, sValueToWrite)
                Key.Close()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Applies the Overwrite mode and returns the text that ended up in the field, or the old value
    ''' when OnlyIfNotEmpty leaves the field alone. It returns Nothing when a write throws or the
    ''' mode matches no case. Exceptions that escape WriteDataToField's own handlers, such as failed
    ''' conversions, are caught here.
    ''' </summary>
    Public Function WriteGroupData(ByVal Group As Group, ByVal Field As GroupFieldDescriptor, ByVal Overwrite As Overwrite, ByVal NewValue As String, _
    ByVal oldValue As String, ByVal AppendChar As String) As String
        '
        'Do the real writing of value into the Group
        '
        Select Case Overwrite
            ' When called from ProcessGroupCalc, Never reaches this point only if the target was
            ' empty, because ProcessGroupCalc exits earlier otherwise. Both modes therefore simply
            ' write the new value.
            Case Module1.Overwrite.Never, Module1.Overwrite.Always 'never overwrite, or always overwrite
                Try
                    WriteGroupData = CStr(WriteDataToField(Field, NewValue, Group))
                Catch e As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End Try

            Case Module1.Overwrite.OnlyIfNotEmpty 'Overwrite only if the new value is not empty
                If NewValue <> "" Then
                    Try
                        WriteGroupData = CStr(WriteDataToField(Field, NewValue, Group))
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                Else
                    ' Returning the old value keeps the registry cache in step with the field,
                    ' which still holds that value.
                    WriteGroupData = oldValue
                End If

            Case Module1.Overwrite.Append 'append to the previous content of the Target Field
                ' Tests the module field sTargetFieldValue rather than oldValue, and the two are
                ' the same when the caller is ProcessGroupCalc. Example: old value A, AppendChar ;
                ' and new value B give A;B.
                If sTargetFieldValue <> "" Then
                    Try
                        WriteGroupData = CStr(WriteDataToField(Field, oldValue & AppendChar & NewValue, Group))
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & oldValue & AppendChar & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                Else 'Appending to an empty Target Field would be the same as 'No Overwrite'
                    Try
                        WriteGroupData = CStr(WriteDataToField(Field, NewValue, Group))
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                End If

        End Select
    End Function

    ''' <summary>
    ''' Converts the text result to the field's data type, writes it, and returns the value in the
    ''' form it was written: short date, general date-time or short time text, the Decimal, Integer
    ''' text, or the Boolean. It returns Nothing when the value does not fit the type, when a write
    ''' throws inside a local handler, or when the type is not handled.
    ''' </summary>
    Private Function WriteDataToField(ByVal Field As GroupFieldDescriptor, ByVal NewValue As String, ByVal Group As Group) As Object
        '
        'Writes the value into the field
        'virtual fields of type string are of the type LeftString, RightString, etc.)
        '
        Dim dtNewDateValue As DateTime
        Dim lNewIntValue As Integer
        Dim cNewDecValue As Decimal
        Dim lNumDecimals As Integer

        Select Case Field.ACTFieldType
            Case Database.FieldDataType.utDate, Database.FieldDataType.utMoneyDate 'date fields
                ' IsDate and CDate parse with the current culture. An empty string clears the
                ' field instead of being rejected.
                If IsDate(NewValue) Then
                    dtNewDateValue = CDate(NewValue)
                    Try
                        Field.SetValue(Group, dtNewDateValue)
                        WriteDataToField = dtNewDateValue.ToString("d")
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & dtNewDateValue.ToString("d") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                ElseIf NewValue = "" Then
                    ' This SetValue has no local handler, as in the other empty-value branches, so
                    ' an exception here reaches the Catch in WriteGroupData.
                    Field.SetValue(Group, "")
                    WriteDataToField = ""
                Else
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only date values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

            Case Database.FieldDataType.utTextUnbound, Database.FieldDataType.utTextFixed, Database.FieldDataType.utMemoUnbound, Database.FieldDataType.utMemoFixed, Database.FieldDataType.utMemo2Unbound, Database.FieldDataType.utMemo2Fixed, Database.FieldDataType.utEditUnbound 'string fields
                Try
                    Field.SetValue(Group, NewValue)
                    WriteDataToField = NewValue
                Catch e As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End Try

            Case Database.FieldDataType.utCurrency 'currency
                If IsNumeric(NewValue) Then
                    ' -1 stays in place when GetDecimalAttribute throws, and the value is then
                    ' written without rounding.
                    lNumDecimals = -1
                    Try
                        lNumDecimals = GetDecimalAttribute(Field)
                    Catch e As Exception
                        'nothing, because in this case the DecimalAttribute is not set for the field
                    End Try
                    If (lNumDecimals) <> -1 Then
                        ' The value is rounded to the field's decimal count and parsed back. With
                        ' 2 decimals the pattern is "0.00" and 3.14159 becomes
                        ' 3.14.
                        cNewDecValue = CType(Format(CDec(NewValue), "0." & StrDup(lNumDecimals, "0")), Decimal)
                    Else 'we do not want to force a specific format for the values to write
                        cNewDecValue = CType(NewValue, Decimal)
                    End If

                    Try
                        Field.SetValue(Group, cNewDecValue)
                        WriteDataToField = cNewDecValue
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                ElseIf NewValue = "" Then
                    Field.SetValue(Group, "")
                    WriteDataToField = ""
                Else
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (currency) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

            Case Database.FieldDataType.utDateTime 'datetime
                If IsDate(NewValue) Then
                    dtNewDateValue = CDate(NewValue)
                    Try
                        Field.SetValue(Group, dtNewDateValue)
                        WriteDataToField = dtNewDateValue.ToString("g")
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & dtNewDateValue.ToString("g") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                ElseIf NewValue = "" Then
                    Field.SetValue(Group, "")
                    WriteDataToField = ""
                Else
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only datetime values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

            Case Database.FieldDataType.utDecimal 'decimal
                ' Unlike the currency branch there is no empty-string case: an empty result is not
                ' numeric and is rejected with a message.
                If IsNumeric(NewValue) Then
                    lNumDecimals = -1
                    Try
                        lNumDecimals = GetDecimalAttribute(Field)
                    Catch e As Exception
                        'nothing, because in this case the DecimalAttribute is not set for the field
                    End Try
                    If lNumDecimals <> -1 Then
                        cNewDecValue = CType(Format(CDec(NewValue), "0." & StrDup(lNumDecimals, "0")), Decimal)
                    Else 'we do not want to force a specific format for the values to write
                        cNewDecValue = CType(NewValue, Decimal)
                    End If

                    Try
                        Field.SetValue(Group, cNewDecValue)
                        WriteDataToField = cNewDecValue
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                Else
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

            Case Database.FieldDataType.utInteger 'Integer
                If IsNumeric(NewValue) Then
                    cNewDecValue = CType(NewValue, Decimal) 'NewValue may contain a decimal value or an integer
                    ' Rounds to a whole number by way of text, so 3.6 becomes 4. A value outside
                    ' the Integer range makes this conversion throw outside the local Try, and
                    ' WriteGroupData reports it.
                    lNewIntValue = CType(cNewDecValue.ToString("0"), Integer)
                    Try
                        Field.SetValue(Group, lNewIntValue)
                        WriteDataToField = lNewIntValue.ToString
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & lNewIntValue.ToString & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                ElseIf NewValue = "" Then
                    Field.SetValue(Group, "")
                    WriteDataToField = ""
                Else
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

            Case Database.FieldDataType.utPhone 'phone
                Dim sPhoneNumber As String
                ' Only brackets, dashes and dots are stripped, so 555-123-4567 is stored as
                ' 5551234567. Spaces stay, and the result must still pass IsNumeric.
                sPhoneNumber = NewValue.Replace("(", "").Replace(")", "").Replace("-", "").Replace(".", "")
                If IsNumeric(sPhoneNumber) Then
                    Try
                        Field.SetValue(Group, sPhoneNumber)
                        WriteDataToField = sPhoneNumber
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & sPhoneNumber & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                ElseIf NewValue = "" Then
                    Field.SetValue(Group, "")
                    WriteDataToField = ""
                Else
                    MessageBox.Show("Unable to write the value '" & sPhoneNumber & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

            Case Database.FieldDataType.utImageBlob 'image
                ' Image fields are never written, and the method returns Nothing for them.
                MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only images.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)

            Case Database.FieldDataType.utTime 'time
                If IsDate(NewValue) Then
                    Dim dtmNewValue As Date
                    dtmNewValue = CDate(NewValue)
                    Try
                        Field.SetValue(Group, dtmNewValue)
                        WriteDataToField = dtmNewValue.ToString("t")
                    Catch e As Exception
                        MessageBox.Show("Unable to write the value '" & dtmNewValue.ToString("t") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End Try
                ElseIf NewValue = "" Then
                    Field.SetValue(Group, "")
                    WriteDataToField = ""
                Else
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only time values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

            Case Database.FieldDataType.utBitBoolean 'boolean
                Dim lNewBoolValue As Boolean
                Try 'to be sure NewValue is a valid boolean value
                    ' CBool accepts True/False text and numbers, where zero is False and any other
                    ' number is True. Anything else, including an empty string, throws, and the
                    ' field is left unchanged.
                    lNewBoolValue = CBool(NewValue)
                Catch e As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only Yes/No values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Exit Function
                End Try
                Try
                    Field.SetValue(Group, lNewBoolValue)
                    ' Returned as a Boolean, which CStr in WriteGroupData turns into True or False
                    ' text.
                    WriteDataToField = lNewBoolValue
                Catch e As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End Try

            Case Else
                ' Unhandled field types are skipped silently, with no message and no write.
                Exit Function
        End Select
    End Function

    ''' <summary>
    ''' Looks up the descriptor for a TABLE.FIELD name and passes it to the overload that takes a
    ''' descriptor. If the lookup fails, it shows a message and returns Nothing.
    ''' </summary>
    Public Function GetFieldValue(ByVal FieldName As String, ByVal Group As Group) As String
        '
        'FieldName has the format TABLE.FIELD
        'The function returns the current value of a given field
        '
        Dim FieldDescriptor As GroupFieldDescriptor

        Try
            FieldDescriptor = ACTAPP.ActFramework.Groups.GetGroupFieldDescriptor(FieldName)
        Catch e As Exception
            MessageBox.Show("Unable to retrieve the descriptor for Group field '" & FieldName & "'." & vbCr _
            & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Function
        End Try

        GetFieldValue = GetFieldValue(FieldDescriptor, Group)
    End Function

    Private Function GetFieldValue(ByVal Field As GroupFieldDescriptor, ByVal Group As Group) As String
        ' CreateSubKey opens the TempValues key and creates it on first use, so the read below
        ' never meets a missing key.
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\TempValues")
        ' cNotStored is a sentinel default that tells a missing registry entry apart from a stored
        ' empty string. A cached value replaces the live field value, so later formulas see what
        ' earlier ones wrote.
        GetFieldValue = CStr(Key.GetValue(Field.Name, cNotStored))
        Key.Close()
        If (GetFieldValue = cNotStored) Then
            ' CStr turns the field's typed value into text, so numbers, dates and Booleans reach
            ' the formula in their string form.
            GetFieldValue = CStr(Field.GetValue(Group))
        End If
    End Function

End Module
