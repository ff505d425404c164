''' <summary>
''' Dialog for choosing a folder, either typed or picked in a folder browser, and for switching a
''' tracing setting kept in the current user's registry. The argument constructor stores the title,
''' icon, group caption, starting path and browser description, and Load applies them to the
''' controls. Load sets ReturnedLocation to the starting path, and OK replaces it only when the
''' typed folder exists. OK also saves the checkbox to the registry and to bTracingOn, while Cancel
''' closes without touching either.
''' </summary>
Public Class FormBrowseForFolder
    Inherits System.Windows.Forms.Form

    Private m_sFormTitle As String
    Private m_icFormIcon As Icon
    Private m_sGroupBoxText As String
    Private m_sOriginalLocation As String
    Private m_sDescription As String
    ''' <summary>
    ''' True while Load fills the controls, so CheckedChanged does not show the restart notice for
    ''' the stored setting.
    ''' </summary>
    Private bLoading As Boolean

#Region "Windows Form Designer generated code"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub New(ByVal FormTitle As String, ByVal FormIcon As Icon, _
        ByVal GroupboxText As String, _
            ByVal OriginalLocation As String, ByVal Description As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_sFormTitle = FormTitle
        m_icFormIcon = FormIcon
        m_sGroupBoxText = GroupboxText
        m_sOriginalLocation = OriginalLocation
        m_sDescription = Description

    End Sub

#End Region

    Public ReturnedLocation As String

    Private Sub FormBrowseForFolder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        bLoading = True

        Me.Text = m_sFormTitle
        Me.Icon = m_icFormIcon
        Me.grpLocation.Text = m_sGroupBoxText
        Me.txtLocation.Text = m_sOriginalLocation
        Me.ReturnedLocation = m_sOriginalLocation

        ' CreateSubKey opens the Application subkey, creating it if absent; an unset TracingOn
        ' reads as "0", so tracing starts unchecked.
        Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")

        If Key.GetValue("TracingOn", "0") = "1" Then
            Me.chkTracingOn.Checked = True
        Else
            Me.chkTracingOn.Checked = False
        End If
        Key.Close()

        bLoading = False

    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

        Dim oFolder As System.Windows.Forms.FolderBrowserDialog

        oFolder = Me.FolderBrowser
        oFolder.Description = m_sDescription

        ' The browser starts at the typed path only if that folder exists; otherwise it keeps its
        ' previous or default selection.
        If System.IO.Directory.Exists(Me.txtLocation.Text) Then
            oFolder.SelectedPath = Me.txtLocation.Text
        End If

        If oFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.txtLocation.Text = oFolder.SelectedPath
        End If

        oFolder = Nothing

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        If System.IO.Directory.Exists(Me.txtLocation.Text) Then
            ReturnedLocation = Me.txtLocation.Text
            btnOK.DialogResult = DialogResult.OK
        Else
            MessageBox.Show("This file does not exist!", "Invalid File Specified", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The dialog stays open, so the location can be corrected.
            Exit Sub
        End If

        bTracingOn = Me.chkTracingOn.Checked
        Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
        ' CInt(True) is -1 in Visual Basic, so Abs stores 1 when checked and 0 when unchecked,
        ' matching the "1" test in Load.
        Key.SetValue("TracingOn", Math.Abs(CInt(Me.chkTracingOn.Checked)))
        Key.Close()

        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub chkTracingOn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTracingOn.CheckedChanged

        ' The notice appears only for a user change, and only when tracing is turned on.
        If Not bLoading Then
            If Me.chkTracingOn.Checked Then
                MessageBox.Show("Tracing has been enable. Please close and restart TriggerCalc.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If

    End Sub


End Class
