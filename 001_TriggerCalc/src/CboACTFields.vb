Imports Act.UI
Imports Act.Framework.Database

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
    ''' Field kinds by their FieldDataType; the text kinds and any other show as character fields.
    ''' </summary>
    Private Function IsShown(ByVal Kind As Integer) As Boolean
        If ShowDropDownFieldsOnly Then Return False
        Select Case Kind
            Case FieldDataType.utBitBoolean : Return ShowYesNoFields
            Case FieldDataType.utInteger : Return ShowNumberFields
            Case FieldDataType.utCurrency : Return ShowCurrencyFields
            Case FieldDataType.utDecimal : Return ShowDecimalFields
            Case FieldDataType.utDate, FieldDataType.utMoneyDate : Return ShowDateFields
            Case FieldDataType.utTime, FieldDataType.utDateTime : Return ShowDateTimeFields
            Case FieldDataType.utImageBlob : Return ShowPictureFields
            Case FieldDataType.utPhone : Return ShowPhoneFields
            Case Else : Return ShowCharacterFields
        End Select
    End Function
End Class
