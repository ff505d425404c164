' Replacement for the maker's shared library (Fenmelix.Act.Controls): the error dialog.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' Shows an error text (an exception's, say) in a read-only box that can be scrolled and copied.
    ''' </summary>
    Public Class FormError
        Inherits Form

        Public Sub New(ByVal ErrorText As String)
            Me.New("", "", ErrorText)
        End Sub

        ''' <summary>
        ''' AppName and Version go into the title.
        ''' </summary>
        Public Sub New(ByVal AppName As String, ByVal Version As String, ByVal ErrorText As String)
            Dim Title As String = "Error"
            If AppName & Version <> "" Then Title = (AppName & " " & Version).Trim() & " - Error"
            SetUp(Me, "FormError", Title, 480, 300)
            AddLabel(Me, "lblMessage", "An error occurred:", 12, 12, 456)
            Dim Box As TextBox = AddTextBox(Me, "txtError", "", 12, 36, 456)
            Box.Multiline = True
            Box.ReadOnly = True
            Box.ScrollBars = ScrollBars.Both
            Box.WordWrap = False
            Box.Height = 210
            ' The text may use any line breaks; the box shows CR LF ones.
            Box.Text = If(ErrorText, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
            AcceptButton = AddButton(Me, "btnClose", "Close", 378, 262, DialogResult.OK)
            CancelButton = AcceptButton
            ActiveControl = AcceptButton
        End Sub

    End Class

End Namespace
