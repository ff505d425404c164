Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ActHost

''' <summary>
''' The host stand-in started in-process on a copy of the sample database, with the plug-in loaded
''' from the run folder's Plugins as the host loads it, a fresh registry and an empty data folder.
''' The trial starts accepted unless asked otherwise (the plug-in's own per-process flag).
''' </summary>
Public Class HostSession
    Implements IDisposable

    Public Shared ReadOnly RunPath As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Urn As String = "act-ui://com.act/application/menu/tools/TriggerCalc"
    Public ReadOnly Window As MainWindow
    Public ReadOnly DataPath As String
    Public ReadOnly DatabasePath As String

    Public Sub New(Optional ByVal TrialAccepted As Boolean = True, Optional ByVal User As String = Nothing, Optional ByVal Password As String = "")
        Registry.CurrentUser.DeleteSubKeyTree("Software\Fenmelix", False)
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        DataPath = Path.Combine(sDir, "Data")
        Directory.CreateDirectory(DataPath)
        DatabasePath = Path.Combine(sDir, "Sample.pad")
        File.Copy(Path.Combine(RunPath, "..", "..", "stubs", "Sample.pad"), DatabasePath)
        Registry.CurrentUser.CreateSubKey("Software\Fenmelix\TriggerCalc\Application").SetValue("DataFile", DataPath)
        TriggerCalc.Module1.bAllowed = TrialAccepted
        TriggerCalc.Module1.ACTFM = New Act.Framework.ActFramework
        ' A new host process starts as the unregistered edition, with no formula left aborted and no
        ' password remembered from an earlier logon.
        TriggerCalc.Module1.Version = TriggerCalc.Module1.VersionType.Regular
        TriggerCalc.modEval.bAborted = False
        TriggerCalc.modEval.bFunctionWithoutResult = False
        GetType(TriggerCalc.Module1).GetField("sPassWord", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, Nothing)
        Window = MainWindow.Start(DatabasePath, Path.Combine(RunPath, "Plugins"), User, Password)
        Window.Show()
        Application.DoEvents()
    End Sub

    Public ReadOnly Property App As Act.UI.ActApplication
        Get
            Return Window.App
        End Get
    End Property

    ''' <summary>
    ''' The control that the plug-in added under the toolbar or menu bar of that name, or Nothing.
    ''' </summary>
    Public Function BarEntry(ByVal Bar As String) As Object
        Return App.Explorer.CommandBarCollection(Bar).ControlCollection(Urn)
    End Function

    ''' <summary>
    ''' Clicks the Tools menu entry that the plug-in added.
    ''' </summary>
    Public Sub OpenTriggerCalc()
        For Each Item As ToolStripItem In Window.ToolsMenu.DropDownItems
            If Item.Text = "TriggerCalc" Then Item.PerformClick()
        Next
    End Sub

    ''' <summary>
    ''' Writes a settings file (.cal or .trg) of the data folder; Values are section, key, value, ...
    ''' </summary>
    Public Sub WriteDataFile(ByVal Name As String, ByVal ParamArray Values() As String)
        Dim Ini As New Fenmelix.Act.Controls.IniReader(Path.Combine(DataPath, Name))
        For i As Integer = 0 To Values.Length - 1 Step 3
            Ini.SetKeyValue(Values(i), Values(i + 1), Values(i + 2), False)
        Next
        Ini.Update()
    End Sub

    ''' <summary>
    ''' Writes calculations or triggers of this database, with nothing else in them, under Names.
    ''' </summary>
    Public Sub WriteDatabaseFiles(ByVal ParamArray Names() As String)
        For Each sName As String In Names
            WriteDataFile(sName, "DB", "Path", DatabasePath)
        Next
    End Sub

    ''' <summary>
    ''' A field's value in the current record of its type, as the host stores it.
    ''' </summary>
    Public Function Value(ByVal Field As String) As String
        Dim State As Object = App.ApplicationState
        Select Case Field.Substring(0, Field.IndexOf("."))
            Case "Contact"
                Return CStr(App.ActFramework.Contacts.GetContactFieldDescriptor(Field).GetValue(State.CurrentContact))
            Case "Company"
                Return CStr(App.ActFramework.Companies.GetCompanyFieldDescriptor(Field).GetValue(State.CurrentCompany))
            Case Else
                Return CStr(App.ActFramework.Groups.GetGroupFieldDescriptor(Field).GetValue(State.CurrentGroup))
        End Select
    End Function

    ''' <summary>
    ''' Opens the TriggerCalc window, lets Use work in it, then closes it.
    ''' </summary>
    Public Sub InTriggerCalc(ByVal Use As Action(Of TriggerCalc.FormMain))
        OnNext(Of TriggerCalc.FormMain)(Sub(f)
                                            Use(f)
                                            CloseWindow(f)
                                        End Sub)
        OpenTriggerCalc()
    End Sub

    ''' <summary>
    ''' Selects the entry of a combo or list box that shows Text.
    ''' </summary>
    Public Shared Sub Pick(ByVal List As ListControl, ByVal Text As String)
        Dim Items As IList = If(TypeOf List Is ComboBox, CType(List, ComboBox).Items, CType(List, ListBox).Items)
        For Each Item As Object In Items
            If List.GetItemText(Item) = Text Then List.SelectedIndex = Items.IndexOf(Item)
        Next
    End Sub

    Public Shared Function Find(Of T As Control)(ByVal Parent As Control, ByVal Name As String) As T
        Return CType(Parent.Controls.Find(Name, True)(0), T)
    End Function

    ''' <summary>
    ''' Runs Action on the next visible form of type T, from a UI timer, so it can answer a modal
    ''' dialog that the code under test opens.
    ''' </summary>
    Public Shared Sub OnNext(Of T As Form)(ByVal Action As Action(Of T))
        OnNextForm(Function(f) TypeOf f Is T, Sub(f) Action(CType(f, T)))
    End Sub

    ''' <summary>
    ''' Answers the next message box with the button of that text (else its default button) and
    ''' hands its text to Seen.
    ''' </summary>
    Public Shared Sub OnNextMessage(ByVal Seen As Action(Of String), Optional ByVal Button As String = Nothing)
        OnNextForm(Function(f) f.GetType().Name = "MessageBoxForm",
                   Sub(f)
                       Seen?.Invoke(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                       If Button Is Nothing Then f.Close() Else f.Controls.Cast(Of Button).First(Function(b) b.Text = Button).PerformClick()
                   End Sub)
    End Sub

    Private Shared Sub OnNextForm(ByVal Match As Func(Of Form, Boolean), ByVal Action As Action(Of Form))
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    If f.Visible AndAlso Match(f) Then
                        oTimer.Dispose()
                        Action(f)
                        Exit For
                    End If
                Next
            End Sub
        oTimer.Start()
    End Sub

    ''' <summary>
    ''' Makes Window the active one and waits until it is.
    ''' </summary>
    Public Shared Sub Activate(ByVal Window As Form)
        Window.Activate()
        WaitFor(Function() Form.ActiveForm Is Window)
    End Sub

    ''' <summary>
    ''' Closes a window as its user does, who first clicks it: Mono ignores a close while another
    ''' modal window is active, and after a message box the window manager may activate any.
    ''' </summary>
    Public Shared Sub CloseWindow(ByVal Window As Form)
        Activate(Window)
        Window.Close()
    End Sub

    ''' <summary>
    ''' Pumps messages until Done is true or ten seconds have passed.
    ''' </summary>
    Public Shared Function WaitFor(ByVal Done As Func(Of Boolean)) As Boolean
        Dim dEnd As Date = Now.AddSeconds(10)
        While Not Done() AndAlso Now < dEnd
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return Done()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Shutdown()
        Window.Dispose()
        TriggerCalc.MessengerHandler.Messenger.Listen = False
    End Sub
End Class
