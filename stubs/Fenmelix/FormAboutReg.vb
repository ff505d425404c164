' Replacement for the maker's shared library (Fenmelix.Act.Controls): the about and registration
' dialog.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' Shows the program's name, version and whether Info is registered, with boxes for a user name
    ''' and code. Register copies them into Info.Username and Info.RegCode and closes with OK; Close
    ''' closes with Cancel. The dialog may be shown more than once.
    ''' </summary>
    Public Class FormAboutReg
        Inherits Form

        Private ReadOnly m_Info As FenmelixRegistrationInfo
        Private ReadOnly txtUserName As TextBox
        Private ReadOnly txtRegCode As TextBox

        Public Sub New(ByVal AppName As String, ByVal Version As String, ByVal Info As FenmelixRegistrationInfo)
            m_Info = Info
            SetUp(Me, "FormAboutReg", "About " & AppName, 420, 190)
            Dim lblName As Label = AddLabel(Me, "lblName", AppName, 12, 12, 396)
            lblName.Font = New Font(Font, FontStyle.Bold)
            AddLabel(Me, "lblVersion", "Version " & Version, 12, 36, 396)
            Dim Status As String = "Unregistered (trial version)"
            If Info.Registered Then Status = "Registered to " & Info.Username
            AddLabel(Me, "lblStatus", Status, 12, 60, 396)
            AddLabel(Me, "lblUserName", "User name:", 12, 95, 80)
            txtUserName = AddTextBox(Me, "txtUserName", Info.Username, 96, 92, 312)
            AddLabel(Me, "lblRegCode", "Code:", 12, 127, 80)
            txtRegCode = AddTextBox(Me, "txtRegCode", If(Info.Registered, Info.RegCode, ""), 96, 124, 312)
            Dim btnRegister As Button = AddButton(Me, "btnRegister", "Register", 222, 154, DialogResult.OK)
            AddHandler btnRegister.Click, AddressOf Register
            CancelButton = AddButton(Me, "btnClose", "Close", 318, 154, DialogResult.Cancel)
        End Sub

        Private Sub Register(ByVal sender As Object, ByVal e As EventArgs)
            m_Info.Username = txtUserName.Text.Trim()
            m_Info.RegCode = txtRegCode.Text.Trim()
        End Sub

    End Class

End Namespace
