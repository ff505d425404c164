' Replacement for the maker's shared library (Fenmelix.Act.Controls): the choice of target records.
Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' Lets the user pick the records to work on. After OK, ReturnedValue is 0 (current record),
    ''' 1 (current lookup) or 2 (all records).
    ''' </summary>
    Public Class FormLookup
        Inherits Form

        Private ReadOnly Choices() As RadioButton

        Public Sub New(ByVal FormIcon As Icon, ByVal Title As String, ByVal Prompt As String)
            SetUp(Me, "FormLookup", Title, 300, 160)
            If FormIcon IsNot Nothing Then Icon = FormIcon
            AddLabel(Me, "lblPrompt", Prompt, 12, 12, 276)
            Choices = New RadioButton() {
                New RadioButton With {.Name = "rbCurrentRecord", .Text = "Current record", .Checked = True},
                New RadioButton With {.Name = "rbCurrentLookup", .Text = "Current lookup"},
                New RadioButton With {.Name = "rbAllRecords", .Text = "All records"}}
            For i As Integer = 0 To Choices.Length - 1
                Choices(i).Location = New Point(24, 36 + 24 * i)
                Choices(i).Width = 250
                Controls.Add(Choices(i))
            Next
            AcceptButton = AddButton(Me, "btnOK", "OK", 102, 122, DialogResult.OK)
            CancelButton = AddButton(Me, "btnCancel", "Cancel", 198, 122, DialogResult.Cancel)
        End Sub

        ''' <summary>
        ''' The position of the checked choice: 0, 1 or 2.
        ''' </summary>
        Public ReadOnly Property ReturnedValue() As Integer
            Get
                Return Array.FindIndex(Choices, Function(c) c.Checked)
            End Get
        End Property

    End Class

End Namespace
