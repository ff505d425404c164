' Stand-in for the host CRM's program: loads the plug-ins, logs on to a database file and shows its records in detail and list views.
Imports System.Reflection
Imports Act.Framework
Imports Act.Framework.MutableEntities
Imports Act.UI
Imports Act.UI.Core

Namespace ActHost

    ''' <summary>
    ''' The host's main window. Start builds it in-process (a test can use it without
    ''' Application.Run); Main runs it: mono ActHost.exe database-file [user [password]].
    ''' </summary>
    Public Class MainWindow
        Inherits Form

        Public Shared ReadOnly ViewNames() As String = {"Act.UI.IContactDetailView", "Act.UI.IContactListView",
            "Act.UI.ICompanyDetailView", "Act.UI.ICompanyListView", "Act.UI.IGroupDetailView", "Act.UI.IGroupListView"}

        Private ReadOnly m_ViewArea As New System.Windows.Forms.Panel With {.Dock = DockStyle.Fill}
        Private ReadOnly m_Status As New ToolStripStatusLabel
        Private m_ViewLoaded As Boolean
        Private m_Closed As Boolean

        Public ReadOnly Property App As ActApplication
        Public ReadOnly Property Plugins As New List(Of IPlugin)
        ''' <summary>The Tools menu: the sub items of the "Connected Menus" tools entry.</summary>
        Public ReadOnly Property ToolsMenu As New ToolStripMenuItem("&Tools")
        ''' <summary>The current view's toolbar ("Contact Detail Toolbar", ...).</summary>
        Public ReadOnly Property ViewToolbar As New ToolStrip

        <STAThread>
        Public Shared Sub Main(ByVal Args() As String)
            If Args.Length = 0 Then
                Console.Error.WriteLine("Usage: mono ActHost.exe <database file> [user [password]]")
                Environment.Exit(2)
            End If
            Dim w As MainWindow = Nothing
            Try
                w = Start(Args(0), IO.Path.Combine(Application.StartupPath, "Plugins"), If(Args.Length > 1, Args(1), Nothing), If(Args.Length > 2, Args(2), ""))
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message)
                MessageBox.Show(ex.Message, "ActHost", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Environment.Exit(1)
            End Try
            Application.Run(w)
            Environment.Exit(0)
        End Sub

        ''' <summary>
        ''' Creates the application and its window for the database file, loads the IPlugin classes
        ''' of the DLLs in PluginFolder (calling OnLoad), logs on (User Nothing: the file's first
        ''' user), raises AfterLogon and shows the contact detail view.
        ''' </summary>
        Public Shared Function Start(ByVal DatabasePath As String, ByVal PluginFolder As String, Optional ByVal User As String = Nothing, Optional ByVal Password As String = "") As MainWindow
            Dim w As New MainWindow(New ActApplication(DatabasePath))
            w.LoadPlugins(PluginFolder)
            w.App.ActFramework.LogOn(w.App.PADFileToOpen, If(User, PadDatabase.FirstUser(w.App.PADFileToOpen)), Password)
            w.App.ApplicationState.Reset(w.App.ActFramework.Open())
            w.App.RaiseAfterLogon()
            w.ShowView(ViewNames(0))
            Return w
        End Function

        Private Sub New(ByVal App As ActApplication)
            Me.App = App
            Text = "ActHost - " & IO.Path.GetFileName(App.PADFileToOpen)
            Size = New Size(900, 600)
            Dim menu As New MenuStrip, nav As New ToolStrip, status As New StatusStrip
            Dim fileMenu As New ToolStripMenuItem("&File"), viewMenu As New ToolStripMenuItem("&View"), recordMenu As New ToolStripMenuItem("&Record")
            fileMenu.DropDownItems.Add("E&xit", Nothing, Sub() Close())
            Dim moves() As Action = {AddressOf MoveFirst, AddressOf MovePrevious, AddressOf MoveNext, AddressOf MoveLast}
            Dim names() As String = {"First", "Previous", "Next", "Last"}, signs() As String = {"|<", "<", ">", ">|"}
            For i As Integer = 0 To 3
                Dim move As Action = moves(i)
                recordMenu.DropDownItems.Add(names(i), Nothing, Sub() move())
                nav.Items.Add(New ToolStripButton(signs(i), Nothing, Sub() move()) With {.ToolTipText = names(i)})
            Next
            nav.Items.Add(New ToolStripSeparator)
            For Each v As String In ViewNames
                Dim name As String = v
                viewMenu.DropDownItems.Add(ActApplication.ViewTitle(v), Nothing, Sub() ShowView(name))
                nav.Items.Add(ActApplication.ViewTitle(v), Nothing, Sub() ShowView(name))
            Next
            menu.Items.AddRange({fileMenu, viewMenu, recordMenu, ToolsMenu})
            status.Items.Add(m_Status)
            Controls.Add(m_ViewArea)
            Controls.Add(ViewToolbar)
            Controls.Add(nav)
            Controls.Add(menu)
            Controls.Add(status)
            MainMenuStrip = menu
            AddHandler App.Explorer.CommandBarCollection.Changed, Sub() RebuildBars()
            AddHandler App.Status, AddressOf ShowStatus
            RebuildBars()
        End Sub

        Private Sub LoadPlugins(ByVal Folder As String)
            If Folder Is Nothing OrElse Not IO.Directory.Exists(Folder) Then Return
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(s As Object, e As ResolveEventArgs)
                    Dim f As String = IO.Path.Combine(Folder, New AssemblyName(e.Name).Name & ".dll")
                    Return If(IO.File.Exists(f), Assembly.LoadFrom(f), Nothing)
                End Function
            For Each f As String In IO.Directory.GetFiles(Folder, "*.dll")
                Dim types() As Type
                Try
                    types = Assembly.LoadFrom(f).GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types
                Catch ex As Exception
                    App.ShowStatus("Not loaded: " & f & ": " & ex.Message)
                    Continue For
                End Try
                For Each t As Type In types
                    If t Is Nothing OrElse Not t.IsClass OrElse t.IsAbstract OrElse Not GetType(IPlugin).IsAssignableFrom(t) Then Continue For
                    Try
                        Dim p As IPlugin = CType(Activator.CreateInstance(t), IPlugin)
                        Plugins.Add(p)
                        p.OnLoad(App)
                    Catch ex As Exception
                        App.ShowStatus("Plug-in " & t.FullName & ": " & ex.Message)
                    End Try
                Next
            Next
        End Sub

        ''' <summary>
        ''' Makes ViewName (one of ViewNames) the current view, built anew from the records, and
        ''' raises CurrentViewChanged and LayoutLoaded; the first view shown also raises ViewLoaded.
        ''' </summary>
        Public Sub ShowView(ByVal ViewName As String)
            If Array.IndexOf(ViewNames, ViewName) < 0 Then Throw New ArgumentException("Unknown view: " & ViewName)
            Dim old As ActView = App.CurrentView
            If old IsNot Nothing Then
                old.CommitPending()
                App.ApplicationState.Cursor(old.RecordType).Current?.SaveChanges()
            End If
            Dim v As New ActView(App, ViewName) With {.Dock = DockStyle.Fill}
            m_ViewArea.Controls.Add(v)
            If old IsNot Nothing Then
                m_ViewArea.Controls.Remove(old)
                old.Dispose()
            End If
            App.SetView(ViewName, v)
            v.RefreshView()
            RebuildBars()
            App.RaiseCurrentViewChanged()
            App.ApplicationState.RaiseLayoutLoaded()
            If Not m_ViewLoaded Then
                m_ViewLoaded = True
                App.RaiseViewLoaded()
            End If
        End Sub

        Public Sub MoveFirst()
            MoveTo(Function(c) 0)
        End Sub
        Public Sub MovePrevious()
            MoveTo(Function(c) c.Index - 1)
        End Sub
        Public Sub MoveNext()
            MoveTo(Function(c) c.Index + 1)
        End Sub
        Public Sub MoveLast()
            MoveTo(Function(c) c.Records.Count - 1)
        End Sub

        Private Sub MoveTo(ByVal Where As Func(Of RecordCursor, Integer))
            Dim v As ActView = App.CurrentView
            If v Is Nothing Then Return
            v.CommitPending()
            Dim c As RecordCursor = App.ApplicationState.Cursor(v.RecordType), old As MutableEntity = c.Current
            c.Index = Math.Max(0, Math.Min(Where(c), c.Records.Count - 1))
            c.Left(old)
            v.RefreshView()
        End Sub

        ''' <summary>
        ''' Raises BeforeLogoff, calls each plug-in's OnUnLoad, saves the current records' unsaved
        ''' values and logs off (once; closing the window does it too).
        ''' </summary>
        Public Sub Shutdown()
            If m_Closed Then Return
            m_Closed = True
            If App.CurrentView IsNot Nothing Then App.CurrentView.CommitPending()
            Try
                App.RaiseBeforeLogoff()
            Catch ex As Exception
                App.ShowStatus(ex.Message)
            End Try
            For Each p As IPlugin In Plugins
                Try
                    p.OnUnLoad()
                Catch ex As Exception
                    App.ShowStatus(ex.Message)
                End Try
            Next
            For Each c As RecordCursor In App.ApplicationState.Cursor
                c.Current?.SaveChanges()
            Next
            App.ActFramework.LogOff()
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            Shutdown()
            MyBase.OnFormClosing(e)
        End Sub

        Private Sub RebuildBars()
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(AddressOf RebuildBars))
                Return
            End If
            ToolsMenu.DropDownItems.Clear()
            For Each c As CommandBarControl In App.Explorer.CommandBarCollection("Connected Menus").ControlCollection(Explorer.ToolsUrn).SubItems
                ToolsMenu.DropDownItems.Add(MakeItem(c, New ToolStripMenuItem))
            Next
            If ToolsMenu.DropDownItems.Count = 0 Then ToolsMenu.DropDownItems.Add(New ToolStripMenuItem("(none)") With {.Enabled = False})
            ViewToolbar.Items.Clear()
            If App.CurrentViewName Is Nothing Then Return
            Dim bar As String = ActApplication.ViewTitle(App.CurrentViewName) & " Toolbar"
            ViewToolbar.Items.Add(New ToolStripLabel(bar & ":"))
            For Each c As CommandBarControl In App.Explorer.CommandBarCollection(bar).ControlCollection
                ViewToolbar.Items.Add(MakeItem(c, New ToolStripButton))
            Next
        End Sub

        Private Function MakeItem(ByVal c As CommandBarControl, ByVal Item As ToolStripItem) As ToolStripItem
            Item.Text = c.Text
            Dim b As CommandBarButton = TryCast(c, CommandBarButton)
            If b IsNot Nothing AndAlso b.Icon IsNot Nothing AndAlso c.DisplayStyle <> CommandBarControl.ItemDisplayStyle.TextOnly Then Item.Image = b.Icon.ToBitmap()
            Dim urn As String = c.Urn
            AddHandler Item.Click, Sub() RunCommand(urn)
            Return Item
        End Function

        Private Sub RunCommand(ByVal Urn As String)
            Try
                If App.CurrentView IsNot Nothing Then App.CurrentView.CommitPending()
                If Not App.ExecuteCommand(Urn) Then App.ShowStatus("No command registered for " & Urn)
            Catch ex As Exception
                App.ShowStatus(ex.Message)
            End Try
        End Sub

        Private Sub ShowStatus(ByVal Text As String)
            If InvokeRequired Then
                BeginInvoke(New Action(Of String)(AddressOf ShowStatus), Text)
                Return
            End If
            m_Status.Text = Text
        End Sub
    End Class
End Namespace
