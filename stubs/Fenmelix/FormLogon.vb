' Replacement for the maker's shared library (Fenmelix.Act.Controls): the database logon dialog.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' Asks for the database path (filled with DatabasePath) and the user's password. After OK,
    ''' ReturnedDB and ReturnedPassword hold what was typed.
    ''' </summary>
    Public Class FormLogon
        Inherits Form

        Private ReadOnly txtDatabase As TextBox
        Private ReadOnly txtPassword As TextBox

        Public Sub New(ByVal DatabaseName As String, ByVal DatabasePath As String, ByVal User As String)
            SetUp(Me, "FormLogon", "Log on", 420, 150)
            AddLabel(Me, "lblPrompt", "Log on to the database " & DatabaseName & " as " & User & ":", 12, 12, 396)
            AddLabel(Me, "lblDatabase", "Database:", 12, 43, 80)
            txtDatabase = AddTextBox(Me, "txtDatabase", DatabasePath, 96, 40, 312)
            AddLabel(Me, "lblPassword", "Password:", 12, 75, 80)
            txtPassword = AddTextBox(Me, "txtPassword", "", 96, 72, 312)
            txtPassword.PasswordChar = "*"c
            AcceptButton = AddButton(Me, "btnOK", "OK", 222, 112, DialogResult.OK)
            CancelButton = AddButton(Me, "btnCancel", "Cancel", 318, 112, DialogResult.Cancel)
            ActiveControl = txtPassword
        End Sub

        Public ReadOnly Property ReturnedDB() As String
            Get
                Return txtDatabase.Text
            End Get
        End Property

        Public ReadOnly Property ReturnedPassword() As String
            Get
                Return txtPassword.Text
            End Get
        End Property

    End Class

End Namespace
