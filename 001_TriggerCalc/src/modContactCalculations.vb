' Computes a value from a stored calculation and writes it into one field of a contact.
' ProcessContactCalc reads the target field, formula, overwrite mode and append separator from the
' ini reader. It replaces each [Group.Field] token with that field's quoted current value, then
' passes the formula to TreatParenthesis and Eval. WriteContactData applies the overwrite mode,
' and WriteDataToField converts the result to the field's data type. The written text is cached in
' the registry under TempValues, and GetFieldValue reads that cache before the contact, so later
' calculations see earlier results.
Option Strict Off
Option Explicit On
Imports ACT.Framework.Contacts
Imports ACT.Framework.Accounts
Imports ACT.Framework.Database
Imports ACT.Framework.ComponentModel
Imports ACT.Framework.MutableEntities
Imports Microsoft.VisualBasic
Imports Microsoft.Win32.Registry
Imports System.Text.RegularExpressions
Imports System.Math

''' <summary>
''' The module field sTargetFieldValue carries the target's current value from ProcessContactCalc to
''' the Append branch of WriteContactData; it is reassigned on every call, so those two must run as
''' one sequence per contact.
''' </summary>
Module modContactCalculations
    '------------------------------------------------------------------------------- 
    Private sTargetFieldValue As String
    '------------------------------------------------------------------------------- 
    Public Sub ProcessContactCalc(ByVal Contact As Contact, ByVal Target As Target, ByVal TriggerFile As FileInfoExt, ByVal iniCalc As IniReader)
        ' Stops early, writing nothing, when the descriptor lookup fails, when the target is
        ' filled and the mode is Never, when Eval aborts, or when the formula only ran a function;
        ' the Never and no-result stops show no message.
        Dim sTargetField, sCalc, sAppend, sResult, sNewValue As String
        Dim fd As ContactFieldDescriptor
        Dim iOverwrite As Overwrite

        ' All four settings come from the Calculation section; a missing TargetField, Calc or
        ' Append key reads as an empty string.
        sTargetField = iniCalc.GetKeyValue("Calculation", "TargetField", "")
        sCalc = iniCalc.GetKeyValue("Calculation", "Calc", "")
        ' The setting is converted implicitly from the ini text to the Overwrite enum, which
        ' Option Strict Off allows; the text must be the enum's numeric value. A missing one means
        ' Never (0), as the wizard reads it.
        iOverwrite = iniCalc.GetKeyValue("Calculation", "Overwrite", "0")
        sAppend = iniCalc.GetKeyValue("Calculation", "Append", "")

        Try
            ' The descriptor is fetched once and reused both to read the old value and to write
            ' the result.
            fd = ACTAPP.ACTFramework.Contacts.GetContactFieldDescriptor(sTargetField)
        Catch ex As Exception
            MessageBox.Show("Unable to get field description for contact target field!" & vbCr & _
                            "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Try
            ' Reads through the registry cache in GetFieldValue, so the current value may be one
            ' an earlier trigger wrote under this field name rather than what the contact holds.
            sTargetFieldValue = GetFieldValue(fd, Contact)
        Catch ex As Exception
            MessageBox.Show("Unable to retrieve current value of field " & sTargetField & "." _
            , cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' No value of an earlier contact is left to decide for this one.
            sTargetFieldValue = Nothing
        End Try

        ' Never only skips a filled target; an empty one, or Nothing after a failed read (which
        ' compares equal to ""), is still calculated and written. For example, with Overwrite 0 a
        ' target holding "12" exits here and an empty target continues.
        If sTargetFieldValue <> "" And _
           iOverwrite = Overwrite.Never Then
            Exit Sub
        End If

        ' Remove comments now and trim the result
        sCalc = Trim(RemoveComments(sCalc))

        'Get the fields out of the calc and replace them with quotes
        Dim rxFields As Regex = New Regex("\[{1}\w*\.\w*\]{1}") 'matches [Sales.Leads]
        Dim m As Match
        ' Matches are taken from the formula after comments are removed; a token needs brackets
        ' around two word runs joined by one dot, so [Field] or a name containing a space is left
        ' in the formula as plain text.
        Dim MatchColl As MatchCollection = rxFields.Matches(sCalc)
        For Each m In MatchColl
            ' Each [Group.Field] token becomes the field's current value in double quotes, e.g.
            ' [Sales.Leads] with value 5 becomes "5". Replace swaps every occurrence at once, so a
            ' repeated token is looked up only once. An unknown field yields Nothing, which
            ' concatenates as "" and gives an empty quoted value. Quotes in the value are doubled,
            ' so it stays one literal.
            sCalc = sCalc.Replace(m.Value, ControlChars.Quote & Replace(GetFieldValue(m.Value.Replace("[", "").Replace("]", ""), Contact), ControlChars.Quote, ControlChars.Quote & ControlChars.Quote) & ControlChars.Quote)
        Next

        ' Treat parenthesis encountered in calc
        If bTracingOn Then
            ' Trace writes sit in empty Catch blocks, so a broken trace file never stops the
            ' calculation.
            Try
                ' The ini location is written first so each traced formula can be tied to its
                ' trigger file.
                swTraceFile.WriteLine(iniCalc.GetLocation)
                swTraceFile.WriteLine("Calculation before parentheses: " & sCalc)

                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If
        ' Runs on the fully substituted formula, so field values are already quoted literals here;
        ' the before and after trace lines show both forms.
        sCalc = TreatParenthesis(sCalc)
        If bTracingOn Then
            Try
                swTraceFile.WriteLine("Calculation after parentheses: " & sCalc)
                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If

        ' Evaluate overall result
        sResult = Eval(sCalc, True)
        ' bAborted and sMsgBox are checked right after Eval; bAborted is reset here so the next
        ' calculation does not inherit the abort.
        If bAborted Then
            MessageBox.Show("No data was written to the target field." & vbCr + vbCr + _
                            "Cause: " & sMsgBox, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            bAborted = False
            Exit Sub
        End If
        ' A formula that produced no value to store leaves the field untouched; the flag is
        ' cleared for the same reason as bAborted.
        If bFunctionWithoutResult Then
            bFunctionWithoutResult = False
            Exit Sub
        End If

        ' When the result is Nothing, no write happens and sNewValue stays Nothing, so the
        ' registry cache below is left as it was.
        If Not sResult Is Nothing Then
            sNewValue = WriteContactData(Contact, fd, iOverwrite, sResult, sTargetFieldValue, sAppend)
            If bTracingOn Then
                Try
                    swTraceFile.WriteLine("NewValue: " & sNewValue)
                    swTraceFile.Flush()
                Catch ex As Exception
                End Try
            End If
        End If

        ' Caches the text that was actually stored under the target field name in the current
        ' user's TempValues key. A failed write returns Nothing and caches nothing, while
        ' OnlyIfNotEmpty with an empty result caches the old value.
        If Not sNewValue Is Nothing Then
            Key = CurrentUser.CreateSubKey(cAppKey & "\TempValues")
            Key.SetValue(sTargetField, sNewValue)
            Key.Close()
        End If

    End Sub
    '------------------------------------------------------------------------------- 
    Private Function WriteContactData(ByVal Contact As Contact, ByVal Field As ContactFieldDescriptor, _
                                     ByVal Overwrite As Overwrite, ByVal NewValue As String, _
                                     ByVal oldValue As String, ByVal AppendChar As String) As String
        ' Never shares the Always branch because ProcessContactCalc has already exited when the
        ' target was filled; each branch returns the text to cache, or Nothing when
        ' WriteDataToField fails or throws.
        Select Case Overwrite
            Case Overwrite.Always, Overwrite.Never
                Try
                    WriteContactData = WriteDataToField(Field, NewValue, Contact)
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
                                    cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Case Overwrite.OnlyIfNotEmpty
                ' With OnlyIfNotEmpty an empty result leaves the field unchanged and returns the
                ' old value as if it had been written.
                If NewValue <> "" Then
                    Try
                        WriteContactData = WriteDataToField(Field, NewValue, Contact)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
                                        cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    WriteContactData = oldValue
                End If
            Case Overwrite.Append
                ' Tests the module field rather than oldValue, but both come from the same read.
                ' For example, old "A", separator ";" and result "B" store "A;B", while an empty
                ' old value stores just "B" with no leading separator.
                If sTargetFieldValue <> "" Then
                    Try
                        WriteContactData = WriteDataToField(Field, oldValue & AppendChar & NewValue, Contact)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & oldValue & AppendChar & NewValue _
                                        & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    Try
                        WriteContactData = WriteDataToField(Field, NewValue, Contact)
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
                                        cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
        End Select
    End Function
    '------------------------------------------------------------------------------- 
    Private Function WriteDataToField(ByVal Field As ContactFieldDescriptor, _
                                      ByVal NewValue As String, ByVal Contact As Contact) As Object
        ' Converts by ACT field type. In each typed case an empty string clears the field and
        ' returns "", and unparsable text shows a message and returns Nothing. A field type not
        ' listed below writes nothing and returns Nothing silently. The clearing SetValue calls
        ' are outside any Try, so their exceptions reach WriteContactData's Catch.
        Dim UserNewValue As Date
        Dim iDecimals As Integer
        Dim decNewValue As Decimal
        Dim iNewValue As Integer
        Dim sPhone As String
        Dim bNewValue As Boolean

        Select Case Field.ACTFieldType
            Case FieldDataType.utDate, FieldDataType.utMoneyDate
                ' IsDate and CDate follow the current regional settings, so the same text can
                ' parse differently, or not at all, on another machine.
                If IsDate(NewValue) Then
                    UserNewValue = CDate(NewValue)
                    Try
                        Field.SetValue(Contact, UserNewValue)
                        ' The short-date "d" format means the cached text drops any time part that
                        ' NewValue carried.
                        Return UserNewValue.ToString("d")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & UserNewValue.ToString("d") & "' to field " & Field.Name & ".", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(Contact, "")
                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only date values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            ' Text, memo and edit fields take the result unchanged, with no conversion or length
            ' check here.
            Case FieldDataType.utTextUnbound, FieldDataType.utTextFixed, FieldDataType.utMemoUnbound, _
                 FieldDataType.utMemoFixed, FieldDataType.utMemo2Unbound, FieldDataType.utMemo2Fixed, FieldDataType.utEditUnbound
                Try
                    Field.SetValue(Contact, NewValue)
                    Return NewValue
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Case FieldDataType.utCurrency
                If IsNumeric(NewValue) Then
                    ' -1 means no usable decimals attribute and stays -1 if GetDecimalAttribute
                    ' throws, so the value is then stored at full precision.
                    iDecimals = -1
                    Try
                        iDecimals = GetDecimalAttribute(Field)
                    Catch ex As Exception
                        'bad attribute
                    End Try
                    If iDecimals <> -1 Then
                        ' Rounds by formatting, then converts back to Decimal implicitly under
                        ' Option Strict Off. For example, 2 decimals and "3.14159" give the format
                        ' "0.00", the text "3.14" and the value 3.14.
                        decNewValue = Format(CDec(NewValue), "0." & StrDup(iDecimals, "0"))
                    Else
                        decNewValue = CDec(NewValue)
                    End If
                    Try
                        Field.SetValue(Contact, decNewValue)
                        Return decNewValue
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(Contact, "")
                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only numeric (currency) values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Case FieldDataType.utDateTime
                If IsDate(NewValue) Then
                    UserNewValue = CDate(NewValue)
                    Try
                        Field.SetValue(Contact, UserNewValue)
                        Return UserNewValue.ToString("g")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & UserNewValue.ToString("g") & "' to field " & Field.Name & ".", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(Contact, "")
                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only datetime values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            ' Same conversion as currency: optional rounding to the field's decimals attribute,
            ' and the Decimal itself is returned.
            Case FieldDataType.utDecimal
                If IsNumeric(NewValue) Then
                    iDecimals = -1
                    Try
                        iDecimals = GetDecimalAttribute(Field)
                        'bad attribute
                    Catch ex As Exception
                    End Try
                    If iDecimals <> -1 Then
                        decNewValue = Format(CDec(NewValue), "0." & StrDup(iDecimals, "0"))
                    Else
                        decNewValue = CDec(NewValue)
                    End If
                    Try
                        Field.SetValue(Contact, decNewValue)
                        Return decNewValue
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(Contact, "")
                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only numeric (decimal) values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Case FieldDataType.utInteger
                If IsNumeric(NewValue) Then
                    decNewValue = CDec(NewValue)
                    ' The custom "0" format rounds midpoints away from zero, so "2.5" becomes 3
                    ' and "-2.5" becomes -3, unlike CInt's banker's rounding. A value outside the
                    ' Integer range throws outside any Try here and surfaces as WriteContactData's
                    ' message.
                    iNewValue = CInt(decNewValue.ToString("0"))
                    Try
                        Field.SetValue(Contact, iNewValue)
                        Return iNewValue.ToString
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & iNewValue.ToString & "' to field " & Field.Name & ".", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(Contact, "")
                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only numeric (decimal) values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Case FieldDataType.utPhone
                ' Only parentheses, hyphens and dots are stripped before the numeric test; for
                ' example, "(12)34-56" becomes "123456" and is stored in that stripped form, while
                ' spaces or a plus sign stay and make the test fail.
                sPhone = NewValue.Replace("(", "").Replace(")", "").Replace("-", "").Replace(".", "")
                If IsNumeric(sPhone) Then
                    Try
                        Field.SetValue(Contact, sPhone)
                        Return sPhone
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & sPhone & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only phone values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(Contact, "")
                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & sPhone & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only phone values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            ' Image fields are never written; Nothing is returned, so nothing is cached.
            Case FieldDataType.utImageBlob
                MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                "because this field accepts only images.", cAppName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case FieldDataType.utTime
                If IsDate(NewValue) Then
                    UserNewValue = CDate(NewValue)
                    Try
                        Field.SetValue(Contact, UserNewValue)
                        Return UserNewValue.ToString("t")
                    Catch ex As Exception
                        MessageBox.Show("Unable to write the value '" & UserNewValue.ToString("t") & "' to field " & Field.Name & ".", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    If NewValue = "" Then
                        Field.SetValue(Contact, "")
                        Return ""
                    Else
                        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                        "because this field accepts only time values.", cAppName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            Case FieldDataType.utBitBoolean
                Try
                    ' CBool accepts True or False text and numbers, with any nonzero number
                    ' meaning True, so "0" gives False and "1" gives True; the Boolean returned
                    ' becomes "True" or "False" when cached as text.
                    bNewValue = CBool(NewValue)
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & _
                                    "because this field accepts only Yes/No values.", cAppName, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' Leaving here returns Nothing, so the caller caches nothing for unconvertible
                    ' text.
                    Exit Function
                End Try
                Try
                    Field.SetValue(Contact, bNewValue)
                    Return bNewValue
                Catch ex As Exception
                    MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
        End Select
    End Function
    '------------------------------------------------------------------------------- 
    Private Function GetFieldValue(ByVal FieldName As String, ByVal Contact As Contact) As String
        ' Serves the formula tokens; a failed lookup shows a message and returns Nothing, which
        ' the token loop turns into an empty quoted value, once per distinct unknown token.
        Dim ContactField As ContactFieldDescriptor

        Try
            ContactField = ACTAPP.ACTFramework.Contacts.GetContactFieldDescriptor(FieldName)
        Catch ex As Exception
            MessageBox.Show("Unable to retrieve the descriptor for contact field '" & FieldName & "'." & vbCr & _
                   "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, _
                   MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
        ' Passing the descriptor selects the other overload, which applies the registry cache.
        Return GetFieldValue(ContactField, Contact)
    End Function
    '------------------------------------------------------------------------------- 
    Private Function GetFieldValue(ByVal Field As ContactFieldDescriptor, ByVal Contact As Contact) As String
        Dim ContactValue As String

        'Initialize KeyValue in 'Registration database' if not yet existing
        'Used to fetch values from (possibly updated) fields by previous actions.
        Key = CurrentUser.CreateSubKey(cAppKey & "\TempValues")
        ' A value cached in the registry under this field name overrides the contact's stored
        ' value, so a calculation sees what an earlier trigger wrote even before the contact is
        ' re-read. cNotStored is the default that means "nothing cached"; only then is the contact
        ' itself read.
        ContactValue = CStr(Key.GetValue(Field.Name, cNotStored))   'different fieldnames are possible in other dbs
        ' The handle is closed right after the read; ProcessContactCalc opens the same key again
        ' to write, so neither keeps the shared Key open.
        Key.Close()
        If ContactValue = cNotStored Then
            ' Reached only when TempValues has no entry for this field name; the stored value is
            ' converted to text with CStr.
            ContactValue = CStr(Field.GetValue(Contact))
        End If

        Return ContactValue

    End Function
    '------------------------------------------------------------------------------- 
End Module
