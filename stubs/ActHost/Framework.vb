' Stand-in for the host CRM's SDK (the Act.Framework namespaces): logon, field descriptors and records of the stand-in's text database.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Act.Framework
Imports Act.Framework.ComponentModel
Imports Act.Framework.MutableEntities

Namespace Act.Framework

    Public Enum RecordType
        Contact
        Company
        Group
    End Enum

    Public Class User
        Friend Sub New(ByVal Name As String)
            UserLogOn = Name
        End Sub
        Public ReadOnly Property UserLogOn As String
    End Class

    ''' <summary>
    ''' A session on a database file. Every framework logged on to the same file shares one
    ''' in-memory database, so records, descriptors and field programs are seen by all of them.
    ''' </summary>
    Public Class ActFramework
        Friend Db As PadDatabase
        Private m_User As User

        Public Sub New()
            Contacts = New Global.Act.Framework.Contacts.ContactManager(Me)
            Companies = New Global.Act.Framework.Companies.CompanyManager(Me)
            Groups = New Global.Act.Framework.Groups.GroupManager(Me)
            Fields = New Global.Act.Framework.Database.FieldManager(Me)
            Database = New Global.Act.Framework.Database.DatabaseManager
        End Sub

        Public ReadOnly Property Contacts As Global.Act.Framework.Contacts.ContactManager
        Public ReadOnly Property Companies As Global.Act.Framework.Companies.CompanyManager
        Public ReadOnly Property Groups As Global.Act.Framework.Groups.GroupManager
        Public ReadOnly Property Fields As Global.Act.Framework.Database.FieldManager
        Public ReadOnly Property Database As Global.Act.Framework.Database.DatabaseManager

        Public ReadOnly Property IsLoggedOn As Boolean
            Get
                Return Db IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CurrentUser As User
            Get
                Return m_User
            End Get
        End Property

        ''' <summary>
        ''' Reads the database file (unless another framework has it open) and checks the user and
        ''' password listed in its [Users] section. Throws when they do not match.
        ''' </summary>
        Public Sub LogOn(ByVal DatabasePath As String, ByVal UserName As String, ByVal Password As String)
            If IsLoggedOn Then LogOff()
            Dim d As PadDatabase = PadDatabase.Open(DatabasePath)
            If Not d.CheckUser(UserName, Password) Then
                d.Close()
                Throw New UnauthorizedAccessException("Wrong user name or password for " & DatabasePath)
            End If
            Db = d
            m_User = New User(UserName)
        End Sub

        Public Sub LogOff()
            If Db IsNot Nothing Then Db.Close()
            Db = Nothing
            m_User = Nothing
        End Sub

        Friend Function Open() As PadDatabase
            If Db Is Nothing Then Throw New InvalidOperationException("Not logged on to a database.")
            Return Db
        End Function

        Friend Function FieldDescriptors(ByVal Type As RecordType) As MutableEntityFieldDescriptor()
            Select Case Type
                Case RecordType.Contact : Return Contacts.GetFieldDescriptors()
                Case RecordType.Company : Return Companies.GetFieldDescriptors()
                Case Else : Return Groups.GetFieldDescriptors()
            End Select
        End Function
    End Class
End Namespace

Namespace Act.Framework.ComponentModel
    ''' <summary>
    ''' A field of a record type: Name is "Table.Column".
    ''' </summary>
    Public Class DBFieldDescriptor
        Friend ReadOnly Def As FieldDef

        Friend Sub New(ByVal Def As FieldDef)
            Me.Def = Def
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Def.Name
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return Def.DisplayName
            End Get
        End Property
        Public ReadOnly Property TableName As String
            Get
                Return Def.Table
            End Get
        End Property
        Public ReadOnly Property ColumnName As String
            Get
                Return Def.Column
            End Get
        End Property
        Public ReadOnly Property ACTFieldType As Global.Act.Framework.Database.FieldDataType
            Get
                Return CType(Def.Code, Global.Act.Framework.Database.FieldDataType)
            End Get
        End Property

        ''' <summary>
        ''' The field's decimal places and its enter, change and exit programs, read at each call.
        ''' </summary>
        Public ReadOnly Property Attributes As AttributeCollection
            Get
                SyncLock Def.Db
                    Return New AttributeCollection(New DecimalPrecisionAttribute(Def.Decimals),
                        New FieldEventsAttribute(Def.Programs(0), Def.Programs(1), Def.Programs(2)))
                End SyncLock
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Public MustInherit Class MutableEntity
        Friend ReadOnly Db As PadDatabase
        Friend ReadOnly Type As RecordType
        ''' <summary>Stored values by field name, in the file's text form.</summary>
        Friend ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Values were set since the file was last written.</summary>
        Friend Changed As Boolean

        Friend Sub New(ByVal Db As PadDatabase, ByVal Type As RecordType)
            Me.Db = Db
            Me.Type = Type
            ID = Guid.NewGuid()
        End Sub

        Friend Shared Function Create(ByVal Db As PadDatabase, ByVal Type As RecordType) As MutableEntity
            Select Case Type
                Case RecordType.Contact : Return New Global.Act.Framework.Contacts.Contact(Db)
                Case RecordType.Company : Return New Global.Act.Framework.Companies.Company(Db)
                Case Else : Return New Global.Group(Db)
            End Select
        End Function

        Public Property ID As Guid

        ''' <summary>The value of the record type's first field.</summary>
        Public ReadOnly Property FullName As String
            Get
                Dim s As String = Nothing
                SyncLock Db
                    If Db.Fields(Type).Count > 0 Then Values.TryGetValue(Db.Fields(Type)(0).Name, s)
                End SyncLock
                Return If(s, "")
            End Get
        End Property

        ''' <summary>Writes the database file with this record's values.</summary>
        Public Sub Update()
            Db.Save()
        End Sub

        ''' <summary>Writes the file when values were set since it was last written (the host leaves the record).</summary>
        Friend Sub SaveChanges()
            If Changed Then Update()
        End Sub
    End Class

    Public Class MutableEntityFieldDescriptor
        Inherits DBFieldDescriptor

        Friend Sub New(ByVal Def As FieldDef)
            MyBase.New(Def)
        End Sub

        ''' <summary>
        ''' The value typed by the field's kind (Boolean, Short, Decimal, Date or String); an empty
        ''' value gives "".
        ''' </summary>
        Public Function GetValue(ByVal Entity As MutableEntity) As Object
            Dim s As String = Nothing
            SyncLock Entity.Db
                Entity.Values.TryGetValue(Name, s)
            End SyncLock
            Return PadDatabase.FromText(Def.Code, s)
        End Function

        ''' <summary>
        ''' Converts the value to the field's kind (throws when it can't) and keeps it in the
        ''' record; Nothing or "" empties the field. Update() writes it to the file, as the host does
        ''' when it leaves the record.
        ''' </summary>
        Public Sub SetValue(ByVal Entity As MutableEntity, ByVal Value As Object)
            Dim s As String = PadDatabase.ToText(Def.Code, Value)
            SyncLock Entity.Db
                Entity.Values(Name) = s
                Entity.Changed = True
            End SyncLock
        End Sub
    End Class

    Public Class DecimalPrecisionAttribute
        Inherits Attribute
        Public Sub New(ByVal Right As Integer)
            Me.Right = Right
        End Sub
        Public ReadOnly Property Right As Integer
    End Class

    ''' <summary>Each program is "File://" and its path, or "None://".</summary>
    Public Class FieldEventsAttribute
        Inherits Attribute
        Public Sub New(ByVal Enter As String, ByVal Change As String, ByVal Leave As String)
            FieldEnter = Url(Enter)
            FieldChange = Url(Change)
            FieldLeave = Url(Leave)
        End Sub
        Private Shared Function Url(ByVal Path As String) As String
            Return If(String.IsNullOrEmpty(Path), "None://", "File://" & Path)
        End Function
        Public ReadOnly Property FieldEnter As String
        Public ReadOnly Property FieldChange As String
        Public ReadOnly Property FieldLeave As String
    End Class
End Namespace

Namespace Act.Framework.Database
    ''' <summary>
    ''' Field kinds by number, the number that the database file's field lines give.
    ''' </summary>
    Public Enum FieldDataType
        utBitBoolean = 0
        utTextUnbound = 1
        utTextFixed = 2
        utMemoUnbound = 3
        utMemoFixed = 4
        utMemo2Unbound = 5
        utMemo2Fixed = 6
        utInteger = 7
        utCurrency = 8
        utDecimal = 9
        utDate = 10
        utTime = 11
        utDateTime = 12
        utMoneyDate = 13
        utImageBlob = 14
        utEditUnbound = 16
        utPhone = 17
    End Enum

    Public Enum FieldProperty
        EnterTrigger
        ChangeTrigger
        ExitTrigger
    End Enum

    Public Class FieldDescriptor
        Friend ReadOnly Def As FieldDef
        Friend Sub New(ByVal Def As FieldDef)
            Me.Def = Def
        End Sub
        Public ReadOnly Property TableName As String
            Get
                Return Def.Table
            End Get
        End Property
        Public ReadOnly Property ColumnName As String
            Get
                Return Def.Column
            End Get
        End Property
    End Class

    Public Class FieldDescriptorCollection
        Inherits ReadOnlyCollection(Of FieldDescriptor)
        Friend Sub New(ByVal Items As IList(Of FieldDescriptor))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class FieldManager
        Private ReadOnly m_Fw As ActFramework
        Friend Sub New(ByVal Fw As ActFramework)
            m_Fw = Fw
        End Sub

        Public Function GetFields(ByVal Type As RecordType) As FieldDescriptorCollection
            Return New FieldDescriptorCollection(m_Fw.Open().Fields(Type).Select(Function(d) New FieldDescriptor(d)).ToList())
        End Function

        ''' <summary>
        ''' Sets the field's enter, change or exit program (Nothing or "" removes it) and writes the
        ''' database file.
        ''' </summary>
        Public Sub SetFieldProperty(ByVal Field As FieldDescriptor, ByVal Prop As FieldProperty, ByVal Value As String)
            Dim d As FieldDef = m_Fw.Open().GetField(Field.Def.Type, Field.Def.Name)
            SyncLock d.Db
                d.Programs(Prop) = If(Value, "")
            End SyncLock
            d.Db.Save()
        End Sub
    End Class

    Public Class DatabaseLockInformation
    End Class

    Public Class DatabaseManager
        Public Event BeforeDatabaseLock(ByVal sender As Object, ByVal LockInfo As DatabaseLockInformation)
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Public Class Contact
        Inherits MutableEntity
        Friend Sub New(ByVal Db As PadDatabase)
            MyBase.New(Db, RecordType.Contact)
        End Sub
    End Class

    Public Class ContactList
        Inherits ReadOnlyCollection(Of Contact)
        Friend Sub New(ByVal Items As IList(Of Contact))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class ContactFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal Def As FieldDef)
            MyBase.New(Def)
        End Sub
    End Class

    Public Class ContactManager
        Private ReadOnly m_Fw As ActFramework
        Friend Sub New(ByVal Fw As ActFramework)
            m_Fw = Fw
        End Sub
        Public Function GetFieldDescriptors() As ContactFieldDescriptor()
            Return m_Fw.Open().Fields(RecordType.Contact).Select(Function(d) New ContactFieldDescriptor(d)).ToArray()
        End Function
        ''' <summary>Name is "Table.Column"; throws for an unknown field.</summary>
        Public Function GetContactFieldDescriptor(ByVal Name As String) As ContactFieldDescriptor
            Return New ContactFieldDescriptor(m_Fw.Open().GetField(RecordType.Contact, Name))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class Company
        Inherits MutableEntity
        Friend Sub New(ByVal Db As PadDatabase)
            MyBase.New(Db, RecordType.Company)
        End Sub
    End Class

    Public Class CompanyList
        Inherits ReadOnlyCollection(Of Company)
        Friend Sub New(ByVal Items As IList(Of Company))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class CompanyFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal Def As FieldDef)
            MyBase.New(Def)
        End Sub
    End Class

    Public Class CompanyManager
        Private ReadOnly m_Fw As ActFramework
        Friend Sub New(ByVal Fw As ActFramework)
            m_Fw = Fw
        End Sub
        Public Function GetFieldDescriptors() As CompanyFieldDescriptor()
            Return m_Fw.Open().Fields(RecordType.Company).Select(Function(d) New CompanyFieldDescriptor(d)).ToArray()
        End Function
        Public Function GetCompanyFieldDescriptor(ByVal Name As String) As CompanyFieldDescriptor
            Return New CompanyFieldDescriptor(m_Fw.Open().GetField(RecordType.Company, Name))
        End Function
    End Class
End Namespace

''' <summary>
''' A group record. It lies in the global namespace: the plug-in's group modules import both
''' System.Text.RegularExpressions (which has a Group too) and Act.Framework.Groups, and a global
''' type is found before imported ones.
''' </summary>
Public Class Group
    Inherits MutableEntity
    Friend Sub New(ByVal Db As PadDatabase)
        MyBase.New(Db, RecordType.Group)
    End Sub
End Class

Namespace Act.Framework.Groups
    Public Class GroupList
        Inherits ReadOnlyCollection(Of Group)
        Friend Sub New(ByVal Items As IList(Of Group))
            MyBase.New(Items)
        End Sub
    End Class

    Public Class GroupFieldDescriptor
        Inherits MutableEntityFieldDescriptor
        Friend Sub New(ByVal Def As FieldDef)
            MyBase.New(Def)
        End Sub
    End Class

    Public Class GroupManager
        Private ReadOnly m_Fw As ActFramework
        Friend Sub New(ByVal Fw As ActFramework)
            m_Fw = Fw
        End Sub
        Public Function GetFieldDescriptors() As GroupFieldDescriptor()
            Return m_Fw.Open().Fields(RecordType.Group).Select(Function(d) New GroupFieldDescriptor(d)).ToArray()
        End Function
        Public Function GetGroupFieldDescriptor(ByVal Name As String) As GroupFieldDescriptor
            Return New GroupFieldDescriptor(m_Fw.Open().GetField(RecordType.Group, Name))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Lookups
    Public Class ContactLookup
    End Class
    Public Class CompanyLookup
    End Class
    Public Class GroupLookup
    End Class
    Public Class CriteriaColumn
    End Class
End Namespace

Namespace Act.Framework.Activities
    Public Enum ActivityField
        StartDate
    End Enum

    Public Class ActivityFieldDescriptor
        Public Sub New(ByVal Field As ActivityField)
        End Sub
    End Class

    Public Class ActivitySortCriteria
        Public Sub New(ByVal Field As ActivityFieldDescriptor, ByVal Direction As ListSortDirection)
        End Sub
    End Class
End Namespace
