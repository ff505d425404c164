' Stand-in for the host CRM's SDK (the Act.UI namespaces): the application a plug-in gets, its command bars, views and field controls.
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.MutableEntities

Namespace Act.UI

    Public Interface IPlugin
        Sub OnLoad(ByVal App As ActApplication)
        Sub OnUnLoad()
    End Interface

    Public Delegate Sub CommandHandler(ByVal Text As String)

    Public Enum RegisterType
        PublicCommand
    End Enum

    Public Class ViewEventArgs
        Inherits EventArgs
    End Class

    Public Class ActApplication
        Implements IDisposable

        Public Event AfterLogon As EventHandler
        Public Event BeforeLogoff As EventHandler
        Public Event ViewLoaded As EventHandler(Of ViewEventArgs)
        Public Event CurrentViewChanged As EventHandler
        ''' <summary>Messages for the host's status line.</summary>
        Friend Event Status(ByVal Text As String)

        Private ReadOnly m_Commands As New Dictionary(Of String, CommandHandler)(StringComparer.OrdinalIgnoreCase)
        Private m_ViewName As String
        Private m_View As ActView

        ''' <summary>The application for a database file; ActFramework logs on to it.</summary>
        Public Sub New(ByVal DatabasePath As String)
            PADFileToOpen = IO.Path.GetFullPath(DatabasePath)
            ActFramework = New Act.Framework.ActFramework
            Explorer = New Explorer
            ApplicationState = New ApplicationState(Me)
            UIContactManager = New UIContactManager(Me)
            UICompanyManager = New UICompanyManager(Me)
            UIGroupManager = New UIGroupManager(Me)
        End Sub

        Public ReadOnly Property PADFileToOpen As String
        Public ReadOnly Property ActFramework As Act.Framework.ActFramework
        Public ReadOnly Property Explorer As Explorer
        Public ReadOnly Property ApplicationState As ApplicationState
        Public ReadOnly Property UIContactManager As UIContactManager
        Public ReadOnly Property UICompanyManager As UICompanyManager
        Public ReadOnly Property UIGroupManager As UIGroupManager

        ''' <summary>"Act.UI.IContactDetailView", "Act.UI.ICompanyListView", ...</summary>
        Public ReadOnly Property CurrentViewName As String
            Get
                Return m_ViewName
            End Get
        End Property

        Public ReadOnly Property CurrentView As ActView
            Get
                Return m_View
            End Get
        End Property

        Public Sub RegisterCommand(ByVal Urn As String, ByVal Handler As CommandHandler, ByVal Type As RegisterType)
            m_Commands(Urn) = Handler
        End Sub

        Public Sub RevokeCommand(ByVal Urn As String)
            m_Commands.Remove(Urn)
        End Sub

        ''' <summary>Runs the handler registered for Urn (the host's menus and toolbars call this); False when none is.</summary>
        Public Function ExecuteCommand(ByVal Urn As String) As Boolean
            Dim h As CommandHandler = Nothing
            If Not m_Commands.TryGetValue(Urn, h) Then Return False
            h(Urn)
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ActFramework.LogOff()
        End Sub

        ''' <summary>"Act.UI.IContactDetailView" gives "Contact Detail".</summary>
        Friend Shared Function ViewTitle(ByVal ViewName As String) As String
            Return ViewName.Replace("Act.UI.I", "").Replace("View", "").Replace("Detail", " Detail").Replace("List", " List")
        End Function

        Friend Sub SetView(ByVal Name As String, ByVal View As ActView)
            m_ViewName = Name
            m_View = View
        End Sub

        Friend Sub RefreshView()
            If m_View IsNot Nothing Then m_View.RefreshView()
        End Sub

        Friend Sub ShowStatus(ByVal Text As String)
            Console.Error.WriteLine(Text)
            RaiseEvent Status(Text)
        End Sub

        Friend Sub RaiseAfterLogon()
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseBeforeLogoff()
            RaiseEvent BeforeLogoff(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseViewLoaded()
            RaiseEvent ViewLoaded(Me, New ViewEventArgs)
        End Sub
        Friend Sub RaiseCurrentViewChanged()
            RaiseEvent CurrentViewChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>The host's command bars: "Connected Menus" (its Tools menu) and a toolbar per view.</summary>
    Public Class Explorer
        Public Const ToolsUrn As String = "act-ui://com.act/application/menu/tools"

        Friend Sub New()
            CommandBarCollection = New Core.CommandBarCollection
            CommandBarCollection.Add("Connected Menus").ControlCollection.Add(New Core.CommandBarControl("Tools", "&Tools", ToolsUrn))
            For Each v As String In Global.ActHost.MainWindow.ViewNames
                CommandBarCollection.Add(ActApplication.ViewTitle(v) & " Toolbar")
            Next
        End Sub

        Public ReadOnly Property CommandBarCollection As Core.CommandBarCollection
    End Class

    ''' <summary>The current record and lookup of one record type.</summary>
    Friend Class RecordCursor
        Public Records As New List(Of MutableEntity)
        Public Index As Integer

        Public ReadOnly Property Current As MutableEntity
            Get
                If Records.Count = 0 Then Return Nothing
                Return Records(Math.Max(0, Math.Min(Index, Records.Count - 1)))
            End Get
        End Property

        ''' <summary>After a move: saves Old, the record current before it, when the move left it.</summary>
        Public Sub Left(ByVal Old As MutableEntity)
            If Old IsNot Nothing AndAlso Old IsNot Current Then Old.SaveChanges()
        End Sub

        ''' <summary>Makes Rec current; when it isn't in the lookup, the lookup becomes All.</summary>
        Public Sub Show(ByVal Rec As MutableEntity, ByVal All As IEnumerable(Of MutableEntity))
            Dim old As MutableEntity = Current
            Dim i As Integer = Records.FindIndex(Function(r) r.ID = Rec.ID)
            If i < 0 Then
                Records = All.ToList()
                i = Math.Max(0, Records.FindIndex(Function(r) r.ID = Rec.ID))
            End If
            Index = i
            Left(old)
        End Sub
    End Class

    Public Class ApplicationState
        Public Event LayoutLoaded(ByVal e As LayoutDesigner.LayoutFileInfo)
        Private ReadOnly m_App As ActApplication
        Friend ReadOnly Cursor() As RecordCursor = {New RecordCursor, New RecordCursor, New RecordCursor}

        Friend Sub New(ByVal App As ActApplication)
            m_App = App
        End Sub

        Public ReadOnly Property CurrentContact As Contact
            Get
                Return CType(Cursor(RecordType.Contact).Current, Contact)
            End Get
        End Property
        Public ReadOnly Property CurrentCompany As Company
            Get
                Return CType(Cursor(RecordType.Company).Current, Company)
            End Get
        End Property
        Public ReadOnly Property CurrentGroup As Group
            Get
                Return CType(Cursor(RecordType.Group).Current, Group)
            End Get
        End Property
        ''' <summary>The current contact lookup (all contacts unless narrowed by SetLookup).</summary>
        Public ReadOnly Property CurrentContactList As ContactList
            Get
                Return New ContactList(Cursor(RecordType.Contact).Records.Cast(Of Contact).ToList())
            End Get
        End Property
        Public ReadOnly Property CurrentCompanyList As CompanyList
            Get
                Return New CompanyList(Cursor(RecordType.Company).Records.Cast(Of Company).ToList())
            End Get
        End Property
        Public ReadOnly Property CurrentGroupList As GroupList
            Get
                Return New GroupList(Cursor(RecordType.Group).Records.Cast(Of Group).ToList())
            End Get
        End Property

        ''' <summary>
        ''' Narrows (or widens) the lookup of a record type; the current record stays current when
        ''' it is in the new lookup, else the first one is.
        ''' </summary>
        Public Sub SetLookup(ByVal Type As RecordType, ByVal Records As IEnumerable(Of MutableEntity))
            Dim c As RecordCursor = Cursor(Type)
            Dim cur As MutableEntity = c.Current
            c.Records = Records.ToList()
            c.Index = If(cur Is Nothing, 0, Math.Max(0, c.Records.FindIndex(Function(r) r.ID = cur.ID)))
            c.Left(cur)
            m_App.RefreshView()
        End Sub

        Friend Sub Reset(ByVal Db As PadDatabase)
            For t As Integer = 0 To 2
                Cursor(t).Records = Db.Records(t).ToList()
                Cursor(t).Index = 0
            Next
        End Sub

        Friend Sub RaiseLayoutLoaded()
            RaiseEvent LayoutLoaded(New LayoutDesigner.LayoutFileInfo)
        End Sub
    End Class

    Public Class UIContactManager
        Private ReadOnly m_App As ActApplication
        Friend Sub New(ByVal App As ActApplication)
            m_App = App
        End Sub
        ''' <summary>Makes the contact lookup all contacts.</summary>
        Public Sub ShowAllContacts()
            m_App.ApplicationState.SetLookup(RecordType.Contact, m_App.ActFramework.Open().Records(RecordType.Contact))
        End Sub
    End Class

    Public Class UICompanyManager
        Private ReadOnly m_App As ActApplication
        Friend Sub New(ByVal App As ActApplication)
            m_App = App
        End Sub
        ''' <summary>Makes the company lookup all companies.</summary>
        Public Sub ShowAllCompanies()
            m_App.ApplicationState.SetLookup(RecordType.Company, m_App.ActFramework.Open().Records(RecordType.Company))
        End Sub
        Public Sub ShowCompany(ByVal Company As Company)
            m_App.ApplicationState.Cursor(RecordType.Company).Show(Company, m_App.ActFramework.Open().Records(RecordType.Company))
            m_App.RefreshView()
        End Sub
    End Class

    Public Class UIGroupManager
        Private ReadOnly m_App As ActApplication
        Friend Sub New(ByVal App As ActApplication)
            m_App = App
        End Sub
        ''' <summary>Makes the group lookup all groups.</summary>
        Public Sub ShowAllGroups()
            m_App.ApplicationState.SetLookup(RecordType.Group, m_App.ActFramework.Open().Records(RecordType.Group))
        End Sub
        Public Sub ShowGroup(ByVal Group As Group)
            m_App.ApplicationState.Cursor(RecordType.Group).Show(Group, m_App.ActFramework.Open().Records(RecordType.Group))
            m_App.RefreshView()
        End Sub
    End Class

    ''' <summary>
    ''' A detail or list view: a designer Panel with a label and a field control per field and the
    ''' layout's labels; list views add the lookup's records on the left. Entering a field runs its
    ''' enter program; leaving it stores an edited value (and runs the change program), then runs
    ''' the exit program.
    ''' </summary>
    Public Class ActView
        Inherits ContainerControl

        Private ReadOnly m_App As ActApplication
        Private ReadOnly m_Panel As New Designer.Controls.Panel
        Private ReadOnly m_Position As New System.Windows.Forms.Label
        Private ReadOnly m_List As ListBox
        Private ReadOnly m_Fields As New List(Of PickList.PickListControl)
        Private m_Loading As Boolean
        Private m_Changed As Boolean

        Friend Sub New(ByVal App As ActApplication, ByVal ViewName As String)
            m_App = App
            RecordType = CType(Array.FindIndex({"Contact", "Company", "Group"}, Function(n) ViewName.Contains(n)), RecordType)
            m_Panel.Dock = DockStyle.Fill
            m_Panel.AutoScroll = True
            Controls.Add(m_Panel)
            If ViewName.EndsWith("ListView") Then
                m_List = New ListBox With {.Dock = DockStyle.Left, .Width = 200, .IntegralHeight = False}
                AddHandler m_List.SelectedIndexChanged, AddressOf ListSelected
                Controls.Add(m_List)
            End If
            m_Position.Dock = DockStyle.Top
            m_Position.Height = 22
            Controls.Add(m_Position)

            Dim y As Integer = 8, tab As Integer = 0
            For Each d As MutableEntityFieldDescriptor In App.ActFramework.FieldDescriptors(RecordType)
                m_Panel.Controls.Add(New Designer.Controls.Label With {.Text = d.DisplayName, .Location = New Point(8, y + 3), .Size = New Size(130, 20), .TabIndex = tab})
                Dim pl As PickList.PickListControl = PickList.PickListControl.Create(d)
                pl.Location = New Point(145, y)
                pl.Width = 260
                pl.TabIndex = tab + 1
                AddHandler pl.Enter, AddressOf FieldEnter
                AddHandler pl.TextChanged, AddressOf FieldTextChanged
                AddHandler pl.Leave, AddressOf FieldLeave
                m_Panel.Controls.Add(pl)
                m_Fields.Add(pl)
                y += 26
                tab += 2
            Next
            Dim labels As List(Of String) = Nothing
            If App.ActFramework.Open().Layouts.TryGetValue(ActApplication.ViewTitle(ViewName), labels) Then
                For Each s As String In labels
                    m_Panel.Controls.Add(New Designer.Controls.Label With {.Text = s, .Location = New Point(8, y + 6), .Size = New Size(130, 23), .TabIndex = tab})
                    y += 30
                    tab += 1
                Next
            End If
        End Sub

        Public ReadOnly Property RecordType As RecordType

        ''' <summary>Shows the current record's values (and, in a list view, the lookup) again.</summary>
        Public Sub RefreshView()
            If IsDisposed Then Return
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf RefreshView))
                Return
            End If
            Dim c As RecordCursor = m_App.ApplicationState.Cursor(RecordType)
            Dim rec As MutableEntity = c.Current
            m_Loading = True
            Try
                For Each pl As PickList.PickListControl In m_Fields
                    pl.Text = If(rec Is Nothing, "", Display(pl.Descriptor, rec))
                    pl.Enabled = rec IsNot Nothing
                Next
                m_Position.Text = If(rec Is Nothing, "  No record", "  " & RecordType.ToString() & " " & (c.Records.IndexOf(rec) + 1) & " of " & c.Records.Count)
                If m_List IsNot Nothing Then
                    m_List.BeginUpdate()
                    m_List.Items.Clear()
                    For Each r As MutableEntity In c.Records
                        m_List.Items.Add(r.FullName)
                    Next
                    m_List.SelectedIndex = If(rec Is Nothing, -1, c.Records.IndexOf(rec))
                    m_List.EndUpdate()
                End If
            Finally
                m_Loading = False
            End Try
        End Sub

        Private Shared Function Display(ByVal d As MutableEntityFieldDescriptor, ByVal Rec As MutableEntity) As String
            Dim v As Object = d.GetValue(Rec)
            If TypeOf v Is Boolean Then Return If(CBool(v), "Yes", "No")
            If TypeOf v Is Date Then Return CDate(v).ToString(If(d.Def.Code = 11, "t", If(d.Def.Code = 12, "g", "d")))
            If TypeOf v Is Decimal AndAlso d.Def.Decimals > 0 Then Return CDec(v).ToString("F" & d.Def.Decimals)
            Return CStr(v)
        End Function

        ''' <summary>Stores an edit still pending in the focused field (before the host moves or switches views).</summary>
        Friend Sub CommitPending()
            Dim pl As PickList.PickListControl = TryCast(ActiveControl, PickList.PickListControl)
            If pl IsNot Nothing AndAlso Commit(pl) Then RunProgram(pl, 1)
        End Sub

        Private Function Commit(ByVal pl As PickList.PickListControl) As Boolean
            If Not m_Changed Then Return False
            m_Changed = False
            Dim rec As MutableEntity = m_App.ApplicationState.Cursor(RecordType).Current
            If rec Is Nothing Then Return False
            Try
                pl.Descriptor.SetValue(rec, pl.Text)
                rec.Update()
                Return True
            Catch ex As Exception
                m_App.ShowStatus(pl.Descriptor.DisplayName & ": " & ex.Message)
                Return False
            Finally
                RefreshView()
            End Try
        End Function

        Private Sub FieldEnter(ByVal sender As Object, ByVal e As EventArgs)
            m_Changed = False
            RunProgram(CType(sender, PickList.PickListControl), 0)
        End Sub

        Private Sub FieldTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            If Not m_Loading Then m_Changed = True
        End Sub

        Private Sub FieldLeave(ByVal sender As Object, ByVal e As EventArgs)
            Dim pl As PickList.PickListControl = CType(sender, PickList.PickListControl)
            If Commit(pl) Then RunProgram(pl, 1)
            RunProgram(pl, 2)
        End Sub

        Private Sub ListSelected(ByVal sender As Object, ByVal e As EventArgs)
            If m_Loading OrElse m_List.SelectedIndex < 0 Then Return
            Dim c As RecordCursor = m_App.ApplicationState.Cursor(RecordType), old As MutableEntity = c.Current
            c.Index = m_List.SelectedIndex
            c.Left(old)
            RefreshView()
        End Sub

        ''' <summary>
        ''' Starts the field's enter (0), change (1) or exit (2) program without waiting; .exe files
        ''' run with mono.
        ''' </summary>
        Private Sub RunProgram(ByVal pl As PickList.PickListControl, ByVal Kind As Integer)
            For Each a As Object In pl.Descriptor.Attributes
                Dim ev As FieldEventsAttribute = TryCast(a, FieldEventsAttribute)
                If ev Is Nothing Then Continue For
                Dim prog As String = {ev.FieldEnter, ev.FieldChange, ev.FieldLeave}(Kind)
                If Not prog.StartsWith("File://", StringComparison.OrdinalIgnoreCase) Then Return
                Dim path As String = prog.Substring(7).Replace("\"c, "/"c)
                Try
                    Dim psi As ProcessStartInfo = If(path.EndsWith(".exe", StringComparison.OrdinalIgnoreCase),
                        New ProcessStartInfo("mono", """" & path & """"), New ProcessStartInfo(path))
                    psi.UseShellExecute = False
                    Process.Start(psi)
                Catch ex As Exception
                    m_App.ShowStatus("Unable to run " & path & ": " & ex.Message)
                End Try
            Next
        End Sub
    End Class
End Namespace

Namespace Act.UI.Core
    Public Class CommandBarControl
        Public Enum ItemDisplayStyle
            ImageAndText
            TextOnly
        End Enum

        Private ReadOnly m_SubItems As New List(Of CommandBarControl)
        Friend Owner As CommandBarCollection
        Friend Parent As CommandBarControl

        Public Sub New(ByVal Name As String, ByVal Text As String, ByVal Urn As String)
            Me.Name = Name
            Me.Text = Text
            Me.Urn = Urn
        End Sub

        Public ReadOnly Property Name As String
        Public Property Text As String
        Public ReadOnly Property Urn As String
        Public Property DisplayStyle As ItemDisplayStyle

        Public ReadOnly Property SubItems As IList(Of CommandBarControl)
            Get
                Return m_SubItems.AsReadOnly()
            End Get
        End Property

        Public Sub AddSubItem(ByVal Item As CommandBarControl)
            Item.Parent = Me
            m_SubItems.Add(Item)
            Changed()
        End Sub

        Public Sub RemoveSubItem(ByVal Item As CommandBarControl)
            If m_SubItems.Remove(Item) Then Changed()
        End Sub

        Friend Sub Changed()
            If Parent IsNot Nothing Then
                Parent.Changed()
            ElseIf Owner IsNot Nothing Then
                Owner.OnChanged()
            End If
        End Sub

        ''' <summary>This control or one of its sub items with the urn.</summary>
        Friend Function Find(ByVal Urn As String) As CommandBarControl
            If String.Equals(Me.Urn, Urn, StringComparison.OrdinalIgnoreCase) Then Return Me
            For Each c As CommandBarControl In m_SubItems
                Dim f As CommandBarControl = c.Find(Urn)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Sub New(ByVal Name As String, ByVal Text As String, ByVal ToolTip As String, ByVal Urn As String, ByVal Icon As Icon, Optional ByVal Tag As Object = Nothing)
            MyBase.New(Name, Text, Urn)
            Me.ToolTip = ToolTip
            Me.Icon = Icon
        End Sub
        Public ReadOnly Property ToolTip As String
        Public ReadOnly Property Icon As Icon
    End Class

    Public Class CommandBarControlCollection
        Implements IEnumerable(Of CommandBarControl)
        Private ReadOnly m_Items As New List(Of CommandBarControl)
        Private ReadOnly m_Owner As CommandBarCollection

        Friend Sub New(ByVal Owner As CommandBarCollection)
            m_Owner = Owner
        End Sub

        ''' <summary>The control with the urn, searched among sub items too; Nothing when absent.</summary>
        Default Public ReadOnly Property Item(ByVal Urn As String) As CommandBarControl
            Get
                For Each c As CommandBarControl In m_Items
                    Dim f As CommandBarControl = c.Find(Urn)
                    If f IsNot Nothing Then Return f
                Next
                Return Nothing
            End Get
        End Property

        Public Sub Add(ByVal Control As CommandBarControl)
            Control.Owner = m_Owner
            m_Items.Add(Control)
            m_Owner.OnChanged()
        End Sub

        Public Sub Remove(ByVal Control As CommandBarControl)
            If m_Items.Remove(Control) Then m_Owner.OnChanged()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of CommandBarControl) Implements IEnumerable(Of CommandBarControl).GetEnumerator
            Return m_Items.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Friend Sub New(ByVal Name As String, ByVal Owner As CommandBarCollection)
            Me.Name = Name
            ControlCollection = New CommandBarControlCollection(Owner)
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property ControlCollection As CommandBarControlCollection
    End Class

    Public Class CommandBarCollection
        Private ReadOnly m_Bars As New List(Of CommandBar)
        ''' <summary>Raised when a control is added to or removed from any bar (for the host's window).</summary>
        Public Event Changed As EventHandler

        ''' <summary>The bar with that name; Nothing when the host has none.</summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As CommandBar
            Get
                Return m_Bars.Find(Function(b) b.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Friend Function Add(ByVal Name As String) As CommandBar
            Dim b As New CommandBar(Name, Me)
            m_Bars.Add(b)
            Return b
        End Function

        Friend Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Act.UI.LayoutDesigner
    Public Class LayoutFileInfo
    End Class
End Namespace

Namespace Act.UI.Designer.Controls
    Public Class Panel
        Inherits System.Windows.Forms.Panel
    End Class

    Public Class Label
        Inherits System.Windows.Forms.Label
    End Class
End Namespace

Namespace Act.UI.PickList
    ''' <summary>A view's field control, holding the current record's value of its field.</summary>
    Public Class PickListControl
        Inherits TextBox
        Friend Descriptor As MutableEntityFieldDescriptor

        Friend Shared Function Create(ByVal d As MutableEntityFieldDescriptor) As PickListControl
            Dim c As PickListControl
            If TypeOf d Is ContactFieldDescriptor Then
                c = New NuPicklistControl
            ElseIf TypeOf d Is CompanyFieldDescriptor Then
                c = New CompanyPickListControl
            Else
                c = New GroupPickListControl
            End If
            c.Descriptor = d
            Return c
        End Function
    End Class

    Public Class NuPicklistControl
        Inherits PickListControl
        Public ReadOnly Property ContactFieldDescriptor As Global.Act.Framework.Contacts.ContactFieldDescriptor
            Get
                Return CType(Descriptor, Global.Act.Framework.Contacts.ContactFieldDescriptor)
            End Get
        End Property
    End Class

    Public Class CompanyPickListControl
        Inherits PickListControl
        Public ReadOnly Property CompanyFieldDescriptor As Global.Act.Framework.Companies.CompanyFieldDescriptor
            Get
                Return CType(Descriptor, Global.Act.Framework.Companies.CompanyFieldDescriptor)
            End Get
        End Property
    End Class

    Public Class GroupPickListControl
        Inherits PickListControl
        Public ReadOnly Property GroupFieldDescriptor As Global.Act.Framework.Groups.GroupFieldDescriptor
            Get
                Return CType(Descriptor, Global.Act.Framework.Groups.GroupFieldDescriptor)
            End Get
        End Property
    End Class
End Namespace
