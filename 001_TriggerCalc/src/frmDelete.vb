Public Class frmDelete
    Inherits System.Windows.Forms.Form
    Enum FieldType
        Contact
        Group
        Company
    End Enum

    ''' <summary>
    ''' Noun used to build the caption and the group box text; the constructor sets it from Trigger.
    ''' </summary>
    Private m_sItem As String
    ''' <summary>
    ''' Extension that both filters the list and completes the path of the file to delete.
    ''' </summary>
    Private m_sExtension As Object
    Private m_FieldType As FieldType

    Public Sub New(ByVal FieldType As FieldType, ByVal Trigger As Boolean)
        MyBase.New()

        InitializeComponent()

        ' FieldType picks the prefix from Prefixes that listed and deleted file names must carry.
        m_FieldType = FieldType
        If Trigger Then
            m_sItem = "Calculation Trigger"
            m_sExtension = cExtensionTriggerFile
        Else
            m_sItem = "Calculation"
            m_sExtension = cExtensionCalcFile
        End If
    End Sub
    Private Sub frmDelete_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With Trigger set, the caption reads "Delete Calculation Triggers".
        Me.Text = "Delete " & m_sItem & "s"

        gbSelect.Text = "Select the " & m_sItem & " you want to delete:"

        Populate(m_FieldType)
    End Sub
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' No is the default button, and any answer other than Yes leaves the files untouched.
        If MessageBox.Show("Are you sure you want to delete '" & cboItems.Text & "'?" _
                    , cAppName, MessageBoxButtons.YesNo, MessageBoxIcon.Question _
                    , MessageBoxDefaultButton.Button2) <> System.Windows.Forms.DialogResult.Yes Then Exit Sub

        'Delete the file and exe.
        DeleteFile(cboItems.Text)

        'Remove the item from the combo box.
        cboItems.Items.Remove(cboItems.SelectedItem)

        cboItems.Text = ""
    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        'Close the form
        Me.Close()
    End Sub
    ''' <summary>
    ''' Lists a file only when its extension matches, its core name contains the record type's
    ''' prefix, and its INI DB/Path equals sDatabasePath.
    ''' </summary>
    Private Sub Populate(ByVal FieldType As FieldType)
        Dim aFiles() As String, sFile As String
        Dim oFileInfo As FileInfoExt
        Dim oIniReader As IniReader

        cboItems.Items.Clear()

        aFiles = System.IO.Directory.GetFiles(sDataPath)

        For Each sFile In aFiles
            oFileInfo = New FileInfoExt(sFile, Prefixes)
            If oFileInfo.Extension = m_sExtension Then
                ' IndexOf above -1 accepts the prefix anywhere in the core name, not only at its
                ' start.
                If oFileInfo.CoreFileName.IndexOf(Prefixes(FieldType)) > -1 Then
                    oIniReader = New IniReader(oFileInfo.Fullname)
                    If oIniReader.GetKeyValue("DB", "Path", "") = sDatabasePath Then
                        cboItems.Items.Add(oFileInfo)
                    End If
                    ' Each opened reader is closed, whether or not its file was listed.
                    oIniReader.Close(False)
                End If
            End If
        Next
        ' The combo box shows TruncatedFileName, and that shown text is the name btnDelete_Click
        ' passes to DeleteFile.
        cboItems.DisplayMember = "TruncatedFileName"
    End Sub
    ''' <summary>
    ''' Rebuilds the full path from the displayed name, so the name must match the file once prefix
    ''' and extension are added back.
    ''' </summary>
    Private Sub DeleteFile(ByVal FileName As String)
        Dim oFileInfo As System.IO.FileInfo
        Dim sFile As String

        ' The prefix comes from the record type whose files the list shows, as in Populate.
        sFile = sDataPath & "\" & Prefixes(m_FieldType) & FileName & m_sExtension

        oFileInfo = New System.IO.FileInfo(sFile)
        If oFileInfo.Exists Then oFileInfo.Delete()

        ' A trigger's program lies beside it under the same name (CONT_x.trg, CONT_x.exe); a
        ' calculation has none, so its path is left as is and no longer exists.
        sFile = sFile.Replace(cExtensionTriggerFile, ".exe")
        oFileInfo = New System.IO.FileInfo(sFile)
        If oFileInfo.Exists Then oFileInfo.Delete()

        ' Reloads the list from disk so it shows only files that still exist.
        Populate(m_FieldType)
    End Sub
    Private Sub chkSpecific_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Populate(m_FieldType)
    End Sub
End Class
