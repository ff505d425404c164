' Replacement for the maker's shared library (Fenmelix.Act.Controls): the trial dialog. The trial
' stays in force: days are counted from the first use and no code is accepted.
Imports System.Globalization

Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' The day of first use is kept as FirstUse (yyyy-MM-dd) under HKCU\AppKey\Trial, written the
    ''' first time the dialog is made. The dialog shows the days left of TrialDays; while some are
    ''' left, Continue closes it with OK, and once none are (or FirstUse cannot be read) only Cancel
    ''' remains. A user name and code typed here are checked with the standard and the pro
    ''' registration info; an accepted code would be saved under HKCU\AppKey\Registration (user name
    ''' = code) and close the dialog with OK, a refused one gets a message.
    ''' </summary>
    Public Class FormTrial
        Inherits Form

        Private ReadOnly m_Infos() As FenmelixRegistrationInfo
        Private ReadOnly m_AppKey As String
        Private ReadOnly m_AppName As String
        Private ReadOnly txtUserName As TextBox
        Private ReadOnly txtRegCode As TextBox

        Public Sub New(ByVal StdInfo As FenmelixRegistrationInfo, ByVal ProInfo As FenmelixRegistrationInfo,
                       ByVal AppName As String, ByVal SoftwareCode As String, ByVal TrialDays As Integer, ByVal AppKey As String)
            m_Infos = New FenmelixRegistrationInfo() {StdInfo, ProInfo}
            m_AppKey = AppKey
            m_AppName = AppName
            Dim DaysLeft As Integer = GetDaysLeft(TrialDays)

            SetUp(Me, "FormTrial", AppName & " - Trial version", 420, 200)
            Dim Status As String
            If DaysLeft > 0 Then
                Status = "This is a trial version of " & AppName & ". " & DaysLeft & " of its " & TrialDays & " trial days are left."
            Else
                Status = "The " & TrialDays & "-day trial of " & AppName & " has ended."
            End If
            AddLabel(Me, "lblStatus", Status, 12, 12, 396, 34)
            AddLabel(Me, "lblRegister", "To register " & AppName & " (" & SoftwareCode & "), type your user name and registration code:", 12, 52, 396, 34)
            AddLabel(Me, "lblUserName", "User name:", 12, 93, 80)
            txtUserName = AddTextBox(Me, "txtUserName", StdInfo.Username, 96, 90, 312)
            AddLabel(Me, "lblRegCode", "Code:", 12, 125, 80)
            txtRegCode = AddTextBox(Me, "txtRegCode", "", 96, 122, 312)

            AddHandler AddButton(Me, "btnRegister", "Register", 126, 162, DialogResult.None).Click, AddressOf Register
            Dim btnContinue As Button = AddButton(Me, "btnContinue", "Continue", 222, 162, DialogResult.OK)
            btnContinue.Enabled = DaysLeft > 0
            CancelButton = AddButton(Me, "btnCancel", "Cancel", 318, 162, DialogResult.Cancel)
            If btnContinue.Enabled Then AcceptButton = btnContinue
        End Sub

        ''' <summary>
        ''' Records today as the first use when none is recorded, then counts the days left.
        ''' </summary>
        Private Function GetDaysLeft(ByVal TrialDays As Integer) As Integer
            Dim Key As RegistryKey = Registry.CurrentUser.CreateSubKey(m_AppKey & "\Trial")
            Dim Stored As Object = Key.GetValue("FirstUse")
            If Stored Is Nothing Then
                Stored = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                Key.SetValue("FirstUse", Stored)
            End If
            Key.Close()
            Dim FirstUse As Date
            If Not Date.TryParseExact(CStr(Stored), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, FirstUse) Then Return 0
            Return Math.Min(TrialDays, Math.Max(0, TrialDays - CInt((Date.Today - FirstUse).TotalDays)))
        End Function

        Private Sub Register(ByVal sender As Object, ByVal e As EventArgs)
            For Each Info As FenmelixRegistrationInfo In m_Infos
                Info.Username = txtUserName.Text.Trim()
                Info.RegCode = txtRegCode.Text.Trim()
                If Info.Registered Then
                    Dim Key As RegistryKey = Registry.CurrentUser.CreateSubKey(m_AppKey & "\Registration")
                    Key.SetValue(Info.Username, Info.RegCode)
                    Key.Close()
                    DialogResult = DialogResult.OK
                    Return
                End If
            Next
            MessageBox.Show("Sorry. This is not a valid registration code!", m_AppName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

    End Class

End Namespace
