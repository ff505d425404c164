Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Act.UI.PickList
Imports Act.UI.Designer
Imports Act.Framework
Imports Act.Framework.Contacts

''' <summary>
''' Runs one calculation trigger against the current contact and keeps each result under TempValues
''' in the registry, so later triggers read the new value.
''' </summary>
Module modCurrentContactCalculations

#Region " Submenu for actions "

    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    '''     Perform a calculation on the current contact (based on specified ini file).
    ''' </summary>
    ''' ----------------------------------------------------------------------------------
    Public Sub ProcessCurrentContactCalc(ByVal Contact As Act.Framework.Contacts.Contact, _
                                         ByVal Target As Target, _
                                         ByVal TriggerFile As FileInfoExt, _
                                         ByVal iniCalc As IniReader)

        Dim sTargetField As String = iniCalc.GetKeyValue("Calculation", "TargetField", "")
        Dim sCalc As String = iniCalc.GetKeyValue("Calculation", "Calc", "")
        ' A missing Overwrite entry means Never (0), as the wizard reads it. A non-numeric one
        ' makes CInt throw here, before any field is read, and the exception leaves this Sub.
        Dim iOverwrite As Overwrite = CType(CInt(iniCalc.GetKeyValue("Calculation", "Overwrite", "0")), Overwrite)
        Dim sAppend As String = iniCalc.GetKeyValue("Calculation", "Append", "")

        ' Validate field name and get field descriptor
        Dim oField As ContactFieldDescriptor
        Try
            ' An unknown target field stops the whole trigger before the calculation runs.
            oField = ACTAPP.ActFramework.Contacts.GetContactFieldDescriptor(sTargetField)
        Catch ex As Exception
            MessageBox.Show("Unable to get field description for contact target field!" & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Try
            ' sCurrentTargetFieldValue is module-level, and WriteContactData reads it in the
            ' Append case. If this read fails, the calculation still goes ahead with no value.
            sCurrentTargetFieldValue = GetFieldValue(oField)
        Catch ex As Exception
            MessageBox.Show("Unable to retrieve current value of field " & sTargetField & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            sCurrentTargetFieldValue = Nothing
        End Try

        ' Only run calc if value isn't empty and overwrite settings = never,
        ' or overwrite is allowed regardless of the current values of the field.
        If sCurrentTargetFieldValue = "" Or iOverwrite <> Overwrite.Never Then

            ' Remove comments: lines that start with # or  
            sCalc = Trim(RemoveComments(sCalc))

            ' Extract possible field substitutes and replace by value
            Dim oRegEx As New Regex("\[{1}\w*\.\w*\]{1}")
            Dim matches As MatchCollection = oRegEx.Matches(sCalc)
            Dim mMatch As Match

            For Each mMatch In matches
                ' Each [Table.Field] token becomes its value in double quotes, so Eval sees a
                ' string literal, e.g. [Contact.City] becomes "Amsterdam". Replace swaps every
                ' occurrence, so a repeated token is already gone when its later match comes
                ' round. Quotes in the value are doubled, so it stays one literal.
                sCalc = sCalc.Replace(mMatch.Value, _
                                      """" & Replace(GetFieldValue(mMatch.Value.Replace("[", "").Replace("]", "")), """", """""") & """")
            Next

            If bTracingOn Then
                ' Errors while tracing are ignored, so tracing never stops a calculation.
                Try
                    swTraceFile.WriteLine(iniCalc.GetLocation())
                    swTraceFile.WriteLine("Calculation before parentheses: " & sCalc)
                    swTraceFile.Flush()
                Catch ex As Exception

                End Try
            End If

            ' Treat parentheses  
            sCalc = TreatParenthesis(sCalc)

            If bTracingOn Then
                Try
                    swTraceFile.WriteLine("Calculation after parentheses: " & sCalc)
                    swTraceFile.Flush()
                Catch ex As Exception

                End Try
            End If

            ' Eval what is left is a series of functions and concatenation of results 
            Dim sResult As String = Eval(sCalc, True)

            If bTracingOn Then
                Try
                    swTraceFile.WriteLine("Result: " & sResult)
                    swTraceFile.Flush()
                Catch ex As Exception

                End Try
            End If

            ' Write value or display error message
            If bAborted Then
                MessageBox.Show("No data was written to the target field." & _
                                vbCr & vbCr & _
                                "Cause: " & sMsgBox, _
                                cAppName, _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Warning)
                ' bAborted, sMsgBox and bFunctionWithoutResult are module-level flags; each flag
                ' is reset after it is read, or the next trigger would report the same outcome.
                bAborted = False
            ElseIf bFunctionWithoutResult = True Then
                bFunctionWithoutResult = False
                Exit Sub
            Else
                ' Calc was run successfully
                Dim sNewValue As String
                ' bFunctionWithoutResult = flag to indicate successs 
                ' on main menu actions that do not return a value
                ' (see modFunctions)
                ' Otherwise, Result.Length should be zero
                If sResult Is Nothing Then
                    sNewValue = Nothing
                Else
                    sNewValue = WriteContactData(oField, iOverwrite, sResult, sCurrentTargetFieldValue, sAppend)

                    If bTracingOn Then
                        Try
                            swTraceFile.WriteLine("NewValue: " & sNewValue)
                            swTraceFile.Flush()
                        Catch ex As Exception

                        End Try
                    End If
                End If

                If sNewValue IsNot Nothing Then
                    ' Make sure all triggers using the same target field see the new value
                    ' that is being used to refresh triggers with an approach comparable
                    ' to the one being used when tokens are substituted.
                    Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\TempValues")
                    ' Stores the written value under the target field name in TempValues, which
                    ' GetFieldValue reads before the form or database. Later triggers that target
                    ' or read this field then see this result even though the form has not
                    ' refreshed yet.
                    Key.SetValue(sTargetField, sNewValue)
                    Key.Close()

                    Try
                        ' Check if the corresponding combo box is currently showing the old value
                        ' and set it to the new value as necessary.
                        Dim comboCurrent As New clsLayoutComboBox(oField)
                        ' Only a box that still shows the old value is changed. A box showing
                        ' anything else is left as it is. Any failure in this block is ignored,
                        ' because the value is already written and stored.
                        If comboCurrent.Text = sCurrentTargetFieldValue AndAlso comboCurrent.Text <> sNewValue Then
                            If bTracingOn Then
                                Try
                                    swTraceFile.WriteLine("Cbo Current: " & comboCurrent.Text)
                                    swTraceFile.Flush()
                                Catch ex As Exception

                                End Try
                            End If

                            comboCurrent.Text = sNewValue
                            If bTracingOn Then
                                Try
                                    swTraceFile.WriteLine("Cbo New: " & comboCurrent.Text)
                                    swTraceFile.Flush()
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                End If
            End If
        End If

    End Sub

#End Region

#Region " Private "

    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    '''     Write string to contact field (conform overwrite settings).
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' Returns new value on the field (or nothing if there is no new value).
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------
    Private Function WriteContactData(ByVal Field As ContactFieldDescriptor, _
                                      ByVal Overwrite As Overwrite, ByVal NewValue As String, ByVal oldValue As String, ByVal AppendChar As String) As String
        ' Every failed write shows a message and falls through, and so does an Overwrite value not
        ' listed here. The function then returns Nothing, and the caller skips the registry
        ' update.
        Select Case Overwrite
            Case Global.TriggerCalc.Overwrite.Never, Global.TriggerCalc.Overwrite.Always
                Try
                    Return WriteDataToField(Field, NewValue)
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            Case Global.TriggerCalc.Overwrite.OnlyIfNotEmpty
                If NewValue <> "" Then
                    Try
                        Return WriteDataToField(Field, NewValue)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)

                    End Try
                Else
                    ' An empty result leaves the field untouched and returns the old value, so the
                    ' caller still stores that old value in TempValues.
                    Return oldValue
                End If

            Case Global.TriggerCalc.Overwrite.Append
                ' Reads the module-level sCurrentTargetFieldValue, not oldValue; it must have been
                ' set before this call. With old value "A", AppendChar ";" and result "B", the
                ' field becomes "A;B".
                If sCurrentTargetFieldValue <> "" Then
                    Try
                        Return WriteDataToField(Field, oldValue & AppendChar & NewValue)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & oldValue & AppendChar & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    ' Oldvalue was empty, so only use NewValue
                    Try
                        Return WriteDataToField(Field, NewValue)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
        End Select

    End Function

    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    '''     Write string to contact field (conform field's data type).
    ''' </summary>
    ''' 
    ''' <remarks>
    ''' Returns new value on field (or nothing if there is no new value)
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------
    Private Function WriteDataToField(ByVal Field As ContactFieldDescriptor, ByVal NewValue As String) As String
        ' The returned string is what gets stored in TempValues, so it uses the field's display
        ' form: "d" for dates, "g" for date-times, "t" for times. A field type not listed here
        ' returns Nothing and nothing is written.
        Select Case Field.ACTFieldType
            Case Act.Framework.Database.FieldDataType.utDate, Act.Framework.Database.FieldDataType.utMoneyDate
                If IsDate(NewValue) Then
                    Dim dNewDateTime As Date = CDate(NewValue)
                    Try
                        Field.SetValue(cCurrentContact, dNewDateTime)

                        Return dNewDateTime.ToString("d")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & dNewDateTime.ToString("d") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        ' An empty result clears the field. This SetValue sits outside a Try, so
                        ' an exception goes up to the Try in WriteContactData.
                        Field.SetValue(cCurrentContact, "")

                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only date values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If


            Case Act.Framework.Database.FieldDataType.utTextUnbound, Act.Framework.Database.FieldDataType.utTextFixed, _
                 Act.Framework.Database.FieldDataType.utMemoUnbound, Act.Framework.Database.FieldDataType.utMemoFixed, _
                 Act.Framework.Database.FieldDataType.utMemo2Unbound, Act.Framework.Database.FieldDataType.utMemo2Fixed, _
                 Act.Framework.Database.FieldDataType.utEditUnbound
                Try
                    Field.SetValue(cCurrentContact, NewValue)

                    Return NewValue
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try


            Case Act.Framework.Database.FieldDataType.utCurrency
                If IsNumeric(NewValue) Then
                    Dim iAttribute As Integer = -1
                    Try
                        iAttribute = GetDecimalAttribute(Field)
                    Catch ex As Exception

                    End Try
                    Dim dNewValue As Decimal

                    If iAttribute <> -1 Then
                        ' Rounds to the field's number of decimal places by formatting and parsing
                        ' back. With two places the pattern is "0.00", and 12.346
                        ' becomes 12.35. If GetDecimalAttribute failed, iAttribute stays -1 and
                        ' the value is written unrounded.
                        dNewValue = CDec(Format(CDec(NewValue), "0." & StrDup(iAttribute, "0")))
                    Else
                        dNewValue = CDec(NewValue)
                    End If
                    Try
                        Field.SetValue(cCurrentContact, dNewValue)

                        Return CStr(dNewValue)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentContact, "")

                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only numeric (currency) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If


            Case Act.Framework.Database.FieldDataType.utDateTime
                If IsDate(NewValue) Then
                    Dim dNewDateTime As Date = CDate(NewValue)
                    Try
                        Field.SetValue(cCurrentContact, dNewDateTime)

                        Return dNewDateTime.ToString("g")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & dNewDateTime.ToString("g") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentContact, "")

                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only datetime values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If


            Case Act.Framework.Database.FieldDataType.utDecimal
                If IsNumeric(NewValue) Then
                    Dim iAttribute As Integer = -1
                    Try
                        iAttribute = GetDecimalAttribute(Field)
                    Catch ex As Exception

                    End Try
                    Dim dNewValue As Decimal

                    If iAttribute <> -1 Then
                        dNewValue = CDec(Format(CDec(NewValue), "0." & StrDup(iAttribute, "0")))
                    Else
                        dNewValue = CDec(NewValue)
                    End If
                    Try
                        Field.SetValue(cCurrentContact, dNewValue)

                        Return CStr(dNewValue)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentContact, "")

                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If


            Case Act.Framework.Database.FieldDataType.utInteger
                If IsNumeric(NewValue) Then
                    Dim dValue As Decimal = CDec(NewValue)
                    ' Rounds through ToString("0"), which rounds halves away from zero: 2.5
                    ' becomes 3, where CInt on the Decimal would give 2. A value outside the
                    ' Integer range throws here, outside the Try, and WriteContactData catches it.
                    Dim iNewValue As Integer = CInt(dValue.ToString("0"))
                    Try
                        Field.SetValue(cCurrentContact, iNewValue)

                        Return iNewValue.ToString
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & iNewValue.ToString & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentContact, "")

                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If


            Case Act.Framework.Database.FieldDataType.utPhone
                ' Strips ( ) - . before the numeric check and writes the stripped string, e.g.
                ' "555-123.4567" is written as "5551234567".
                Dim sNewValue As String = NewValue.Replace("(", "").Replace(")", "").Replace("-", "").Replace(".", "")
                If IsNumeric(sNewValue) Then
                    Try
                        Field.SetValue(cCurrentContact, sNewValue)

                        Return sNewValue
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & sNewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentContact, "")

                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & sNewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If


            Case Act.Framework.Database.FieldDataType.utImageBlob
                ' Image fields are always refused and Nothing is returned.
                MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                    "because this field accepts only images.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)


            Case Act.Framework.Database.FieldDataType.utTime
                If IsDate(NewValue) Then
                    Dim dNewTime As Date = CDate(NewValue)
                    Try
                        Field.SetValue(cCurrentContact, dNewTime)

                        Return dNewTime.ToString("t")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & dNewTime.ToString("t") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(cCurrentContact, "")

                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only time values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

            Case Act.Framework.Database.FieldDataType.utBitBoolean
                Dim bNewValue As Boolean
                Try
                    ' CBool accepts "True", "False" and numeric strings, so "Yes" fails here. The
                    ' value is stored as "True" or "False".
                    bNewValue = CBool(NewValue)
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                        "because this field accepts only Yes/No values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Function
                End Try
                Try
                    Field.SetValue(cCurrentContact, bNewValue)
                    Return CStr(bNewValue)
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

        End Select

    End Function

#End Region

#Region " Field values "

    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    '''     Get current value of field.
    ''' </summary>
    ''' ----------------------------------------------------------------------------------
    Private Function GetFieldValue(ByVal FieldName As String) As String
        ' Validate field name and get field descriptor
        Dim oField As ContactFieldDescriptor
        Try
            oField = ACTAPP.ActFramework.Contacts.GetContactFieldDescriptor(FieldName)
        Catch ex As Exception
            MessageBox.Show("Unable to retrieve the descriptor for contact field '" & FieldName & "'." & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Returns Nothing, which the caller's concatenation turns into an empty quoted literal
            ' "" in the calculation.
            Exit Function
        End Try

        Return GetFieldValue(oField)
    End Function

    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    '''     Get current value of field.
    ''' </summary>
    ''' ----------------------------------------------------------------------------------
    Private Function GetFieldValue(ByVal Field As ContactFieldDescriptor) As String

        ' -------------------------------------------------------------------
        ' If there was already another calc triggered for the contact field,
        ' the value has been stored in the registry. 
        ' Reason: if the calc adds to the current value, the current value
        ' will not yet have been updated in the form and ActFramework
        ' will give back the old value
        ' --------------------
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\TempValues")
        ' Any stored value, even an empty string, wins over the form and the database; cNotStored is
        ' only the default meaning "no entry". Entries under TempValues are not removed here, so a
        ' stored value keeps winning for later triggers on this field.
        Dim sTempValue As String = CStr(Key.GetValue(Field.Name, cNotStored))
        Key.Close()
        If sTempValue <> cNotStored Then
            Return sTempValue
        End If

        ' -------------------------------------------------------------------
        ' Get value from form
        ' --------------------
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\FieldHandles")
        Dim sHandle As String = CStr(Key.GetValue(Field.Name))
        Key.Close()
        If sHandle Is Nothing Or Not HandleExists(CInt(sHandle)) Then
            ' With no recorded window handle, or a window that no longer exists, the value comes
            ' from the contact record instead of the form.
            Return CStr(Field.GetValue(cCurrentContact))
        Else
            If IsNumeric(sHandle) Then
                Return GetValue(CInt(sHandle))
            End If
        End If

    End Function

#End Region

End Module
