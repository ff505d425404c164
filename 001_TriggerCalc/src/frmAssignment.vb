' A dialog for assigning one trigger file to a single contact, company or group field, and for
' choosing whether it fires on change or on exit. Each constructor records the field and any
' trigger already known. Load then works out the current assignment and fills the combo with
' matching trigger files. OK writes the choice through clsTrigger and records it in iniTemp under
' a "Table.Column" section. The shared fields carry the field, the trigger kind and the clsTrigger
' instance from Load to OK.
Option Explicit On 

Imports Act.UI
Imports Act.Framework.Core
Imports Act.Framework.ComponentModel

Public Class frmAssignment

    ''' <summary>
    ''' Non-empty ChangeTrigger or ExitTrigger means the caller already knows the assignment. If
    ''' both are empty, Load looks the assignment up instead. The company and group constructors
    ''' below follow the same pattern.
    ''' </summary>
    Public Sub New(ByVal Field As Act.Framework.Contacts.ContactFieldDescriptor, ByVal ChangeTrigger As String, ByVal ExitTrigger As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        _cField = Field
        _FieldType = FieldType.Contact
        _FieldName = Field.DisplayName
        _ChangeTrigger = ChangeTrigger
        _ExitTrigger = ExitTrigger
    End Sub

    Public Sub New(ByVal Field As Act.Framework.Companies.CompanyFieldDescriptor, ByVal ChangeTrigger As String, ByVal ExitTrigger As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        _cpField = Field
        _FieldType = FieldType.Company
        _FieldName = Field.DisplayName
        _ChangeTrigger = ChangeTrigger
        _ExitTrigger = ExitTrigger
    End Sub

    Public Sub New(ByVal Field As Act.Framework.Groups.GroupFieldDescriptor, ByVal ChangeTrigger As String, ByVal ExitTrigger As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        _gField = Field
        _FieldType = FieldType.Group
        _FieldName = Field.DisplayName
        _ChangeTrigger = ChangeTrigger
        _ExitTrigger = ExitTrigger
    End Sub

    ''' <summary>
    ''' The title shows the field's display name. For whichever field kind was set, a clsTrigger is
    ''' built and the assigned trigger file and its kind are resolved. The list is then filled, and
    ''' the matching radio button is checked.
    ''' </summary>
    Private Sub frmAssign_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = _FieldName

        Select Case _FieldType
            Case FieldType.Contact

                tTrigger = New clsTrigger(_cField)

                ' A supplied Change value wins over Exit. For example, Change="" and Exit="x.trg"
                ' gives ExitTrigger with fAssigned built from "x.trg".
                If (_ChangeTrigger = "") AndAlso (_ExitTrigger = "") Then
                    fAssigned = GetAssignedTriggerFile(tTrigger, TypeOfTrigger)
                Else
                    If (_ChangeTrigger <> "") Then
                        TypeOfTrigger = Act.Framework.Database.FieldProperty.ChangeTrigger
                        fAssigned = New FileInfoExt(_ChangeTrigger, Prefixes)
                    Else
                        TypeOfTrigger = Act.Framework.Database.FieldProperty.ExitTrigger
                        fAssigned = New FileInfoExt(_ExitTrigger, Prefixes)
                    End If
                End If

            Case FieldType.Company

                tTrigger = New clsTrigger(_cpField)

                If (_ChangeTrigger = "") AndAlso (_ExitTrigger = "") Then
                    fAssigned = GetAssignedTriggerFile(tTrigger, TypeOfTrigger)
                Else
                    If (_ChangeTrigger <> "") Then
                        TypeOfTrigger = Act.Framework.Database.FieldProperty.ChangeTrigger
                        fAssigned = New FileInfoExt(_ChangeTrigger, Prefixes)
                    Else
                        TypeOfTrigger = Act.Framework.Database.FieldProperty.ExitTrigger
                        fAssigned = New FileInfoExt(_ExitTrigger, Prefixes)
                    End If
                End If

            Case FieldType.Group

                tTrigger = New clsTrigger(_gField)

                If (_ChangeTrigger = "") AndAlso (_ExitTrigger = "") Then
                    fAssigned = GetAssignedTriggerFile(tTrigger, TypeOfTrigger)
                Else
                    If (_ChangeTrigger <> "") Then
                        TypeOfTrigger = Act.Framework.Database.FieldProperty.ChangeTrigger
                        fAssigned = New FileInfoExt(_ChangeTrigger, Prefixes)
                    Else
                        TypeOfTrigger = Act.Framework.Database.FieldProperty.ExitTrigger
                        fAssigned = New FileInfoExt(_ExitTrigger, Prefixes)
                    End If
                End If

        End Select

        PopulateTriggersList(fAssigned, _FieldType)

        ' Any other value, including an unset one, falls back to the Change button.
        Select Case TypeOfTrigger
            Case Act.Framework.Database.FieldProperty.ChangeTrigger
                Me.rbChangeTrigger.Checked = True
            Case Act.Framework.Database.FieldProperty.ExitTrigger
                Me.rbExitTrigger.Checked = True
            Case Else
                Me.rbChangeTrigger.Checked = True
        End Select

        ' -1 means the assigned trigger was not listed or there is none, so index 0, the "_None"
        ' entry, is shown.
        If (Me.cboTriggers.SelectedIndex = -1) Then
            Me.cboTriggers.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Turns the form's field into the generic FieldDescriptor that ModifyTriggers needs. The INI
    ''' section is keyed as "Table.Column".
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Dim fDescriptor As Act.Framework.Database.FieldDescriptor

        Select Case _FieldType
            Case FieldType.Contact
                fDescriptor = GetFieldDescriptor(_cField)
            Case FieldType.Company
                fDescriptor = GetFieldDescriptor(_cpField)
            Case FieldType.Group
                fDescriptor = GetFieldDescriptor(_gField)
        End Select

        Dim sSection As String = fDescriptor.TableName & "." & fDescriptor.ColumnName
        Dim sTrigger As String

        ' Index 0 is always "_None" from PopulateTriggersList, so only a higher index is a real
        ' trigger.
        If (Me.cboTriggers.SelectedIndex > 0) Then

            ' The command assigned is the same-named executable. For example,
            ' "C:\data\Contact_x.trg" becomes "C:\data\Contact_x.exe". Replace changes every
            ' ".trg" in the path, not just the extension.
            sTrigger = Me.cboTriggers.SelectedItem.FullName.Replace(".trg", ".exe")

            If Me.rbChangeTrigger.Checked Then
                ' EntryTrigger.exe fills the entry slot and the chosen program fills the change
                ' slot with exit left empty. In the INI, the unused key is blanked so that only
                ' Change or Exit holds a value.
                tTrigger.ModifyTriggers(fDescriptor, sEntryTriggerEXE, sTrigger, Nothing)

                iniTemp.Write(sSection, "Change", sTrigger)
                iniTemp.Write(sSection, "Exit", "")
            Else
                tTrigger.ModifyTriggers(fDescriptor, sEntryTriggerEXE, Nothing, sTrigger)

                iniTemp.Write(sSection, "Change", "")
                iniTemp.Write(sSection, "Exit", sTrigger)
            End If
        Else
            ' "_None" clears all three trigger slots and both INI keys.
            tTrigger.ModifyTriggers(fDescriptor, Nothing, Nothing, Nothing)

            iniTemp.Write(sSection, "Change", "")
            iniTemp.Write(sSection, "Exit", "")
        End If

        Me.DialogResult = DialogResult.OK

        Me.Close()

    End Sub

    ''' <summary>
    ''' Does a linear search of every field of the record type for the first one with the same
    ''' column name. With no match, the function ends and returns Nothing, the VB default for a
    ''' reference type. The company and group overloads differ only in record type.
    ''' </summary>
    Private Function GetFieldDescriptor(ByVal Field As Act.Framework.Contacts.ContactFieldDescriptor) As Act.Framework.Database.FieldDescriptor

        Dim fdcDescriptors As Act.Framework.Database.FieldDescriptorCollection = ACTFM.Fields.GetFields(Act.Framework.RecordType.Contact)

        For i As Integer = 0 To fdcDescriptors.Count - 1
            If fdcDescriptors(i).ColumnName = Field.ColumnName Then
                Return fdcDescriptors(i)
            End If
        Next

    End Function

    Private Function GetFieldDescriptor(ByVal Field As Act.Framework.Companies.CompanyFieldDescriptor) As Act.Framework.Database.FieldDescriptor

        Dim fdcDescriptors As Act.Framework.Database.FieldDescriptorCollection = ACTFM.Fields.GetFields(Act.Framework.RecordType.Company)

        For i As Integer = 0 To fdcDescriptors.Count - 1
            If fdcDescriptors(i).ColumnName = Field.ColumnName Then
                Return fdcDescriptors(i)
            End If
        Next

    End Function

    Private Function GetFieldDescriptor(ByVal Field As Act.Framework.Groups.GroupFieldDescriptor) As Act.Framework.Database.FieldDescriptor

        Dim fdcDescriptors As Act.Framework.Database.FieldDescriptorCollection = ACTFM.Fields.GetFields(Act.Framework.RecordType.Group)

        For i As Integer = 0 To fdcDescriptors.Count - 1
            If fdcDescriptors(i).ColumnName = Field.ColumnName Then
                Return fdcDescriptors(i)
            End If
        Next

    End Function

    ''' <summary>
    ''' Rebuilds the combo from the files directly in sDataPath; subfolders are not searched.
    ''' "_None" is added first so that it always sits at index 0.
    ''' </summary>
    Private Sub PopulateTriggersList(ByVal DefaultTrigger As FileInfoExt, ByVal FieldType As FieldType)

        Me.cboTriggers.SuspendLayout()
        Me.cboTriggers.Items.Clear()
        Me.cboTriggers.ResetText()
        Me.cboTriggers.DisplayMember = "TruncatedFileName"

        Me.cboTriggers.Items.Add(cNone)

        Dim fiTrigger As FileInfoExt
        Dim iIndex As Integer
        Dim iniTrigger As IniReader

        Dim sFiles() As String = System.IO.Directory.GetFiles(sDataPath)

        For Each strFileName As String In sFiles

            fiTrigger = New FileInfoExt(strFileName, Prefixes)

            ' A file is kept only if it has the trigger extension and the prefix for this field
            ' kind. Its [DB] Path must also equal the current database path, which filters out
            ' triggers made for other databases.
            If (fiTrigger.Extension = cExtensionTriggerFile) Then
                ' Prefixes is indexed by the enum's integer value, so its order must match
                ' FieldType. IndexOf accepts the prefix anywhere in the core name, not only at the
                ' start.
                If (fiTrigger.CoreFileName.IndexOf(Prefixes(CInt(FieldType))) > -1) Then

                    iniTrigger = New IniReader(fiTrigger.Fullname)

                    If iniTrigger.GetKeyValue("DB", "Path", "") = sDatabasePath Then
                        iIndex = Me.cboTriggers.Items.Add(fiTrigger)
                        If Not DefaultTrigger Is Nothing Then
                            ' If several files share the default's core name, the last one added
                            ' stays selected.
                            If fiTrigger.CoreFileName = DefaultTrigger.CoreFileName Then
                                Me.cboTriggers.SelectedIndex = iIndex
                            End If
                        End If
                    End If

                    ' Each trigger file's reader is closed before the next file is read.
                    iniTrigger.Close(False)
                End If
            End If

        Next

        Me.cboTriggers.ResumeLayout()

    End Sub

#Region " Class Private Variables"

    ''' <summary>
    ''' Only one of these three is set, by whichever constructor ran, and _FieldType tells which.
    ''' </summary>
    Private _cField As Act.Framework.Contacts.ContactFieldDescriptor
    Private _cpField As Act.Framework.Companies.CompanyFieldDescriptor
    Private _gField As Act.Framework.Groups.GroupFieldDescriptor
    Private _FieldType As FieldType
    Private _FieldName As String
    Private _FieldID As String
    Private iniFileTrigger As IniReader
    Public ReturnedValue As String
    Private sAlreadyAdded() As String
    Private bLoading As Boolean = True
    Private fAssigned As FileInfoExt
    ''' <summary>
    ''' Set in Load and used to pick the radio button; OK then reads the buttons rather than this
    ''' field.
    ''' </summary>
    Private TypeOfTrigger As Act.Framework.Database.FieldProperty
    Private _ChangeTrigger As String
    Private _ExitTrigger As String
    ''' <summary>
    ''' Placeholder item always at combo index 0, meaning no trigger.
    ''' </summary>
    Private cNone As String = "_None"
    Private tTrigger As clsTrigger
    ''' <summary>
    ''' Passed to ModifyTriggers as the entry-trigger command whenever a real trigger is chosen.
    ''' </summary>
    Private sEntryTriggerEXE As String = cAppPath & "\EntryTrigger.exe"

#End Region

End Class
