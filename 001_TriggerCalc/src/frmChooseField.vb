' Lets the user pick one contact, company or group field, edit the change and exit programs
' attached to it, and list every field whose events launch the trigger program. The constructor
' fixes which of the three field kinds the form serves, and every handler branches on that same
' kind. Load restores the last chosen field from the per-user registry key. Assign reads the
' field's current triggers from temp.txt and hands them to frmAssignment. Close writes the choice
' back and warns about a restart if any assignment dialog was confirmed, while View All scans the
' field descriptors and writes a text report that is then opened.
Imports Microsoft.Win32
Imports System.IO
Partial Public Class frmChooseField
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The field kind must be passed here, before Load runs, because Load and all three buttons
    ''' choose their descriptor type from _FieldType.
    ''' </summary>
    Public Sub New(ByVal FieldType As FieldType)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        _FieldType = FieldType
    End Sub

    ''' <summary>
    ''' Set once by the constructor and never changed afterwards; it selects the Contact, Company or
    ''' Group branch in every handler. A value outside those three leaves the combo unpopulated and
    ''' makes View All write an empty report.
    ''' </summary>
    Private _FieldType As FieldType
    ''' <summary>
    ''' Set when any assignment dialog returns OK and never reset, so closing the form shows the
    ''' restart notice even if later dialogs were cancelled.
    ''' </summary>
    Private bChanged As Boolean = False

#Region " Control Handlers "
    Private Sub frmChooseField_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sLastAssigned As String

        ' CreateSubKey opens the key if it already exists and creates it otherwise. On a first run
        ' LastAssigned is absent, GetValue returns Nothing, and that Nothing is passed to Populate
        ' as the field to preselect.
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
        sLastAssigned = Key.GetValue("LastAssigned")
        ' The key is closed straight after the read; btnClose_Click reopens it later to store the
        ' new choice.
        Key.Close()
        ' All three kinds share one saved LastAssigned value, so a name last chosen on the contact
        ' form is also offered to the company and group forms.
        Select Case _FieldType
            Case FieldType.Contact
                CboTargetField.TypeOfField = CboACTFields.ACTFieldType.Contact
                CboTargetField.Populate(ACTAPP, sLastAssigned)
            Case FieldType.Company
                CboTargetField.TypeOfField = CboACTFields.ACTFieldType.Company
                CboTargetField.Populate(ACTAPP, sLastAssigned)
            Case FieldType.Group
                CboTargetField.TypeOfField = CboACTFields.ACTFieldType.Group
                CboTargetField.Populate(ACTAPP, sLastAssigned)
        End Select
    End Sub

    Private Sub btnAssign_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAssign.Click
        Dim EnterTrigger As String
        Dim ExitTrigger As String

        ' A new reader over temp.txt is built on every click. Triggers are looked up with the
        ' field's internal Name as the section, under the keys Exit and Change.
        iniTemp = New IniReaderOld(cAppPath & "\temp.txt")
        Select Case _FieldType
            Case FieldType.Contact
                Dim ctlDescriptor As Act.Framework.Contacts.ContactFieldDescriptor
                Dim formAssignment As frmAssignment
                ' The implicit conversion relies on the combo items being of the descriptor type
                ' that matches _FieldType.
                ctlDescriptor = CboTargetField.SelectedItem
                ExitTrigger = iniTemp.ReadString(ctlDescriptor.Name, "Exit")
                ' frmAssignment takes the descriptor, then the Change program as the enter
                ' trigger, then the Exit program, in that order.
                EnterTrigger = iniTemp.ReadString(ctlDescriptor.Name, "Change")
                formAssignment = New frmAssignment(ctlDescriptor, EnterTrigger, ExitTrigger)
                ' Only an OK result marks a change; any other result leaves bChanged as it was.
                If formAssignment.ShowDialog = DialogResult.OK Then
                    bChanged = True
                End If
            Case FieldType.Company
                ' Same steps as the contact branch, using company field descriptors.
                Dim ctlDescriptor As Act.Framework.Companies.CompanyFieldDescriptor
                Dim formAssignment As frmAssignment
                ctlDescriptor = CboTargetField.SelectedItem
                ExitTrigger = iniTemp.ReadString(ctlDescriptor.Name, "Exit")
                EnterTrigger = iniTemp.ReadString(ctlDescriptor.Name, "Change")
                formAssignment = New frmAssignment(ctlDescriptor, EnterTrigger, ExitTrigger)
                If formAssignment.ShowDialog = DialogResult.OK Then
                    bChanged = True
                End If
            Case FieldType.Group
                ' Same steps as the contact branch, using group field descriptors.
                Dim ctlDescriptor As Act.Framework.Groups.GroupFieldDescriptor
                Dim formAssignment As frmAssignment
                ctlDescriptor = CboTargetField.SelectedItem
                ExitTrigger = iniTemp.ReadString(ctlDescriptor.Name, "Exit")
                EnterTrigger = iniTemp.ReadString(ctlDescriptor.Name, "Change")
                formAssignment = New frmAssignment(ctlDescriptor, EnterTrigger, ExitTrigger)
                If formAssignment.ShowDialog = DialogResult.OK Then
                    bChanged = True
                End If
        End Select
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' The current selection is saved on close so that Load preselects it the next time the
        ' form opens. Its Name is read late-bound, the same property Assign uses as the temp.txt
        ' section.
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
        Key.SetValue("LastAssigned", CboTargetField.SelectedItem.Name)
        Key.Close()

        ' The notice appears only after at least one confirmed assignment during this form
        ' session.
        If bChanged Then
            MessageBox.Show("You need to close and re-start ACT! for any changes to take effect.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Me.Close()
    End Sub

    Private Sub btnViewAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewAll.Click
        Dim ctlDescriptor() As Act.Framework.Contacts.ContactFieldDescriptor
        Dim comDescriptor() As Act.Framework.Companies.CompanyFieldDescriptor
        Dim groupDescriptor() As Act.Framework.Groups.GroupFieldDescriptor
        Dim i As Integer
        Dim sFile As String
        Dim fsWriter As StreamWriter
        Dim Events As System.Collections.IEnumerator
        Dim fieldEvents As Act.Framework.MutableEntities.FieldEventsAttribute
        Dim ProgramFile As FileInfoExt
        Dim TriggerFile As FileInfoExt

        ' The button stays disabled while the report is built and is enabled again only after the
        ' report has been handed to Process.Start.
        btnViewAll.Enabled = False

        sFile = cAppPath & "\FieldAssignments.txt"
        ' CreateText overwrites any earlier report, so each click writes a fresh list under the
        ' same file name.
        fsWriter = File.CreateText(sFile)

        Select Case _FieldType
            Case FieldType.Contact
                fsWriter.WriteLine("List of Contact Field Assignments")
                fsWriter.WriteLine(Now)
                fsWriter.WriteLine("====================")

                ' Each descriptor's attributes are walked one by one, and only those whose runtime
                ' type name is FieldEventsAttribute are read as event settings.
                ctlDescriptor = ACTAPP.ActFramework.Contacts.GetFieldDescriptors
                For i = 0 To ctlDescriptor.GetUpperBound(0)
                    Events = ctlDescriptor(i).Attributes.GetEnumerator
                    Do While Events.MoveNext
                        If Events.Current.GetType.Name = "FieldEventsAttribute" Then
                            fieldEvents = CType(Events.Current, Act.Framework.MutableEntities.FieldEventsAttribute)
                            ' A field is reported only when its enter event launches
                            ' EntryTrigger.exe from this application's folder. The change and exit
                            ' events are then checked independently, so one field can produce up
                            ' to two lines.
                            If fieldEvents.FieldEnter = "File://" & cAppPath & "\EntryTrigger.exe" Then
                                If fieldEvents.FieldChange <> "None://" Then
                                    ProgramFile = New FileInfoExt(fieldEvents.FieldChange.Replace("File://", ""), Prefixes)
                                    If ProgramFile.Exists Then
                                        If ProgramFile.Extension = ".exe" Then
                                            TriggerFile = New FileInfoExt(ProgramFile.Fullname.Replace(".exe", ".trg"), Prefixes)
                                            If TriggerFile.Exists Then
                                                fsWriter.WriteLine(ctlDescriptor(i).DisplayName & " - On Change: " & ProgramFile.TruncatedFileName)
                                            End If
                                        End If
                                    End If
                                End If
                                ' The exit event goes through the same existence, extension and
                                ' .trg checks but labels its line On Exit.
                                If fieldEvents.FieldLeave <> "None://" Then
                                    ProgramFile = New FileInfoExt(fieldEvents.FieldLeave.Replace("File://", ""), Prefixes)
                                    If ProgramFile.Exists Then
                                        If ProgramFile.Extension = ".exe" Then
                                            TriggerFile = New FileInfoExt(ProgramFile.Fullname.Replace(".exe", ".trg"), Prefixes)
                                            If TriggerFile.Exists Then
                                                fsWriter.WriteLine(ctlDescriptor(i).DisplayName & " - On Exit: " & ProgramFile.TruncatedFileName)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Loop
                Next
            ' Company fields go through the same enter, change and exit checks as contact fields,
            ' under their own header.
            Case FieldType.Company
                fsWriter.WriteLine("List of Company Field Assignments")
                fsWriter.WriteLine(Now)
                fsWriter.WriteLine("====================")

                comDescriptor = ACTAPP.ActFramework.Companies.GetFieldDescriptors
                For i = 0 To comDescriptor.GetUpperBound(0)
                    Events = comDescriptor(i).Attributes.GetEnumerator
                    Do While Events.MoveNext
                        If Events.Current.GetType.Name = "FieldEventsAttribute" Then
                            fieldEvents = CType(Events.Current, Act.Framework.MutableEntities.FieldEventsAttribute)
                            If fieldEvents.FieldEnter = "File://" & cAppPath & "\EntryTrigger.exe" Then
                                If fieldEvents.FieldChange <> "None://" Then
                                    ProgramFile = New FileInfoExt(fieldEvents.FieldChange.Replace("File://", ""), Prefixes)
                                    If ProgramFile.Exists Then
                                        If ProgramFile.Extension = ".exe" Then
                                            TriggerFile = New FileInfoExt(ProgramFile.Fullname.Replace(".exe", ".trg"), Prefixes)
                                            If TriggerFile.Exists Then
                                                fsWriter.WriteLine(comDescriptor(i).DisplayName & " - On Change: " & ProgramFile.TruncatedFileName)
                                            End If
                                        End If
                                    End If
                                End If
                                If fieldEvents.FieldLeave <> "None://" Then
                                    ProgramFile = New FileInfoExt(fieldEvents.FieldLeave.Replace("File://", ""), Prefixes)
                                    If ProgramFile.Exists Then
                                        If ProgramFile.Extension = ".exe" Then
                                            TriggerFile = New FileInfoExt(ProgramFile.Fullname.Replace(".exe", ".trg"), Prefixes)
                                            If TriggerFile.Exists Then
                                                fsWriter.WriteLine(comDescriptor(i).DisplayName & " - On Exit: " & ProgramFile.TruncatedFileName)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Loop
                Next
            ' Group fields go through the same enter, change and exit checks, under their own
            ' header.
            Case FieldType.Group
                fsWriter.WriteLine("List of Group Field Assignments")
                fsWriter.WriteLine(Now)
                fsWriter.WriteLine("====================")

                groupDescriptor = ACTAPP.ActFramework.Groups.GetFieldDescriptors
                For i = 0 To groupDescriptor.GetUpperBound(0)
                    Events = groupDescriptor(i).Attributes.GetEnumerator
                    Do While Events.MoveNext
                        If Events.Current.GetType.Name = "FieldEventsAttribute" Then
                            fieldEvents = CType(Events.Current, Act.Framework.MutableEntities.FieldEventsAttribute)
                            If fieldEvents.FieldEnter = "File://" & cAppPath & "\EntryTrigger.exe" Then
                                If fieldEvents.FieldChange <> "None://" Then
                                    ProgramFile = New FileInfoExt(fieldEvents.FieldChange.Replace("File://", ""), Prefixes)
                                    If ProgramFile.Exists Then
                                        If ProgramFile.Extension = ".exe" Then
                                            TriggerFile = New FileInfoExt(ProgramFile.Fullname.Replace(".exe", ".trg"), Prefixes)
                                            If TriggerFile.Exists Then
                                                fsWriter.WriteLine(groupDescriptor(i).DisplayName & " - On Change: " & ProgramFile.TruncatedFileName)
                                            End If
                                        End If
                                    End If
                                End If
                                If fieldEvents.FieldLeave <> "None://" Then
                                    ProgramFile = New FileInfoExt(fieldEvents.FieldLeave.Replace("File://", ""), Prefixes)
                                    If ProgramFile.Exists Then
                                        If ProgramFile.Extension = ".exe" Then
                                            TriggerFile = New FileInfoExt(ProgramFile.Fullname.Replace(".exe", ".trg"), Prefixes)
                                            If TriggerFile.Exists Then
                                                fsWriter.WriteLine(groupDescriptor(i).DisplayName & " - On Exit: " & ProgramFile.TruncatedFileName)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Loop
                Next
        End Select

        ' The writer is flushed and closed before Process.Start, so the program associated with
        ' .txt files opens the complete report rather than a partly written or locked file.
        fsWriter.Flush()
        fsWriter.Close()
        System.Diagnostics.Process.Start(sFile)
        btnViewAll.Enabled = True
    End Sub

#End Region

End Class
