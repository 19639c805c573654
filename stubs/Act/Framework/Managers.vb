' Stand-in for the ACT! 12 SDK managers (Act.Framework.ActFramework's Contacts, Companies, Groups, Opportunities,
' Activities, Histories, Notes, Products, PickLists, StageManager, Lookups, CustomEntities, Fields, Users,
' SynchronizationManager, SupplementalFileManager) and the field catalogue of each record kind.
Imports Act.Framework.ComponentModel
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities

Namespace Act.Framework

    Partial Public Class ActFramework
        Private _contacts As Contacts.ContactManager, _companies As Companies.CompanyManager, _groups As Groups.GroupManager
        Private _opps As Opportunities.OpportunityManager, _acts As Activities.ActivityManager, _hists As Histories.HistoryManager
        Private _notes As Notes.NoteManager, _products As Opportunities.ProductsManager, _pick As PickLists.PickListManager
        Private _stages As Opportunities.StageManager, _lookups As Lookups.LookupManager, _custom As CustomEntities.CustomEntityManager
        Private _fields As Database.FieldManager, _users As Users.UserManager, _sync As Synchronization.SynchronizationManager
        Private _files As SupplementalFiles.SupplementalFileManager, _links As LinkStore

        Private Sub OnLoggedOn()
            _contacts = New Contacts.ContactManager(Me)
            _companies = New Companies.CompanyManager(Me)
            _groups = New Groups.GroupManager(Me)
            _opps = New Opportunities.OpportunityManager(Me)
            _acts = New Activities.ActivityManager(Me)
            _hists = New Histories.HistoryManager(Me)
            _notes = New Notes.NoteManager(Me)
            _products = New Opportunities.ProductsManager(Me)
            _pick = New PickLists.PickListManager(Me)
            _stages = New Opportunities.StageManager(Me)
            _lookups = New Lookups.LookupManager()
            _custom = New CustomEntities.CustomEntityManager(Me)
            _fields = New Database.FieldManager()
            _users = New Users.UserManager(Me)
            _sync = New Synchronization.SynchronizationManager(Me)
            _files = New SupplementalFiles.SupplementalFileManager(Me)
            _links = New LinkStore(Me)
            _user = CType(Catalog.User.Load(Me, {_session.UserId})(0), Users.User)
        End Sub
        Private Sub ResetManagers()
            _contacts = Nothing
            _companies = Nothing
            _groups = Nothing
            _opps = Nothing
            _acts = Nothing
            _hists = Nothing
            _notes = Nothing
            _products = Nothing
            _pick = Nothing
            _stages = Nothing
            _lookups = Nothing
            _custom = Nothing
            _fields = Nothing
            _users = Nothing
            _sync = Nothing
            _files = Nothing
            _links = Nothing
        End Sub

        Public ReadOnly Property CurrentUser As Users.User
            Get
                Return _user
            End Get
        End Property
        ''' <summary>Name of the open database (file name without extension).</summary>
        Public ReadOnly Property CurrentDatabase As String
            Get
                If _session Is Nothing Then Return ""
                Return Path.GetFileNameWithoutExtension(_session.CommandLoader.DatabaseFile)
            End Get
        End Property
        Public ReadOnly Property Contacts As Contacts.ContactManager
            Get
                Return _contacts
            End Get
        End Property
        Public ReadOnly Property Companies As Companies.CompanyManager
            Get
                Return _companies
            End Get
        End Property
        Public ReadOnly Property Groups As Groups.GroupManager
            Get
                Return _groups
            End Get
        End Property
        Public ReadOnly Property Opportunities As Opportunities.OpportunityManager
            Get
                Return _opps
            End Get
        End Property
        Public ReadOnly Property Activities As Activities.ActivityManager
            Get
                Return _acts
            End Get
        End Property
        Public ReadOnly Property Histories As Histories.HistoryManager
            Get
                Return _hists
            End Get
        End Property
        Public ReadOnly Property Notes As Notes.NoteManager
            Get
                Return _notes
            End Get
        End Property
        Public ReadOnly Property Products As Opportunities.ProductsManager
            Get
                Return _products
            End Get
        End Property
        Public ReadOnly Property PickLists As PickLists.PickListManager
            Get
                Return _pick
            End Get
        End Property
        Public ReadOnly Property StageManager As Opportunities.StageManager
            Get
                Return _stages
            End Get
        End Property
        Public ReadOnly Property Lookups As Lookups.LookupManager
            Get
                Return _lookups
            End Get
        End Property
        Public ReadOnly Property CustomEntities As CustomEntities.CustomEntityManager
            Get
                Return _custom
            End Get
        End Property
        Public ReadOnly Property Fields As Database.FieldManager
            Get
                Return _fields
            End Get
        End Property
        Public ReadOnly Property Users As Users.UserManager
            Get
                Return _users
            End Get
        End Property
        Public ReadOnly Property SynchronizationManager As Synchronization.SynchronizationManager
            Get
                Return _sync
            End Get
        End Property
        Public ReadOnly Property SupplementalFileManager As SupplementalFiles.SupplementalFileManager
            Get
                Return _files
            End Get
        End Property
        Friend ReadOnly Property Links As LinkStore
            Get
                Return _links
            End Get
        End Property
    End Class

    ''' <summary>The associations of TBL_LINK: an item (activity, note...) belongs to owners (contact, company...).</summary>
    Friend Class LinkStore
        Private ReadOnly _fw As ActFramework
        Friend Sub New(fw As ActFramework)
            _fw = fw
        End Sub
        Friend Function Items(ownerType As String, ownerId As Guid, itemType As String) As List(Of Guid)
            Return _fw.Data.Query("SELECT ITEMID FROM TBL_LINK WHERE OWNERTYPE = @p0 AND OWNERID = @p1 AND ITEMTYPE = @p2", ownerType, ownerId, itemType).Rows.Cast(Of DataRow)().Select(Function(r) CType(r(0), Guid)).ToList()
        End Function
        Friend Function Owners(itemType As String, itemId As Guid, ownerType As String) As List(Of Guid)
            Return _fw.Data.Query("SELECT OWNERID FROM TBL_LINK WHERE ITEMTYPE = @p0 AND ITEMID = @p1 AND OWNERTYPE = @p2", itemType, itemId, ownerType).Rows.Cast(Of DataRow)().Select(Function(r) CType(r(0), Guid)).ToList()
        End Function
    End Class

    ''' <summary>Record kinds with their SELECT and field catalogue.</summary>
    Friend NotInheritable Class Catalog
        Private Const UserJoin As String = " LEFT JOIN TBL_USER U ON U.USERID = X.MANAGERID"
        Private Shared Function FirstOwner(ownerType As String, itemType As String, idCol As String) As String
            Dim nameExpr = If(ownerType = "CONTACT", "O.FIRSTNAME || ' ' || O.LASTNAME", "O.NAME")
            Return "(SELECT " & nameExpr & " FROM TBL_LINK L JOIN TBL_" & ownerType & " O ON O." & ownerType & "ID = L.OWNERID WHERE L.ITEMID = X." & idCol & " AND L.OWNERTYPE = '" & ownerType & "' AND L.ITEMTYPE = '" & itemType & "' LIMIT 1)"
        End Function
        Private Shared Function DurationText(e As MutableEntity) As String
            If e.V("STARTTIME") Is Nothing OrElse e.V("ENDTIME") Is Nothing Then Return "0 minutes"
            Dim span = e.D("ENDTIME") - e.D("STARTTIME")
            Dim parts As New List(Of String)
            If span.Days > 0 Then parts.Add(span.Days & If(span.Days = 1, " day", " days"))
            If span.Hours > 0 Then parts.Add(span.Hours & If(span.Hours = 1, " hour", " hours"))
            If span.Minutes > 0 OrElse parts.Count = 0 Then parts.Add(span.Minutes & If(span.Minutes = 1, " minute", " minutes"))
            Return String.Join(" ", parts)
        End Function
        ''' <summary>Record-manager fields take a user's display or logon name.</summary>
        Private Shared Sub SetManager(e As MutableEntity, value As Object)
            Dim name = If(value, "").ToString()
            Dim u = e.Fw.Users.GetUsers().FirstOrDefault(Function(x) String.Equals(x.DisplayName, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.UserLogOn, name, StringComparison.OrdinalIgnoreCase))
            If u Is Nothing Then Throw New ArgumentException("Unknown user: " & name)
            e.SetV("MANAGERID", u.ID)
        End Sub
        ''' <summary>The stage field takes a stage name, looked up in the opportunity's own process first.</summary>
        Private Shared Sub SetStage(e As MutableEntity, v As Object)
            Dim opp = CType(e, Opportunities.Opportunity)
            Dim name = If(v, "").ToString()
            Dim st = e.Fw.StageManager.Processes.OrderBy(Function(p) If(p.Name = CStr(If(e.V("PROCESSNAME"), "")), 0, 1)).SelectMany(Function(p) p.Stages).FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            If st Is Nothing Then Throw New ArgumentException("Unknown stage: " & name)
            opp.Stage = st
        End Sub
        ''' <summary>The status field takes a status number or name.</summary>
        Private Shared Sub SetStatus(e As MutableEntity, v As Object)
            Dim st As Opportunities.OpportunityStatus
            If TypeOf v Is String AndAlso Not IsNumeric(v) AndAlso [Enum].TryParse(CStr(v), True, st) Then v = st
            CType(e, Opportunities.Opportunity).Status = CType(CInt(v), Opportunities.OpportunityStatus)
        End Sub
        ''' <summary>The priority field takes a priority name.</summary>
        Private Shared Sub SetPriority(e As MutableEntity, v As Object)
            Dim p = e.Fw.Activities.GetActivityPriorities(True).FirstOrDefault(Function(x) String.Equals(x.Name, If(v, "").ToString(), StringComparison.OrdinalIgnoreCase))
            CType(e, Activities.Activity).Priority = p
        End Sub
        Private Shared Function Pick(name As String, limit As Boolean) As Attribute()
            Return {New PickListAttribute(name, limit)}
        End Function
        Private Shared ReadOnly Money As Attribute() = {New DecimalPrecisionAttribute(10, 2)}
        Private Shared ReadOnly NoAttr As Attribute() = {}

        Friend Shared ReadOnly User As New EntityKind("USER", "TBL_USER", "USERID", "DISPLAYNAME", "SELECT * FROM TBL_USER", GetType(Users.User), Function() New Users.User())
        Friend Shared ReadOnly Contact As EntityKind = MakeContact()
        Friend Shared ReadOnly Company As EntityKind = MakeCompany()
        Friend Shared ReadOnly Group As EntityKind = MakeGroup()
        Friend Shared ReadOnly Opportunity As EntityKind = MakeOpportunity()
        Friend Shared ReadOnly Product As EntityKind = MakeProduct()
        Friend Shared ReadOnly Activity As EntityKind = MakeActivity()
        Friend Shared ReadOnly History As EntityKind = MakeHistory()
        Friend Shared ReadOnly Note As EntityKind = MakeNote()
        Friend Shared ReadOnly Equipment As EntityKind = MakeEquipment()
        Friend Shared ReadOnly ServiceVisit As EntityKind = MakeServiceVisit()

        Private Shared Function MakeContact() As EntityKind
            Dim k As New EntityKind("CONTACT", "TBL_CONTACT", "CONTACTID", "FULLNAME", "SELECT X.*, (X.FIRSTNAME || ' ' || X.LASTNAME) AS FULLNAME, U.DISPLAYNAME AS MANAGERNAME FROM TBL_CONTACT X" & UserJoin, GetType(Contacts.Contact), Function() New Contacts.Contact())
            For Each spec In {"FULLNAME|Contact|R", "FIRSTNAME|First Name", "LASTNAME|Last Name", "COMPANYNAME|Company", "TITLE|Title", "PHONE|Phone", "EMAIL|E-mail",
                              "ADDRESS1|Address 1", "CITY|City", "STATE|State", "REFERREDBY|Referred By|P", "IDSTATUS|ID/Status|P", "CATEGORY|Category|P", "BADGECOLOR|Badge Color|L", "UESTATUS|UEStatus"}
                Dim f = spec.Split("|"c)
                Dim attrs = If(f.Length > 2 AndAlso f(2) <> "R", Pick(f(1), f(2) = "L"), NoAttr)
                k.Add(New Contacts.ContactFieldDescriptor("TBL_CONTACT." & f(0), f(1), attrs), f(0), FieldDataType.Character, f.Length > 2 AndAlso f(2) = "R")
            Next
            k.Add(New Contacts.ContactFieldDescriptor("TBL_CONTACT.JOINDATE", "Join Date", NoAttr), "JOINDATE", FieldDataType.Date, False)
            k.Add(New Contacts.ContactFieldDescriptor("TBL_CONTACT.MANAGERUSERNAME", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New Contacts.ContactFieldDescriptor("TBL_CONTACT.CREATEDATE", "Create Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New Contacts.ContactFieldDescriptor("TBL_CONTACT.EDITDATE", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        Private Shared Function MakeCompany() As EntityKind
            Dim k As New EntityKind("COMPANY", "TBL_COMPANY", "COMPANYID", "NAME", "SELECT X.*, U.DISPLAYNAME AS MANAGERNAME FROM TBL_COMPANY X" & UserJoin, GetType(Companies.Company), Function() New Companies.Company())
            For Each spec In {"NAME|Company", "PHONE|Phone", "ADDRESS1|Address 1", "CITY|City", "STATE|State", "INDUSTRY|Industry|P", "REFERREDBY|Referred By|P", "IDSTATUS|ID/Status|P"}
                Dim f = spec.Split("|"c)
                k.Add(New DBFieldDescriptor("TBL_COMPANY." & f(0), f(1), If(f.Length > 2, Pick(f(1), False), NoAttr)), f(0), FieldDataType.Character, False)
            Next
            k.Add(New DBFieldDescriptor("TBL_COMPANY.MANAGERUSERNAME", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New DBFieldDescriptor("TBL_COMPANY.CREATEDATE", "Create Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New DBFieldDescriptor("TBL_COMPANY.EDITDATE", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        Private Shared Function MakeGroup() As EntityKind
            Dim k As New EntityKind("GROUP", "TBL_GROUP", "GROUPID", "NAME", "SELECT X.*, U.DISPLAYNAME AS MANAGERNAME FROM TBL_GROUP X" & UserJoin, GetType(Groups.Group), Function() New Groups.Group())
            k.Add(New DBFieldDescriptor("TBL_GROUP.NAME", "Group Name", NoAttr), "NAME", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("TBL_GROUP.DESCRIPTION", "Description", NoAttr), "DESCRIPTION", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("TBL_GROUP.MANAGERUSERNAME", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New DBFieldDescriptor("TBL_GROUP.CREATEDATE", "Create Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New DBFieldDescriptor("TBL_GROUP.EDITDATE", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        Private Shared Function MakeOpportunity() As EntityKind
            Const total As String = "IFNULL((SELECT SUM(P.QUANTITY * P.PRICE * (100 - P.DISCOUNT) / 100.0) FROM TBL_OPPPRODUCT P WHERE P.OPPORTUNITYID = X.OPPORTUNITYID), 0)"
            Dim k As New EntityKind("OPPORTUNITY", "TBL_OPPORTUNITY", "OPPORTUNITYID", "NAME",
                "SELECT X.*, S.NAME AS STAGENAME, PR.NAME AS PROCESSNAME, U.DISPLAYNAME AS MANAGERNAME, " & total & " AS PRODUCTTOTAL, " & total & " * X.PROBABILITY / 100.0 AS WEIGHTEDTOTAL, " &
                FirstOwner("CONTACT", "OPPORTUNITY", "OPPORTUNITYID") & " AS CONTACTNAME, " & FirstOwner("COMPANY", "OPPORTUNITY", "OPPORTUNITYID") & " AS COMPANYNAME, " &
                "(SELECT group_concat(P.NAME, ', ') FROM TBL_OPPPRODUCT P WHERE P.OPPORTUNITYID = X.OPPORTUNITYID) AS PRODUCTNAMES " &
                "FROM TBL_OPPORTUNITY X LEFT JOIN TBL_STAGE S ON S.STAGEID = X.STAGEID LEFT JOIN TBL_PROCESS PR ON PR.PROCESSID = S.PROCESSID" & UserJoin,
                GetType(Opportunities.Opportunity), Function() New Opportunities.Opportunity())
            k.Add(New DBFieldDescriptor("Name", "Opportunity Name", NoAttr), "NAME", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("VWT_OPPORTUNITY_STAGE_PROCESS.STAGE", "Stage", NoAttr), "STAGENAME", FieldDataType.Character, True).Setter = AddressOf SetStage
            k.Add(New DBFieldDescriptor("ProcessName", "Process", NoAttr), "PROCESSNAME", FieldDataType.Character, True)
            Dim status = k.Add(New DBFieldDescriptor("Status", "Status", NoAttr), "STATUSNUM", FieldDataType.Integer, False)
            status.PType = GetType(Opportunities.OpportunityStatus)
            status.Getter = Function(e) CType(e, Opportunities.Opportunity).Status
            status.Setter = AddressOf SetStatus
            k.Add(New DBFieldDescriptor("Probability", "Probability", NoAttr), "PROBABILITY", FieldDataType.Integer, False)
            k.Add(New DBFieldDescriptor("TBL_OPPORTUNITY.TOTALEXTENDEDAMT", "Total", Money), "PRODUCTTOTAL", FieldDataType.Decimal, True)
            k.Add(New DBFieldDescriptor("WeightedTotal", "Weighted Total", Money), "WEIGHTEDTOTAL", FieldDataType.Decimal, True)
            k.Add(New DBFieldDescriptor("TBL_OPPORTUNITY.ESTIMATEDCLOSEDATE", "Estimated Close Date", NoAttr), "ESTIMATEDCLOSEDATE", FieldDataType.Date, False)
            k.Add(New DBFieldDescriptor("ActualCloseDate", "Actual Close Date", NoAttr), "ACTUALCLOSEDATE", FieldDataType.Date, False)
            k.Add(New DBFieldDescriptor("Competitor", "Competitor", Pick("Competitor", False)), "COMPETITOR", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("Reason", "Reason", NoAttr), "REASON", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("Source", "Source", Pick("Referred By", False)), "SOURCE", FieldDataType.Character, False)
            For i = 1 To 5
                k.Add(New DBFieldDescriptor("User" & i, "User " & i, NoAttr), "USER" & i, FieldDataType.Character, False)
            Next
            k.Add(New DBFieldDescriptor("Manager", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New DBFieldDescriptor("VWT_OPPORTUNITY_ASSOCIATED_DATA.CONTACT", "Contact", NoAttr), "CONTACTNAME", FieldDataType.Character, True)
            k.Add(New DBFieldDescriptor("VWT_OPPORTUNITY_ASSOCIATED_DATA.COMPANY", "Company", NoAttr), "COMPANYNAME", FieldDataType.Character, True)
            k.Add(New DBFieldDescriptor("ProductNames", "Product Names", NoAttr), "PRODUCTNAMES", FieldDataType.Character, True)
            k.Add(New DBFieldDescriptor("CreateDate", "Create Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New DBFieldDescriptor("EditDate", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        Private Shared Function MakeProduct() As EntityKind
            Dim k As New EntityKind("PRODUCT", "TBL_OPPPRODUCT", "OPPPRODUCTID", "NAME", "SELECT X.*, X.QUANTITY * X.PRICE * (100 - X.DISCOUNT) / 100.0 AS EXTENDEDPRICE, U.DISPLAYNAME AS MANAGERNAME FROM TBL_OPPPRODUCT X" & UserJoin,
                                    GetType(Opportunities.OpportunityProduct), Function() New Opportunities.OpportunityProduct())
            k.Add(New DBFieldDescriptor("Name", "Name", NoAttr), "NAME", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("ItemNumber", "Item Number", NoAttr), "ITEMNUMBER", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("Quantity", "Quantity", Money), "QUANTITY", FieldDataType.Decimal, False)
            k.Add(New DBFieldDescriptor("Price", "Price", Money), "PRICE", FieldDataType.Decimal, False)
            k.Add(New DBFieldDescriptor("Cost", "Cost", Money), "COST", FieldDataType.Decimal, False)
            k.Add(New DBFieldDescriptor("Discount", "Discount", Money), "DISCOUNT", FieldDataType.Decimal, False)
            k.Add(New DBFieldDescriptor("ExtendedPrice", "Total", Money), "EXTENDEDPRICE", FieldDataType.Decimal, True)
            k.Add(New DBFieldDescriptor("MANAGERUSERNAME", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New DBFieldDescriptor("CreateDate", "Create Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New DBFieldDescriptor("EditDate", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        Private Shared Function MakeActivity() As EntityKind
            Dim k As New EntityKind("ACTIVITY", "TBL_ACTIVITY", "ACTIVITYID", "REGARDING",
                "SELECT X.*, T.NAME AS TYPENAME, R.NAME AS PRIORITYNAME, U.DISPLAYNAME AS SCHEDULEDFOR FROM TBL_ACTIVITY X LEFT JOIN TBL_ACTIVITYTYPE T ON T.ACTIVITYTYPEID = X.ACTIVITYTYPEID " &
                "LEFT JOIN TBL_ACTIVITYPRIORITY R ON R.PRIORITYID = X.PRIORITYID LEFT JOIN TBL_USER U ON U.USERID = X.ACCESSORID", GetType(Activities.Activity), Function() New Activities.Activity())
            Dim A = Function(n As String, d As String, c As String, t As FieldDataType, ro As Boolean) k.Add(New Activities.ActivityFieldDescriptor(n, d, NoAttr), c, t, ro)
            A("Type", "Activity Type", "TYPENAME", FieldDataType.Character, True)
            A("Regarding", "Regarding", "REGARDING", FieldDataType.Character, False)
            A("Details", "Details", "DETAILS", FieldDataType.Memo, False)
            A("OccurDate", "Date", "STARTTIME", FieldDataType.DateTime, False)
            A("OccurEndDate", "End Date", "ENDTIME", FieldDataType.DateTime, False)
            A("StartTime", "Start Time", "STARTTIME", FieldDataType.DateTime, False)
            A("EndTime", "End Time", "ENDTIME", FieldDataType.DateTime, False)
            A("Duration", "Duration", "ENDTIME", FieldDataType.Character, True).Getter = AddressOf DurationText
            A("Priority", "Priority", "PRIORITYNAME", FieldDataType.Character, False).Setter = AddressOf SetPriority
            A("Location", "Location", "LOCATION", FieldDataType.Character, False)
            A("IsTimeless", "Timeless", "ISTIMELESS", FieldDataType.Boolean, False)
            A("IsCleared", "Cleared", "ISCLEARED", FieldDataType.Boolean, False)
            ' personal calendar entries (type 4) are "on calendar" only: they are not scheduled with contacts
            A("IsOnCalendar", "", "ACTIVITYTYPEID", FieldDataType.Boolean, True).Getter = Function(e) CInt(e.Dec("ACTIVITYTYPEID")) = 4
            A("ScheduledFor", "Scheduled For", "SCHEDULEDFOR", FieldDataType.Character, True)
            A("CreateDate", "Create Date", "CREATEDATE", FieldDataType.DateTime, True)
            A("EditDate", "Edit Date", "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        Private Shared Function MakeHistory() As EntityKind
            Dim k As New EntityKind("HISTORY", "TBL_HISTORY", "HISTORYID", "REGARDING",
                "SELECT X.*, T.NAME AS TYPENAME, U.DISPLAYNAME AS MANAGERNAME, " & FirstOwner("CONTACT", "HISTORY", "HISTORYID") & " AS CONTACTNAME FROM TBL_HISTORY X LEFT JOIN TBL_HISTORYTYPE T ON T.HISTORYTYPEID = X.HISTORYTYPEID" & UserJoin,
                GetType(Histories.History), Function() New Histories.History())
            k.Add(New DBFieldDescriptor("Type", "History Type", NoAttr), "TYPENAME", FieldDataType.Character, True)
            k.Add(New DBFieldDescriptor("Regarding", "Regarding", NoAttr), "REGARDING", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("Details", "Details", NoAttr), "DETAILS", FieldDataType.Memo, False)
            k.Add(New DBFieldDescriptor("StartTime", "Date", NoAttr), "STARTTIME", FieldDataType.DateTime, False)
            k.Add(New DBFieldDescriptor("EndTime", "End Date", NoAttr), "ENDTIME", FieldDataType.DateTime, False)
            k.Add(New DBFieldDescriptor("Duration", "Duration", NoAttr), "ENDTIME", FieldDataType.Character, True).Getter = AddressOf DurationText
            k.Add(New DBFieldDescriptor("Result", "Result", Pick("Result", False)), "RESULT", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("ManageUserName", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New DBFieldDescriptor("Contact", "Contact", NoAttr), "CONTACTNAME", FieldDataType.Character, True)
            k.Add(New DBFieldDescriptor("CreateDate", "Creation Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New DBFieldDescriptor("EditDate", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        Private Shared Function MakeNote() As EntityKind
            Dim k As New EntityKind("NOTE", "TBL_NOTE", "NOTEID", "NOTETEXT",
                "SELECT X.*, U.DISPLAYNAME AS MANAGERNAME, " & FirstOwner("CONTACT", "NOTE", "NOTEID") & " AS CONTACTNAME FROM TBL_NOTE X" & UserJoin, GetType(Notes.Note), Function() New Notes.Note())
            k.Add(New Notes.NoteFieldDescriptor("NoteText", "Regarding", NoAttr), "NOTETEXT", FieldDataType.Memo, False)
            k.Add(New Notes.NoteFieldDescriptor("DisplayDate", "Date", NoAttr), "DISPLAYDATE", FieldDataType.DateTime, False)
            k.Add(New Notes.NoteFieldDescriptor("ManageUserName", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New Notes.NoteFieldDescriptor("ContactSummary", "Contact", NoAttr), "CONTACTNAME", FieldDataType.Character, True)
            k.Add(New Notes.NoteFieldDescriptor("IsPrivate", "Private", NoAttr), "ISPRIVATE", FieldDataType.Boolean, False)
            k.Add(New Notes.NoteFieldDescriptor("CreateDate", "Create Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New Notes.NoteFieldDescriptor("EditDate", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            Return k
        End Function

        ''' <summary>A custom table's kind (table TBL_name, key nameID), with the names of its record's creator and last editor.</summary>
        Private Shared Function CustomKind(name As String, titleCol As String) As EntityKind
            Return New EntityKind(name, "TBL_" & name, name & "ID", titleCol,
                "SELECT X.*, U.DISPLAYNAME AS MANAGERNAME, C.DISPLAYNAME AS CREATORNAME, E.DISPLAYNAME AS EDITORNAME FROM TBL_" & name & " X" & UserJoin &
                " LEFT JOIN TBL_USER C ON C.USERID = X.CREATEUSERID LEFT JOIN TBL_USER E ON E.USERID = X.EDITUSERID", GetType(CustomEntities.CustomSubEntity), Function() New CustomEntities.CustomSubEntity())
        End Function

        ''' <summary>The fields every custom table ends with: record manager, private, creation and last edit.</summary>
        Private Shared Sub AddCustomSystemFields(k As EntityKind)
            k.Add(New DBFieldDescriptor(k.Table & ".MANAGERUSERNAME", "Record Manager", NoAttr), "MANAGERNAME", FieldDataType.Character, False).Setter = AddressOf SetManager
            k.Add(New DBFieldDescriptor(k.Table & ".ISPRIVATE", "Private", NoAttr), "ISPRIVATE", FieldDataType.Boolean, False)
            k.Add(New DBFieldDescriptor(k.Table & ".CREATEDATE", "Create Date", NoAttr), "CREATEDATE", FieldDataType.DateTime, True)
            k.Add(New DBFieldDescriptor(k.Table & ".CREATEUSERNAME", "Record Creator", NoAttr), "CREATORNAME", FieldDataType.Character, True)
            k.Add(New DBFieldDescriptor(k.Table & ".EDITDATE", "Edit Date", NoAttr), "EDITDATE", FieldDataType.DateTime, True)
            k.Add(New DBFieldDescriptor(k.Table & ".EDITUSERNAME", "Last Edited By", NoAttr), "EDITORNAME", FieldDataType.Character, True)
        End Sub

        Private Shared Function MakeEquipment() As EntityKind
            Dim k = CustomKind("EQUIPMENT", "NAME")
            k.Add(New DBFieldDescriptor("TBL_EQUIPMENT.NAME", "Equipment Name", NoAttr), "NAME", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("TBL_EQUIPMENT.SERIALNUMBER", "Serial Number", NoAttr), "SERIALNUMBER", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("TBL_EQUIPMENT.PURCHASEDATE", "Purchase Date", NoAttr), "PURCHASEDATE", FieldDataType.Date, False)
            k.Add(New DBFieldDescriptor("TBL_EQUIPMENT.VALUE", "Value", Money), "VALUE", FieldDataType.Decimal, False)
            k.Add(New DBFieldDescriptor("TBL_EQUIPMENT.WARRANTYYEARS", "Warranty Years", NoAttr), "WARRANTYYEARS", FieldDataType.Integer, False)
            AddCustomSystemFields(k)
            Return k
        End Function

        ''' <summary>Service visits: each may look up the Equipment record serviced (EQUIPMENT holds its EQUIPMENTID).</summary>
        Private Shared Function MakeServiceVisit() As EntityKind
            Dim k = CustomKind("SERVICEVISIT", "WORKDONE")
            k.Add(New DBFieldDescriptor("TBL_SERVICEVISIT.VISITDATE", "Visit Date", NoAttr), "VISITDATE", FieldDataType.Date, False)
            k.Add(New DBFieldDescriptor("TBL_SERVICEVISIT.WORKDONE", "Work Done", NoAttr), "WORKDONE", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("TBL_SERVICEVISIT.TECHNICIAN", "Technician", NoAttr), "TECHNICIAN", FieldDataType.Character, False)
            k.Add(New DBFieldDescriptor("TBL_SERVICEVISIT.COST", "Cost", Money), "COST", FieldDataType.Decimal, False)
            k.Add(New DBFieldDescriptor("TBL_SERVICEVISIT.EQUIPMENT", "Equipment", NoAttr), "EQUIPMENT", FieldDataType.Character, False)
            AddCustomSystemFields(k)
            Return k
        End Function
    End Class

    ''' <summary>Shared part of the record managers.</summary>
    Public MustInherit Class RecordManagerBase(Of T As MutableEntity, L As {MutableEntityList(Of T), New})
        Friend ReadOnly Fw As ActFramework
        Friend ReadOnly Kind As EntityKind
        Friend Sub New(fw As ActFramework, kind As EntityKind)
            Me.Fw = fw
            Me.Kind = kind
        End Sub
        Friend Function ByIds(ids As IEnumerable(Of Guid)) As L
            Return MutableEntityList(Of T).From(Of L)(Kind.Load(Fw, ids))
        End Function
        Friend Function Query(filters As IEnumerable, sorts As IEnumerable, Optional ids As IEnumerable(Of Guid) = Nothing) As L
            Return MutableEntityList(Of T).From(Of L)(EntityKind.Apply(Kind.Load(Fw, ids), filters, sorts))
        End Function
        Public Function GetFieldDescriptors() As DBFieldDescriptor()
            Return Kind.Fields.ToArray()
        End Function
        ''' <summary>Field by name (case-insensitive; a table prefix such as TBL_OPPORTUNITY. may be left out), Nothing if unknown.</summary>
        Public Function GetFieldDescriptor(name As String) As DBFieldDescriptor
            Return Kind.Field(name)
        End Function
        Friend Sub DeleteOne(e As T)
            Kind.Delete(e)
        End Sub
    End Class

    ''' <summary>Shared part of the record access classes the add-in reaches through reflection (getdata/getdatarange, late-bound).</summary>
    Public MustInherit Class RecordManagerDB(Of T As MutableEntity, L As {MutableEntityList(Of T), New})
        Private ReadOnly _manager As RecordManagerBase(Of T, L)
        Friend Sub New(manager As RecordManagerBase(Of T, L))
            _manager = manager
        End Sub
        Public Function getdata(id As Guid) As T
            Return _manager.ByIds({id}).FirstOrDefault()
        End Function
        Public Function getdatarange(ids As Guid()) As Act.Shared.Collections.IData()
            Return _manager.ByIds(ids).Cast(Of Act.Shared.Collections.IData)().ToArray()
        End Function
    End Class

End Namespace

Namespace Act.Framework.Contacts
    Public Class ContactManager
        Inherits RecordManagerBase(Of Contact, ContactList)
        Friend Sub New(fw As ActFramework)
            MyBase.New(fw, Catalog.Contact)
        End Sub
        Public Function GetContactsByID(sort As Act.Shared.Collections.SortCriteria(), ids As Guid()) As ContactList
            Return Query(Nothing, sort, ids)
        End Function
        Public Function GetContactFieldDescriptors() As DBFieldDescriptor()
            Return GetFieldDescriptors()
        End Function
        Public Overloads Function GetFieldDescriptor(name As String, includeSystem As Boolean) As DBFieldDescriptor
            Return GetFieldDescriptor(name)
        End Function
        Public Function GetContactFieldDescriptor(name As String, includeSystem As Boolean) As ContactFieldDescriptor
            Return TryCast(GetFieldDescriptor(name), ContactFieldDescriptor)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Companies
    Public Class CompanyManager
        Inherits RecordManagerBase(Of Company, CompanyList)
        Friend Sub New(fw As ActFramework)
            MyBase.New(fw, Catalog.Company)
        End Sub
        Public Function GetCompaniesByID(sort As Act.Shared.Collections.SortCriteria(), ids As Guid()) As CompanyList
            Return Query(Nothing, sort, ids)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Groups
    Public Class GroupManager
        Inherits RecordManagerBase(Of Group, GroupList)
        Friend Sub New(fw As ActFramework)
            MyBase.New(fw, Catalog.Group)
        End Sub
        Public Function GetGroupsByID(sort As Act.Shared.Collections.SortCriteria(), ids As Guid()) As GroupList
            Return Query(Nothing, sort, ids)
        End Function
        ''' <summary>Groups the contact is a member of.</summary>
        Public Function GetContactDynamicGroupMembership(contact As Contacts.Contact, sort As Act.Shared.Collections.SortCriteria()) As GroupList
            Return Query(Nothing, sort, Fw.Links.Owners("CONTACT", contact.ID, "GROUP"))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Public Class OpportunityManager
        Inherits RecordManagerBase(Of Opportunity, OpportunityList)
        Friend Sub New(fw As ActFramework)
            MyBase.New(fw, Catalog.Opportunity)
        End Sub
        Public Function GetOpportunitiesByID(sort As Act.Shared.Collections.SortCriteria(), ids As Guid()) As OpportunityList
            Return Query(Nothing, sort, ids)
        End Function
        Public Function GetOpportunities(sort As Act.Shared.Collections.SortCriteria(), filters As IFilterCriteria()) As OpportunityList
            Return Query(filters, sort)
        End Function
        Public Function GetOpportunities(ids As Guid(), sort As Act.Shared.Collections.SortCriteria()) As OpportunityList
            Return Query(Nothing, sort, ids)
        End Function
        ''' <summary>Opportunities linked to the contacts of the group.</summary>
        Public Function GetOpportunitiesByGroupContacts(group As Groups.Group, sort As Act.Shared.Collections.SortCriteria(), filters As IFilterCriteria()) As OpportunityList
            Dim ids = Fw.Links.Items("GROUP", group.ID, "CONTACT").SelectMany(Function(c) Fw.Links.Items("CONTACT", c, "OPPORTUNITY")).Distinct().ToList()
            Return Query(filters, sort, ids)
        End Function
        Public Function GetProcessFieldDescriptor() As DBFieldDescriptor
            Return Kind.Field("ProcessName")
        End Function
        Public Function GetStatusFieldDescriptor() As DBFieldDescriptor
            Return Kind.Field("Status")
        End Function
        Public Function GetRecordManagerFieldDescriptor() As DBFieldDescriptor
            Return Kind.Field("Manager")
        End Function
        Public Function GetStageFieldDescriptor(includeProcess As Boolean) As DBFieldDescriptor
            Return Kind.Field("VWT_OPPORTUNITY_STAGE_PROCESS.STAGE")
        End Function
        Public Sub DeleteEntity(opportunity As Opportunity)
            Fw.Data.Exec("DELETE FROM TBL_OPPPRODUCT WHERE OPPORTUNITYID = @p0", opportunity.ID)
            DeleteOne(opportunity)
        End Sub
    End Class

    Public Class ProductsManager
        Private ReadOnly _mgr As CustomEntities.CustomSubEntityManager(Of OpportunityProduct)
        Friend Sub New(fw As ActFramework)
            _mgr = New CustomEntities.CustomSubEntityManager(Of OpportunityProduct)(fw, New CustomEntities.CustomEntityDescriptor(Catalog.Product, "Product", CustomEntities.ParentEntity.Opportunities))
        End Sub
        Public ReadOnly Property OpportunityProductManager As CustomEntities.CustomSubEntityManager(Of OpportunityProduct)
            Get
                Return _mgr
            End Get
        End Property
    End Class

    Public Class StageManager
        Private ReadOnly _fw As ActFramework
        Friend Sub New(fw As ActFramework)
            _fw = fw
        End Sub
        Public ReadOnly Property Processes As Process()
            Get
                Dim res As New List(Of Process)
                For Each r As DataRow In _fw.Data.Query("SELECT P.PROCESSID, P.NAME, S.STAGEID, S.NAME AS STAGENAME, S.NUMBER, S.PROBABILITY FROM TBL_PROCESS P LEFT JOIN TBL_STAGE S ON S.PROCESSID = P.PROCESSID ORDER BY P.NAME, S.NUMBER").Rows
                    Dim pid = CType(r("PROCESSID"), Guid)
                    Dim p = res.FirstOrDefault(Function(x) x.ID = pid)
                    If p Is Nothing Then
                        p = New Process With {._id = pid, ._name = CStr(r("NAME"))}
                        res.Add(p)
                    End If
                    If r("STAGEID") IsNot DBNull.Value Then p._stages.Add(New Stage With {._id = CType(r("STAGEID"), Guid), ._name = CStr(r("STAGENAME")), ._number = CInt(r("NUMBER")), ._probability = CInt(r("PROBABILITY")), ._process = p})
                Next
                Return res.ToArray()
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.Activities
    Public Class ActivityManager
        Inherits RecordManagerBase(Of Activity, ActivityList)
        Friend Sub New(fw As ActFramework)
            MyBase.New(fw, Catalog.Activity)
        End Sub
        Public Function GetActivitiesForContact(sort As ActivitySortCriteria, filters As IActivityFilterCriteria(), contact As Contacts.Contact, restriction As FirstInstanceRestriction) As ActivityList
            Return Query(filters, If(sort Is Nothing, Nothing, {sort}), Fw.Links.Items("CONTACT", contact.ID, "ACTIVITY"))
        End Function
        Public Function GetActivityInstancesByActivityId(ids As Guid()) As ActivityList
            Return ByIds(ids)
        End Function
        Public Function GetActivityPriorities(includeAll As Boolean) As ActivityPriority()
            Return Fw.Data.Query("SELECT PRIORITYID, NAME FROM TBL_ACTIVITYPRIORITY ORDER BY PRIORITYID").Rows.Cast(Of DataRow)().Select(Function(r) New ActivityPriority(CInt(r(0)), CStr(r(1)))).ToArray()
        End Function
        Public Function GetActivityType(type As StandardActivityType) As ActivityPriority
            Dim t = Fw.Data.Query("SELECT NAME FROM TBL_ACTIVITYTYPE WHERE ACTIVITYTYPEID = @p0", CInt(type))
            Return New ActivityPriority(CInt(type), If(t.Rows.Count > 0, CStr(t.Rows(0)(0)), type.ToString()))
        End Function
        ''' <summary>Writes a new activity of the type, scheduled for the logged-on user with the contacts.</summary>
        Public Sub ScheduleActivity(type As ActivityPriority, startTime As DateTime, endTime As DateTime, regarding As String, contacts As Contacts.ContactList)
            Dim id = Guid.NewGuid()
            Fw.Data.Exec("INSERT INTO TBL_ACTIVITY (ACTIVITYID, ACTIVITYTYPEID, REGARDING, STARTTIME, ENDTIME, ISTIMELESS, ISCLEARED, ACCESSORID, CREATEDATE, EDITDATE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p5, @p6, @p7, @p7)",
                         id, type.ID, regarding, startTime, endTime, False, Fw.CurrentUser.ID, DateTime.Now)
            For Each c As Contacts.Contact In contacts
                Fw.Data.Exec("INSERT INTO TBL_LINK VALUES ('CONTACT', @p0, 'ACTIVITY', @p1)", c.ID, id)
            Next
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Histories
    Public Class HistoryManager
        Inherits RecordManagerBase(Of History, HistoryList)
        Friend Sub New(fw As ActFramework)
            MyBase.New(fw, Catalog.History)
        End Sub
        Public Sub DeleteHistory(history As History)
            DeleteOne(history)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Notes
    Public Class NoteManager
        Inherits RecordManagerBase(Of Note, NoteList)
        Friend Sub New(fw As ActFramework)
            MyBase.New(fw, Catalog.Note)
        End Sub
        ''' <summary>Notes (of the group's contacts or of the group itself when a group is given), filtered and sorted.</summary>
        Public Function GetNotes(sort As NoteSortCriteria(), group As Groups.Group, aggregation As AggregationType, filters As IFilterCriteria(), includePrivate As Boolean) As NoteList
            Dim ids As List(Of Guid) = Nothing
            If group IsNot Nothing Then
                ids = Fw.Links.Items("GROUP", group.ID, "NOTE")
                For Each c In Fw.Links.Items("GROUP", group.ID, "CONTACT")
                    ids.AddRange(Fw.Links.Items("CONTACT", c, "NOTE"))
                Next
            End If
            Return Query(filters, sort, If(ids Is Nothing, Nothing, ids.Distinct()))
        End Function
        Public Sub DeleteNotes(notes As Note())
            For Each n In notes
                DeleteOne(n)
            Next
        End Sub
        Public Sub DeleteNote(note As Note)
            DeleteOne(note)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.CustomEntities
    Public Class CustomEntityManager
        Private ReadOnly _fw As ActFramework
        Private ReadOnly _descs As CustomEntityDescriptor()
        Friend Sub New(fw As ActFramework)
            _fw = fw
            _descs = {New CustomEntityDescriptor(Catalog.Equipment, "Equipment", ParentEntity.Contacts), New CustomEntityDescriptor(Catalog.ServiceVisit, "ServiceVisit", ParentEntity.Contacts)}
        End Sub
        Public Function GetCustomSubEntities() As CustomEntityDescriptor()
            Return CType(_descs.Clone(), CustomEntityDescriptor())
        End Function
        Public Function GetCustomEntityDescriptor(name As String) As CustomEntityDescriptor
            Return _descs.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(d.Kind.Table, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function GetSubEntityManager(Of T As CustomSubEntity)(descriptor As CustomEntityDescriptor) As CustomSubEntityManager(Of T)
            If descriptor Is Nothing Then Return Nothing
            Return New CustomSubEntityManager(Of T)(_fw, descriptor)
        End Function
    End Class
End Namespace

Namespace Act.Framework.PickLists
    Public Class PickListItem
        Private ReadOnly _value As String
        Friend Sub New(value As String)
            _value = value
        End Sub
        Public ReadOnly Property Value As String
            Get
                Return _value
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return _value
        End Function
    End Class
    Public Class PickList
        Private ReadOnly _items As PickListItem()
        Friend Sub New(items As PickListItem())
            _items = items
        End Sub
        Public ReadOnly Property Items As PickListItem()
            Get
                Return _items
            End Get
        End Property
    End Class
    Public Class PickListManager
        Private ReadOnly _fw As ActFramework
        Friend Sub New(fw As ActFramework)
            _fw = fw
        End Sub
        ''' <summary>The pick list of that name, Nothing if there is none.</summary>
        Public Function GetPickList(name As String) As PickList
            Dim t = _fw.Data.Query("SELECT PICKLISTID FROM TBL_PICKLIST WHERE NAME = @p0", name)
            If t.Rows.Count = 0 Then Return Nothing
            Dim items = _fw.Data.Query("SELECT VALUE FROM TBL_PICKLISTITEM WHERE PICKLISTID = @p0 ORDER BY rowid", t.Rows(0)(0)).Rows.Cast(Of DataRow)().Select(Function(r) New PickListItem(CStr(r(0)))).ToArray()
            Return New PickList(items)
        End Function
        ''' <summary>The pick list named by the field's PickListAttribute, Nothing if it has none.</summary>
        Public Function GetPickList(field As DBFieldDescriptor) As PickList
            Dim a = TryCast(field.Attributes(GetType(PickListAttribute)), PickListAttribute)
            Return If(a Is Nothing, Nothing, GetPickList(a.ListName))
        End Function
    End Class
End Namespace

Namespace Act.Framework.Lookups
    ''' <summary>A lookup (the record set shown by the host).</summary>
    Public Class ContactLookup
        Private ReadOnly _list As Contacts.ContactList
        Friend Sub New(list As Contacts.ContactList)
            _list = list
        End Sub
        Public ReadOnly Property Contacts As Contacts.ContactList
            Get
                Return _list
            End Get
        End Property
    End Class
    Public Class LookupManager
        Public Function LookupContacts(list As Contacts.ContactList) As ContactLookup
            Return New ContactLookup(list)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Database
    Public Class ColumnInfo
        Private ReadOnly _table, _column As String
        Friend Sub New(table As String, column As String)
            _table = table
            _column = column
        End Sub
        Public ReadOnly Property TableName As String
            Get
                Return _table
            End Get
        End Property
        Public ReadOnly Property ColumnName As String
            Get
                Return _column
            End Get
        End Property
    End Class
    Public Class ColumnInfoCollection
        Private ReadOnly _kind As EntityKind
        Friend Sub New(kind As EntityKind)
            _kind = kind
        End Sub
        ''' <summary>The column behind a field name; Nothing if the record type has no such field.</summary>
        Default Public ReadOnly Property Item(name As String) As ColumnInfo
            Get
                Dim f = _kind.Field(name)
                If f Is Nothing Then Return Nothing
                Return New ColumnInfo(_kind.Table, f.Column)
            End Get
        End Property
    End Class
    Public Class FieldManager
        Public Function GetFields(recordType As RecordType) As ColumnInfoCollection
            Select Case recordType
                Case RecordType.Company : Return New ColumnInfoCollection(Catalog.Company)
                Case RecordType.Group : Return New ColumnInfoCollection(Catalog.Group)
                Case RecordType.Opportunity : Return New ColumnInfoCollection(Catalog.Opportunity)
                Case Else : Return New ColumnInfoCollection(Catalog.Contact)
            End Select
        End Function
    End Class
End Namespace

Namespace Act.Framework.Synchronization
    Public Class SynchronizationManager
        Private ReadOnly _fw As ActFramework
        Friend Sub New(fw As ActFramework)
            _fw = fw
        End Sub
        Public Function GetSyncDBs() As SyncDB()
            Return _fw.Data.Query("SELECT D.SYNCDBID, D.DBNAME, (SELECT MAX(LOGDATE) FROM TBL_SYNCLOG L WHERE L.DBNAME = D.DBNAME AND L.COMPLETED = 'True') AS LASTOK FROM TBL_SYNCDB D ORDER BY D.DBNAME").Rows.Cast(Of DataRow)().Select(
                Function(r) New SyncDB With {._id = CType(r(0), Guid), ._name = CStr(r(1)), ._lastSuccess = If(r(2) Is DBNull.Value, DateTime.MinValue, DateTime.Parse(r(2).ToString(), Globalization.CultureInfo.InvariantCulture)), ._status = Utils.SyncDBStatus.Active}).ToArray()
        End Function
        ''' <summary>The synchronization event log: per session a "========" header " SYNC SESSION - date" and a body.</summary>
        Public ReadOnly Property EventLog As String
            Get
                Dim sb As New Text.StringBuilder()
                For Each r As DataRow In _fw.Data.Query("SELECT LOGDATE, DBNAME, COMPLETED FROM TBL_SYNCLOG ORDER BY LOGDATE").Rows
                    sb.Append("======== SYNC SESSION - ").Append(CDate(r(0)).ToString()).Append("========").Append(vbCrLf)
                    sb.Append("Server establishing synchronization with remote database: ").Append(CStr(r(1))).Append(vbCr).Append(vbLf)
                    If CBool(r(2)) Then sb.Append("Synchronization completion done. ").Append(vbCrLf) Else sb.Append("Synchronization aborted. ").Append(vbCrLf)
                Next
                Return sb.ToString()
            End Get
        End Property
    End Class
End Namespace

Namespace Act.Framework.SupplementalFiles
    Public Class SupplementalFileManager
        Private ReadOnly _fw As ActFramework
        Friend Sub New(fw As ActFramework)
            _fw = fw
        End Sub
        ''' <summary>Non-public on purpose: found by reflection; attachments are not kept by the stand-in.</summary>
        Private Function GetAttachmentProxy() As Object
            Return New Object()
        End Function
    End Class
End Namespace
