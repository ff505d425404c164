Imports Act.UI.PickList

''' <summary>
''' The field control of the current view that shows one field, found by the field's Name.
''' Throws when the view does not show that field.
''' </summary>
Public Class clsLayoutComboBox
    Private m_Control As Control

    Public Sub New(ByVal Field As Object)
        m_Control = FindControl(ACTAPP.CurrentView, Field.Name)
        If m_Control Is Nothing Then Throw New ArgumentException("The current view does not show " & Field.Name)
    End Sub

    Public Property Text() As String
        Get
            Return m_Control.Text
        End Get
        Set(ByVal Value As String)
            m_Control.Text = Value
        End Set
    End Property

    Private Shared Function FindControl(ByVal Parent As Control, ByVal FieldName As String) As Control
        For Each Child As Control In Parent.Controls
            If TypeOf Child Is NuPicklistControl AndAlso CType(Child, NuPicklistControl).ContactFieldDescriptor.Name = FieldName Then Return Child
            If TypeOf Child Is CompanyPickListControl AndAlso CType(Child, CompanyPickListControl).CompanyFieldDescriptor.Name = FieldName Then Return Child
            If TypeOf Child Is GroupPickListControl AndAlso CType(Child, GroupPickListControl).GroupFieldDescriptor.Name = FieldName Then Return Child
            Dim Found As Control = FindControl(Child, FieldName)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function
End Class
