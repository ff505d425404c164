' Turns specially labelled fields on Act layouts into buttons that launch calculation triggers,
' and adds a Tools menu command and toolbar button for the same launcher. OnLoad keeps the host
' application in ACTAPP and hooks only logon and logoff; AfterLogon adds the menu and view
' handlers, and BeforeLogoff removes them, so the cycle repeats with every logon. Each loaded view
' or layout is scanned by LoadButtons, which replaces every label whose text starts with "tc/" by
' a button whose Tag joins a view prefix and a trigger name. Buttons pass that Tag to LaunchIt,
' and the menu passes an empty name. Registry values under cAppKey, the Key handle, the trace
' writer and the tracing flag are shared with other code.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Win32
Imports Act.Framework


Public Class Plugin
    Implements Act.UI.IPlugin


#Region "Class level declarations"
    ''' <summary>
    ''' The view being scanned, set by LoadButtons; GetNext walks its controls, so it must be set
    ''' before any walk starts.
    ''' </summary>
    Dim cControl As ContainerControl
    ''' <summary>
    ''' Put before the trigger name in each button's Tag; a view whose name matches none of the
    ''' three keeps the prefix of the last view that did.
    ''' </summary>
    Dim Prefix As String
    Public Shared ACTAPP As Act.UI.ActApplication
#End Region

#Region "Plugin Interface Implementation"
    ''' <summary>
    ''' Resets the "Loaded" flag and drops the FieldHandles and TempValues subkeys kept from earlier
    ''' sessions; passing False lets DeleteSubKey skip a missing key instead of throwing.
    ''' </summary>
    Public Sub OnLoad(ByVal App As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad
        Try
            ' register keys
            Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
            Key.SetValue("Loaded", "0")
            Key = Registry.CurrentUser.CreateSubKey(cAppKey)
            Key.DeleteSubKey("FieldHandles", False)
            Key.DeleteSubKey("TempValues", False)
            ' connect to act
            ACTAPP = App
            AddHandler ACTAPP.AfterLogon, AddressOf ACTAPP_AfterLogon
            AddHandler ACTAPP.BeforeLogoff, AddressOf ACTAPP_BeforeLogoff


            MessengerHandler.Listen()
        Catch ex As Exception
            Dim frm As New FormError(ex.ToString)
            frm.ShowDialog()
        End Try
    End Sub

    ''' <summary>
    ''' Any logoff error is ignored so that ACTAPP is still disposed.
    ''' </summary>
    Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad
        Try
            ACTFM.LogOff()
        Catch ex As Exception
        End Try
        ACTAPP.Dispose()
    End Sub

    ''' <summary>
    ''' Adds the menu and hooks view and database events for this session; BeforeLogoff removes what
    ''' is added here.
    ''' </summary>
    Public Sub ACTAPP_AfterLogon(ByVal Sender As Object, ByVal e As System.EventArgs)
        Try
            AddMenuItem("act-ui://com.act/application/menu/tools/" & cAppName, cAppName, AddressOf MenuClicked)
            AddHandler ACTAPP.ActFramework.Database.BeforeDatabaseLock, AddressOf ACTAPP_BeforeDatabaseLock
            AddHandler ACTAPP.ViewLoaded, AddressOf AfterViewLoad
            AddHandler ACTAPP.CurrentViewChanged, AddressOf Me.ACTAPP_CurrentViewChanged

            Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
            ' TracingOn defaults to 0, so tracing stays off when the value is absent.
            bTracingOn = Key.GetValue("TracingOn", 0)
        Catch ex As Exception
            Dim frm As New FormError(ex.ToString)
            frm.ShowDialog()
        End Try
    End Sub
    ''' <summary>
    ''' Runs on every view change; AddMenuItem first removes an existing item, so the menu is not
    ''' doubled.
    ''' </summary>
    Public Sub ACTAPP_CurrentViewChanged(ByVal Sender As Object, ByVal e As EventArgs)
        Try
            AddMenuItem("act-ui://com.act/application/menu/tools/" & cAppName, cAppName, AddressOf MenuClicked)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub AfterViewLoad(ByVal Sender As Object, ByVal e As Act.UI.ViewEventArgs)
        LoadButtons()
        ' Attached once, however many views load.
        RemoveHandler ACTAPP.ApplicationState.LayoutLoaded, AddressOf OnLayoutLoaded
        AddHandler ACTAPP.ApplicationState.LayoutLoaded, AddressOf OnLayoutLoaded
    End Sub
    Public Sub OnLayoutLoaded(ByVal e As Act.UI.LayoutDesigner.LayoutFileInfo)
        LoadButtons()
    End Sub
    ''' <summary>
    ''' Refreshes the data path, picks the Tag prefix from the view name, then walks the view in tab
    ''' order and turns each "tc/" label into a button.
    ''' </summary>
    Private Sub LoadButtons()
        cControl = ACTAPP.CurrentView
        Key = Registry.CurrentUser.CreateSubKey(cAppKey & "\Application")
        sDataPath = Key.GetValue("DataFile", cAppPath & "\Data")
        Key.Close()

        ' Contact is tested first, so a view name containing both "Contact" and "Company" gets
        ' "CONT_".
        If ACTAPP.CurrentViewName.IndexOf("Contact") > -1 Then
            Prefix = "CONT_"
        ElseIf ACTAPP.CurrentViewName.IndexOf("Company") > -1 Then
            Prefix = "COMP_"
        ElseIf ACTAPP.CurrentViewName.IndexOf("Group") > -1 Then
            Prefix = "GRP_"
        End If
        Dim ctrl As Control
        ' The walk starts at the first child of the first designer panel; with no panel, ctrl
        ' keeps the last top-level control left by For Each.
        For Each ctrl In cControl.Controls
            If TypeOf ctrl Is Act.UI.Designer.Controls.Panel Then
                ctrl = ctrl.Controls.Item(0)
                Exit For
            End If
        Next
        ' Runs until GetNextControl returns Nothing after the last control, which reaches nested
        ' panels and tab pages as well.
        Do
            If TypeOf ctrl Is Act.UI.Designer.Controls.Label Then
                Dim lbl As Act.UI.Designer.Controls.Label = ctrl
                ' IndexOf returning 0 means the text starts with "tc/"; the match is
                ' case-sensitive.
                If lbl.Text.IndexOf("tc/") = 0 Then
                    If TypeOf lbl.Parent Is Act.UI.Designer.Controls.Panel Then
                        Dim Parent As Act.UI.Designer.Controls.Panel = lbl.Parent
                        AddButton(lbl.Text, Parent, lbl.Size, lbl.Location)
                        ' The label is hidden even when AddButton makes no button because the text
                        ' has fewer than three parts.
                        lbl.Visible = False
                    End If
                    ' Labels inside any other kind of container are left as they are.
                    If TypeOf lbl.Parent Is TabPage Then
                        Dim Parent As TabPage = lbl.Parent
                        AddButton(lbl.Text, Parent, lbl.Size, lbl.Location)
                        lbl.Visible = False
                    End If
                End If
            End If
            ctrl = GetNext(ctrl, True)
        Loop While (Not ctrl Is Nothing)
    End Sub

    ''' <summary>
    ''' Searches only cControl and its descendants in tab order.
    ''' </summary>
    Private Function GetNext(ByVal control As Control, ByVal forward As Boolean) As Control
        Return Me.cControl.GetNextControl(control, forward)
    End Function

    ''' <summary>
    ''' Splits the label text on "/": "tc/Total/SumFees" gives three parts, upper bound 2, so the
    ''' button reads "Total" and, in a contact view, carries Tag "CONT_SumFees"; "tc/Total" has
    ''' upper bound 1 and adds nothing.
    ''' </summary>
    Private Sub AddButton(ByVal Text As String, ByVal Parent As Act.UI.Designer.Controls.Panel, ByVal Size As System.Drawing.Size, ByVal Location As System.Drawing.Point)
        Dim Args() As String = Text.Split(New [Char]() {"/"c})
        If Args.GetUpperBound(0) > 1 Then
            ' LayoutButton holds only the newest button; every button keeps its own Click handler.
            LayoutButton = New Button
            LayoutButton.FlatStyle = FlatStyle.System
            LayoutButton.Text = Args(1)
            ' Only the width is copied, and the same location places the button where the hidden
            ' label was.
            LayoutButton.Width = Size.Width
            LayoutButton.Location = Location
            LayoutButton.Visible = True
            LayoutButton.Tag = Prefix & Args(2)
            ToolTip1.SetToolTip(LayoutButton, "Click to launch the '" & Args(2) & "' calculation trigger")
            Parent.Controls.Add(LayoutButton)
            AddHandler LayoutButton.Click, AddressOf Clicked
        End If
    End Sub
    ''' <summary>
    ''' Same as the panel overload, for labels placed directly on a tab page.
    ''' </summary>
    Private Sub AddButton(ByVal Text As String, ByVal Parent As TabPage, ByVal Size As System.Drawing.Size, ByVal Location As System.Drawing.Point)
        Dim Args() As String = Text.Split(New [Char]() {"/"c})
        If Args.GetUpperBound(0) > 1 Then
            LayoutButton = New Button
            LayoutButton.FlatStyle = FlatStyle.System
            LayoutButton.Text = Args(1)
            LayoutButton.Width = Size.Width
            LayoutButton.Location = Location
            LayoutButton.Visible = True
            LayoutButton.Tag = Prefix & Args(2)
            ToolTip1.SetToolTip(LayoutButton, "Click to launch the '" & Args(2) & "' calculation trigger")
            Parent.Controls.Add(LayoutButton)
            AddHandler LayoutButton.Click, AddressOf Clicked
        End If
    End Sub
    ''' <summary>
    ''' When tracing, the trace file is closed and reopened in append mode before the launch is
    ''' logged; each step swallows its own error, such as when no writer was opened yet.
    ''' </summary>
    Private Sub Clicked(ByVal sender As Object, ByVal e As System.EventArgs)
        If bTracingOn Then
            Try
                swTraceFile.Close()
            Catch ex As Exception
            End Try
            Try
                swTraceFile = File.AppendText(TraceFilePath)
            Catch ex As Exception
            End Try
            Try
                swTraceFile.WriteLine("++++++++++++++++++++++++++++++")
                swTraceFile.WriteLine("Calculation launched by button: " & sender.Tag)
                swTraceFile.Flush()
            Catch ex As Exception
            End Try
        End If
        ' The Tag, prefix plus trigger name, selects what LaunchIt runs.
        LaunchIt(ACTAPP, sender.Tag)
    End Sub

    Public Sub ACTAPP_BeforeDatabaseLock(ByVal obj As Object, ByVal LockInfo As Act.Framework.Database.DatabaseLockInformation)
    End Sub
    ''' <summary>
    ''' Each cleanup step has its own Try, so a missing temp file or trace writer does not stop the
    ''' menu and handler removal.
    ''' </summary>
    Public Sub ACTAPP_BeforeLogoff(ByVal Sender As Object, ByVal e As System.EventArgs)
        Try
            File.Delete(cAppPath & "\temp.txt")
        Catch
        End Try
        Try
            swTraceFile.Close()
        Catch
        End Try
        Try
            RemoveMenuItem("act-ui://com.act/application/menu/tools/" & cAppName)
            ' AfterLogon attaches them again.
            RemoveHandler ACTAPP.ActFramework.Database.BeforeDatabaseLock, AddressOf ACTAPP_BeforeDatabaseLock
            RemoveHandler ACTAPP.ViewLoaded, AddressOf AfterViewLoad
            RemoveHandler ACTAPP.CurrentViewChanged, AddressOf Me.ACTAPP_CurrentViewChanged
        Catch ex As Exception
            Dim frm As New FormError(ex.ToString)
            frm.ShowDialog()
        End Try
    End Sub
    ''' <summary>
    ''' Launches with an empty trigger name; only TargetInvocationException is caught and reported
    ''' here.
    ''' </summary>
    Public Sub MenuClicked(ByVal Text As String)
        Try
            LaunchIt(ACTAPP, "")
        Catch ex As TargetInvocationException
            Report_Error(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Replaces any existing item, registers the command for the urn and adds it under the parent
    ''' menu, then adds one toolbar button with the same urn to the contact toolbars and, when
    ''' enabled, the company and group toolbars.
    ''' </summary>
    Private Sub AddMenuItem(ByVal urn As String, ByVal MenuText As String, ByVal Handler As Act.UI.CommandHandler)
        Try
            If MenuItemExists(urn) Then
                RemoveMenuItem(urn)
            End If
            Dim parentControl As Act.UI.Core.CommandBarControl
            ' The parent is the urn cut at its last "/": ".../menu/tools/" & cAppName gives
            ' ".../menu/tools".
            parentControl = ACTAPP.Explorer.CommandBarCollection("Connected Menus").ControlCollection(GetParentControlURN(urn))

            Dim MenuButton As Act.UI.Core.CommandBarButton
            MenuButton = New Act.UI.Core.CommandBarButton(MenuText, MenuText, Nothing, urn, Nothing, Nothing)
            MenuButton.DisplayStyle = Act.UI.Core.CommandBarControl.ItemDisplayStyle.TextOnly

            ' Registering ties the urn to Handler, so the menu item and toolbar buttons sharing
            ' this urn all run it.
            ACTAPP.RegisterCommand(urn, Handler, Act.UI.RegisterType.PublicCommand)
            parentControl.AddSubItem(MenuButton)
            ' The icon is loaded from a folder beside the running assembly's own location.
            Dim AppIcon As New Drawing.Icon(System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath) & "\\Fenmelix\\" & cAppName & "\\" & cAppName & ".ico")

            Dim ContactDetailToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Contact Detail Toolbar")
            Dim ContactListToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Contact List Toolbar")
            Dim CompanyDetailToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Company Detail Toolbar")
            Dim CompanyListToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Company List Toolbar")
            Dim GroupDetailToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Group Detail Toolbar")
            Dim GroupListToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Group List Toolbar")
            Dim CalendarToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("CalendarToolbar")
            Dim OpportunityListToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Opportunity List Toolbar")
            Dim TaskListToolbar As Act.UI.Core.CommandBar = ACTAPP.Explorer.CommandBarCollection("Task List Toolbar")



            Dim ToolbarButton As New Act.UI.Core.CommandBarButton(cAppName, cAppName, Nothing, urn, AppIcon)

            Key = Registry.CurrentUser.CreateSubKey("Software\Fenmelix\" & cAppName & "\Application\Integrate")
            ' Each add has its own Try, so a missing toolbar or a rejected add does not stop the
            ' others.
            Try
                ContactDetailToolbar.ControlCollection.Add(ToolbarButton)
            Catch ex As Exception
            End Try
            Try
                ContactListToolbar.ControlCollection.Add(ToolbarButton)
            Catch ex As Exception
            End Try
            ' Company and group toolbars get the button only when their Integrate value is
            ' non-zero; an absent value counts as 0.
            If Not Key.GetValue("ToolbarCompany", 0) = 0 Then
                Try
                    CompanyDetailToolbar.ControlCollection.Add(ToolbarButton)
                Catch ex As Exception
                End Try
                Try
                    CompanyListToolbar.ControlCollection.Add(ToolbarButton)
                Catch ex As Exception
                End Try
            End If
            If Not Key.GetValue("ToolbarGroup", 0) = 0 Then
                Try
                    GroupDetailToolbar.ControlCollection.Add(ToolbarButton)
                Catch ex As Exception
                End Try
                Try
                    GroupListToolbar.ControlCollection.Add(ToolbarButton)
                Catch ex As Exception
                End Try
            End If
            Key.Close()
        Catch ex As Exception
            Dim frm As New FormError(ex.ToString)
            frm.ShowDialog()
        End Try

    End Sub



    ''' <summary>
    ''' If the lookup throws, the error is shown and the function returns False, its default value.
    ''' </summary>
    Public Function MenuItemExists(ByVal urn As String) As Boolean
        Try
            MenuItemExists = (ACTAPP.Explorer.CommandBarCollection("Connected Menus").ControlCollection(urn) IsNot Nothing)
        Catch ex As Exception
            Dim frm As New FormError(ex.ToString)
            frm.ShowDialog()
        End Try

    End Function
    ''' <summary>
    ''' A urn with no "/" makes LastIndexOf return -1, and Substring then throws.
    ''' </summary>
    Public Function GetParentControlURN(ByVal urn As String) As String
        Return urn.Substring(0, urn.LastIndexOf("/"))
    End Function
    ''' <summary>
    ''' Revokes the command and removes the menu item, then removes the button from each listed
    ''' toolbar in its own Try, since a toolbar may not hold it.
    ''' </summary>
    Public Sub RemoveMenuItem(ByVal urn As String)
        Try
            ACTAPP.RevokeCommand(urn)
            ' NB: make sure the correct urn is selected here please or the menu item will not be removed!
            Dim MenuItem As Act.UI.Core.CommandBarControl
            MenuItem = ACTAPP.Explorer.CommandBarCollection("Connected Menus").ControlCollection(urn)
            ACTAPP.Explorer.CommandBarCollection("Connected Menus").ControlCollection(GetParentControlURN(urn)).RemoveSubItem(MenuItem)
            Dim cbs() As String = New String() {"Contact Detail Toolbar", "Company Detail Toolbar", "Group Detail Toolbar", "Contact List Toolbar", "Company List Toolbar", "Group List Toolbar", "Opportunity List Toolbar", "Calendar Toolbar"}
            Dim i As Integer
            For i = 0 To cbs.GetUpperBound(0)
                Try
                    Dim ToolbarButton As Act.UI.Core.CommandBarControl
                    ToolbarButton = ACTAPP.Explorer.CommandBarCollection(cbs(i)).ControlCollection(urn)
                    ACTAPP.Explorer.CommandBarCollection(cbs(i)).ControlCollection.Remove(ToolbarButton)
                Catch ex As Exception
                End Try
            Next i
        Catch ex As Exception
            Dim frm As New FormError(ex.ToString)
            frm.ShowDialog()
        End Try
    End Sub


    Friend WithEvents LayoutButton As System.Windows.Forms.Button
    ''' <summary>
    ''' One tooltip component serves every layout button.
    ''' </summary>
    Friend WithEvents ToolTip1 As New ToolTip
End Class
