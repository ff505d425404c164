' Replacement for the maker's shared library (Fenmelix.Act.Controls): the toolbar integration
' settings.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' Two check boxes: whether the program's button also goes on the company views' and the group
    ''' views' toolbars. They start from, and OK saves them to, the values ToolbarCompany and
    ''' ToolbarGroup (1 or 0) under HKCU\AppKey\Application\Integrate.
    ''' </summary>
    Public Class FormIntegrate
        Inherits Form

        Private ReadOnly m_KeyName As String
        Private ReadOnly chkCompany As CheckBox
        Private ReadOnly chkGroup As CheckBox

        Public Sub New(ByVal FormIcon As Icon, ByVal AppKey As String)
            m_KeyName = AppKey & "\Application\Integrate"
            SetUp(Me, "FormIntegrate", "Integration", 300, 130)
            If FormIcon IsNot Nothing Then Icon = FormIcon
            AddLabel(Me, "lblPrompt", "Also show the button on the toolbars of:", 12, 12, 276)
            Dim Key As RegistryKey = Registry.CurrentUser.CreateSubKey(m_KeyName)
            chkCompany = New CheckBox With {.Name = "chkCompany", .Text = "Company views", .Location = New Point(24, 36), .Width = 250,
                                            .Checked = CInt(Key.GetValue("ToolbarCompany", 0)) <> 0}
            chkGroup = New CheckBox With {.Name = "chkGroup", .Text = "Group views", .Location = New Point(24, 60), .Width = 250,
                                          .Checked = CInt(Key.GetValue("ToolbarGroup", 0)) <> 0}
            Key.Close()
            Controls.Add(chkCompany)
            Controls.Add(chkGroup)
            Dim OK As Button = AddButton(Me, "btnOK", "OK", 102, 92, DialogResult.OK)
            AddHandler OK.Click, AddressOf Save
            AcceptButton = OK
            CancelButton = AddButton(Me, "btnCancel", "Cancel", 198, 92, DialogResult.Cancel)
        End Sub

        Private Sub Save(ByVal sender As Object, ByVal e As EventArgs)
            Dim Key As RegistryKey = Registry.CurrentUser.CreateSubKey(m_KeyName)
            Key.SetValue("ToolbarCompany", If(chkCompany.Checked, 1, 0))
            Key.SetValue("ToolbarGroup", If(chkGroup.Checked, 1, 0))
            Key.Close()
        End Sub

    End Class

End Namespace
