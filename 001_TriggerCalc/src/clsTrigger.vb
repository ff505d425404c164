Imports Act.Framework.Database
Imports Act.Framework.MutableEntities

''' <summary>
''' The programs that the host runs when one field is entered, changed or left.
''' </summary>
Public Class clsTrigger
    Private m_Field As MutableEntityFieldDescriptor

    ''' <summary>
    ''' Field is a contact, company or group field.
    ''' </summary>
    Public Sub New(ByVal Field As MutableEntityFieldDescriptor)
        m_Field = Field
    End Sub

    ''' <summary>
    ''' Sets the field's enter, change and exit programs; Nothing clears one.
    ''' </summary>
    Public Sub ModifyTriggers(ByVal Field As FieldDescriptor, ByVal EnterProgram As String, ByVal ChangeProgram As String, ByVal ExitProgram As String)
        ACTFM.Fields.SetFieldProperty(Field, FieldProperty.EnterTrigger, EnterProgram)
        ACTFM.Fields.SetFieldProperty(Field, FieldProperty.ChangeTrigger, ChangeProgram)
        ACTFM.Fields.SetFieldProperty(Field, FieldProperty.ExitTrigger, ExitProgram)
    End Sub

    ''' <summary>
    ''' The field's FieldEventsAttribute, or Nothing when it has none.
    ''' </summary>
    Public ReadOnly Property FieldEvents() As FieldEventsAttribute
        Get
            For Each Attribute As Object In m_Field.Attributes
                If TypeOf Attribute Is FieldEventsAttribute Then Return Attribute
            Next
            Return Nothing
        End Get
    End Property
End Class

Module modTrigger
    ''' <summary>
    ''' The trigger file (.trg) whose program the field runs on change or, failing that, on exit;
    ''' Kind tells which. Nothing when the field runs neither.
    ''' </summary>
    Public Function GetAssignedTriggerFile(ByVal Trigger As clsTrigger, ByRef Kind As FieldProperty) As FileInfoExt
        Dim Events As FieldEventsAttribute = Trigger.FieldEvents
        If Events Is Nothing Then Return Nothing
        Dim sProgram As String
        If Events.FieldChange <> "None://" Then
            Kind = FieldProperty.ChangeTrigger
            sProgram = Events.FieldChange
        ElseIf Events.FieldLeave <> "None://" Then
            Kind = FieldProperty.ExitTrigger
            sProgram = Events.FieldLeave
        Else
            Return Nothing
        End If
        Return New FileInfoExt(sProgram.Replace("File://", "").Replace(".exe", cExtensionTriggerFile), Prefixes)
    End Function
End Module
