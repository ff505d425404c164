Imports Act.UI

''' <summary>
''' A combo box of the current database's field descriptors of one record type. The items are
''' the descriptors themselves, shown by their display names.
''' </summary>
Public Class CboACTFields
    Inherits System.Windows.Forms.ComboBox

    ''' <summary>
    ''' Contact, Group and Company carry the numbers of the FieldType enums they are cast from.
    ''' </summary>
    Public Enum ACTFieldType
        Contact = 0
        Group = 1
        Company = 2
        Unknown
    End Enum

    Public TypeOfField As ACTFieldType = ACTFieldType.Unknown
    Public ShowAnnualEventFields As Boolean = True
    Public ShowCalculatedFields As Boolean = True
    Public ShowCharacterFields As Boolean = True
    Public ShowCurrencyFields As Boolean = True
    Public ShowDateFields As Boolean = True
    Public ShowDateTimeFields As Boolean = True
    Public ShowDecimalFields As Boolean = True
    Public ShowDropDownFieldsOnly As Boolean
    Public ShowEMailFields As Boolean = True
    Public ShowInitialCapsFields As Boolean = True
    Public ShowLowercaseFields As Boolean = True
    Public ShowMemoFields As Boolean = True
    Public ShowNumberFields As Boolean = True
    Public ShowPhoneFields As Boolean = True
    Public ShowPictureFields As Boolean = True
    Public ShowUppercaseFields As Boolean = True
    Public ShowURLFields As Boolean = True
    Public ShowYesNoFields As Boolean = True

    Public Sub Populate(ByVal App As ActApplication)
        Populate(App, "")
    End Sub

    ''' <summary>
    ''' Fills the list with the fields of TypeOfField that the Show settings keep, and selects the
    ''' one whose Name equals DefaultField.
    ''' </summary>
    Public Sub Populate(ByVal App As ActApplication, ByVal DefaultField As String)
        Dim Descriptors As Object()
        Select Case TypeOfField
            Case ACTFieldType.Contact
                Descriptors = App.ActFramework.Contacts.GetFieldDescriptors
            Case ACTFieldType.Company
                Descriptors = App.ActFramework.Companies.GetFieldDescriptors
            Case ACTFieldType.Group
                Descriptors = App.ActFramework.Groups.GetFieldDescriptors
            Case Else
                Exit Sub
        End Select

        BeginUpdate()
        Items.Clear()
        DisplayMember = "DisplayName"
        For Each Field As Object In Descriptors
            If IsShown(CInt(Field.ACTFieldType)) Then Items.Add(Field)
        Next
        For Each Field As Object In Items
            If Field.Name = DefaultField Then SelectedItem = Field
        Next
        EndUpdate()
    End Sub

    ''' <summary>
    ''' Field kinds by their FieldDataType number: 0 yes/no, 1-6 and 16 text, 7 integer,
    ''' 8 currency, 9 decimal, 10 and 13 date, 11 time, 12 date-time, 14 picture, 17 phone.
    ''' </summary>
    Private Function IsShown(ByVal Kind As Integer) As Boolean
        If ShowDropDownFieldsOnly Then Return False
        Select Case Kind
            Case 0 : Return ShowYesNoFields
            Case 7 : Return ShowNumberFields
            Case 8 : Return ShowCurrencyFields
            Case 9 : Return ShowDecimalFields
            Case 10, 13 : Return ShowDateFields
            Case 11, 12 : Return ShowDateTimeFields
            Case 14 : Return ShowPictureFields
            Case 17 : Return ShowPhoneFields
            Case Else : Return ShowCharacterFields
        End Select
    End Function
End Class
