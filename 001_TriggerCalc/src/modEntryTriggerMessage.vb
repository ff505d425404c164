' Records which field a numeric handle belongs to. TreatHandle reads the current view name and
' uses a word in it to pick the contact, group or company helper. It then saves the returned field
' name with the handle in the current user's registry. Each helper reads the view's active control
' and returns its field descriptor's name when that control is the matching pick-list type. The
' helpers read m_ACTAPP, which TreatHandle sets first.
Imports Act.UI
Imports Act.UI.PickList
Imports Act.Framework.Contacts
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports TriggerCalc.Module1

Module modEntryTriggerMessage

    ''' <summary>
    ''' Set on each TreatHandle call so the private helpers can reach the current view.
    ''' </summary>
    Private m_ACTAPP As ActApplication

    Public Sub TreatHandle(ByVal ACTAPP As ActApplication, ByVal FieldHandle As Integer)
        m_ACTAPP = ACTAPP
        Dim FieldName, ViewName As String
        Try
            ViewName = m_ACTAPP.CurrentViewName
        Catch e As Exception
            System.Windows.Forms.MessageBox.Show("Unable to get current view!", "Entry Trigger", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' The checks run in this order and the first match wins, so a view name containing both
        ' "Contact" and "Group" uses the contact helper.
        If ViewName.IndexOf("Contact") > -1 Then
            FieldName = GetContactFieldName()
        ElseIf ViewName.IndexOf("Group") > -1 Then
            FieldName = GetGroupFieldName()
        ElseIf ViewName.IndexOf("Company") > -1 Then
            FieldName = GetCompanyFieldName()
        End If

        ' If no view matched or no pick list was active, FieldName stays Nothing, which VB
        ' compares equal to "", so nothing is written.
        If FieldName <> "" Then
            Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\FieldHandles")
            ' The field name is the value name, so a later handle for the same field replaces the
            ' earlier one.
            Key.SetValue(FieldName, FieldHandle)
            Key.Close()
        End If

    End Sub

    Private Function GetContactFieldName() As String


        Dim Form As ContainerControl = CType(m_ACTAPP.CurrentView, ContainerControl)

        ' Any other active control leaves the result Nothing without a message.
        If TypeOf Form.ActiveControl Is NuPicklistControl Then

            Dim pl As NuPicklistControl = CType(Form.ActiveControl, NuPicklistControl)
            Dim fld As ContactFieldDescriptor = pl.ContactFieldDescriptor

            Try
                ' If reading the name fails, a message is shown and the result stays Nothing.
                GetContactFieldName = fld.Name
            Catch e As Exception
                System.Windows.Forms.MessageBox.Show("That field is empty.")
            End Try

        End If

    End Function

    Private Function GetCompanyFieldName() As String

        Dim form As ContainerControl = CType(m_ACTAPP.CurrentView, ContainerControl)
        If TypeOf form.ActiveControl Is CompanyPickListControl Then

            Dim pl As CompanyPickListControl = CType(form.ActiveControl, CompanyPickListControl)
            Dim fld As Act.Framework.Companies.CompanyFieldDescriptor = pl.CompanyFieldDescriptor


            Try
                GetCompanyFieldName = fld.Name
            Catch e As Exception
                MessageBox.Show("Unable to retrieve current field name", "EntryTrigger", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End If

    End Function

    Private Function GetGroupFieldName() As String

        Dim form As ContainerControl = CType(m_ACTAPP.CurrentView, ContainerControl)
        If TypeOf form.ActiveControl Is GroupPickListControl Then

            Dim pl As GroupPickListControl = CType(form.ActiveControl, GroupPickListControl)
            Dim fld As Act.Framework.Groups.GroupFieldDescriptor = pl.GroupFieldDescriptor


            Try
                GetGroupFieldName = fld.Name
            Catch e As Exception
                MessageBox.Show("Unable to retrieve current field name", "EntryTrigger", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End If

    End Function

End Module
