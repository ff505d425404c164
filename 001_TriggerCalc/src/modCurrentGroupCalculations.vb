Option Explicit On

Imports System.ComponentModel
Imports System.Text.RegularExpressions

Imports Act.Framework.CollectionManagement
Imports Act.Framework.MutableEntities
Imports Act.Framework.Groups
Imports Act.Shared.Metrics

Imports Act.App
Imports Fenmelix.Act.Controls

Imports Microsoft.Win32

Module modCurrentGroupCalculations

#Region " PUBLIC METHODS "

	''' <summary>
	''' Reads the Calculation section, puts current field values into the formula and evaluates
	''' it. The result is written to the target group field under the Overwrite rule.
	''' </summary>
	Public Sub ProcessCurrentGroupCalc(ByVal Group As Group, _
									   ByVal Target As Target, _
									   ByVal TriggerFile As FileInfoExt, _
									   ByVal iniCalc As IniReader)

		Dim TargetField As String
		Dim Calculation As String
		Dim Overwrite As Overwrite
		Dim Append As String

		TargetField = iniCalc.GetKeyValue("Calculation", "TargetField", "")
		Calculation = iniCalc.GetKeyValue("Calculation", "Calc", "")
		' A missing Overwrite key means Never (0), as the wizard reads it; CInt of a non-numeric
		' one throws.
		Overwrite = CInt(iniCalc.GetKeyValue("Calculation", "Overwrite", "0"))
		Append = iniCalc.GetKeyValue("Calculation", "Append", "")

		' check if group field exist in this db
		Dim GroupFieldDescriptor As Act.Framework.Groups.GroupFieldDescriptor
		Try
			GroupFieldDescriptor = ACTAPP.ActFramework.Groups.GetGroupFieldDescriptor(TargetField)
		Catch exc As Exception
			' Stops before evaluating anything, so no field is changed.
			MessageBox.Show("Unable to get field description for Group target field!" & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Exit Sub
		End Try

		' set current value of group target field
		Try
			' This value is module-level state: WriteGroupData reads it again in the Append
			' case.
			sCurrentTargetFieldValue = GetFieldValue(GroupFieldDescriptor)
		Catch exc As Exception
			MessageBox.Show("Unable to retrieve current value of field " & TargetField & ".", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			' No value of an earlier run is left to decide for this one.
			sCurrentTargetFieldValue = Nothing
		End Try

		' treat only if overwrite <> never or target field is empty
		If sCurrentTargetFieldValue = "" Or Overwrite <> TriggerCalc.Overwrite.Never Then

			Dim Result As String
			Dim sNewValue As String

			' remove comments from calculation
			Calculation = Trim(RemoveComments(Calculation))

			' select all fields of group
			Dim reg As New Regex("\[{1}\w*\.\w*\]{1}")
			Dim matches As MatchCollection = reg.Matches(Calculation)

			' replace all field names with their values
			Dim Field As Match
			For Each Field In matches
				' Each match is quoted so the parser reads the field value as a string
				' literal. Replace swaps every occurrence at once, so a field used twice is
				' looked up only once. An unknown field name becomes an empty quoted string.
				' Quotes in the value are doubled, so it stays one literal.
				Calculation = Calculation.Replace(Field.Value, """" & Replace(GetFieldValue(Field.Value.Replace("[", "").Replace("]", "")), """", """""") & """")
			Next

			' treat parenthesis
			Calculation = TreatParenthesis(Calculation)

			' evaluate calculation against parser
			Result = Eval(Calculation, True)

			' bAborted and sMsgBox are set during Eval. The flag is reset so the next run
			' starts clear.
			If bAborted Then
				MessageBox.Show("No data was written to the target field." & vbCr & vbCr & "Cause: " & sMsgBox, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
				bAborted = False
				Exit Sub
			End If

			' if no error finding a value, but function was without any result (Alert,...)
			If bFunctionWithoutResult Then
				' An evaluation that only performs an action leaves nothing to write. The flag
				' is reset for the next run.
				bFunctionWithoutResult = False
				Exit Sub
			End If

			If Not Result Is Nothing Then

				' try to convert result of calc to target field data type
				sNewValue = WriteGroupData(GroupFieldDescriptor, _
										   Overwrite, _
										   Result, _
										   sCurrentTargetFieldValue, _
										   Append)

			End If

			' sNewValue stays Nothing when Eval gave no result or the write failed, so nothing
			' is stored or refreshed.
			If Not sNewValue Is Nothing Then
				' keep new value for later use in TempValues key to let the scripts access the value
				' when performing next checks against value (OnAction, IfAttatched,...)
				Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\TempValues")
				' Stored under the target field's name, so a later run overwrites the previous
				' value.
				Key.SetValue(TargetField, sNewValue)
				Key.Close()

				' refresh value of target field layout to reflect changes done
				Try
					Dim myComboBox As New clsLayoutComboBox(GroupFieldDescriptor)
					' The layout control changes only while it still shows the value read
					' before the calculation, and only if the new value differs.
					If myComboBox.Text = sCurrentTargetFieldValue AndAlso myComboBox.Text <> sNewValue Then myComboBox.Text = sNewValue
				Catch ex As Exception

				End Try

			End If

		End If

	End Sub

	''' <summary>
	''' Applies the overwrite rule and returns the text that was written. Returns Nothing when
	''' the write failed or the rule matches no case.
	''' </summary>
	Public Function WriteGroupData(ByVal Field As GroupFieldDescriptor, _
									ByVal Overwrite As Overwrite, _
									ByVal NewValue As String, _
									ByVal oldValue As String, _
									ByVal AppendChar As String) As String
		' Never writes the same way as Always: the caller only gets here with Never when the
		' target field was empty.
		Select Case Overwrite
			Case TriggerCalc.Overwrite.Never, _
				 TriggerCalc.Overwrite.Always
				' try to convert result of calc to target field data type
				Try

					Return CStr(WriteDataToField(Field, NewValue))

				Catch ex As Exception
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End Try

			' An empty result writes nothing and hands back the old value, so the caller still
			' stores it and refreshes the layout.
			Case TriggerCalc.Overwrite.OnlyIfNotEmpty
				' write new value only if it is not empty, else put back old value in target field
				If NewValue <> "" Then

					' try to convert result of calc to target field data type
					Try

						Return CStr(WriteDataToField(Field, NewValue))

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try

				Else
					' if new value is empty put back old value in target field
					Return oldValue
				End If

			' With old value "A", AppendChar ";" and result "B", the field gets "A;B". An
			' empty old value takes the result alone, without a leading separator.
			Case TriggerCalc.Overwrite.Append
				' append new value to old value
				If sCurrentTargetFieldValue <> "" Then

					' append new value at the end of old value only if old value <> ""
					Try

						Return CStr(WriteDataToField(Field, oldValue & AppendChar & NewValue))

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & oldValue & AppendChar & NewValue & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try

				Else

					Try

						Return CStr(WriteDataToField(Field, NewValue))

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try

				End If
		End Select
	End Function

	''' <summary>
	''' Looks up a field given as "Table.Field" without brackets. Returns Nothing after a
	''' message if the name is unknown in this database.
	''' </summary>
	Public Function GetFieldValue(ByVal FieldName As String) As String
		Dim Field As GroupFieldDescriptor

		' get descriptor of group field
		Try
			Field = ACTAPP.ActFramework.Groups.GetGroupFieldDescriptor(FieldName)
		Catch ex As Exception
			MessageBox.Show("Unable to retrieve the descriptor for Group field '" & FieldName & "'." & vbCr & "Maybe this calculation trigger was created in another database. See user's manual.", _
							cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Exit Function
		End Try

		Return GetFieldValue(Field)
	End Function

#End Region

#Region " PRIVATE METHODS "

	''' <summary>
	''' Converts the text to the field's data type and writes it to the current group. Returns
	''' the written value, or Nothing after any failure shown to the user.
	''' </summary>
	Private Function WriteDataToField(ByVal Field As GroupFieldDescriptor, _
										ByVal NewValue As String) As Object

		Select Case Field.ACTFieldType

			Case Act.Framework.Database.FieldDataType.utDate, _
				 Act.Framework.Database.FieldDataType.utMoneyDate
				' convert from String to Date
				If IsDate(NewValue) Then
					Dim dt As Date
					dt = CDate(NewValue)
					' try to convert result of calc to target field data type
					Try

						Field.SetValue(cCurrentGroup, dt)

						' "d" is the short date pattern of the current culture.
						Return dt.ToString("d")

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & dt.ToString("d") & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				Else
					' An empty result clears the field instead of showing an error. The other
					' typed branches do the same.
					If NewValue = "" Then
						Field.SetValue(cCurrentGroup, "")
						Return ""
					End If
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only date values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If

			Case Act.Framework.Database.FieldDataType.utTextUnbound, _
				 Act.Framework.Database.FieldDataType.utTextFixed, _
				 Act.Framework.Database.FieldDataType.utMemoUnbound, _
				 Act.Framework.Database.FieldDataType.utMemoFixed, _
				 Act.Framework.Database.FieldDataType.utMemo2Unbound, _
				 Act.Framework.Database.FieldDataType.utMemo2Fixed, _
				 Act.Framework.Database.FieldDataType.utEditUnbound
				' try to convert result of calc to target field data type
				Try

					Field.SetValue(cCurrentGroup, NewValue)

					Return NewValue

				Catch ex As Exception
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End Try

			Case Act.Framework.Database.FieldDataType.utCurrency
				' convert from String to Currency
				If IsNumeric(NewValue) Then
					' take number of decimal of currency format defined in account preferences
					Dim numDecimals As Integer = -1
					Try
						numDecimals = GetDecimalAttribute(Field)
					Catch ex As Exception
					End Try

					Dim dvalue As Decimal

					Select Case numDecimals
						Case Is <> -1
							' With numDecimals 2, the value is rounded through text: 12.3456
							' becomes "12.35" and then 12.35.
							dvalue = CDec(Format(CDec(NewValue), "0." & StrDup(numDecimals, "0")))
						Case Else
							dvalue = CDec(NewValue)
					End Select

					' try to convert result of calc to target field data type
					Try

						Field.SetValue(cCurrentGroup, dvalue)

						Return dvalue

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				Else
					If NewValue = "" Then
						Field.SetValue(cCurrentGroup, "")
						Return ""
					End If
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (currency) values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If

			Case Act.Framework.Database.FieldDataType.utDateTime
				' convert from String to Date
				If IsDate(NewValue) Then
					Dim dt As Date
					dt = CDate(NewValue)
					' try to convert result of calc to target field data type
					Try

						Field.SetValue(cCurrentGroup, dt)
						Return dt.ToString("g")

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & dt.ToString("g") & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				Else
					If NewValue = "" Then
						Field.SetValue(cCurrentGroup, "")
						Return ""
					End If
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only datetime values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If

			Case Act.Framework.Database.FieldDataType.utDecimal
				' convert from String to Decimal
				If IsNumeric(NewValue) Then
					' take number of decimal of currency format defined in account preferences
					Dim numDecimals As Integer = -1
					Try
						numDecimals = GetDecimalAttribute(Field)
					Catch ex As Exception
					End Try

					Dim dvalue As Decimal

					Select Case numDecimals
						Case Is <> -1
							dvalue = CDec(Format(CDec(NewValue), "0." & StrDup(numDecimals, "0")))
						Case Else
							dvalue = CDec(NewValue)
					End Select

					' try to convert result of calc to target field data type
					Try

						Field.SetValue(cCurrentGroup, dvalue)

						Return dvalue

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				Else
					If NewValue = "" Then
						Field.SetValue(cCurrentGroup, "")
						Return ""
					End If
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If

			Case Act.Framework.Database.FieldDataType.utInteger
				' convert from String to Short
				If IsNumeric(NewValue) Then

					' try to convert result of calc to target field data type
					Dim decValue As Decimal
					Dim iValue As Integer

					decValue = CDec(NewValue)
					' Rounds to a whole number through text: 3.6 gives "4" and then 4.
					iValue = CInt(decValue.ToString("0"))

					Try

						Field.SetValue(cCurrentGroup, iValue)
						Return iValue.ToString

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & iValue.ToString & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				Else
					If NewValue = "" Then
						Field.SetValue(cCurrentGroup, "")
						Return ""
					End If
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only numeric (decimal) values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If

			Case Act.Framework.Database.FieldDataType.utPhone
				' convert from String to Phone

				' remove all format from string
				Dim sValue As String = NewValue.Replace("(", "").Replace(")", "").Replace("-", "").Replace(".", "")

				' try to convert result of calc to target field data type
				If IsNumeric(sValue) Then
					Try

						Field.SetValue(cCurrentGroup, sValue)
						Return sValue
					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & sValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				Else
					If NewValue = "" Then
						Field.SetValue(cCurrentGroup, "")
						Return ""
					End If
					MessageBox.Show("Unable to write the value '" & sValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only phone values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If

			' Picture fields are never written. The function returns Nothing.
			Case Act.Framework.Database.FieldDataType.utImageBlob
				MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only images.", _
								cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)

			Case Act.Framework.Database.FieldDataType.utTime
				' convert from String to Time
				If IsDate(NewValue) Then
					Dim dt As Date
					dt = CDate(NewValue)
					' try to convert result of calc to target field data type
					Try

						Field.SetValue(cCurrentGroup, dt)
						Return dt.ToString("t")

					Catch ex As Exception
						MessageBox.Show("Unable to write the value '" & dt.ToString("t") & "' to field " & Field.Name & ".", _
										cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try
				Else
					If NewValue = "" Then
						Field.SetValue(cCurrentGroup, "")
						Return ""
					End If
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only time values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End If

			Case Act.Framework.Database.FieldDataType.utBitBoolean
				' convert from String to Boolean
				Dim bValue As Boolean
				Try
					' CBool accepts True/False text and numbers, where 0 is False and any
					' other number is True. Other text ends up in the message below.
					bValue = CBool(NewValue)
				Catch ex As Exception
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & "." & vbCr & "because this field accepts only Yes/No values.", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
					' The function returns Nothing here, so the caller stores nothing.
					Exit Function
				End Try

				' try to convert result of calc to target field data type
				Try

					Field.SetValue(cCurrentGroup, bValue)
					Return bValue

				Catch ex As Exception
					MessageBox.Show("Unable to write the value '" & NewValue & "' to field " & Field.Name & ".", _
									cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				End Try

		End Select

	End Function

	''' <summary>
	''' A live control in the current layout takes priority over the database, so the value
	''' still on screen is used.
	''' </summary>
	Private Function GetFieldValue(ByVal Field As GroupFieldDescriptor) As String
		' look for a handle of the field control in the current layout
		Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\FieldHandles")

		Dim sValue As String
		Dim sHandle As String = CStr(Key.GetValue(Field.Name))
		Key.Close()

		If sHandle Is Nothing Or Not modGetControl.HandleExists(CInt(sHandle)) Then
			' no control available, take value from database
			sValue = CStr(Field.GetValue(cCurrentGroup))
		ElseIf IsNumeric(sHandle) Then
			' take value from control of the layout
			sValue = modGetControl.GetValue(CInt(sHandle))
		End If

		Return sValue
	End Function

#End Region

End Module
