' Sets up the plug-in's shared state and runs LaunchIt, the entry point the host calls with its
' application object and an optional trigger name. LaunchIt records the host window and current
' view, and logs on to the host framework if it is not already logged on. For the logon it uses a
' password decrypted from per-database registry entries, and LogonFM falls back to a logon form
' that saves the path and an encrypted password. It then checks registration or shows the trial
' form, and either runs the named trigger's calculations in frmCalc or opens FormMain. The module
' fields are shared with those forms, and the Key field is reassigned by LaunchIt and by each
' registry helper.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms

Imports Act.Framework
Imports Act.Framework.ComponentModel
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups

Imports Act.UI
Imports Act.UI.Core
Imports Act.Shared.UI
Imports Act.Shared.Collections

Imports Fenmelix.Act.UI.PickListControlPlugIn
Imports Act.UI.PickList

Imports Fenmelix.Act.Controls


Imports Act.Framework.Activities

Public Module Module1
    Public cAppName As String = "TriggerCalc"
    Public cAppVersion As String = "4.4.04"
    Public cSoftwareCode As String = "TGC"
    ''' <summary>
    ''' Trial length handed to FormTrial when the stored registration code is not valid.
    ''' </summary>
    Public cTrialDays As Integer = 21
    ''' <summary>
    ''' Filled from the decrypted registry value only when the database path is already known.
    ''' Otherwise it keeps its earlier value (Nothing at first) and is passed to LogonFM as is.
    ''' </summary>
    Dim sPassWord As String
    ''' <summary>
    ''' Foreground window captured at launch and brought back to the front after the plug-in's forms
    ''' close.
    ''' </summary>
    Public ACThwnd As Integer
    '*************************************************************************
    Public ExpRegTemp As FenmelixRegistrationInfo
    ''' <summary>
    ''' Standard and pro registration descriptors. LaunchIt copies the stored code and user name
    ''' into one of them and keeps it in ExpReg, and FormTrial receives both.
    ''' </summary>
    Public ExpRegStd As New FenmelixRegistrationInfo(2, 14, 3, "1,8,?,7,2,?,9,1,5,?,4,6,8,10", "TRIGGERCALCPRO")
    Public ExpRegPro As New FenmelixRegistrationInfo(2, 17, 4, "6,8,?,3,12,?,5,7,?,?,4,6,9,10,1,11,2", "TRIGGERCALCPROPRO")
    Public ExpReg As FenmelixRegistrationInfo
    '*************************************************************************
    Public Key As RegistryKey
    Private StartupKey As RegistryKey
    Public frmMain As FormMain
    ''' <summary>
    ''' Registry root under HKEY_CURRENT_USER for this plug-in. The Registration, Application,
    ''' TempValues and FieldHandles subkeys sit below it.
    ''' </summary>
    Public cAppKey As String = "Software\Fenmelix\" & cAppName
    Public ACTFM As New Act.Framework.ActFramework
    Public ACTAPP As Act.UI.ActApplication
    Public IniFile As IniReader
    Public sDBName As String
    ''' <summary>
    ''' Application.StartupPath is the host executable's folder. sDataPath is only a default, which
    ''' LaunchIt replaces with the Application\DataFile registry value.
    ''' </summary>
    Public cAppPath As String = Application.StartupPath & "\Plugins\Fenmelix\" & cAppName
    Public sDataPath As String = cAppPath & "\Data"
    Public fACTdbFile As FileInfoExt
    ''' <summary>
    ''' Passed to every FileInfoExt. A trigger's GetPrefix result is put before each calculation
    ''' name, so its calculation files are found under the trigger's own prefix.
    ''' </summary>
    Public Prefixes() As String = {"CONT_", "GRP_", "COMP_"}
    Public ex As Exception
    Public sDatabasePath As String
    Public sCurrentUserName As String
    Public sCurrentViewName As String
    ''' <summary>
    ''' Wizard page texts for calculations, by index: 0 create, 1 edit, 2 target field, 3
    ''' calculation. sTitlesT and sDescrsT are the same pages for triggers.
    ''' </summary>
    Public sTitles() As String = {"Create a new calculation", _
                                  "Edit a calculation", _
                                  "Target field and overwriting conditions", _
                                  "Calculation"}
    Public sDescrs() As String = {"Choose a name for the calculation. The type of records automatically matches the current view.", _
                                 "Select the calculation that you want to edit. The type of calculation (contact, company, group) automatically matches the current view.", _
                                 "Select a target field as well as overwriting conditions.", _
                                 "Enter the calculation you want to perform."}
    Public sTitlesT() As String = {"Create a new calculation trigger", _
                                  "Edit a calculation trigger", _
                                  "Records to be modified", _
                                  "Calculations list"}
    Public sDescrsT() As String = {"Choose a name for the calculation trigger. The type of records automatically matches the current view.", _
                                "Select the calculation trigger you want to edit. The type of calculation trigger(contact, company, group) automatically matches the current view.", _
                                "Choose which records you want to modify. This setting is used in automatic mode only.", _
                                "Choose the calculations you want the calculation trigger to perform."}
    Public cExtensionCalcFile As String = ".cal"
    Public cExtensionTriggerFile As String = ".trg"
    Public sCurrentTargetFieldValue As String
    Public bNewTrigger As Boolean
    Public bNewCalc As Boolean
    Public bFormatFunction As Boolean

    Public Version As VersionType
    Public cNotStored As String = "dslkjsdlkfjeuroiuwerj"

    Public cCurrentContact As Contact
    Public cCurrentGroup As Group
    Public cCurrentCompany As Company
    Public OperationCancelled As Boolean

    ''' <summary>
    ''' Set once registration passes or the trial form returns OK. Later launches in the same
    ''' process then skip the registration check.
    ''' </summary>
    Public bAllowed As Boolean = False
    ''' <summary>
    ''' When true, LaunchIt appends a session header and each resolved calculation file path to
    ''' Trace.log.
    ''' </summary>
    Public bTracingOn As Boolean
    Public TraceFilePath As String = Module1.cAppPath & "\Trace.log"
    Public swTraceFile As StreamWriter
    Public iniTemp As IniReaderOld

    ''' <summary>
    ''' LaunchIt clears it when the database file exists. LogonFM reads it to decide whether the
    ''' file's full name or the passed path is stored in the registry.
    ''' </summary>
    Public Bug As Boolean

    Public Event EventResult(ByVal Result)
    Public Enum FieldType
        Contact
        Group
        Company
    End Enum

    ''' <summary>
    ''' NA is -1, so the remaining members are numbered from 0.
    ''' </summary>
    Public Enum Target
        NA = -1
        CurrentRecord
        CurrentLookup
        All
        PromptMe
    End Enum

    Public Enum Overwrite
        Never
        Append
        OnlyIfNotEmpty
        Always
    End Enum

    Public Enum VersionType
        Regular
        Pro
    End Enum

    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer
    Private Declare Function GetForegroundWindow Lib "user32" () As Integer
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    ''' <summary>
    ''' Used with GW_CHILD and GW_HWNDNEXT to step from a window to its first child and then to its
    ''' siblings.
    ''' </summary>
    Public Declare Function GetWindow Lib "user32" (ByVal hwnd As Integer, ByVal wCmd As Integer) As Integer
    ''' <summary>
    ''' lParam is declared as String so WM_GETTEXT can write the window text into a preallocated
    ''' buffer.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    Public Const GW_CHILD = 5
    Public Const GW_HWNDNEXT = 2
    Private Const WM_GETTEXT As Integer = &HD
    Private Const WM_GETTEXTLENGTH As Integer = &HE

    Public Sub Main()

    End Sub

    Public Sub LaunchIt(ByVal ACTAPPL As ActApplication, ByVal TriggerName As String)
        ' Each handler is attached once, however often the host launches.
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException
        RemoveHandler Application.ThreadException, AddressOf GlobalExceptionControl
        AddHandler Application.ThreadException, AddressOf GlobalExceptionControl

        ACTAPP = ACTAPPL
        ' Read before any of this plug-in's forms is shown, so it is the window that was active
        ' when the host called in.
        ACThwnd = GetForegroundWindow()

        Try
            sCurrentViewName = ACTAPP.CurrentViewName
        Catch ex As Exception
            MessageBox.Show("Unable to retrieve current view name!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Any error here, such as a locked file or a missing folder, is ignored.
        Try
            '------------------------------------------------------------------------------------------
            IO.File.Delete(cAppPath & "\temp.txt")
            '------------------------------------------------------------------------------------------
        Catch e As Exception
        End Try

        ' ACTFM is a module-level instance, so a logon from an earlier launch carries over and
        ' this block is skipped.
        If Not ACTFM.IsLoggedOn Then
            Key = Registry.CurrentUser.CreateSubKey("Software\Fenmelix\DBs")
            Try
                fACTdbFile = New FileInfoExt(ACTAPP.PADFileToOpen, Prefixes)
            Catch ex As Exception
                MessageBox.Show("Unable to find the database path.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            Try
                sCurrentUserName = ACTAPP.ActFramework.CurrentUser.UserLogOn
            Catch ex As Exception
                MessageBox.Show("Unable to retrieve current user name.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            If fACTdbFile.Exists Then
                Bug = False
                sDatabasePath = fACTdbFile.Fullname
                ' The index is the position of the matching value under DBs, and subkey DB<index>
                ' holds one encrypted password per user name. For example, a path found at
                ' position 2 is read from DB2.
                Dim i As Integer = GetDatabaseIndex(sDatabasePath)
                If i <> -1 Then
                    Key = Registry.CurrentUser.CreateSubKey("Software\Fenmelix\DBs\DB" & i)
                    sPassWord = Crypto.DecryptString(Key.GetValue(sCurrentUserName))
                End If
            End If

            ' A failed logon already shows FormLogon inside LogonFM. False here means the dialog
            ' was cancelled or the framework is still not logged on.
            If Not LogonFM(fACTdbFile, sDatabasePath, sCurrentUserName, sPassWord) Then
                MessageBox.Show("Unable to logon to your database. Please try again later with the correct password!", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        Dim crit As New ActivitySortCriteria( _
                        New ActivityFieldDescriptor( _
                     ActivityField.StartDate), _
                        ListSortDirection.Ascending)

        '------------------------------------------------------------------------------------------
        '   Trace File Activation
        '------------------------------------------------------------------------------------------
        If bTracingOn Then
            ' Closes any writer left open by an earlier launch. The exception raised when it is
            ' Nothing is swallowed.
            Try
                swTraceFile.Close()
            Catch
            End Try
            Try
                swTraceFile = IO.File.AppendText(TraceFilePath)
                swTraceFile.WriteLine("=======================================")
                swTraceFile.WriteLine(Now)
                swTraceFile.WriteLine("---------------------------------------")
                swTraceFile.Flush()
            Catch e As Exception
            End Try
        End If
        '------------------------------------------------------------------------------------------
        If Not bAllowed Then

            ExpRegTemp = New FenmelixRegistrationInfo
            ExpRegTemp.Username = sCurrentUserName
            Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Registration")
            ' With no code stored for the user, "0000" is returned. Its length of 4 selects the
            ' standard descriptor.
            ExpRegTemp.RegCode = Key.GetValue(ExpRegTemp.Username, "0000")

            ' The string "17" is converted to a number for the comparison. A code of exactly 17
            ' characters selects the pro descriptor, and any other length selects the standard
            ' one.
            If ExpRegTemp.RegCode.Length = "17" Then
                ExpRegPro.RegCode = ExpRegTemp.RegCode
                ExpRegPro.Username = ExpRegTemp.Username
                ExpReg = ExpRegPro
            Else
                ExpRegStd.RegCode = ExpRegTemp.RegCode
                ExpRegStd.Username = ExpRegTemp.Username
                ExpReg = ExpRegStd
            End If

            ' An unregistered user gets FormTrial. Any result other than OK writes Loaded=0 and
            ' ends the launch. After OK, Version is not touched here, so it stays at its current
            ' value (Regular on a first launch).
            If Not ExpReg.Registered Then
                Dim TrialForm As New FormTrial(ExpRegStd, ExpRegPro, cAppName, cSoftwareCode, cTrialDays, cAppKey)
                Dim result As Windows.Forms.DialogResult = TrialForm.ShowDialog
                If result <> Windows.Forms.DialogResult.OK Then
                    Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
                    Key.SetValue("Loaded", "0")
                    Exit Sub
                End If
            Else
                If ExpReg.RegCode.Length = "17" Then
                    Version = VersionType.Pro
                Else
                    Version = VersionType.Regular
                End If
            End If
            bAllowed = True
        End If
        ' The DataFile value overrides the data folder. Without it, cAppPath\Data is used.
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
        sDataPath = Key.GetValue("DataFile", cAppPath & "\Data")

        ' A non-empty trigger name runs that trigger directly. An empty name opens the main form
        ' for the current view.
        If TriggerName <> "" Then
            Dim TriggerFile As New FileInfoExt(sDataPath & "\" & TriggerName & cExtensionTriggerFile, Prefixes)
            If TriggerFile.Exists Then
                IniFile = New IniReader(TriggerFile.Fullname)
                ' Each key in the Calculations section holds a calculation name as its value.
                ' Files are resolved in the order the keys are returned.
                Dim CalcList() As String = IniFile.GetKeys("Calculations")
                If Not CalcList Is Nothing AndAlso CalcList.Length > 0 Then
                    Dim CalcFileList(CalcList.GetUpperBound(0)) As FileInfoExt
                    Dim Cnt As Integer
                    For Cnt = 0 To CalcFileList.GetUpperBound(0)
                        ' For example, a key whose value is "Sum" resolves to sDataPath\ + prefix
                        ' + "Sum.cal". The file's existence is not checked at this point.
                        CalcFileList(Cnt) = New FileInfoExt(sDataPath & "\" & TriggerFile.GetPrefix & IniFile.GetKeyValue("Calculations", CalcList(Cnt), "") & cExtensionCalcFile, Prefixes)
                        '------------------------------------------------------------------------------------------
                        '   Trace File Activation
                        '------------------------------------------------------------------------------------------
                        If bTracingOn Then
                            Try
                                swTraceFile.WriteLine(sDataPath & "\" & TriggerFile.GetPrefix & IniFile.GetKeyValue("Calculations", CalcList(Cnt), "") & cExtensionCalcFile)
                                swTraceFile.Flush()
                            Catch e As Exception
                            End Try
                        End If
                        '------------------------------------------------------------------------------------------
                    Next Cnt
                    ' Passes frmCalc's own Target.NA, not Module1.Target, along with the trigger
                    ' file and the resolved calculation files.
                    Dim Frm As New frmCalc(CalcFileList, frmCalc.Target.NA, TriggerFile)
                    Frm.ShowDialog()
                Else
                    MessageBox.Show("There is no calculation to run in this calculation trigger.", cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                MessageBox.Show("Unknown calculation trigger name: " & TriggerName, cAppName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            frmMain = New FormMain(sCurrentViewName)
            frmMain.ShowDialog()
        End If

        SetForegroundWindow(ACThwnd)

        'Delete temp values from registry
        Key = Registry.CurrentUser.CreateSubKey(cAppKey)
        ' False suppresses the exception when a subkey does not exist.
        Key.DeleteSubKey("TempValues", False)
        Key.DeleteSubKey("FieldHandles", False)

        '------------------------------------------------------------------------------------------
        '   Trace File Deactivation
        '------------------------------------------------------------------------------------------

        If bTracingOn Then
            Try
                swTraceFile.Close()
            Catch ex As Exception
            End Try
        End If
        '------------------------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Shows the error form only when the exception text contains the vendor namespace name,
    ''' compared case-insensitively. Exceptions from other host code pass without a dialog.
    ''' </summary>
    Public Sub UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim Exep As Exception = e.ExceptionObject
        If InStr(Exep.ToString, "Fenmelix", CompareMethod.Text) > 0 Then
            Dim Frm As New FormError(cAppName, cAppVersion, "Unhandled Exception" & vbCr & Exep.ToString)
            Frm.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Same filter as UnhandledException, applied to exceptions raised on Windows Forms threads.
    ''' </summary>
    Public Sub GlobalExceptionControl(ByVal sender As Object, ByVal t As Threading.ThreadExceptionEventArgs)
        Dim Exep As Exception = t.Exception
        If InStr(Exep.ToString, "Fenmelix", CompareMethod.Text) > 0 Then
            Dim Frm As New FormError(cAppName, cAppVersion, "Global Exception" & vbCr & Exep.ToString)
            Frm.ShowDialog()
        End If
    End Sub

    Public Sub Report_Error(ByVal ex As Exception)
        Dim Frm As New FormError(cAppName, cAppVersion, ex.ToString)
        Frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' The array includes this process, so an upper bound above 0 means at least one other process
    ''' has the same name.
    ''' </summary>
    Public Function PrevInstance() As Boolean
        Dim myProcesses As Process() = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
        If UBound(myProcesses) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Tries to log on. On any exception it shows FormLogon, and if that returns OK it stores the
    ''' path under an existing or next index, plus the encrypted password and the returned database
    ''' path under DB&lt;index&gt;. The result is read from ACTFM.IsLoggedOn and not from the Try
    ''' block, so it reflects the framework's state after the form closes.
    ''' </summary>
    Private Function LogonFM(ByVal DBName As FileInfoExt, ByVal DBPath As String, ByVal User As String, ByVal Password As String) As Boolean
        Dim sDBPath As String = DBName.Fullname
        Try
            ACTFM.LogOn(DBPath, User, Password)
        Catch ex As Exception
            Dim Frm As New FormLogon(DBName.CoreFileName, DBPath, sCurrentUserName)
            If Frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                DBName = New FileInfoExt(Frm.ReturnedDB, Prefixes)
                Key = Registry.CurrentUser.CreateSubKey("Software\Fenmelix\DBs")
                Dim Index As Integer
                If Bug Then
                    Index = GetDatabaseIndex(sDBPath)
                    If Index = -1 Then
                        Index = GetNextIndex()
                    End If
                    ' The value name is the index as text and the data is the path. For example,
                    ' with two values already present, GetNextIndex gives 2, so the value "2"
                    ' holds the path and subkey DB2 holds the credentials.
                    Key.SetValue(Index, sDBPath)
                    sDatabasePath = sDBPath
                Else
                    Index = GetDatabaseIndex(DBPath)
                    If Index = -1 Then
                        Index = GetNextIndex()
                    End If
                    Key.SetValue(Index, DBPath)
                End If

                Key = Registry.CurrentUser.CreateSubKey("Software\Fenmelix\DBs\DB" & Index)
                Key.SetValue(User, Crypto.EncryptString(Frm.ReturnedPassword))
                Key.SetValue("TruePath", Frm.ReturnedDB)
            End If
        End Try
        Return ACTFM.IsLoggedOn
    End Function

    ''' <summary>
    ''' Returns the position, in GetValueNames order, of the first value whose data equals Path, or
    ''' -1 when nothing matches.
    ''' </summary>
    Private Function GetDatabaseIndex(ByVal Path As String)
        Dim i As Integer
        Key = Registry.CurrentUser.CreateSubKey("Software\Fenmelix\DBs")
        Dim s() As String = Key.GetValueNames
        If Not s Is Nothing Then
            For i = 0 To s.GetUpperBound(0)
                If Key.GetValue(s(i)) = Path Then
                    Return i
                End If
            Next i
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Equals the number of values, because an empty key yields upper bound -1, which gives 0.
    ''' </summary>
    Private Function GetNextIndex() As Integer
        Key = Registry.CurrentUser.CreateSubKey("Software\Fenmelix\DBs")
        Dim s() As String = Key.GetValueNames
        Return s.GetUpperBound(0) + 1
    End Function

    Private Function GetWindowText(ByVal hWnd As Integer) As String
        Dim s As String
        Dim ret, sLen As Integer
        ret = SendMessage(hWnd, WM_GETTEXTLENGTH, 0, 0)
        ' The buffer is one character longer than the reported length to leave room for the
        ' terminating null.
        sLen = ret + 1
        s = Space(sLen)
        ret = SendMessage(hWnd, WM_GETTEXT, sLen, s)
        GetWindowText = s
    End Function

    ''' <summary>
    ''' Scans the field's attributes for one whose text contains "DecimalPrecisionAttribute" and
    ''' returns its Right value. When none is found, the function ends without a Return and yields
    ''' 0.
    ''' </summary>
    Public Function GetDecimalAttribute(ByVal Field As DBFieldDescriptor) As Integer
        Dim a As System.Collections.IEnumerator
        a = Field.Attributes.GetEnumerator
        While a.MoveNext
            If InStr(a.Current.ToString, "DecimalPrecisionAttribute") > 0 Then
                Dim b As Act.Framework.MutableEntities.DecimalPrecisionAttribute
                b = a.Current
                Return b.Right
            End If
        End While
    End Function
End Module
