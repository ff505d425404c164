' Replacement for the maker's shared library (Fenmelix.Act.Controls): helpers that build its
' dialogs in code.
Namespace Fenmelix.Act.Controls

    Friend Module DialogLayout

        ''' <summary>
        ''' Makes Dialog a fixed, centred dialog of the given client size.
        ''' </summary>
        Public Sub SetUp(ByVal Dialog As Form, ByVal Name As String, ByVal Title As String, ByVal Width As Integer, ByVal Height As Integer)
            Dialog.Name = Name
            Dialog.Text = Title
            Dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            Dialog.MaximizeBox = False
            Dialog.MinimizeBox = False
            Dialog.ShowInTaskbar = False
            Dialog.StartPosition = FormStartPosition.CenterScreen
            Dialog.ClientSize = New Size(Width, Height)
        End Sub

        Public Function AddLabel(ByVal Dialog As Form, ByVal Name As String, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, Optional ByVal Height As Integer = 20) As Label
            Dim l As New Label With {.Name = Name, .Text = Text, .Location = New Point(X, Y), .Size = New Size(Width, Height)}
            Dialog.Controls.Add(l)
            Return l
        End Function

        Public Function AddTextBox(ByVal Dialog As Form, ByVal Name As String, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer) As TextBox
            Dim t As New TextBox With {.Name = Name, .Text = Text, .Location = New Point(X, Y), .Width = Width}
            Dialog.Controls.Add(t)
            Return t
        End Function

        ''' <summary>
        ''' A button that closes the dialog with Result, unless Result is None.
        ''' </summary>
        Public Function AddButton(ByVal Dialog As Form, ByVal Name As String, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer, ByVal Result As DialogResult) As Button
            Dim b As New Button With {.Name = Name, .Text = Text, .Location = New Point(X, Y), .Size = New Size(90, 26), .DialogResult = Result}
            Dialog.Controls.Add(b)
            Return b
        End Function

    End Module

End Namespace
