' Stand-in for the ACT! 12 SDK entity classes (Act.Framework.Contacts/Companies/Groups/Opportunities/Activities/
' Histories/Notes/Users/CustomEntities): records of the demo database with the members the add-in reads and writes.
Imports Act.Framework.MutableEntities

Namespace Act.Framework.Contacts
    Public Class Contact
        Inherits MutableEntity
        Public ReadOnly Property CompanyID As Guid
            Get
                Return If(V("COMPANYID") Is Nothing, Guid.Empty, CType(V("COMPANYID"), Guid))
            End Get
        End Property
        Public ReadOnly Property Company As String
            Get
                Return S("COMPANYNAME")
            End Get
        End Property
        Public ReadOnly Property FullName As String
            Get
                Return S("FULLNAME")
            End Get
        End Property
        Public Function GetOpportunities(sort As Object, filters As Object) As Opportunities.OpportunityList
            Dim l = Fw.Opportunities.Kind.Load(Fw, Fw.Links.Items("CONTACT", ID, "OPPORTUNITY"))
            Return MutableEntityList(Of Opportunities.Opportunity).From(Of Opportunities.OpportunityList)(EntityKind.Apply(l, TryCast(filters, IEnumerable), TryCast(sort, IEnumerable)))
        End Function
    End Class
    Public Class ContactList
        Inherits MutableEntityList(Of Contact)
    End Class
    Public Class ContactFieldDescriptor
        Inherits ComponentModel.DBFieldDescriptor
        Friend Sub New(name As String, display As String, attrs As Attribute())
            MyBase.New(name, display, attrs)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class Company
        Inherits MutableEntity
        Public ReadOnly Property Name As String
            Get
                Return S("NAME")
            End Get
        End Property
        ''' <summary>Display name of the record manager.</summary>
        Public ReadOnly Property RecordManager As String
            Get
                Return S("MANAGERNAME")
            End Get
        End Property
    End Class
    Public Class CompanyList
        Inherits MutableEntityList(Of Company)
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class Group
        Inherits MutableEntity
        Public ReadOnly Property Name As String
            Get
                Return S("NAME")
            End Get
        End Property
        ''' <summary>
        ''' The sort argument is ignored in this stub, so contacts come back in the order of the
        ''' group's stored links, whereas the ACT! SDK orders the returned list by the sort criteria
        ''' it is given.
        ''' </summary>
        Public Function GetContacts(sort As Object) As Contacts.ContactList
            Return Fw.Contacts.ByIds(Fw.Links.Items("GROUP", ID, "CONTACT"))
        End Function
    End Class
    Public Class GroupList
        Inherits MutableEntityList(Of Group)
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Enum OpportunityStatus
        Open = 0
        Won = 1
        Closed = 1
        Lost = 2
        Inactive = 3
    End Enum
    Public Enum StandardOpportunityField
        User1 = 0
        User2 = 1
        User3 = 2
        User4 = 3
        User5 = 4
    End Enum

    Public Class Opportunity
        Inherits MutableEntity
        Public ReadOnly Property Name As String
            Get
                Return S("NAME")
            End Get
        End Property
        ''' <summary>
        ''' In this stub, this method and the three after it ignore the sort argument and return
        ''' records in link or load order, unlike the ACT! SDK, which sorts the returned list by the
        ''' criteria passed in.
        ''' </summary>
        Public Function GetContacts(sort As Object) As Contacts.ContactList
            Return Fw.Contacts.ByIds(Fw.Links.Owners("OPPORTUNITY", ID, "CONTACT"))
        End Function
        Public Function GetCompanies(sort As Object) As Companies.CompanyList
            Return Fw.Companies.GetCompaniesByID(Nothing, Fw.Links.Owners("OPPORTUNITY", ID, "COMPANY").ToArray())
        End Function
        Public Function GetGroups(sort As Object) As Groups.GroupList
            Return Fw.Groups.GetGroupsByID(Nothing, Fw.Links.Owners("OPPORTUNITY", ID, "GROUP").ToArray())
        End Function
        Public Function GetProducts(sort As Object) As CustomEntities.CustomEntityList(Of OpportunityProduct)
            Dim l = Fw.Products.OpportunityProductManager.Kind.Load(Fw).Where(Function(p) ID.Equals(p.V("OPPORTUNITYID"))).ToList()
            Return MutableEntityList(Of OpportunityProduct).From(Of CustomEntities.CustomEntityList(Of OpportunityProduct))(l)
        End Function
        Public ReadOnly Property EstimatedCloseDate As DateTime
            Get
                Return D("ESTIMATEDCLOSEDATE")
            End Get
        End Property
        Public ReadOnly Property Probability As Integer
            Get
                Return CInt(Dec("PROBABILITY"))
            End Get
        End Property
        Public Property Status As OpportunityStatus
            Get
                Return CType(CInt(Dec("STATUSNUM")), OpportunityStatus)
            End Get
            Set(value As OpportunityStatus)
                SetV("STATUSNUM", CInt(value))
            End Set
        End Property
        Public Property Stage As Stage
            Get
                Dim id = V("STAGEID")
                If id Is Nothing Then Return Nothing
                For Each p As Process In Fw.StageManager.Processes
                    For Each st As Stage In p.Stages
                        If st.ID.Equals(id) Then Return st
                    Next
                Next
                Return Nothing
            End Get
            Set(value As Stage)
                SetV("STAGEID", If(value Is Nothing, Nothing, CObj(value.ID)))
            End Set
        End Property
        Public ReadOnly Property ProductTotal As Decimal
            Get
                Return Dec("PRODUCTTOTAL")
            End Get
        End Property
        Public ReadOnly Property WeightedTotal As Decimal
            Get
                Return Dec("WEIGHTEDTOTAL")
            End Get
        End Property
        Public ReadOnly Property User5 As String
            Get
                Return S("USER5")
            End Get
        End Property
        Public ReadOnly Property OpportunityFields(field As StandardOpportunityField) As Object
            Get
                Return S("USER" & (CInt(field) + 1))
            End Get
        End Property
        ''' <summary>Display name of the record manager.</summary>
        Public ReadOnly Property Manager As String
            Get
                Return S("MANAGERNAME")
            End Get
        End Property
        Public Sub SetRecordManager(user As Users.User)
            If user IsNot Nothing Then SetV("MANAGERID", user.ID)
        End Sub
    End Class
    Public Class OpportunityList
        Inherits MutableEntityList(Of Opportunity)
    End Class

    Public Class OpportunityProduct
        Inherits CustomEntities.CustomSubEntity
        Public ReadOnly Property Name As String
            Get
                Return S("NAME")
            End Get
        End Property
        Public ReadOnly Property ItemNumber As String
            Get
                Return S("ITEMNUMBER")
            End Get
        End Property
        Public ReadOnly Property Price As Decimal
            Get
                Return Dec("PRICE")
            End Get
        End Property
        Public ReadOnly Property Cost As Decimal
            Get
                Return Dec("COST")
            End Get
        End Property
        Public ReadOnly Property Quantity As Decimal
            Get
                Return Dec("QUANTITY")
            End Get
        End Property
    End Class

    Public Class Process
        Friend _id As Guid, _name As String
        Friend ReadOnly _stages As New List(Of Stage)
        Public ReadOnly Property ID As Guid
            Get
                Return _id
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property Stages As Stage()
            Get
                Return _stages.ToArray()
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class
    Public Class Stage
        Friend _id As Guid, _name As String, _number, _probability As Integer, _process As Process
        Public ReadOnly Property ID As Guid
            Get
                Return _id
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property Number As Integer
            Get
                Return _number
            End Get
        End Property
        Public ReadOnly Property Probability As Integer
            Get
                Return _probability
            End Get
        End Property
        Public ReadOnly Property Process As Process
            Get
                Return _process
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class
End Namespace

Namespace Act.Framework.Activities
    Public Enum StandardActivityType
        [Call] = 1
        Meeting = 2
        ToDo = 3
        Personal = 4
    End Enum
    Public Enum FirstInstanceRestriction
        None = 0
        First = 1
    End Enum

    Public Class Activity
        Inherits MutableEntity
        Public ReadOnly Property ActivityID As Guid
            Get
                Return ID
            End Get
        End Property
        Public ReadOnly Property Regarding As String
            Get
                Return S("REGARDING")
            End Get
        End Property
        Public ReadOnly Property StartTime As DateTime
            Get
                Return D("STARTTIME")
            End Get
        End Property
        Public Property EndTime As DateTime
            Get
                Return D("ENDTIME")
            End Get
            Set(value As DateTime)
                SetV("ENDTIME", value)
            End Set
        End Property
        Public ReadOnly Property IsTimeless As Boolean
            Get
                Return CBool(If(V("ISTIMELESS"), False))
            End Get
        End Property
        Public Property Priority As ActivityPriority
            Get
                Return Fw.Activities.GetActivityPriorities(True).FirstOrDefault(Function(p) p.ID = CInt(Dec("PRIORITYID")))
            End Get
            Set(value As ActivityPriority)
                SetV("PRIORITYID", If(value Is Nothing, Nothing, CObj(value.ID)))
            End Set
        End Property
        Public ReadOnly Property ActivityContacts As List(Of ActivityContact)
            Get
                Return Fw.Contacts.ByIds(Fw.Links.Owners("ACTIVITY", ID, "CONTACT")).Select(Function(c) New ActivityContact(c.ID, c.FullName)).ToList()
            End Get
        End Property
    End Class
    Public Class ActivityList
        Inherits MutableEntityList(Of Activity)
    End Class
    Public Class ActivityContact
        Private ReadOnly _key As Guid, _name As String
        Friend Sub New(key As Guid, name As String)
            _key = key
            _name = name
        End Sub
        Public ReadOnly Property Key As Guid
            Get
                Return _key
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return _name
            End Get
        End Property
    End Class
    ''' <summary>An activity priority or an activity type: its number and name.</summary>
    Public Class ActivityPriority
        Private ReadOnly _id As Integer, _name As String
        Friend Sub New(id As Integer, name As String)
            _id = id
            _name = name
        End Sub
        Public ReadOnly Property ID As Integer
            Get
                Return _id
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

    Public Enum ActivityField
        StartTime
        EndTime
        Regarding
        IsOnCalendar
        Priority
        Type
    End Enum
    Public Class ActivityFieldDescriptor
        Inherits ComponentModel.DBFieldDescriptor
        Friend Sub New(name As String, display As String, attrs As Attribute())
            MyBase.New(name, display, attrs)
        End Sub
        ''' <summary>The catalogue field of the activities named after the enum member.</summary>
        Public Sub New(field As ActivityField)
            MyBase.New(field.ToString(), field.ToString(), New Attribute() {})
            CopyFrom(Catalog.Activity.Field(field.ToString()))
        End Sub
    End Class
    Public Interface IActivityFilterCriteria
        Inherits IFilterCriteria
    End Interface
    Public Class ActivityComparisonFilterCriteria
        Inherits ComparisonFilterCriteria
        Implements IActivityFilterCriteria
        Public Sub New(field As ActivityFieldDescriptor, op As ComparisonFilterCriteria.Operation, value As Object)
            MyBase.New(field, op, value)
        End Sub
    End Class
    Public Class ActivitySortCriteria
        Inherits Act.Shared.Collections.SortCriteria
        Public Sub New(field As ActivityFieldDescriptor, direction As ListSortDirection)
            MyBase.New(field, direction)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class History
        Inherits MutableEntities.LinkedEntity
        Implements Act.Shared.Collections.IData
        Public ReadOnly Property Regarding As String
            Get
                Return S("REGARDING")
            End Get
        End Property
        Public Property ManageUserID As Guid
            Get
                Return If(V("MANAGERID") Is Nothing, Guid.Empty, CType(V("MANAGERID"), Guid))
            End Get
            Set(value As Guid)
                SetV("MANAGERID", value)
            End Set
        End Property
    End Class
    Public Class HistoryList
        Inherits MutableEntityList(Of History)
    End Class

    ''' <summary>Record access used through reflection by the add-in: public ctor and getdata/getdatarange.</summary>
    Public Class HistoryManagerDB
        Inherits RecordManagerDB(Of History, HistoryList)
        Public Sub New(framework As ActFramework, commandLoader As Object, userId As Guid, attachmentProxy As Object)
            MyBase.New(framework.Histories)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Class Note
        Inherits MutableEntities.LinkedEntity
        Implements Act.Shared.Collections.IData
        Public ReadOnly Property NoteText As String
            Get
                Return S("NOTETEXT")
            End Get
        End Property
    End Class
    Public Class NoteList
        Inherits MutableEntityList(Of Note)
    End Class
    Public Enum NoteField
        UserName
        DateCreated
        DisplayDate
        NoteText
    End Enum
    Public Class NoteFieldDescriptor
        Inherits ComponentModel.DBFieldDescriptor
        Friend Sub New(name As String, display As String, attrs As Attribute())
            MyBase.New(name, display, attrs)
        End Sub
        Public Sub New(field As NoteField)
            MyBase.New(field.ToString(), field.ToString(), New Attribute() {})
            Dim n = If(field = NoteField.UserName, "ManageUserName", If(field = NoteField.DateCreated, "CreateDate", field.ToString()))
            CopyFrom(Catalog.Note.Field(n))
        End Sub
    End Class
    Public Class NoteSortCriteria
        Inherits Act.Shared.Collections.SortCriteria
        Public Sub New(field As NoteFieldDescriptor, direction As ListSortDirection)
            MyBase.New(field, direction)
        End Sub
    End Class

    ''' <summary>Record access used through reflection by the add-in: public ctor and getdata/getdatarange.</summary>
    Public Class NoteManagerDB
        Inherits RecordManagerDB(Of Note, NoteList)
        Public Sub New(framework As ActFramework, commandLoader As Object, userId As Guid, attachmentProxy As Object)
            MyBase.New(framework.Notes)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Users
    Public Enum UserStatus
        Inactive = 0
        Active = 1
    End Enum
    Public Class User
        Inherits MutableEntity
        Public ReadOnly Property UserLogOn As String
            Get
                Return S("LOGONNAME")
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return S("DISPLAYNAME")
            End Get
        End Property
        Public ReadOnly Property Status As UserStatus
            Get
                Return If(CBool(If(V("ISACTIVE"), False)), UserStatus.Active, UserStatus.Inactive)
            End Get
        End Property
        Public ReadOnly Property Role As Role
            Get
                Return New Role(S("ROLENAME"))
            End Get
        End Property
        Public ReadOnly Property LastLogOnDate As DateTime
            Get
                Return D("LASTLOGON")
            End Get
        End Property
        Public ReadOnly Property Contact As Contacts.Contact
            Get
                If V("CONTACTID") Is Nothing Then Return Nothing
                Return Fw.Contacts.GetContactsByID(Nothing, {CType(V("CONTACTID"), Guid)}).FirstOrDefault()
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    ''' <summary>Role of a user; the permission table is the stand-in's own: restricted users may not export.</summary>
    Public Class Role
        Private ReadOnly _name As String
        Friend Sub New(name As String)
            _name = name
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public Function CanI(user As User, feature As Features.Feature) As Boolean
            If user Is Nothing OrElse user.Status <> UserStatus.Active Then Return False
            Return feature = Features.Feature.DataExchange_ExportToExcel_ListViewsOnly AndAlso Not String.Equals(_name, "Restricted", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class UserManager
        Private ReadOnly _fw As ActFramework
        Friend Sub New(fw As ActFramework)
            _fw = fw
        End Sub
        Public Function GetUsers() As User()
            Return Catalog.User.Load(_fw).Cast(Of User)().OrderBy(Function(u) u.DisplayName).ToArray()
        End Function
    End Class
End Namespace

Namespace Act.Framework.Features
    Public Enum Feature
        DataExchange_ExportToExcel_ListViewsOnly = 1
    End Enum
    Public Class FeatureManager
        Public Const DataExchange_ExportToExcel_ListViewsOnly As Feature = Feature.DataExchange_ExportToExcel_ListViewsOnly
    End Class
End Namespace

Namespace Act.Framework.CustomEntities
    <Flags>
    Public Enum ParentEntity
        None = 0
        Contacts = 1
        Companies = 2
        Groups = 4
        Opportunities = 8
    End Enum

    Public Class CustomSubEntity
        Inherits MutableEntity
        Private Function Linked(owner As String) As List(Of Guid)
            If Kind.Name = "PRODUCT" Then
                If owner = "OPPORTUNITY" Then Return New List(Of Guid) From {CType(V("OPPORTUNITYID"), Guid)}
                Return New List(Of Guid)
            End If
            Return Fw.Links.Owners(Kind.Name, ID, owner)
        End Function
        ''' <summary>
        ''' These four methods ignore the sort argument in this stub and return records in link
        ''' order, unlike the ACT! SDK, which sorts by the given criteria.
        ''' </summary>
        Public Function GetContacts(sort As Object) As Contacts.ContactList
            Return Fw.Contacts.ByIds(Linked("CONTACT"))
        End Function
        Public Function GetCompanies(sort As Object) As Companies.CompanyList
            Return Fw.Companies.GetCompaniesByID(Nothing, Linked("COMPANY").ToArray())
        End Function
        Public Function GetGroups(sort As Object) As Groups.GroupList
            Return Fw.Groups.GetGroupsByID(Nothing, Linked("GROUP").ToArray())
        End Function
        Public Function GetOpportunities(sort As Object) As Opportunities.OpportunityList
            Return Fw.Opportunities.GetOpportunitiesByID(Nothing, Linked("OPPORTUNITY").ToArray())
        End Function
    End Class

    Public Class CustomEntityList(Of T)
        Inherits MutableEntityList(Of T)
    End Class

    Public Class CustomEntityDescriptor
        Friend ReadOnly Kind As EntityKind
        Private ReadOnly _name As String, _parents As ParentEntity
        Friend Sub New(kind As EntityKind, name As String, parents As ParentEntity)
            Me.Kind = kind
            _name = name
            _parents = parents
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property ParentEntity As ParentEntity
            Get
                Return _parents
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

    Public Class CustomSubEntityManager(Of T As CustomSubEntity)
        Private ReadOnly _fw As ActFramework
        Private ReadOnly _desc As CustomEntityDescriptor
        Friend Sub New(fw As ActFramework, desc As CustomEntityDescriptor)
            _fw = fw
            _desc = desc
        End Sub
        Friend ReadOnly Property Kind As EntityKind
            Get
                Return _desc.Kind
            End Get
        End Property
        Public ReadOnly Property ManagedEntity As CustomEntityDescriptor
            Get
                Return _desc
            End Get
        End Property
        Public Function GetCustomEntityFieldDescriptors() As ComponentModel.DBFieldDescriptor()
            Return Kind.Fields.ToArray()
        End Function
        Public Function GetRecordManagerFieldDescriptor() As ComponentModel.DBFieldDescriptor
            Return Kind.Fields.FirstOrDefault(Function(f) f.Name.EndsWith("MANAGERUSERNAME", StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function GetCustomEntities(sort As Act.Shared.Collections.SortCriteria(), filters As IFilterCriteria()) As CustomEntityList(Of T)
            Return MutableEntityList(Of T).From(Of CustomEntityList(Of T))(EntityKind.Apply(Kind.Load(_fw), filters, sort))
        End Function
        Public Function GetCustomEntitiesByID(sort As Act.Shared.Collections.SortCriteria(), ids As Guid()) As CustomEntityList(Of T)
            Return MutableEntityList(Of T).From(Of CustomEntityList(Of T))(EntityKind.Apply(Kind.Load(_fw, ids), Nothing, sort))
        End Function
        Public Function GetCustomEntitiesByID(sort As Act.Shared.Collections.SortCriteria(), id As Guid) As CustomEntityList(Of T)
            Return GetCustomEntitiesByID(sort, New Guid() {id})
        End Function
        Public Sub DeleteCustomEntity(entity As T)
            Kind.Delete(entity)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Synchronization
    Namespace Utils
        Public Enum SyncDBStatus
            Active = 0
            Disabled = 1
        End Enum
    End Namespace
    Public Class SyncDB
        Friend _id As Guid, _name As String, _lastSuccess As DateTime, _status As Utils.SyncDBStatus
        Public ReadOnly Property SyncDBID As String
            Get
                Return _id.ToString()
            End Get
        End Property
        Public ReadOnly Property DBName As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property LastSuccessSyncDate As DateTime
            Get
                Return _lastSuccess
            End Get
        End Property
        Public ReadOnly Property ExpireDays As Integer
            Get
                Return 30
            End Get
        End Property
        Public ReadOnly Property SyncDBStatus As Utils.SyncDBStatus
            Get
                Return _status
            End Get
        End Property
    End Class
End Namespace
