Imports Act.Framework
Imports Act.Framework.Companies
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

''' <summary>
''' Evaluates a formula read from an ini reader against one company record and writes the result
''' into a company field, converting it to that field's data type.
''' </summary>
Module modCompanyCalculations
#Region "Public Methods"

  ''' <summary>
  ''' Reads TargetField, Calc, Overwrite and Append from the Calculation section. It resolves the
  ''' target descriptor and substitutes bracketed company field references into the formula as
  ''' quoted literals. It then evaluates the formula with Eval and writes the result according to
  ''' the overwrite mode. Finally it stores the written text in the registry under TempValues, keyed
  ''' by the target field name.
  ''' </summary>
  Public Sub ProcessCompanyCalc(ByVal Company As Company, ByVal Target As Target, ByVal TriggerFile As FileInfoExt, ByVal iniCalc As IniReader)

    Dim sTargetField As String = iniCalc.GetKeyValue("Calculation", "TargetField", "")
    Dim sCalc As String = iniCalc.GetKeyValue("Calculation", "Calc", "")
    ' The value is read as a number with a default of 0, so a non-numeric Overwrite entry makes
    ' CInt throw here.
    Dim iOverwrite As Overwrite = CInt(iniCalc.GetKeyValue("Calculation", "Overwrite", "0"))
    Dim sAppend As String = iniCalc.GetKeyValue("Calculation", "Append", "")

    Dim Field As CompanyFieldDescriptor
    Try
      ' If the descriptor cannot be resolved, the message is shown and nothing is evaluated or
      ' written.
      Field = ACTAPP.ActFramework.Companies.GetCompanyFieldDescriptor(sTargetField)
    Catch Ex As Exception
      MessageBox.Show("Unable to get field description for company target field!" & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Sub
    End Try

    Try
      ' The module field sTargetFieldValue is set here because WriteCompanyData's Append branch
      ' reads it rather than its own oldValue argument.
      sTargetFieldValue = GetFieldValue(Field, Company)
    Catch Ex As Exception
      MessageBox.Show("Unable to retrieve current value of field " & sTargetField & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      ' No value of an earlier company is left to decide for this one.
      sTargetFieldValue = Nothing
    End Try

    ' Never only stops a target that already holds a value. With an empty target, Never goes on to
    ' WriteCompanyData, which writes it the same way as Always.
    If (sTargetFieldValue <> "") And (iOverwrite = Module1.Overwrite.Never) Then Exit Sub 'If current field is not empty and user preference is Never overwrites calculation

    Dim NewValue As String


    sCalc = Trim(RemoveComments(sCalc))

    Dim frCollection As MatchCollection
    ' The pattern matches a bracketed dotted pair of word characters, such as "[Company.City]".
    ' Either word may be empty, so "[.]" also matches, and the {1} quantifiers change nothing.
    Dim rx As New Regex("\[{1}\w*\.\w*\]{1}")    'Find fields of companies
    frCollection = rx.Matches(sCalc)

    For Each m As Match In frCollection
      ' The brackets are stripped to give the field name, and each reference becomes a quoted
      ' string literal with inner quotes doubled. For example, Smith "Jr" becomes "Smith ""Jr""".
      ' String.Replace replaces every copy at once, so a repeated reference finds nothing left on
      ' its later matches. A field that cannot be resolved gives Nothing, which concatenates as an
      ' empty literal "".
      sCalc = sCalc.Replace(m.Value, """" & Replace(GetFieldValue(m.Value.Replace("[", "").Replace("]", ""), Company), """", """""") & """")
    Next

    sCalc = TreatParenthesis(sCalc)

    ' Eval reports through the module flags bAborted and bFunctionWithoutResult, so they must be
    ' checked before NewValue is used.
    NewValue = Eval(sCalc, True)
    If bAborted = True Then
      MessageBox.Show("No data was written to the target field." & vbCr & vbCr & "Cause: " & sMsgBox, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
      ' Each flag is cleared before leaving so the next calculation does not inherit it.
      bAborted = False
      Exit Sub
    ElseIf bFunctionWithoutResult = True Then
      bFunctionWithoutResult = False
      Exit Sub
    End If

    Dim sWritten As String

    ' A String compared with Nothing is compared as "", so an empty result skips the write and
    ' leaves sWritten as Nothing.
    If NewValue <> Nothing Then sWritten = WriteCompanyData(Company, Field, iOverwrite, NewValue, sTargetFieldValue, sAppend)

    ' The registry is updated only when a value was actually written. A failed write returns
    ' Nothing from WriteCompanyData.
    If sWritten <> Nothing Then
      ' CreateSubKey opens the key if it exists and creates it otherwise.
      Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\TempValues")
      Key.SetValue(sTargetField, sWritten)
      Key.Close()
    End If
  End Sub

  ''' <summary>
  ''' Returns the text actually written, the old value when nothing is written, or Nothing when the
  ''' write fails and the message has been shown. Never and Always write directly because
  ''' ProcessCompanyCalc has already stopped Never for a filled target. OnlyIfNotEmpty keeps the
  ''' field when the new value is empty. Append joins old and new values, so old "A", AppendChar ";"
  ''' and new "B" give "A;B".
  ''' </summary>
  Public Function WriteCompanyData(ByVal Company As Company, ByVal Field As CompanyFieldDescriptor, ByVal Overwrite As Overwrite, ByVal NewValue As String, ByVal oldValue As String, ByVal AppendChar As String) As String

    Select Case Overwrite
      Case Module1.Overwrite.Never, Module1.Overwrite.Always
        Try
          WriteCompanyData = WriteDataToField(Field, NewValue, Company)
        Catch Ex As Exception
          MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
      Case Module1.Overwrite.OnlyIfNotEmpty
        If NewValue <> "" Then
          Try
            WriteCompanyData = WriteDataToField(Field, NewValue, Company)
          Catch Ex As Exception
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        Else
          WriteCompanyData = oldValue
        End If
      Case Module1.Overwrite.Append
        ' This tests the module field set in ProcessCompanyCalc, not the oldValue argument. A call
        ' from anywhere else therefore depends on what that field last held.
        If sTargetFieldValue <> "" Then
          Try
            WriteCompanyData = WriteDataToField(Field, oldValue & AppendChar & NewValue, Company)
          Catch Ex As Exception
            MessageBox.Show("Unable to write the value '" & oldValue & AppendChar & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        Else
          Try
            WriteCompanyData = WriteDataToField(Field, NewValue, Company)
          Catch Ex As Exception
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        End If
    End Select
  End Function

  ''' <summary>
  ''' The function has no declared return type, so it returns Object: a display form of the stored
  ''' value, or Nothing when the value is rejected or the write fails. An empty string clears date,
  ''' currency, decimal, integer, phone and time fields. Those clearing calls are outside any Try,
  ''' so their exceptions reach the caller's Catch.
  ''' </summary>
  Private Function WriteDataToField(ByVal Field As CompanyFieldDescriptor, ByVal NewValue As String, ByVal Company As Company)
    Dim tmpDate As DateTime
    Dim NewDecimalValue As Decimal
    Dim iDecimals As Integer
    Dim iTruncValue As Integer

    Select Case Field.ACTFieldType
      Case Database.FieldDataType.utMoneyDate, Database.FieldDataType.utDate
        If IsDate(NewValue) Then
          tmpDate = CDate(NewValue)
          Try
            Field.SetValue(Company, tmpDate)
            ' The "d" format gives the short date pattern of the current culture, not the raw
            ' input text.
            WriteDataToField = tmpDate.ToString("d")
          Catch ex As Exception
            MessageBox.Show("Unable to write the value '" & tmpDate.ToString("d") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try

        Else
          If NewValue = "" Then
            Field.SetValue(Company, "")
            WriteDataToField = ""
          Else
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only date values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End If
        End If

      Case Database.FieldDataType.utTextUnbound, Database.FieldDataType.utTextFixed, Database.FieldDataType.utMemoUnbound, Database.FieldDataType.utMemoFixed, Database.FieldDataType.utMemo2Unbound, Database.FieldDataType.utMemo2Fixed, Database.FieldDataType.utEditUnbound

        Try
          Field.SetValue(Company, NewValue)
          WriteDataToField = NewValue
        Catch ex As Exception
          MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

      Case Database.FieldDataType.utCurrency

        If IsNumeric(NewValue) Then

          ' -1 marks "no decimal setting known". Any exception from GetDecimalAttribute is
          ' swallowed and leaves it at -1, so the value is stored unrounded.
          iDecimals = -1
          Try
            iDecimals = GetDecimalAttribute(Field)
          Catch ex As Exception
          End Try

          If iDecimals <> -1 Then
            ' Rounding is done by formatting with iDecimals zero digits. With iDecimals 2,
            ' "3.14159" is formatted with "0.00" to "3.14" and converted back to 3.14.
            NewDecimalValue = CDec(Format(CDec(NewValue), "0." & StrDup(iDecimals, "0")))
          Else
            NewDecimalValue = CDec(NewValue)
          End If

          Try
            Field.SetValue(Company, NewDecimalValue)
            ' A Decimal is returned, and WriteCompanyData turns it into its string result.
            WriteDataToField = NewDecimalValue
          Catch ex As Exception
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        Else
          If NewValue = "" Then
            Field.SetValue(Company, "")
            WriteDataToField = ""
          Else
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (currency) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End If
        End If

      Case Database.FieldDataType.utDateTime
        If IsDate(NewValue) Then
          Dim tmpDateTime As DateTime = CDate(NewValue)
          Try
            Field.SetValue(Company, tmpDateTime)
            WriteDataToField = tmpDateTime.ToString("g")
          Catch ex As Exception
            MessageBox.Show("Unable to write the value '" & tmpDateTime.ToString("g") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        Else
          MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only datetime values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

      Case Database.FieldDataType.utDecimal

        If IsNumeric(NewValue) Then

          iDecimals = -1
          Try
            iDecimals = GetDecimalAttribute(Field)
          Catch ex As Exception
          End Try

          ' Same rounding rule as the currency branch.
          If iDecimals <> -1 Then
            NewDecimalValue = CDec(Format(CDec(NewValue), "0." & StrDup(iDecimals, "0")))
          Else
            NewDecimalValue = CDec(NewValue)
          End If

          Try
            Field.SetValue(Company, NewDecimalValue)
            WriteDataToField = NewDecimalValue
          Catch ex As Exception
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        Else
          If NewValue = "" Then
            Field.SetValue(Company, "")
            WriteDataToField = ""
          Else
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End If
        End If

      Case Database.FieldDataType.utInteger
        If IsNumeric(NewValue) Then
          NewDecimalValue = CDec(NewValue)
          ' Formatting with "0" rounds to a whole number, so "7.6" becomes 8. A value outside the
          ' Integer range makes CInt throw outside the Try.
          iTruncValue = CInt(NewDecimalValue.ToString("0"))
          Try
            Field.SetValue(Company, iTruncValue)
            WriteDataToField = iTruncValue.ToString
          Catch ex As Exception
            MessageBox.Show("Unable to write the value '" & iTruncValue.ToString & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        Else
          If NewValue = "" Then
            Field.SetValue(Company, "")
            WriteDataToField = ""
          Else
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End If
        End If

      Case Database.FieldDataType.utPhone
        ' Parentheses, hyphens and dots are stripped before the numeric test, and the stripped
        ' form is what gets stored, so "555-123.4567" is written as "5551234567".
        Dim NewValueTruncated As String = NewValue.Replace("(", "").Replace(")", "").Replace("-", "").Replace(".", "")
        If IsNumeric(NewValueTruncated) Then
          Try
            Field.SetValue(Company, NewValueTruncated)
            WriteDataToField = NewValueTruncated
          Catch ex As Exception
            MessageBox.Show("Unable to write the value '" & NewValueTruncated & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try
        Else
          If NewValue = "" Then
            Field.SetValue(Company, "")
            WriteDataToField = ""
          Else
            MessageBox.Show("Unable to write the value '" & NewValueTruncated & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End If
        End If

      Case Database.FieldDataType.utImageBlob
        ' Image fields are never written, and the function returns Nothing.
        MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only images.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)

      Case Database.FieldDataType.utTime
        If IsDate(NewValue) Then
          Dim tmpTime As DateTime = CDate(NewValue)
          Try
            Field.SetValue(Company, tmpTime)
            WriteDataToField = tmpTime.ToString("t")
          Catch ex As Exception
            MessageBox.Show("Unable to write the value '" & tmpTime.ToString("t") & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End Try

        Else
          If NewValue = "" Then
            Field.SetValue(Company, "")
            WriteDataToField = ""
          Else
            MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only time values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          End If
        End If

      Case Database.FieldDataType.utBitBoolean
        Dim tmpBoolean As Boolean

        Try
          ' CBool accepts "True"/"False" and numeric text, so "0" gives False and "1" gives True.
          ' Other text throws, and the function returns Nothing after the message.
          tmpBoolean = CBool(NewValue)
        Catch ex As Exception
          MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only Yes/No values.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Exit Function
        End Try

        Try
          Field.SetValue(Company, tmpBoolean)
          ' The Boolean result reaches WriteCompanyData, where it becomes "True" or "False".
          WriteDataToField = tmpBoolean
        Catch ex As Exception
          MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Select
  End Function

  ''' <summary>
  ''' Resolves the field name from a formula reference to a descriptor. On failure it shows a
  ''' message and returns Nothing instead of throwing.
  ''' </summary>
  Public Function GetFieldValue(ByVal FieldName As String, ByVal Company As Company) As String
    Dim Field As CompanyFieldDescriptor

    Try
      Field = ACTAPP.ActFramework.Companies.GetCompanyFieldDescriptor(FieldName)
    Catch Ex As Exception
      MessageBox.Show("Unable to retrieve the descriptor for company field '" & FieldName & "'." & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Function
    End Try

    Return GetFieldValue(Field, Company)
  End Function


  Private Function GetFieldValue(ByVal Field As CompanyFieldDescriptor, ByVal Company As Company) As String
    ' The FieldHandles registry key maps a field name to a handle number. When a recorded handle
    ' passes HandleExists and is numeric, the value comes from GetValue for that handle instead of
    ' from the company record.
    Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\FieldHandles")
    Dim hField As String = CStr(Key.GetValue(Field.Name))
    Key.Close()

    If hField IsNot Nothing AndAlso HandleExists(CInt(hField)) Then
      If IsNumeric(hField) Then
        Return GetValue(CInt(hField))
      Else
      End If
    Else
      ' Without a recorded handle, the value is read from the company through the descriptor and
      ' converted to String.
      Return CStr(Field.GetValue(Company))
    End If
  End Function

#End Region

#Region "Private Methods"

#End Region

  ''' <summary>
  ''' Holds the target field's value as read by ProcessCompanyCalc for the current company.
  ''' WriteCompanyData's Append branch depends on it being set before it is called.
  ''' </summary>
  Private sTargetFieldValue As String

End Module
