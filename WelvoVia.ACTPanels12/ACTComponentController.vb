' Resolves the record related to a given Act framework record (such as an opportunity's first
' contact or a note's first company) and builds the field lists, made of ACTField and
' DynamicACTField objects, for each record type. GetSubComponent detects the record's exact type
' and passes it to its overload, which first checks a shared hashtable keyed by CachedItem.Hash,
' then walks the relationship, calling itself for chains of two or three steps, and stores each
' non-Nothing result. Dynamic fields carry delegates that are called with a field name and a
' record and compute derived values such as durations, margins, split percentages and sync
' details. The sync delegates share static caches: the event-log text and the preview report are
' refreshed after ten minutes, while the per-database answers built from them are kept for the
' life of the process. GetField rebuilds the full list for a type on every call and searches it by
' name.
Imports WelvoVia.Designer, Act.Framework
Imports Act.Framework.ComponentModel, Act.WelvoVia.QueryFramework.BaseQuery, Act.WelvoVia.AdvancedQuery

Public Class ACTComponentController

    ''' <summary>
    ''' Limit used when the executing assembly's config has no LookupCacheSize setting.
    ''' </summary>
    Private Const DEFAULTCACHESIZE As Integer = 1500
    ''' <summary>
    ''' Shared by every GetSubComponent call. Keys are CachedItem.Hash strings and values are
    ''' CachedItem objects whose Result holds the resolved record.
    ''' </summary>
    Private Shared Cache As New Hashtable
    ''' <summary>
    ''' Loaded lazily by AddToCache and compared with Cache.Count through implicit conversion, so it
    ''' must hold a numeric string.
    ''' </summary>
    Private Shared CacheSize As String
    ''' <summary>
    ''' The size limit is read once per process on the first add. When the table holds more entries
    ''' than the limit, the whole table is emptied instead of dropping single entries: with the
    ''' default 1500, the table grows to 1501 entries, and the next add clears it and leaves one
    ''' entry. Hashtable.Add throws on a key that is already present, so callers add only after a
    ''' lookup for the same key has missed.
    ''' </summary>
    Private Shared Sub AddToCache(ByVal CachedItem As CachedItem)
        If String.IsNullOrEmpty(CacheSize) Then
            ' OpenExeConfiguration with the assembly's own path reads the config file that belongs
            ' to this assembly, not the host process's config.
            Dim config As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Reflection.Assembly.GetExecutingAssembly.Location)
            If config.AppSettings.Settings("LookupCacheSize") IsNot Nothing Then
                CacheSize = config.AppSettings.Settings("LookupCacheSize").Value
            Else
                CacheSize = DEFAULTCACHESIZE
            End If
        End If
        If Cache.Count > CacheSize Then Cache.Clear()
        Cache.Add(CachedItem.Hash, CachedItem)
    End Sub

    ''' <summary>
    ''' Empties only the related-record cache. The sync caches (NumSyncsCache, _SyncRemoteInfoCache,
    ''' the report text) are separate and are not touched.
    ''' </summary>
    Public Shared Sub ClearCache()
        Cache.Clear()
    End Sub

    ''' <summary>
    ''' Returns the stored CachedItem whose Hash equals the probe's Hash, or Nothing. Callers read
    ''' .Result from the returned item, not from the probe, because the probe is built with an
    ''' empty-string Result.
    ''' </summary>
    Private Shared Function GetResultFromCache(ByVal CachedItem As CachedItem) As Object
        Dim Result As Object = Nothing
        If Cache.ContainsKey(CachedItem.Hash) Then
            Return Cache.Item(CachedItem.Hash)
        Else
            If Result IsNot Nothing Then Return Result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Serves as both the cache key, through Hash, and the cached value, through Result. Only
    ''' ParentType, SubType, TableName, the record's id and the Tag take part in the key.
    ''' </summary>
    Private Class CachedItem

        Public Component As Object
        Public ParentType As Globals.ComponentTypes
        Public SubType As Globals.ComponentTypes
        Public TableName As String
        Public FieldDescriptor As DBFieldDescriptor
        Public Tag As Object
        ''' <summary>
        ''' The resolved related record when the item is stored. Probe items built for lookups carry
        ''' "" here.
        ''' </summary>
        Public Result As Object
        Public Hash As String
        Public Sub New(ByVal Component As Object, ByVal ParentType As Globals.ComponentTypes, ByVal SubType As Globals.ComponentTypes, ByVal TableName As String, ByVal Tag As Object, ByVal FieldDescriptor As DBFieldDescriptor, ByVal Result As Object)
            ' The random value is kept only if every id lookup below throws. That can happen when
            ' TableName is Nothing, or when the record has no matching id member. Such a key
            ' almost never matches a later probe, so that record gets no cache hits.
            Me.Hash = CType(Rnd() * 1000000, String)
            Me.Component = Component
            Me.ParentType = ParentType
            Me.SubType = SubType
            Me.TableName = TableName
            Me.Tag = Tag
            Me.FieldDescriptor = FieldDescriptor
            Me.Result = Result

            Try
                ' The id members are read through late binding, so any record type exposing the
                ' member works. Activity uses activityid and SyncDB uses SyncDBID. As an example
                ' of the key, id "X" with ParentType Contact, SubType Company and table "T" gives
                ' "XContactCompanyT(none)".
                If Component.GetType = GetType(Activities.Activity) Then
                    Me.Hash = Component.activityid.ToString & ParentType.ToString & SubType.ToString & TableName.ToString & "(none)"
                ElseIf Component.GetType = GetType(Synchronization.SyncDB) Then
                    Me.Hash = CType(Component, Act.Framework.Synchronization.SyncDB).SyncDBID & ParentType.ToString & SubType.ToString & TableName.ToString & "(none)"
                Else
                    Me.Hash = Component.id.ToString & ParentType.ToString & SubType.ToString & TableName.ToString & "(none)"
                End If
            Catch
            End Try

            ' Appending the Tag's hash code keeps separate entries for the same record reached
            ' through different Relationship tags. FieldDescriptor is not part of the key, so
            ' calls that differ only in FieldDescriptor share one entry.
            If Tag IsNot Nothing Then Me.Hash &= Tag.GetHashCode
        End Sub

    End Class

    ''' <summary>
    ''' Works out ParentType from the record's exact runtime type. Subclasses do not match, and an
    ''' unlisted type leaves ParentType at CustomEntity, so the record comes back unchanged. The error paths return the
    ''' strings "No Data" or "" instead of a record, so callers must handle a String result.
    ''' </summary>
    Public Shared Function GetSubComponent(ByVal ACTField As ACTField, ByVal Component As Object, ByVal SubType As Globals.ComponentTypes, ByVal TableName As String, ByVal FieldDescriptor As DBFieldDescriptor) As Object
        Try
            ' A record of a kind with no mapping (group, user, sync remote) comes back unchanged.
            Dim ParentType As Globals.ComponentTypes = Globals.ComponentTypes.CustomEntity
            If Component.GetType Is GetType(Activities.Activity) Then
                ParentType = Globals.ComponentTypes.Activity
            ElseIf Component.GetType Is GetType(Contacts.Contact) Then
                ParentType = Globals.ComponentTypes.Contact
            ElseIf Component.GetType Is GetType(Histories.History) Then
                ParentType = Globals.ComponentTypes.History
            ElseIf Component.GetType Is GetType(Notes.Note) Then
                ParentType = Globals.ComponentTypes.Note
            ElseIf Component.GetType Is GetType(Opportunities.Opportunity) Then
                ParentType = Globals.ComponentTypes.Opportunity
            ElseIf Component.GetType Is GetType(Opportunities.OpportunityProduct) Then
                ParentType = Globals.ComponentTypes.Product
            ElseIf Component.GetType Is GetType(Companies.Company) Then
                ParentType = Globals.ComponentTypes.Company
            ElseIf Component.GetType Is GetType(CustomEntities.CustomSubEntity) Then
                ParentType = Globals.ComponentTypes.CustomSubEntity
            End If

            ' Every mapped or unmapped type is handed to the overload, which does the cache lookup
            ' and the relationship walk.
            Return GetSubComponent(ACTField, Component, ParentType, SubType, TableName, FieldDescriptor)
        Catch ex As MissingMethodException
            ' Only a MissingMethodException whose message mentions "DNA." triggers the upgrade
            ' message. The shared flag limits it to one display per process, and that flag is also
            ' checked by the custom-table branch of the overload.
            If ex.Message.Contains("DNA.") Then
                If Not UnsupportedDesignerErrorShown Then
                    ErrorController.HandleError(ex, "You have an unsupported version of WelvoVia Designer running.  Please upgrade to the latest version of WelvoVia Designer for compatibility")
                    UnsupportedDesignerErrorShown = True
                End If
            End If
            Return "No Data"
        Catch ex As Exception
            ' Errors are reported through ErrorController, and the caller receives an empty string
            ' rather than Nothing.
            ErrorController.HandleError(ex, "There was an unexpected error retrieving field values")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Set after the first upgrade warning so that repeated field evaluations do not show it again.
    ''' </summary>
    Private Shared UnsupportedDesignerErrorShown As Boolean = False

    ''' <summary>
    ''' Cached text of the synchronization event log, with "========" collapsed to "=". It is
    ''' reloaded when it is empty or more than ten minutes old.
    ''' </summary>
    Private Shared SyncEventLog As String = ""
    Private Shared SyncEventLogSetTime As DateTime

    ''' <summary>
    ''' Sync counts per database name. Nothing in this class clears it, so a count stays fixed even
    ''' after the event log text refreshes.
    ''' </summary>
    Private Shared NumSyncsCache As Hashtable = New Hashtable
    ''' <summary>
    ''' Parsed report values keyed by database name followed by the field name. Values found and
    ''' misses ("" entries) are both kept for the life of the process.
    ''' </summary>
    Private Shared _SyncRemoteInfoCache As Hashtable = New Hashtable
    ''' <summary>
    ''' Raw text of the sync preview report, or the marker "NoSP" when the stored procedure does not
    ''' exist. dfSyncRemoteInfo branches on that marker.
    ''' </summary>
    Private Shared SyncPreviewReport As String
    Private Shared SyncPreviewSetTime As DateTime
    ''' <summary>
    ''' Last result of GetSyncInfo. Once it is non-empty, dfSyncRemoteInfo no longer triggers a
    ''' report load on its own.
    ''' </summary>
    Private Shared SyncInfo As Hashtable = New Hashtable
    Private Shared SyncInfoSetTime As DateTime
    ''' <summary>
    ''' Returns the first related record of SubType for a record of ParentType. A combination with
    ''' no case below leaves Component as the input record, so, for example, Contact to Contact or
    ''' any CustomEntity returns the record itself, and that result is cached. The cache probe and
    ''' the final store build the same key from the input record, so a second call for the same pair
    ''' returns the stored record without querying.
    ''' </summary>
    Public Shared Function GetSubComponent(ByVal ACTField As ACTField, ByVal Component As Object, ByVal ParentType As Globals.ComponentTypes, ByVal SubType As Globals.ComponentTypes, ByVal TableName As String, ByVal FieldDescriptor As DBFieldDescriptor) As Object
        Dim CachedItem As CachedItem = Nothing

        If Component Is Nothing Then
            Return Nothing
        Else
            If ACTField IsNot Nothing Then
                ' The ACTField's Tag is included so that relationship-based lookups for custom
                ' tables do not collide with plain lookups.
                CachedItem = GetResultFromCache(New CachedItem(Component, ParentType, SubType, TableName, ACTField.Tag, FieldDescriptor, ""))
            Else
                CachedItem = GetResultFromCache(New CachedItem(Component, ParentType, SubType, TableName, Nothing, FieldDescriptor, ""))
            End If
            ' Only non-Nothing results are ever stored, so a pair whose related record is missing
            ' is looked up again on every call.
            If CachedItem IsNot Nothing Then
                Return CachedItem.Result
            End If
        End If

        ' Component is reassigned as the walk proceeds. The untouched input is kept so that the
        ' cache key at the end is built from what the caller passed in.
        Dim ComponentBackup As Object = Component

        Try
            Select Case ParentType

                Case Globals.ComponentTypes.Opportunity

                    Select Case SubType

                        Case Globals.ComponentTypes.Contact

                            ' The first contact is taken in the order GetContacts returns them. No
                            ' contacts gives Nothing.
                            Dim Contacts As Contacts.ContactList = DirectCast(Component, Opportunities.Opportunity).GetContacts(Nothing)
                            If Contacts.Count > 0 Then
                                Component = Contacts.Item(0)
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Company

                            Dim Companies As Companies.CompanyList = DirectCast(Component, Opportunities.Opportunity).GetCompanies(Nothing)
                            If Companies.Count > 0 Then
                                Component = Companies.Item(0)
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Activity

                            ' Two steps: the opportunity's first contact, then that contact's
                            ' activity through the Contact-to-Activity case. Each step is cached
                            ' under its own key.
                            Dim Contact As Contacts.Contact = GetSubComponent(ACTField, Component, ParentType, Globals.ComponentTypes.Contact, TableName, FieldDescriptor)
                            If Contact IsNot Nothing Then
                                Dim Activity As Activities.Activity = GetSubComponent(ACTField, Contact, Globals.ComponentTypes.Contact, Globals.ComponentTypes.Activity, TableName, FieldDescriptor)
                                Component = Activity
                            Else
                                Component = Nothing
                            End If

                    End Select

                Case Globals.ComponentTypes.Activity

                    Select Case SubType

                        Case Globals.ComponentTypes.Contact

                            ' ActivityContacts holds keys only. The first key is a contact Guid,
                            ' which is loaded by ID to get a full Contact record.
                            If DirectCast(Component, Activities.Activity).ActivityContacts.Count > 0 Then
                                Dim ActivityContact As Activities.ActivityContact = DirectCast(Component, Activities.Activity).ActivityContacts(0)
                                Component = Globals.ACTApp.Contacts.GetContactsByID(Nothing, New Guid() {ActivityContact.Key})(0)
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Company

                            ' Goes through the first scheduled contact. If it is Nothing, the
                            ' recursive call returns Nothing at once through the null check at the
                            ' top.
                            Dim Contact As Contacts.contact = GetSubComponent(ACTField, Component, ParentType, Globals.ComponentTypes.Contact, TableName, FieldDescriptor)
                            Component = GetSubComponent(ACTField, Contact, Globals.ComponentTypes.Contact, Globals.ComponentTypes.Company, TableName, FieldDescriptor)

                    End Select

                Case Globals.ComponentTypes.History

                    Select Case SubType

                        Case Globals.ComponentTypes.Contact
                            ' The history's lists can be Nothing as well as empty, so both
                            ' conditions are checked before taking the first element.
                            If (DirectCast(Component, Histories.History).ContactList IsNot Nothing AndAlso DirectCast(Component, Histories.History).ContactList.Count > 0) Then
                                Component = DirectCast(Component, Histories.History).ContactList(0)
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Company
                            If (DirectCast(Component, Act.Framework.Histories.History).CompanyList IsNot Nothing AndAlso DirectCast(Component, Act.Framework.Histories.History).CompanyList.Count > 0) Then
                                Component = DirectCast(Component, Act.Framework.Histories.History).CompanyList(0)
                            Else
                                Component = Nothing
                            End If

                        ' History is the only type here with a Group mapping outside custom
                        ' sub-entities.
                        Case Globals.ComponentTypes.Group
                            If (DirectCast(Component, Act.Framework.Histories.History).GroupList IsNot Nothing AndAlso DirectCast(Component, Act.Framework.Histories.History).GroupList.Count > 0) Then
                                Component = DirectCast(Component, Act.Framework.Histories.History).GroupList(0)
                            Else
                                Component = Nothing
                            End If

                    End Select

                Case Globals.ComponentTypes.Note

                    Select Case SubType
                        Case Globals.ComponentTypes.Contact
                            ' Same first-element rule as for histories.
                            If (DirectCast(Component, Notes.Note).ContactList IsNot Nothing AndAlso DirectCast(Component, Notes.Note).ContactList.Count > 0) Then
                                Component = DirectCast(Component, Notes.Note).ContactList(0)
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Company
                            If (DirectCast(Component, Act.Framework.Notes.Note).CompanyList IsNot Nothing AndAlso DirectCast(Component, Act.Framework.Notes.Note).CompanyList.Count > 0) Then
                                Component = DirectCast(Component, Act.Framework.Notes.Note).CompanyList(0)
                            Else
                                Component = Nothing
                            End If

                    End Select


                Case Globals.ComponentTypes.Contact

                    Select Case SubType

                        Case Globals.ComponentTypes.Activity

                            Dim FirstFirst As Boolean
                            ' Loads the contact's activities sorted by start time ascending,
                            ' limited to first instances, and filtered on IsOnCalendar equal to
                            ' "False".
                            Dim Activities As Act.Framework.Activities.ActivityList = Globals.ACTApp.Activities.GetActivitiesForContact(New Act.Framework.Activities.ActivitySortCriteria(New Act.Framework.Activities.ActivityFieldDescriptor(Act.Framework.Activities.ActivityField.StartTime), System.ComponentModel.ListSortDirection.Ascending), New Act.Framework.Activities.IActivityFilterCriteria() {New Act.Framework.Activities.ActivityComparisonFilterCriteria(New Act.Framework.Activities.ActivityFieldDescriptor(Act.Framework.Activities.ActivityField.IsOnCalendar), Act.Framework.ComparisonFilterCriteria.Operation.Equals, "False")}, DirectCast(Component, Act.Framework.Contacts.Contact), Act.Framework.Activities.FirstInstanceRestriction.First)
                            If Activities.Count > 0 Then
                                ' Picks the latest activity that started before today, or, if
                                ' there is none, the earliest one from today on. With activities
                                ' three days ago, yesterday and tomorrow, the loop keeps
                                ' overwriting through the past ones and ends on yesterday, because
                                ' FirstFirst blocks the future branch. With activities tomorrow
                                ' and next week, the first iteration takes tomorrow and exits.
                                For Each A As Act.Framework.Activities.Activity In Activities
                                    ' Builds midnight at the start of the current day, so anything
                                    ' earlier today counts as upcoming rather than past.
                                    If A.StartTime < New DateTime(Now.Year, Now.Month, Now.Day) Then
                                        FirstFirst = True
                                        Component = A
                                    Else
                                        If Not FirstFirst Then
                                            Component = A
                                            FirstFirst = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                If Not FirstFirst Then Component = Nothing
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Company

                            ' An empty Guid, compared here as text, means the contact has no
                            ' company, and the result is Nothing.
                            Dim CompanyID As Guid = DirectCast(Component, Contacts.Contact).CompanyID
                            If CompanyID.ToString <> Guid.Empty.ToString Then
                                Dim Company As Companies.Company = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, New Guid() {CompanyID})(0)
                                Component = Company
                            Else
                                Component = Nothing
                            End If
                    End Select

                Case Globals.ComponentTypes.Product

                    Select Case SubType

                        Case Globals.ComponentTypes.Opportunity

                            ' The product's first opportunity is taken in the order returned.
                            Dim Opps As Opportunities.OpportunityList = DirectCast(Component, Opportunities.OpportunityProduct).GetOpportunities(Nothing)
                            If Opps.Count > 0 Then
                                Component = Opps(0)
                            Else
                                Component = Nothing
                            End If
                        Case Globals.ComponentTypes.Contact
                            ' Reuses the Opportunity-to-Contact case on the product's first
                            ' opportunity, so that hop is cached separately.
                            Dim Opps As Opportunities.OpportunityList = DirectCast(Component, Opportunities.OpportunityProduct).GetOpportunities(Nothing)
                            Dim Opp As Opportunities.Opportunity = Nothing
                            If Opps.Count > 0 Then
                                Opp = Opps(0)
                                Dim Contact As Contacts.Contact = GetSubComponent(ACTField, Opp, Globals.ComponentTypes.Opportunity, Globals.ComponentTypes.Contact, TableName, FieldDescriptor)
                                If Contact IsNot Nothing Then Component = Contact Else Component = Nothing
                            Else
                                Opp = Nothing
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Activity
                            ' Three steps: product to opportunity, then opportunity to activity,
                            ' which itself goes through the opportunity's first contact.
                            Dim Opp As Opportunities.Opportunity = GetSubComponent(ACTField, Component, Globals.ComponentTypes.Product, Globals.ComponentTypes.Opportunity, TableName, FieldDescriptor)
                            Dim Contact As Act.Framework.Activities.Activity = GetSubComponent(ACTField, Opp, Globals.ComponentTypes.Opportunity, Globals.ComponentTypes.Activity, TableName, FieldDescriptor)
                            Component = Contact
                        Case Globals.ComponentTypes.Company

                            ' Resolves the company through product, opportunity, first contact and
                            ' that contact's CompanyID. The result can differ from the
                            ' Opportunity-to-Company case, which uses the opportunity's own linked
                            ' companies.
                            Dim Opp As Opportunities.Opportunity = GetSubComponent(ACTField, Component, Globals.ComponentTypes.Product, Globals.ComponentTypes.Opportunity, TableName, FieldDescriptor)
                            Dim Contact As Contacts.Contact = GetSubComponent(ACTField, Opp, Globals.ComponentTypes.Opportunity, Globals.ComponentTypes.Contact, TableName, FieldDescriptor)
                            Dim Company As Companies.Company = Nothing
                            Dim newComponent = GetSubComponent(ACTField, Contact, Globals.ComponentTypes.Contact, Globals.ComponentTypes.Company, TableName, FieldDescriptor)
                            Company = newComponent
                            Component = Company

                    End Select

                ' No related-record mapping for custom entities, so the input record falls through
                ' unchanged.
                Case Globals.ComponentTypes.CustomEntity

                Case Globals.ComponentTypes.CustomSubEntity

                    ' An implicit conversion. A record of another type throws here and ends in the
                    ' outer Catch with a Nothing result.
                    Dim _CustomSubEntity As CustomEntities.CustomSubEntity = Component

                    Select Case SubType

                        Case Globals.ComponentTypes.Contact

                            Dim Contacts As Contacts.ContactList = Nothing

                            ' The ACTField is required in this branch, and its Tag must be a
                            ' Relationship or Nothing. A Nothing ACTField throws and is handled by
                            ' the outer Catch.
                            Dim Relationship As Relationship = ACTField.Tag
                            ' Without a relationship, or when the child field is the contact-link
                            ' field, the entity's linked contacts are used. Otherwise the child
                            ' field holds a contact Guid as text, which is read from the record
                            ' and loaded by ID.
                            If Relationship Is Nothing OrElse Relationship.ChildTableField Is Nothing OrElse Relationship.ChildTableField.IsContactField = True Then
                                Contacts = _CustomSubEntity.GetContacts(Nothing)
                            Else
                                Dim IDString As String = DirectCast(CType(Relationship.ChildTableField.FieldDescriptor, ACTFieldDescriptor).FieldDescriptor, DBFieldDescriptor).GetValue(Component)
                                If IDString IsNot Nothing Then
                                    Try
                                        ' Returning here skips the caching at the end, so this
                                        ' lookup runs again on every call. A malformed Guid string
                                        ' or a failed load returns Nothing through the inner
                                        ' Catch.
                                        Return Globals.ACTApp.Contacts.GetContactsByID(Nothing, New Guid() {New Guid(IDString)})(0)
                                    Catch
                                        Return Nothing
                                    End Try
                                End If
                            End If

                            If Contacts IsNot Nothing AndAlso Contacts.Count > 0 Then
                                Component = Contacts(0)
                            Else
                                Component = Nothing
                            End If


                        Case Globals.ComponentTypes.Company

                            Dim Companies As Companies.CompanyList = Nothing

                            ' Same rule as the contact case, except that ChildTableField is
                            ' assumed to exist when a Relationship is present.
                            Dim Relationship As Relationship = ACTField.Tag
                            If Relationship Is Nothing OrElse Relationship.ChildTableField.IsCompanyField = True Then
                                Companies = _CustomSubEntity.GetCompanies(Nothing)
                            Else
                                Dim IDString As String = DirectCast(CType(Relationship.ChildTableField.FieldDescriptor, ACTFieldDescriptor).FieldDescriptor, DBFieldDescriptor).GetValue(Component)
                                If String.IsNullOrEmpty(IDString) = False Then
                                    ' An empty or missing id returns Nothing. A malformed id has
                                    ' no local Catch and reaches the outer handler, which reports
                                    ' it and returns Nothing. Neither path is cached.
                                    Return Globals.ACTApp.Companies.GetCompaniesByID(Nothing, New Guid() {New Guid(IDString)})(0)
                                Else
                                    Return Nothing
                                End If
                            End If

                            If Companies IsNot Nothing AndAlso Companies.Count > 0 Then
                                Component = Companies(0)
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Group

                            Dim Groups As Groups.GroupList = Nothing

                            ' Same pattern for groups. A missing id string makes the Guid
                            ' constructor throw, which is handled by the outer Catch.
                            Dim Relationship As Relationship = ACTField.Tag
                            If Relationship Is Nothing OrElse Relationship.ChildTableField.IsGroupField = True Then
                                Groups = _CustomSubEntity.GetGroups(Nothing)
                            Else
                                Dim IDString As String = DirectCast(CType(Relationship.ChildTableField.FieldDescriptor, ACTFieldDescriptor).FieldDescriptor, DBFieldDescriptor).GetValue(Component)
                                Return Globals.ACTApp.Groups.GetGroupsByID(Nothing, New Guid() {New Guid(IDString)})(0)
                            End If

                            If Groups IsNot Nothing AndAlso Groups.Count > 0 Then
                                Component = Groups(0)
                            Else
                                Component = Nothing
                            End If

                        Case Globals.ComponentTypes.Activity

                            ' Activity, Opportunity and CustomSubEntity targets need a
                            ' Relationship whose child field stores the target's Guid. There is no
                            ' fallback to linked records.
                            Dim Relationship As Relationship = ACTField.Tag
                            Dim IDString As String = DirectCast(CType(Relationship.ChildTableField.FieldDescriptor, ACTFieldDescriptor).FieldDescriptor, DBFieldDescriptor).GetValue(Component)
                            ' Returns the first instance for that activity id without caching.
                            Return Globals.ACTApp.Activities.GetActivityInstancesByActivityId(New Guid() {New Guid(IDString)})(0)


                        Case Globals.ComponentTypes.Opportunity

                            ' Looks the opportunity up by the Guid stored in the child field and
                            ' returns the first match uncached.
                            Dim Relationship As Relationship = ACTField.Tag
                            Dim IDString As String = DirectCast(CType(Relationship.ChildTableField.FieldDescriptor, ACTFieldDescriptor).FieldDescriptor, DBFieldDescriptor).GetValue(Component)
                            Return Globals.ACTApp.Opportunities.GetOpportunities(New Guid() {New Guid(IDString)}, Nothing)(0)

                        ' First tries the supplied FieldDescriptor on the record, and any failure
                        ' is ignored. When it yields a value, nothing is reassigned and the input
                        ' record is returned and cached.
                        Case Globals.ComponentTypes.CustomSubEntity
                            Dim UserID As Object = Nothing
                            Try
                                UserID = FieldDescriptor.GetValue(Component)
                            Catch ex As Exception

                            End Try

                            If UserID Is Nothing Then
                                Try
                                    ' Only when the descriptor produced Nothing is the related row
                                    ' loaded from the custom table named by TableName.
                                    ' MissingMethodException gets the one-time upgrade warning and
                                    ' the "No Data" string. Other exceptions go to the outer
                                    ' Catch.
                                    Return GetSubComponentCustomTable(Component, ParentType, SubType, TableName, FieldDescriptor, ACTField)
                                Catch ex As MissingMethodException
                                    If Not UnsupportedDesignerErrorShown Then
                                        ErrorController.HandleError(ex, "You have an unsupported version of WelvoVia Designer running.  Please upgrade to the latest version of WelvoVia Designer for compatibility.")
                                        UnsupportedDesignerErrorShown = True
                                    End If
                                    Return "No Data"
                                End Try
                            End If
                    End Select

            End Select
        Catch ex As Exception
            ' Any failure in the walk is reported, and the result becomes Nothing, which is then
            ' not cached.
            ErrorController.HandleError(ex, "There was an error in GetSubComponent")
            Component = Nothing
        End Try

        ' Stores the result under the key of the original input. The Tag must match the one used
        ' in the probe above, or later lookups would miss.
        If ACTField IsNot Nothing Then
            If Component IsNot Nothing Then
                Dim Backup As New CachedItem(ComponentBackup, ParentType, SubType, TableName, ACTField.Tag, FieldDescriptor, Component)
                AddToCache(Backup)
            End If
        Else
            If Component IsNot Nothing Then
                Dim Backup As New CachedItem(ComponentBackup, ParentType, SubType, TableName, Nothing, FieldDescriptor, Component)
                AddToCache(Backup)
            End If
        End If
        Return Component
    End Function


    ''' <summary>
    ''' Reads the related row's Guid from the relationship's child field and loads that row from the
    ''' custom table registered under TableName. The first match is returned. No relationship, a
    ''' Nothing id, no rows or any load error all give Nothing.
    ''' </summary>
    Private Shared Function GetSubComponentCustomTable(ByVal Component As Object, ByVal ParentType As Globals.ComponentTypes, ByVal SubType As Globals.ComponentTypes, ByVal TableName As String, ByVal FieldDescriptor As DBFieldDescriptor, ByVal ACTField As ACTField) As Object
        Dim Relationship As Relationship = Nothing
        Relationship = ACTField.Tag

        If Not Relationship Is Nothing Then
            ' The nested FieldDescriptor member is reached through late binding and then cast to
            ' DBFieldDescriptor, so the child field must wrap a DBFieldDescriptor.
            Dim IDString As String = DirectCast(Relationship.ChildTableField.FieldDescriptor.FieldDescriptor, DBFieldDescriptor).GetValue(Component)

            If Not IDString Is Nothing Then
                Try
                    ' Globals.Designer.CTM.CustomTables is indexed by TableName. An unknown name
                    ' throws inside the Try and yields Nothing.
                    Dim CustomEntities As CustomEntities.CustomEntityList(Of CustomEntities.CustomSubEntity) = Globals.Designer.CTM.CustomTables(TableName).Manager.GetCustomEntitiesByID(Nothing, New Guid() {New Guid(IDString)})
                    If CustomEntities.Count > 0 Then Return CustomEntities(0)
                Catch
                    Return Nothing
                End Try
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The list is built fresh from the framework's activity descriptors on every call. GetField
    ''' relies on this, so each lookup pays for a full rebuild.
    ''' </summary>
    Public Shared Function GetActivityFields() As ArrayList
        Dim FieldList As New ArrayList


        Dim Fields As Act.Framework.ComponentModel.DBFieldDescriptor() = Globals.ACTApp.Activities.GetFieldDescriptors()
        For Each ActivityField As Act.Framework.ComponentModel.DBFieldDescriptor In Fields

            ' Drops descriptors with no display name, icon and blob fields, and the date, time,
            ' priority and details fields. Several of these names (Details, OccurDate, StartTime)
            ' come back below as dynamic fields, so each name appears only once in the list.
            If ActivityField.DisplayName = "" OrElse ActivityField.Name.IndexOf("Icon") <> -1 OrElse ActivityField.ACTFieldType = Act.Framework.Database.FieldDataType.Blob OrElse _
                ActivityField.Name = "EndTime" OrElse ActivityField.Name = "ListDisplayOccurTime" OrElse ActivityField.Name = "ListDisplayOccurEndTime" OrElse _
                ActivityField.Name = "OccurEndTime" OrElse ActivityField.Name = "OccurTime" OrElse ActivityField.Name = "StartTime" OrElse ActivityField.Name = "Priority" OrElse _
                ActivityField.Name = "DurationDaysUp" OrElse ActivityField.Name = "OccurDate" OrElse ActivityField.DisplayName = "Details" Then

            Else
                FieldList.Add(New ACTField(ActivityField, Globals.ComponentTypes.Activity))
            End If


        Next

        ' Each dynamic field is later evaluated by calling its delegate with the field name and
        ' the record. The delegate's return value is the displayed value.
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "DayOfWeek", "Day", AddressOf dfActivityDayOfWeek, False, False, WelvoVia.IField.DataTypes.String))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "Details", "Details", AddressOf dfDetails))
        ' OccurDate and StartDate share dfOccurDate and differ only in their declared data type,
        ' DateTime versus Date.
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "OccurDate", "Date", AddressOf dfOccurDate, True, False, WelvoVia.IField.DataTypes.DateTime))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "RegardingDetails", "Regarding & Details", AddressOf dfRegardingDetails))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "ScheduledContacts", "Scheduled Contacts", AddressOf dfScheduledContacts))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "DurationHours", "Duration (Hours)", AddressOf dfActivityDuration, False, True, WelvoVia.IField.DataTypes.Currency))

        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "StartDate", "Start Date", AddressOf dfOccurDate, True, False, WelvoVia.IField.DataTypes.Date))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Activity, "StartTime", "Start Time", AddressOf dfActivityStartTime, False, False, WelvoVia.IField.DataTypes.Time))

        Return FieldList
    End Function


    ''' <summary>
    ''' Reuses dfOccurDate and returns the English name of the weekday from the DayOfWeek enum, for
    ''' example "Tuesday". An empty or unparsable date is reported and gives "".
    ''' </summary>
    Private Shared Function dfActivityDayOfWeek(ByVal Name As String, ByVal Obj As Object) As Object
        Try
            Return CDate(dfOccurDate("", Obj)).DayOfWeek.ToString
        Catch ex As Exception
            ErrorController.HandleError(ex, "Could not get the day of week")
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Joins the display names of the scheduled contacts with ";" and removes the trailing
    ''' separator. Two contacts A and B give "A;B", and no contacts give "".
    ''' </summary>
    Private Shared Function dfScheduledContacts(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Contacts As String = ""
        Dim Activity As Activities.Activity
        Activity = CType(Obj, Activities.Activity)

        For Each ContactItem As Act.Framework.Activities.ActivityContact In Activity.ActivityContacts
            Contacts &= ContactItem.DisplayName & ";"
        Next

        If Contacts.Length > 0 Then
            Return Contacts.Substring(0, Contacts.Length - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The Details column stores RTF, which is converted to plain text for display.
    ''' </summary>
    Private Shared Function dfDetails(ByVal Name As String, ByVal Obj As Object) As Object
        Dim RTFResult As String
        Dim RegardingDescriptor As DBFieldDescriptor

        RegardingDescriptor = Globals.ACTApp.Activities.GetFieldDescriptor("Details")
        RTFResult = WelvoVia.Globals.ConvertRTFToText(RegardingDescriptor.GetValue(Obj))

        Return RTFResult
    End Function


    ''' <summary>
    ''' The result is always "Regarding - Details" in that order. An activity with neither value
    ''' still returns " - ".
    ''' </summary>
    Private Shared Function dfRegardingDetails(ByVal Name As String, ByVal Obj As Object) As Object
        Dim RegardingResult As String
        Dim RTFResult As String
        Dim RegardingDescriptor As DBFieldDescriptor
        Dim RTFDescriptor As DBFieldDescriptor

        RegardingDescriptor = Globals.ACTApp.Activities.GetFieldDescriptor("Regarding")
        RTFDescriptor = Globals.ACTApp.Activities.GetFieldDescriptor("Details")

        RegardingResult = RegardingDescriptor.GetValue(Obj)
        RTFResult = WelvoVia.Globals.ConvertRTFToText(RTFDescriptor.GetValue(Obj))

        Return RegardingResult & " - " & RTFResult
    End Function


    ''' <summary>
    ''' Takes the time from OccurDate. A parsable value returns its short time text, a String. An
    ''' unparsable one returns a fixed Date whose time is noon, so callers can receive either type.
    ''' </summary>
    Private Shared Function dfActivityStartTime(ByVal Name As String, ByVal Obj As Object) As Object
        Dim StartTimeDescriptor As DBFieldDescriptor
        StartTimeDescriptor = Globals.ACTApp.Activities.GetFieldDescriptor("OccurDate")
        Dim StartTime As String = StartTimeDescriptor.GetValue(Obj)
        Dim timeResult As Date
        If Date.TryParse(StartTime, timeResult) Then
            Return timeResult.ToShortTimeString
        End If
        Return New Date(2000, 1, 1, 12, 0, 0)
    End Function

    ''' <summary>
    ''' The raw OccurDate value is returned as the descriptor gives it. Only for timeless activities
    ''' is non-empty text parsed into a DateTime, and a parse failure leaves the raw value in place.
    ''' </summary>
    Private Shared Function dfOccurDate(ByVal Name As String, ByVal Obj As Object) As Object
        Dim DateComponent As DBFieldDescriptor
        DateComponent = Globals.ACTApp.Activities.GetFieldDescriptor("OccurDate")
        Dim OccurDate As Object = DateComponent.GetValue(Obj)

        If Not OccurDate Is Nothing AndAlso Not OccurDate.ToString = "" AndAlso CType(Obj, Activities.Activity).IsTimeless = True Then
            Try
                Dim OccurDateTime As DateTime = Date.Parse(OccurDate)
                OccurDate = OccurDateTime
            Catch
            End Try
        End If

        Return OccurDate
    End Function


    ''' <summary>
    ''' Parses the Duration text into hours. Digits build the number, and other non-space characters
    ''' build the unit. A space closes a part only once a unit has been collected, so the space
    ''' between number and unit is skipped. For "1 day 2 hours", the parts "1 day" (1440) and "2
    ''' hours" (120) give 1560 minutes, which returns 26.
    ''' </summary>
    Private Shared Function dfActivityDuration(ByVal Name As String, ByVal Obj As Object) As Object
        Dim DurationDescriptor As DBFieldDescriptor
        Dim Duration As String
        Dim Total As Long = 0
        Dim CurrentNumberString As String = ""
        Dim CurrentUnit As String = ""
        Dim CurrentPart As String

        DurationDescriptor = Globals.ACTApp.Activities.GetFieldDescriptor("Duration")
        Duration = DurationDescriptor.GetValue(Obj)

        For i As Integer = 0 To Duration.Length - 1
            If IsNumeric(Duration.Chars(i)) Then
                CurrentNumberString &= Duration.Chars(i)
            ElseIf Duration.Chars(i) = " " Then
                If CurrentUnit <> "" Then
                    CurrentPart = CurrentNumberString & " " & CurrentUnit
                    Total += fdActivityDurationConvert(CurrentPart)
                    CurrentNumberString = ""
                    CurrentUnit = ""
                End If
            Else
                CurrentUnit &= Duration.Chars(i)
            End If
        Next

        ' The final part has no trailing space, so it is converted after the loop. An empty
        ' Duration produces " ", which trims to "" and adds 0.
        Total += fdActivityDurationConvert(CurrentNumberString & " " & CurrentUnit)
        ' Division by 60 is floating-point, so partial hours come back as fractions: 90 minutes
        ' gives 1.5.
        Return Total / 60
    End Function

    ''' <summary>
    ''' Matches the unit by substring, checking day, then hour or heure, then minute. The number is
    ''' the text before the first space, as in "3 hours" giving 180. A part with no known unit
    ''' counts as 0 minutes.
    ''' </summary>
    Private Shared Function fdActivityDurationConvert(ByVal Part As String) As Long
        Dim numDays As Integer
        Dim numHours As Integer
        Dim numMinutes As Integer

        Part = Trim(Part)

        If Part.Contains("day") Then
            numDays = CType(Part.Substring(0, Part.IndexOf(" ")), Integer)
            Return numDays * 1440
        ElseIf Part.Contains("hour") OrElse Part.Contains("heure") Then
            numHours = CType(Part.Substring(0, Part.IndexOf(" ")), Integer)
            Return numHours * 60
        ElseIf Part.Contains("minute") Then
            numMinutes = CType(Part.Substring(0, Part.IndexOf(" ")), Integer)
            Return numMinutes
        End If

        Return 0
    End Function

    ''' <summary>
    ''' All framework contact descriptors are kept unfiltered, followed by one derived field.
    ''' </summary>
    Public Shared Function GetContactFields() As ArrayList
        Dim FieldList As New ArrayList
        Dim Fields As Act.Framework.ComponentModel.DBFieldDescriptor() = Globals.ACTApp.Contacts.GetContactFieldDescriptors()

        For Each ContactField As Act.Framework.ComponentModel.DBFieldDescriptor In Fields
            FieldList.Add(New ACTField(ContactField, Globals.ComponentTypes.Contact))
        Next

        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Contact, "NumDaysSinceEdit", "# of Days Since Edit", AddressOf dfNumDaysSinceLastEdited))

        If WelvoVia.Globals.CheckCustomOption("PrideLor") OrElse WelvoVia.Globals.CheckCustomOption("WelvoVia") Then
        End If
        Return FieldList
    End Function

    ''' <summary>
    ''' Whole days since the contact's edit date. TimeSpan.Days truncates, so an edit 36 hours ago
    ''' gives 1. A missing or unconvertible value returns 0.
    ''' </summary>
    Private Shared Function dfNumDaysSinceLastEdited(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Descriptor As DBFieldDescriptor = Globals.ACTApp.Contacts.GetFieldDescriptor("TBL_CONTACT.EDITDATE", True)
        Dim Value As DateTime
        Dim TimeSpan As TimeSpan
        Try
            Value = Descriptor.GetValue(Obj)
            TimeSpan = Now.Subtract(Value)
        Catch
            Return 0
        End Try
        Return TimeSpan.Days
    End Function

    ''' <summary>
    ''' Counts referral associations in the associator text. Entries are separated by "|", each
    ''' entry is "key=value", and the second ":"-separated piece of the value is the relationship
    ''' name. For "a=x:Referral|b=y:Friend" the count is 1. Returns "" when the associator field
    ''' descriptor is not found.
    ''' </summary>
    Private Shared Function dfContactNumAssociations(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Contact As Contacts.contact = Obj
        Dim NumAssociationsDescriptor As Contacts.ContactFieldDescriptor = Globals.ACTApp.Contacts.GetContactFieldDescriptor(Globals.ACTApp.Fields.GetFields(Act.Framework.RecordType.Contact)("THE_ASSOCIATOR_GUIDS_BY_DC").TableName & "." & Globals.ACTApp.Fields.GetFields(Act.Framework.RecordType.Contact)("THE_ASSOCIATOR_GUIDS_BY_DC").ColumnName, True)

        If Not NumAssociationsDescriptor Is Nothing Then
            Dim AssociatorString As String = NumAssociationsDescriptor.GetValue(Contact)

            If Not AssociatorString Is Nothing AndAlso AssociatorString.Length > 0 Then
                Dim Associators() As String = AssociatorString.Split("|")
                Dim AssociatorCount As Integer = 0
                For Each Associator As String In Associators
                    If Associator.Length > 0 Then
                        Dim GuidSet() As String = Associator.Split("=")
                        Dim Key As String = GuidSet(0)
                        Dim Value As String = GuidSet(1)
                        ' The comparison is case-insensitive through LCase and accepts four
                        ' spellings of the relationship name.
                        Dim Relationship As String = LCase(Value.Split(":")(1))
                        If Relationship = "referral" OrElse Relationship = "refferal" OrElse Relationship = "refferal(s)" OrElse Relationship = "referral(s)" Then
                            AssociatorCount += 1
                        End If
                    End If
                Next
                Return AssociatorCount
            Else
                Return 0
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The framework Details field is replaced by a dynamic one that converts RTF to plain text,
    ''' and a derived duration in hours is added.
    ''' </summary>
    Public Shared Function GetHistoryFields() As ArrayList
        Dim FieldList As New ArrayList
        Dim Fields As Act.Framework.ComponentModel.DBFieldDescriptor() = Globals.ACTApp.Histories.GetFieldDescriptors()

        For Each HistoryField As Act.Framework.ComponentModel.DBFieldDescriptor In Fields
            If HistoryField.DisplayName <> "Details" Then FieldList.Add(New ACTField(HistoryField, Globals.ComponentTypes.History))
        Next

        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.History, "HistoryDurationHours", "Duration (Hours)", AddressOf dfHistoryDuration, False, True, WelvoVia.IField.DataTypes.Currency))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.History, "Details", "Details", AddressOf dfHistoryDetails))
        Return FieldList
    End Function

    Private Shared Function dfHistoryDetails(ByVal Name As String, ByVal Obj As Object) As Object
        Dim RTFResult As String
        Dim RTFDescriptor As DBFieldDescriptor

        RTFDescriptor = Globals.ACTApp.Histories.GetFieldDescriptor("Details")

        RTFResult = WelvoVia.Globals.ConvertRTFToText(RTFDescriptor.GetValue(Obj))

        Return RTFResult
    End Function

    ''' <summary>
    ''' Uses the same tokenizing as the activity duration, but with the history converter below.
    ''' </summary>
    Private Shared Function dfHistoryDuration(ByVal Name As String, ByVal Obj As Object) As Object
        Dim DurationDescriptor As DBFieldDescriptor
        Dim Duration As String
        Dim Total As Long = 0
        Dim CurrentNumberString As String = ""
        Dim CurrentUnit As String = ""
        Dim CurrentPart As String

        DurationDescriptor = Globals.ACTApp.Histories.GetFieldDescriptor("Duration")
        Duration = DurationDescriptor.GetValue(Obj)

        For i As Integer = 0 To Duration.Length - 1
            If IsNumeric(Duration.Chars(i)) Then
                CurrentNumberString &= Duration.Chars(i)
            ElseIf Duration.Chars(i) = " " Then
                If CurrentUnit <> "" Then
                    CurrentPart = CurrentNumberString & " " & CurrentUnit
                    Total += fdHistoryDurationConvert(CurrentPart)
                    CurrentNumberString = ""
                    CurrentUnit = ""
                End If
            Else
                CurrentUnit &= Duration.Chars(i)
            End If
        Next

        Total += fdHistoryDurationConvert(CurrentNumberString & " " & CurrentUnit)
        Return Total / 60
    End Function

    ''' <summary>
    ''' Looks for the unit only in the text after the first space and recognizes English units only.
    ''' "45 minutes" gives 45, and "2 days" gives 2880.
    ''' </summary>
    Private Shared Function fdHistoryDurationConvert(ByVal Part As String) As Long
        Dim numDays As Integer
        Dim numHours As Integer
        Dim numMinutes As Integer

        Part = Trim(Part)

        If Part.Substring(Part.IndexOf(" ") + 1).IndexOf("day") <> -1 Then
            numDays = CType(Part.Substring(0, Part.IndexOf(" ")), Integer)
            Return numDays * 1440
        End If

        If Part.Substring(Part.IndexOf(" ") + 1).IndexOf("hour") <> -1 Then
            numHours = CType(Part.Substring(0, Part.IndexOf(" ")), Integer)
            Return numHours * 60
        End If

        If Part.Substring(Part.IndexOf(" ") + 1).IndexOf("minute") <> -1 Then
            numMinutes = CType(Part.Substring(0, Part.IndexOf(" ")), Integer)
            Return numMinutes
        End If

        Return 0
    End Function

    ''' <summary>
    ''' The framework field shown as "Regarding" is replaced by a dynamic field that keeps the
    ''' "Regarding" display name but reads NoteText and converts it from RTF.
    ''' </summary>
    Public Shared Function GetNoteFields() As ArrayList
        Dim FieldList As New ArrayList
        Dim Fields As Act.Framework.ComponentModel.DBFieldDescriptor() = Globals.ACTApp.Notes.GetFieldDescriptors()

        For Each NoteField As Act.Framework.ComponentModel.DBFieldDescriptor In Fields
            If NoteField.DisplayName <> "Regarding" Then FieldList.Add(New ACTField(NoteField, Globals.ComponentTypes.Note))
        Next

        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Note, "NoteText", "Regarding", AddressOf dfNoteRegarding))

        Return FieldList
    End Function

    Private Shared Function dfNoteRegarding(ByVal Name As String, ByVal Obj As Object) As Object
        Dim RTFResult As String
        Dim RTFDescriptor As DBFieldDescriptor

        RTFDescriptor = Globals.ACTApp.Notes.GetFieldDescriptor("NoteText")
        RTFResult = WelvoVia.Globals.ConvertRTFToText(RTFDescriptor.GetValue(Obj))

        Return RTFResult
    End Function

    ''' <summary>
    ''' Each descriptor is wrapped in its own Try, so one bad field is reported and skipped without
    ''' losing the rest. The framework Status field is replaced by dfOppStatus, and
    ''' EstimatedCloseDate is forced to the Date type.
    ''' </summary>
    Public Shared Function GetOpportunityFields() As ArrayList
        Dim FieldList As New ArrayList

        Try

            Dim Fields As Act.Framework.ComponentModel.DBFieldDescriptor() = Globals.ACTApp.Opportunities.GetFieldDescriptors()

            For Each OpportunityField As Act.Framework.ComponentModel.DBFieldDescriptor In Fields
                Try
                    If OpportunityField.DisplayName <> "Status" Then
                        Dim ACTField As New ACTField(OpportunityField, Globals.ComponentTypes.Opportunity)
                        ' The comparison is done in upper case, so the match does not depend on
                        ' the casing of the descriptor name.
                        If UCase(ACTField.Name) = "ESTIMATEDCLOSEDATE" Then
                            ACTField.SetDataType(WelvoVia.IField.DataTypes.Date)
                        End If
                        FieldList.Add(ACTField)
                    End If
                Catch ex As Exception
                    ErrorController.HandleError(ex, "There was an error getting an opportunity field")
                End Try
            Next


            FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "NumDaysTillClose", "# of Days Till Close", AddressOf dfNumDaysTillClose))
            FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "DashProductNames", "Product Names", AddressOf dfProductNames))
            FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "Status", "Status", AddressOf dfOppStatus))

            ' Adds four fields for each value in the "SalesPeople" pick list, named with the value
            ' followed by a suffix. The split delegates recover the user by removing those
            ' suffixes from the field name they receive.
            If WelvoVia.Globals.CheckCustomOption("Quamenix") OrElse WelvoVia.Globals.CheckCustomOption("WelvoVia") Then

                If Globals.ACTApp.PickLists.GetPickList("SalesPeople") IsNot Nothing Then

                    For Each PickListItem As Act.Framework.PickLists.PickListItem In Globals.ACTApp.PickLists.GetPickList("SalesPeople").Items
                        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, PickListItem.Value & "SplitOut", PickListItem.Value & " Split Out", AddressOf dfQuamenixUsersSplitPct, False, True, WelvoVia.IField.DataTypes.Currency))
                        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, PickListItem.Value & "BidOut", PickListItem.Value & " Bid Out", AddressOf dfQuamenixUsersBidOut, False, True, WelvoVia.IField.DataTypes.Mixed))
                        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, PickListItem.Value & "DollarEstClose", PickListItem.Value & " $ Est Close", AddressOf dfQuamenixUsersEstClose, False, True, WelvoVia.IField.DataTypes.Mixed))
                        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, PickListItem.Value & "DollarClosed", PickListItem.Value & " $ Closed", AddressOf dfQuamenixUsersClosed, False, True, WelvoVia.IField.DataTypes.Mixed))
                    Next

                End If

            End If

            ' Custom-option gated: adds the first company's record manager and the
            ' quarter-and-probability text.
            If WelvoVia.Globals.CheckCustomOption("evrivan") OrElse WelvoVia.Globals.CheckCustomOption("WelvoVia") Then
                FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "HTOwner", "HT Owner", AddressOf dfHTOwner))
                FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "HTTiming", "Timing", AddressOf dfHTTiming))
            End If

        Catch ex As Exception
            ErrorController.HandleError(ex, "There was an error getting opportunity fields")
        End Try

        Return FieldList
    End Function


    ''' <summary>
    ''' A sort comparer that orders stage names by their stage number within the opportunity's
    ''' process. First and Second are compared against upper-cased stage names, so callers must pass
    ''' upper-case text. With stage numbers 2 and 5 it returns -1. Names that are not found keep 0,
    ''' and any exception returns 0.
    ''' </summary>
    Private Shared Function sStageSort(ByVal Component As IDataComponent, ByVal Field As IField, ByVal First As Object, ByVal Second As Object) As Integer
        Dim f As Integer = 0, s As Integer = 0

        Dim Info As OpportunityInfo = CType(Component, OpportunityInfo)

        Try
            For Each p As Act.Framework.Opportunities.Process In Globals.ACTApp.StageManager.Processes
                If Info.Process = p.Name Then

                    For Each s1 As Act.Framework.Opportunities.Stage In p.Stages
                        If UCase(s1.Name) = First Then
                            f = s1.Number
                        ElseIf UCase(s1.Name) = Second Then
                            s = s1.Number
                        End If
                    Next

                End If
            Next

        Catch
            Return 0
        End Try

        ' The three branches cover every ordering of f and s, returning 1, -1 or 0.
        If f > s Then
            Return 1
        ElseIf s > f Then
            Return -1
        ElseIf f = s Then
            Return 0
        End If

    End Function

    ''' <summary>
    ''' recordManager is read through late binding on the first linked company. No companies gives
    ''' "".
    ''' </summary>
    Private Shared Function dfHTOwner(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Opportunity As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)
        Dim Companies As Companies.CompanyList = Opportunity.GetCompanies(Nothing)
        If Companies.Count > 0 Then
            Return Companies.Item(0).recordManager
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Maps the estimated close month to its calendar quarter and appends the probability. A close
    ''' date in August with probability 60 gives "Q3: 60%".
    ''' </summary>
    Private Shared Function dfHTTiming(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Opportunity As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)
        Dim CloseDate As Date = Opportunity.EstimatedCloseDate
        Dim Prob As Integer = Opportunity.Probability

        Select Case CloseDate.Month
            Case 1, 2, 3
                Return String.Format("Q1: {0}%", Prob)
            Case 4, 5, 6
                Return String.Format("Q2: {0}%", Prob)
            Case 7, 8, 9
                Return String.Format("Q3: {0}%", Prob)
            Case 10, 11, 12
                Return String.Format("Q4: {0}%", Prob)
        End Select

        Return "?"
    End Function

    ''' <summary>
    ''' Close date minus now, in whole days truncated toward zero. A close 2.5 days ahead gives 2,
    ''' and overdue opportunities give negative numbers. A read failure gives 0.
    ''' </summary>
    Private Shared Function dfNumDaysTillClose(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Descriptor As DBFieldDescriptor = Globals.ACTApp.Opportunities.GetFieldDescriptor("EstimatedCloseDate")
        Dim Value As DateTime
        Dim TimeSpan As TimeSpan
        Try
            Value = Descriptor.GetValue(Obj)
            TimeSpan = Value.Subtract(Now)
        Catch
            Return 0
        End Try
        Return TimeSpan.Days
    End Function

    ''' <summary>
    ''' Product names joined with ";" in GetProducts order, with the trailing separator removed.
    ''' </summary>
    Private Shared Function dfProductNames(ByVal Name As String, ByVal Obj As Object) As Object
        Dim ProductString As String = ""
        Dim Opp As Opportunities.Opportunity
        Opp = CType(Obj, Opportunities.Opportunity)

        For Each OppProduct As Opportunities.OpportunityProduct In Opp.GetProducts(Nothing)
            ProductString &= OppProduct.Name & ";"
        Next

        If ProductString.Length > 0 Then
            Return ProductString.Substring(0, ProductString.Length - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Closed is shown as "Closed - Won" and Lost as "Closed - Lost". Any other status falls back
    ''' to the enum name.
    ''' </summary>
    Private Shared Function dfOppStatus(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Opp As Opportunities.Opportunity
        Opp = CType(Obj, Opportunities.Opportunity)
        Select Case Opp.Status
            Case Opportunities.OpportunityStatus.Open
                Return "Open"
            Case Opportunities.OpportunityStatus.Closed
                Return "Closed - Won"
            Case Opportunities.OpportunityStatus.Lost
                Return "Closed - Lost"
            Case Opportunities.OpportunityStatus.Inactive
                Return "Inactive"
        End Select
        Return Opp.Status.ToString
    End Function

    ''' <summary>
    ''' The user is the field name with every known suffix removed, so "RepASplitOut" becomes
    ''' "RepA". The same stripping serves all four split fields, because each passes its own field
    ''' name.
    ''' </summary>
    Private Shared Function dfQuamenixUsersSplitPct(ByVal Name As String, ByVal Obj As Object) As Object
        Dim User As String = Name.Replace("SplitOut", "").Replace("BidOut", "").Replace("DollarClosed", "").Replace("DollarEstClose", "")
        Dim Opp As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)
        Dim Found As Boolean = False
        Dim UserCount As Integer = 0
        ' Checks the four user fields User1 to User4 by offsetting the enum. Each non-empty field
        ' counts toward the divisor whether or not it matches.
        For i As Integer = 0 To 3
            If CType(Opp.OpportunityFields(CType(Opportunities.StandardOpportunityField.User1 + i, Act.Framework.Opportunities.StandardOpportunityField)), String).ToString = User Then
                UserCount += 1
                Found = True
            ElseIf CType(Opp.OpportunityFields(CType(Opportunities.StandardOpportunityField.User1 + i, Act.Framework.Opportunities.StandardOpportunityField)), String).ToString.Length > 0 Then
                UserCount += 1
            End If
        Next
        ' Returns 1 divided by the number of filled user fields when the user is among them. RepA
        ' and RepB filled gives 0.5, and a user not listed gives 0. IIf evaluates both branches,
        ' but VB's floating "/" turns a zero count into Infinity rather than an exception, and
        ' that value is discarded.
        Return IIf(Found, (100 / UserCount) / 100, 0)
    End Function

    Private Shared Function dfQuamenixUsersBidOut(ByVal Name As String, ByVal Obj As Object) As Object
        ' The split fraction is converted to Single. Zero short-circuits each of the three amount
        ' fields to 0.
        Dim SplitPct As Single = CType(dfQuamenixUsersSplitPct(Name, Obj), Single)
        Dim Opp As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)

        If SplitPct = 0 Then Return 0

        ' Split fraction times the opportunity's product total. A fraction of 0.5 on a total of
        ' 10000 gives 5000.
        Return SplitPct * Convert.ToSingle(Opp.ProductTotal)
    End Function

    Private Shared Function dfQuamenixUsersEstClose(ByVal Name As String, ByVal Obj As Object) As Object
        Dim SplitPct As Single = CType(dfQuamenixUsersSplitPct(Name, Obj), Single)
        Dim Opp As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)

        If SplitPct = 0 Then Return 0

        ' Same split applied to the weighted total.
        Return SplitPct * Convert.ToSingle(Opp.WeightedTotal)
    End Function

    Private Shared Function dfQuamenixUsersClosed(ByVal Name As String, ByVal Obj As Object) As Object
        Dim SplitPct As Single = CType(dfQuamenixUsersSplitPct(Name, Obj), Single)
        Dim Opp As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)
        Dim Total As String

        If SplitPct = 0 Then Return 0

        ' The closed amount is read from the User5 field. Non-numeric text gives 0.
        Total = Opp.User5

        If IsNumeric(Total) Then
            Return SplitPct * CType(Total, Single)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Plain wrappers over the framework descriptors, with no exclusions and no derived fields.
    ''' </summary>
    Public Shared Function GetGroupFields() As ArrayList
        Dim FieldList As New ArrayList
        Dim Fields As Act.Framework.ComponentModel.DBFieldDescriptor() = Globals.ACTApp.Groups.GetFieldDescriptors()

        For Each GroupField As Act.Framework.ComponentModel.DBFieldDescriptor In Fields
            FieldList.Add(New ACTField(GroupField, Globals.ComponentTypes.Group))
        Next

        Return FieldList
    End Function

    Public Shared Function GetCompanyFields() As ArrayList
        Dim FieldList As New ArrayList
        Dim Fields As Act.Framework.ComponentModel.DBFieldDescriptor() = Globals.ACTApp.Companies.GetFieldDescriptors()

        For Each CompanyField As Act.Framework.ComponentModel.DBFieldDescriptor In Fields
            FieldList.Add(New ACTField(CompanyField, Globals.ComponentTypes.Company))
        Next

        Return FieldList
    End Function


    ''' <summary>
    ''' Product descriptors come from the opportunity-product manager. The "Quantity" field is
    ''' retyped as Number so it is treated numerically.
    ''' </summary>
    Public Shared Function GetProductFields() As ArrayList
        Dim FieldList As New ArrayList

        Dim DescriptorCol As System.ComponentModel.PropertyDescriptorCollection
        DescriptorCol = New System.ComponentModel.PropertyDescriptorCollection(Globals.ACTApp.Products.OpportunityProductManager.GetCustomEntityFieldDescriptors())

        Dim Field As ACTField
        For Each Descriptor As DBFieldDescriptor In DescriptorCol

            Field = New ACTField(Descriptor, Globals.ComponentTypes.Product)
            If Field.DisplayName = "Quantity" Then Field.SetDataType(WelvoVia.IField.DataTypes.Number)
            FieldList.Add(Field)
        Next

        Return FieldList
    End Function
    ''' <summary>
    ''' Users have no framework descriptors here, so every user field is a delegate over the User
    ''' object.
    ''' </summary>
    Public Shared Function GetUserFields() As ArrayList
        Dim FieldList As New ArrayList
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.User, "UserName", "User Name", AddressOf dfUserName))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.User, "DisplayName", "Display Name", AddressOf dfDisplayName))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.User, "Status", "Status", AddressOf dfStatus))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.User, "Role", "Role", AddressOf dfRole))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.User, "LastLogonDate", "Last Logon Date", AddressOf dfLastLogonDate, True, False, WelvoVia.IField.DataTypes.Date))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.User, "DaysSinceLastLogon", "# Days Since Last Logon", AddressOf dfDaysSinceLastLogon, False, True, WelvoVia.IField.DataTypes.Number))
        Return FieldList
    End Function

    Private Shared Function dfUserName(ByVal Name As String, ByVal Obj As Object) As Object
        Return CType(Obj, Act.Framework.Users.User).UserLogOn
    End Function

    Private Shared Function dfDisplayName(ByVal Name As String, ByVal Obj As Object) As Object
        Return CType(Obj, Act.Framework.Users.User).DisplayName
    End Function

    Private Shared Function dfStatus(ByVal Name As String, ByVal Obj As Object) As Object
        Return CType(Obj, Act.Framework.Users.User).Status.ToString
    End Function

    Private Shared Function dfRole(ByVal Name As String, ByVal Obj As Object) As Object
        Return CType(Obj, Act.Framework.Users.User).Role.Name
    End Function

    ''' <summary>
    ''' An unset logon date compares equal to Nothing, that is DateTime.MinValue, and is shown as
    ''' "Never".
    ''' </summary>
    Private Shared Function dfLastLogonDate(ByVal Name As String, ByVal Obj As Object) As Object
        Dim LastDate As DateTime = CType(Obj, Act.Framework.Users.User).LastLogOnDate
        If LastDate = Nothing Then
            Return "Never"
        Else
            Return LastDate
        End If
    End Function

    Private Shared Function dfDaysSinceLastLogon(ByVal Name As String, ByVal Obj As Object) As Object
        Dim LastDate As DateTime = CType(Obj, Act.Framework.Users.User).LastLogOnDate
        ' -1 marks a user who has never logged on, so the numeric column stays numeric.
        If LastDate = Nothing Then
            Return -1
        Else
            Return Now.Subtract(LastDate).Days
        End If
    End Function

    ''' <summary>
    ''' The seven date and duration fields share dfSyncRemoteInfo and are told apart only by the
    ''' Name argument it receives. The names must match the labels tested there.
    ''' </summary>
    Public Shared Function GetSyncFields() As ArrayList
        Dim FieldList As New ArrayList

        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "RemoteName", "Remote Name", AddressOf dfRemoteName))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "DaysLeft", "# Days Left", AddressOf dfDaysLeftTillExpires, False, True, WelvoVia.IField.DataTypes.Number))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "SyncsCompleted", "# Syncs Completed", AddressOf dfNumSyncsCompleted, False, True, WelvoVia.IField.DataTypes.Number))

        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "Status", "Status", AddressOf dfSyncStatus))

        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "CreateDate", "Create Date", AddressOf dfSyncRemoteInfo, True, False, WelvoVia.IField.DataTypes.DateTime))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "LastSuccessDate", "Last Success Date", AddressOf dfSyncRemoteInfo, True, False, WelvoVia.IField.DataTypes.DateTime))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "LastAttemptDate", "Last Attempt Date", AddressOf dfSyncRemoteInfo, True, False, WelvoVia.IField.DataTypes.DateTime))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "LastCompleteDate", "Last Complete Date", AddressOf dfSyncRemoteInfo, True, False, WelvoVia.IField.DataTypes.DateTime))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "RecvSuccessDate", "Receive Success Date", AddressOf dfSyncRemoteInfo, True, False, WelvoVia.IField.DataTypes.DateTime))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "RecvAttemptDate", "Receive Attempt Date", AddressOf dfSyncRemoteInfo, True, False, WelvoVia.IField.DataTypes.DateTime))
        FieldList.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Sync, "SyncDur", "Last Sync Duration", AddressOf dfSyncRemoteInfo, False, True, WelvoVia.IField.DataTypes.Number))


        Return FieldList
    End Function

    Private Shared Function dfRemoteName(ByVal Name As String, ByVal Obj As Object) As Object
        Return CType(Obj, Synchronization.SyncDB).DBName
    End Function

    Private Shared Function dfLastSuccessDate(ByVal Name As String, ByVal Obj As Object) As Object
        Return CType(Obj, Synchronization.SyncDB).LastSuccessSyncDate
    End Function

    ''' <summary>
    ''' Last success date plus the expiry days minus now, in whole days. With 30 expiry days and a
    ''' last success 10 days and 6 hours ago, the result is 19.
    ''' </summary>
    Private Shared Function dfDaysLeftTillExpires(ByVal Name As String, ByVal Obj As Object) As Object
        Dim SyncDB As Synchronization.SyncDB = CType(Obj, Synchronization.SyncDB)
        Return SyncDB.LastSuccessSyncDate.AddDays(SyncDB.ExpireDays).Subtract(Now).Days
    End Function

    ''' <summary>
    ''' Only Active and Disabled have labels, and every other status shows "Unknown".
    ''' </summary>
    Private Shared Function dfSyncStatus(ByVal Name As String, ByVal Obj As Object) As Object
        Dim SyncDB As Synchronization.SyncDB = CType(Obj, Synchronization.SyncDB)
        If SyncDB.SyncDBStatus = Synchronization.Utils.SyncDBStatus.Active Then
            Return "Active"
        ElseIf SyncDB.SyncDBStatus = Synchronization.Utils.SyncDBStatus.Disabled Then
            Return "Disabled"
        Else
            Return "Unknown"
        End If
    End Function

    ''' <summary>
    ''' Counts completed syncs for this remote database in the last 30 days by parsing the event-log
    ''' text.
    ''' </summary>
    Private Shared Function dfNumSyncsCompleted(ByVal Name As String, ByVal Obj As Object) As Object
        Dim Prefix As String = "Server establishing synchronization with remote database: "
        Dim SyncDB As Synchronization.SyncDB = CType(Obj, Synchronization.SyncDB)
        Dim EventLog As String = ""
        Dim EventLogArr() As String
        Dim Date1 As String

        ' A cached count is returned even after the log text has been refreshed.
        If NumSyncsCache.ContainsKey(SyncDB.DBName) Then Return NumSyncsCache(SyncDB.DBName)

        ' Reloads the log when none is cached or the cached copy is older than ten minutes, and
        ' records the time of the load.
        If SyncEventLog = "" OrElse SyncEventLogSetTime.AddMinutes(10) < Now Then
            EventLog = Globals.ACTApp.SynchronizationManager.EventLog
            ' Collapsing the long separator into single "=" lets a single Split turn the log into
            ' alternating session-header and session-body entries, starting at index 1.
            EventLog = EventLog.Replace("========", "=")
            SyncEventLog = EventLog
            SyncEventLogSetTime = Now
        Else
            EventLog = SyncEventLog
        End If

        EventLogArr = EventLog.Split("=")
        Dim TotalSyncs As Long = 0

        ' Each iteration consumes two entries, the header here and the body after i += 1, because
        ' VB lets the loop variable be changed inside the body. A pair that fails to parse is
        ' skipped by the empty Catch.
        For i As Integer = 1 To EventLogArr.Length - 1
            Try
                Dim Date2 As String
                Dim Date2Obj As DateTime
                Dim Connection As String
                Dim ConnectionStart As Integer

                Date1 = EventLogArr(i)
                Date1 = Date1.Replace(" SYNC SESSION - ", "")
                Date2Obj = DateTime.Parse(Date1)

                i += 1
                Date2 = EventLogArr(i)
                ConnectionStart = Date2.IndexOf(Prefix) + Prefix.Length
                ' The connection name is the text after the fixed prefix up to the next carriage
                ' return.
                Connection = Date2.Substring(ConnectionStart, Date2.IndexOf(ControlChars.Cr, ConnectionStart) - ConnectionStart)
                Dim HadPrefix As Boolean

                ' A session counts only when its connection name matches the database name
                ' case-insensitively and its body contains the completion message.
                If LCase(Connection) = LCase(SyncDB.DBName) AndAlso Date2.IndexOf("Synchronization completion done. ") > -1 Then
                    HadPrefix = True
                Else
                    HadPrefix = False
                End If

                ' Sessions that started more than 30 days before now are excluded.
                If HadPrefix = True AndAlso Date2Obj.AddDays(30) > Now Then
                    TotalSyncs += 1
                End If
            Catch
            End Try
        Next
        ' Add cannot collide here, because the ContainsKey check above returned early for this
        ' name.
        NumSyncsCache.Add(SyncDB.DBName, TotalSyncs)
        Return TotalSyncs
    End Function

    ''' <summary>
    ''' Returns one sync detail, selected by Name, for one remote database. Answers are cached under
    ''' the database name plus the field name.
    ''' </summary>
    Private Shared Function dfSyncRemoteInfo(ByVal Name As String, ByVal Obj As Object) As Object
        Dim SyncDB As Synchronization.SyncDB = CType(Obj, Synchronization.SyncDB)
        Dim CacheKey As String = SyncDB.DBName & Name

        If _SyncRemoteInfoCache.ContainsKey(CacheKey) Then Return _SyncRemoteInfoCache.Item(CacheKey)

        ' The report is loaded only when neither the report nor the direct-query table is present
        ' yet.
        If String.IsNullOrEmpty(SyncPreviewReport) AndAlso SyncInfo.Count = 0 Then GetSyncPreviewReport()

        ' Without the stored procedure, the values come from a direct SQL query on every call, and
        ' this path does not store them in _SyncRemoteInfoCache.
        If SyncPreviewReport = "NoSP" Then
            Dim SyncInfo As Hashtable = GetSyncInfo(SyncDB.DBName)
            If Name = "CreateDate" AndAlso SyncInfo.Contains("CreateDate") Then
                Return SyncInfo.Item("CreateDate")
            ElseIf Name = "LastSuccessDate" AndAlso SyncInfo.Contains("LastSuccessDate") Then
                Return SyncInfo.Item("LastSuccessDate")
            ElseIf Name = "LastAttemptDate" AndAlso SyncInfo.Contains("LastAttemptDate") Then
                Return SyncInfo.Item("LastAttemptDate")
            ElseIf Name = "LastCompleteDate" AndAlso SyncInfo.Contains("LastCompleteDate") Then
                Return SyncInfo.Item("LastCompleteDate")
            ElseIf Name = "SyncDur" AndAlso SyncInfo.Contains("LastAttemptDate") AndAlso SyncInfo.Contains("LastCompleteDate") Then
                Dim ld As DateTime = CType(SyncInfo.Item("LastCompleteDate"), Date)
                If Not ld = Nothing Then
                    Return CType(ld.Subtract(SyncInfo.Item("LastAttemptDate")), TimeSpan).TotalMinutes
                Else
                    Return 0
                End If
            ElseIf Name = "RecvSuccessDate" AndAlso SyncInfo.Contains("ReceiveSuccessDate") Then
                Return SyncInfo.Item("ReceiveSuccessDate")
            ElseIf Name = "RecvAttemptDate" AndAlso SyncInfo.Contains("ReceiveAttemptDate") Then
                Return SyncInfo.Item("ReceiveAttemptDate")
            Else
                ' An unknown name, or an empty table when the query did not return exactly one
                ' row, gives "".
                Return ""
            End If
        Else
            ' Parses the report text instead. Each block starts at a "SYNCDBID:" marker and runs
            ' to the next marker, or to the end for the last block.
            Dim SyncBlocks As String = SyncPreviewReport
            Dim SyncInfo As String()
            Dim CreateDate, LastSuccessDate, LastAttemptDate, LastCompleteDate, ReceiveSuccessDate, ReceiveAttemptDate, SyncDur, SyncBlock, DBName, SyncDBID As String
            Dim LastSuccessDateIndex, LastAttemptDateIndex, LastCompleteDateIndex, ReceiveSuccessDateIndex, ReceiveAttemptDateIndex, SyncDurIndex As Integer

            Dim _i As Integer = 0

            While _i <> -1 AndAlso SyncBlocks.IndexOf("SYNCDBID:", _i) <> -1

                Dim OldI As Integer = _i
                _i = SyncBlocks.IndexOf("SYNCDBID:", _i + 1)

                If _i = -1 Then
                    SyncBlock = SyncBlocks.Substring(OldI)
                Else
                    SyncBlock = SyncBlocks.Substring(OldI, _i - OldI)
                End If

                ' Text before the first marker does not start with "SYNCDBID" and is skipped.
                If SyncBlock.Substring(0, 8) = "SYNCDBID" Then
                    DBName = ""
                    SyncInfo = SyncBlock.Split(ControlChars.Cr)

                    Dim Index As Integer = 0
                    ' Lines are examined until one contains TABLEDOMAIN, with a cap of 10000
                    ' lines.
                    Do Until SyncInfo(Index).Contains("TABLEDOMAIN") OrElse Index > 10000
                        ' Lines are examined while the database line has not been seen yet, or
                        ' once it has matched this database. A DATABASE line naming another
                        ' database ends the block early.
                        If DBName = "" OrElse DBName = SyncDB.DBName Then
                            Dim Line As String = SyncInfo(Index)

                            If Line.Contains("SYNCDBID") Then
                                SyncDBID = Trim(Line.Substring(Line.IndexOf(":") + 1, 5))
                            End If

                            If Line.Contains("  DATABASE:") Then
                                If SyncDB.DBName = Trim(Line.Substring(Line.IndexOf(":") + 1)) Then
                                    DBName = Trim(Line.Substring(Line.IndexOf(":") + 1))
                                Else
                                    Exit Do
                                End If
                            End If


                            If DBName <> "" Then

                                ' Creation date is the text after the first colon. The other dates
                                ' are cut from a fixed offset past their label with a fixed width
                                ' of 20 characters, and the duration takes everything after its
                                ' offset. Each value found is cached and returned immediately.
                                If Name = "CreateDate" AndAlso SyncInfo(Index).Contains("CREATE DATE") = True Then
                                    CreateDate = Trim(Line.Substring(Line.IndexOf(":") + 1))
                                    _SyncRemoteInfoCache.Add(CacheKey, CreateDate)
                                    Return CreateDate
                                ElseIf Name = "LastSuccessDate" AndAlso SyncInfo(Index).Contains("LAST SUCCESS DATE") = True Then
                                    LastSuccessDateIndex = Line.IndexOf("LAST SUCCESS DATE")
                                    LastSuccessDate = Trim(Line.Substring(LastSuccessDateIndex + 19, 20))
                                    _SyncRemoteInfoCache.Add(CacheKey, LastSuccessDate)
                                    Return LastSuccessDate
                                ElseIf Name = "LastAttemptDate" AndAlso SyncInfo(Index).Contains("LAST ATTEMPT DATE") = True Then
                                    LastAttemptDateIndex = Line.IndexOf("LAST ATTEMPT DATE")
                                    LastAttemptDate = Trim(Line.Substring(LastAttemptDateIndex + 19, 20))
                                    _SyncRemoteInfoCache.Add(CacheKey, LastAttemptDate)
                                    Return LastAttemptDate
                                ElseIf Name = "LastCompleteDate" AndAlso SyncInfo(Index).Contains("LAST COMPLETE DATE") = True Then
                                    LastCompleteDateIndex = Line.IndexOf("LAST COMPLETE DATE")
                                    LastCompleteDate = Trim(Line.Substring(LastCompleteDateIndex + 20, 20))
                                    _SyncRemoteInfoCache.Add(CacheKey, LastCompleteDate)
                                    Return LastCompleteDate
                                ElseIf Name = "SyncDur" AndAlso SyncInfo(Index).Contains("SYNC DUR") = True Then
                                    SyncDurIndex = Line.IndexOf("SYNC DUR")
                                    SyncDur = Trim(Line.Substring(SyncDurIndex + 20))
                                    _SyncRemoteInfoCache.Add(CacheKey, SyncDur)
                                    Return SyncDur
                                ElseIf Name = "RecvSuccessDate" AndAlso SyncInfo(Index).Contains("RECV SUCCESS DATE") = True Then
                                    ' A short line makes Substring throw. The empty Catch then
                                    ' returns Nothing without caching, so the parse is repeated on
                                    ' the next call.
                                    Try
                                        ReceiveSuccessDateIndex = Line.IndexOf("RECV SUCCESS DATE")
                                        ReceiveSuccessDate = Trim(Line.Substring(ReceiveSuccessDateIndex + 19, 20))
                                        _SyncRemoteInfoCache.Add(CacheKey, ReceiveSuccessDate)
                                    Catch
                                    End Try
                                    Return ReceiveSuccessDate
                                ElseIf Name = "RecvAttemptDate" AndAlso SyncInfo(Index).Contains("RECV ATTEMPT DATE") = True Then
                                    Try
                                        ReceiveAttemptDateIndex = Line.IndexOf("RECV ATTEMPT DATE")
                                        ReceiveAttemptDate = Trim(Line.Substring(ReceiveAttemptDateIndex + 19, 20))
                                        _SyncRemoteInfoCache.Add(CacheKey, ReceiveAttemptDate)
                                    Catch
                                    End Try
                                    Return ReceiveAttemptDate
                                End If

                            End If

                        End If

                        Index += 1
                    Loop
                End If
            End While

            ' No matching block or label caches "", so later calls for this database and field
            ' skip the parse.
            _SyncRemoteInfoCache.Add(CacheKey, "")
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Runs the sync preview stored procedure at most once per ten minutes and keeps its text in
    ''' SyncPreviewReport.
    ''' </summary>
    Public Shared Function GetSyncPreviewReport() As String
        ' The timestamp is set before the query runs, so a query that fails and rethrows still
        ' delays the next attempt by ten minutes.
        If SyncPreviewReport = "" OrElse SyncPreviewSetTime.AddMinutes(10) < Now Then
            Dim DBCommand1 As SqlClient.SqlCommand

            Logging.WriteToLog("Refreshing Sync Report", Logging.DiagnosticLevel.Informative)
            SyncPreviewSetTime = Now

            Dim ds As New DataSet
            Dim DBDataAdapter1 As SqlClient.SqlDataAdapter

            ' The connection string is rebuilt from ";"-separated positions of the loader's
            ' string. It requires at least eight segments, or the indexing throws.
            Dim ConnStr As String = ACTDB.CommandLoader.ConnectionString & ";Connect Timeout=60"
            Dim ConnStrBits As String() = ConnStr.Split(";")
            Dim DBName As String = ConnStrBits(1)
            Dim Server As String = ConnStrBits(2)
            Dim User As String = ConnStrBits(4)
            Dim Password As String = ConnStrBits(3)
            Dim Version As String = ConnStrBits(6)
            Dim UserName As String = ConnStrBits(7)

            DBCommand1 = New SqlClient.SqlCommand("EXEC PRC_Util_SyncPreviewReport")
            ' Segments 1, 2, 3, 4, 6 and 7 are rejoined in that order, leaving out segments 0 and
            ' 5.
            DBCommand1.Connection = New SqlClient.SqlConnection(String.Format("{0};{1};{2};{3};{4};{5}", DBName, Server, Password, User, Version, UserName))
            DBCommand1.CommandTimeout = 60
            DBDataAdapter1 = New SqlClient.SqlDataAdapter(DBCommand1)
            Try
                DBDataAdapter1.Fill(ds)
            Catch ex As Exception
                ' Only this exact error message is turned into the "NoSP" marker. Every other
                ' failure is rethrown to the caller.
                If ex.Message = "Could not find stored procedure 'PRC_Util_SyncPreviewReport'." Then
                    SyncPreviewReport = "NoSP"
                    Return "NoSP"
                End If
                Throw
            End Try

            ' The first column of every row is joined with CRLF. Splitting on CR later leaves a
            ' leading LF on each line, which the Contains checks tolerate and which sits before
            ' the labels, away from the extracted values.
            SyncPreviewReport = ""
            For Each DR As DataRow In ds.Tables(0).Rows
                SyncPreviewReport &= DR.Item(0) & ControlChars.CrLf
            Next

            Dim SyncInfo As String()
            Dim CreateDate, LastSuccessDate, LastAttemptDate, LastCompleteDate, ReceiveSuccessDate, ReceiveAttemptDate, SyncDur, SyncBlock, DBNm, SyncDBID As String
            Dim LastSuccessDateIndex, LastAttemptDateIndex, LastCompleteDateIndex, ReceiveSuccessDateIndex, ReceiveAttemptDateIndex, SyncDurIndex As Integer

            Dim _i As Integer = 0

            While SyncPreviewReport.IndexOf("SYNCDBID:", _i + 1) <> -1

                Dim OldI As Integer = _i
                _i = SyncPreviewReport.IndexOf("SYNCDBID:", _i + 1)

                SyncBlock = SyncPreviewReport.Substring(OldI, _i - OldI)

                If SyncBlock.Substring(0, 8) = "SYNCDBID" Then
                    SyncInfo = SyncBlock.Split(ControlChars.Cr)

                    Dim Index As Integer = 0
                    Do Until SyncInfo(Index).Contains("TABLEDOMAIN") OrElse Index > 10000

                        Dim Line As String = SyncInfo(Index)

                        If Line.Contains("SYNCDBID") Then
                            SyncDBID = Trim(Line.Substring(Line.IndexOf(":") + 1, 5))
                        End If

                        If Line.Contains("  DATABASE") Then
                            DBNm = Trim(Line.Substring(Line.IndexOf(":") + 1))
                        End If

                        If SyncInfo(Index).Contains("CREATE DATE") Then
                            CreateDate = Trim(Line.Substring(Line.IndexOf(":") + 1))

                        End If
                        If SyncInfo(Index).Contains("LAST SUCCESS DATE") Then
                            LastSuccessDateIndex = Line.IndexOf("LAST SUCCESS DATE")
                            LastSuccessDate = Trim(Line.Substring(LastSuccessDateIndex + 19, 20))

                        End If
                        If SyncInfo(Index).Contains("LAST ATTEMPT DATE") Then
                            LastAttemptDateIndex = Line.IndexOf("LAST ATTEMPT DATE")
                            LastAttemptDate = Trim(Line.Substring(LastAttemptDateIndex + 19, 20))

                        End If
                        If SyncInfo(Index).Contains("LAST COMPLETE DATE") Then
                            LastCompleteDateIndex = Line.IndexOf("LAST COMPLETE DATE")
                            LastCompleteDate = Trim(Line.Substring(LastCompleteDateIndex + 20, 20))

                        End If
                        If SyncInfo(Index).Contains("SYNC DUR") Then
                            SyncDurIndex = Line.IndexOf("SYNC DUR")
                            SyncDur = Trim(Line.Substring(SyncDurIndex + 10))

                        End If
                        If SyncInfo(Index).Contains("RECV SUCCESS DATE") Then
                            Try
                                ReceiveSuccessDateIndex = Line.IndexOf("RECV SUCCESS DATE")
                                ReceiveSuccessDate = Trim(Line.Substring(ReceiveSuccessDateIndex + 19, 20))

                            Catch
                                ReceiveSuccessDate = ""

                            End Try
                        End If
                        If SyncInfo(Index).Contains("RECV ATTEMPT DATE") Then
                            Try
                                ReceiveAttemptDateIndex = Line.IndexOf("RECV ATTEMPT DATE")
                                ReceiveAttemptDate = Trim(Line.Substring(ReceiveAttemptDateIndex + 19, 20))

                            Catch
                                ReceiveAttemptDate = ""

                            End Try
                        End If

                        Index += 1
                    Loop
                End If
            End While
        End If
        ' Returns the cached text, or the text just refreshed.
        Return SyncPreviewReport
    End Function

    ''' <summary>
    ''' Queries the sync metadata tables directly for one remote database, passing the name as a
    ''' parameter, and returns its dates in a hashtable.
    ''' </summary>
    Private Shared Function GetSyncInfo(ByVal DBName As String) As Hashtable
        Dim ds As New DataSet
        Dim DBDataAdapter1 As SqlClient.SqlDataAdapter

        Dim ConnStr As String = ACTDB.CommandLoader.ConnectionString & ";Connect Timeout=60"
        Dim ConnStrBits As String() = ConnStr.Split(";")
        Dim DBServerName As String = ConnStrBits(1)
        Dim DBServer As String = ConnStrBits(2)
        Dim User As String = ConnStrBits(4)
        Dim Password As String = ConnStrBits(3)
        Dim Version As String = ConnStrBits(6)
        Dim UserName As String = ConnStrBits(7)

        Dim DBCommand1 As New SqlClient.SqlCommand("SELECT SDB.SYNCDBID, SDB.CREATEDATE, " & _
                                                        "DBMI.LAST_SUCCESSDATE, DBMI.LAST_ADDSYNCROWID, " & _
                                                        "DBMI.LAST_DELSYNCROWID, DBMI.LAST_UPDSENDDATE, " & _
                                                        "DBMI.LAST_ATTEMPTDATE, DBMI.LAST_COMPLETEDATE, " & _
                                                        "DBMI.RECV_SUCCESSDATE, DBMI.RECV_ATTEMPTDATE, " & _
                                                        "SDB.ISATTACHSYNC, SDB.ISSUPPFILESYNC, DBMI.SYNCDBMAPID, " & _
                                                        "CASE WHEN (DBMI.LAST_COMPLETEDATE IS NOT NULL AND DATEDIFF(MINUTE,ISNULL(DBMI.LAST_ATTEMPTDATE,N''),ISNULL(DBMI.LAST_COMPLETEDATE,N'')) >= 0) THEN CAST(DATEDIFF(MINUTE,ISNULL(DBMI.LAST_ATTEMPTDATE,N''),ISNULL(DBMI.LAST_COMPLETEDATE,N'')) AS NVARCHAR(30))" & _
                                                        " ELSE N'N/A' END" & _
                                                        " FROM dbo.CTL_SYNCDBMAPINFO DBMI" & _
                                                        " INNER JOIN dbo.CTL_SYNCDBMAP DBM ON DBM.SYNCDBMAPID = DBMI.SYNCDBMAPID" & _
                                                        " INNER JOIN dbo.VWX_SYNCDB SDB ON SDB.SYNCDBID = DBM.SUBDBID" & _
                                                        " INNER JOIN dbo.VWX_SYNCDB PDB ON DBM.PUBDBID = PDB.SYNCDBID WHERE sdb.DATABASENAME  = @DBName;")
        ' A Nothing database name is sent as an empty string, which matches no row and so gives an
        ' empty table.
        DBCommand1.Parameters.AddWithValue("@DBName", If(DBName, ""))
        DBCommand1.Connection = New SqlClient.SqlConnection(String.Format("{0};{1};{2};{3};{4};{5}", DBServerName, DBServer, Password, User, Version, UserName))
        DBCommand1.CommandTimeout = 60
        DBDataAdapter1 = New SqlClient.SqlDataAdapter(DBCommand1)
        DBDataAdapter1.Fill(ds)

        Dim Hash As New Hashtable

        ' Only a single matching row fills the table. Zero or several rows leave it empty, and
        ' dfSyncRemoteInfo then returns "".
        If ds.Tables(0).Rows.Count = 1 Then
            Dim Row As DataRow = ds.Tables(0).Rows(0)
            Hash.Add("CreateDate", GetDRValueDate(Row, "CREATEDATE"))
            Hash.Add("LastSuccessDate", GetDRValueDate(Row, "LAST_SUCCESSDATE"))
            Hash.Add("LastAttemptDate", GetDRValueDate(Row, "LAST_ATTEMPTDATE"))
            Hash.Add("LastCompleteDate", GetDRValueDate(Row, "LAST_COMPLETEDATE"))
            Hash.Add("ReceiveSuccessDate", GetDRValueDate(Row, "RECV_SUCCESSDATE"))
            Hash.Add("ReceiveAttemptDate", GetDRValueDate(Row, "RECV_ATTEMPTDATE"))
        End If

        ' Storing the result shared makes SyncInfo.Count non-zero, which stops dfSyncRemoteInfo
        ' from triggering the report load again.
        SyncInfo = Hash
        Return Hash
    End Function

    ''' <summary>
    ''' Converts a column to a DateTime. DBNull gives Nothing, which is DateTime.MinValue. A Date
    ''' value passes through unchanged, and any other value is parsed as text.
    ''' </summary>
    Private Shared Function GetDRValueDate(ByVal dr As DataRow, ByVal Column As String) As DateTime
        Dim Value As Object = dr.Item(Column)
        If IsDBNull(Value) Then Return Nothing
        If Value.GetType Is GetType(Date) Then
            Return Value
        Else
            Dim objDate As Date
            ' A failed TryParse leaves objDate at MinValue, so unparsable text looks the same as a
            ' null.
            Date.TryParse(CStr(Value), objDate)
            Return objDate
        End If
    End Function

    ''' <summary>
    ''' Every descriptor of the sub-entity becomes a CustomSubEntity field labelled with the
    ''' entity's display name. A Nothing manager gives an empty list.
    ''' </summary>
    Public Shared Function GetCustomSubEntityFields(ByVal SubEntityManager As CustomEntities.CustomSubEntityManager(Of CustomEntities.CustomSubEntity)) As ArrayList
        Dim FieldList As New ArrayList

        If Not SubEntityManager Is Nothing Then

            Dim Fields As DBFieldDescriptor() = SubEntityManager.GetCustomEntityFieldDescriptors()

            For Each FD As DBFieldDescriptor In Fields
                Dim NewACTField As New ACTField(FD, Globals.ComponentTypes.CustomSubEntity, SubEntityManager.ManagedEntity.DisplayName)
                FieldList.Add(NewACTField)
            Next

        End If

        Return FieldList
    End Function

    ''' <summary>
    ''' Builds the fields reachable through a relationship and tags each one with that Relationship.
    ''' GetSubComponent later reads the tag to find the child field holding the related Guid, and
    ''' CachedItem mixes it into the cache key.
    ''' </summary>
    Public Shared Function GetCustomSubEntityFields(ByVal Relationship As Relationship, ByVal Entity As ACTEntity) As ArrayList
        Dim FieldList As New ArrayList

        If Not Entity Is Nothing Then

            Dim Fields As List(Of WelvoVia.Designer.Field) = Entity.FieldDescriptors

            For Each FD As WelvoVia.Designer.Field In Fields

                ' An exact type match: wrapped descriptors are unwrapped and always become
                ' CustomSubEntity fields.
                If FD.FieldDescriptor.GetType Is GetType(ACTFieldDescriptor) Then
                    Dim Descriptor As DBFieldDescriptor = DirectCast(FD.FieldDescriptor, ACTFieldDescriptor).FieldDescriptor
                    Dim NewACTField As New ACTField(Descriptor, Globals.ComponentTypes.CustomSubEntity, Entity.DisplayName)
                    NewACTField.Tag = Relationship
                    FieldList.Add(NewACTField)

                Else

                    ' Other DBFieldDescriptor subclasses take their component type from the entity
                    ' type. Entity types outside the five listed produce no field.
                    If FD.FieldDescriptor.GetType.IsSubclassOf(GetType(DBFieldDescriptor)) Then
                        Dim NewACTField As ACTField = Nothing
                        Select Case Entity.EntityType
                            Case WelvoVia.Designer.MetaDataManager.EntityTypes.Activities
                                NewACTField = New ACTField(FD.FieldDescriptor, Globals.ComponentTypes.Activity, Entity.DisplayName)
                            Case WelvoVia.Designer.MetaDataManager.EntityTypes.Contacts
                                NewACTField = New ACTField(FD.FieldDescriptor, Globals.ComponentTypes.Contact, Entity.DisplayName)
                            Case WelvoVia.Designer.MetaDataManager.EntityTypes.Companies
                                NewACTField = New ACTField(FD.FieldDescriptor, Globals.ComponentTypes.Company, Entity.DisplayName)
                            Case WelvoVia.Designer.MetaDataManager.EntityTypes.Groups
                                NewACTField = New ACTField(FD.FieldDescriptor, Globals.ComponentTypes.Group, Entity.DisplayName)
                            Case WelvoVia.Designer.MetaDataManager.EntityTypes.Opportunities
                                NewACTField = New ACTField(FD.FieldDescriptor, Globals.ComponentTypes.Opportunity, Entity.DisplayName)
                        End Select

                        If Not NewACTField Is Nothing Then
                            ' The category is the relationship's child field name, so fields
                            ' reached through different links are grouped separately.
                            NewACTField.DisplayCategory = Relationship.ChildTableFieldName
                            NewACTField.Tag = Relationship
                            FieldList.Add(NewACTField)
                        End If

                    End If

                End If

            Next

        End If

        Return FieldList
    End Function

    ''' <summary>
    ''' Expands "select *" in the query's final SQL into explicit fields and returns one OLEDBField
    ''' for each field that has a schema field, carrying its display name and data type.
    ''' </summary>
    Public Shared Function GetAdvancedQueryColumns(ByVal BaseQuery As Act.WelvoVia.QueryFramework.BaseQuery) As ArrayList
        Dim Columns As New ArrayList

        If Not BaseQuery Is Nothing Then

            Dim Count As Integer = 0

            For Each QField As Act.WelvoVia.QueryFramework.QueryField In Act.WelvoVia.QueryFramework.QueryTools.GetFieldsFromQuery(Globals.QueryEngine, Act.WelvoVia.QueryFramework.QueryTools.ConvertSelectStarFieldsToNormalFields(Globals.QueryEngine, BaseQuery.FinalSQL))

                Try
                    Dim TableAlias As String = QField.QueryTable.TableAlias

                    If Not QField.Field Is Nothing Then

                        ' The column name is the field alias, and the table alias ties the column
                        ' to its source table in the query.
                        Dim OField As New OLEDBField(QField.FieldAlias, TableAlias, String.Format("{0}", QField.Field.DisplayName, TableAlias), QField.Field.ActDataType, QField)
                        Columns.Add(OField)

                    Else

                        Dim OField As New OLEDBField(QField.FieldAlias, TableAlias, String.Format("{0}", QField.FieldAlias, TableAlias), "nvarchar", QField)

                    End If

                Catch ex As Exception
                    ' Any failure stops the whole listing and is rethrown with a prefix, so
                    ' callers get no partial list.
                    Throw New Exception("There was a problem getting a list of fields.  " & ex.Message)

                End Try

                Count += 1

            Next

        End If

        Return Columns
    End Function


    ''' <summary>
    ''' Margin is (price - cost) / price × 100, rounded to 2 places with "%" appended. For example,
    ''' price 200 and cost 150 give "25%". With no matching products, totalPrice is 0 and the
    ''' margin is "".
    ''' </summary>
    Public Shared Function GetIconIdentityMarginFields() As ArrayList

        ' The three fields differ only in which ItemNumber values they include: "Product",
        ' "Service", or both.
        Dim OField As ArrayList = New ArrayList()

        OField.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "ProductMargin", "Product Margin", AddressOf dfProductMargin, False, False, WelvoVia.IField.DataTypes.String))
        OField.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "ServiceMargin", "Service Margin", AddressOf dfServiceMargin, False, False, WelvoVia.IField.DataTypes.String))
        OField.Add(New DynamicACTField(Nothing, Globals.ComponentTypes.Opportunity, "Total Margin", "Total Margin", AddressOf dfTotalMargin, False, False, WelvoVia.IField.DataTypes.String))

        Return OField
    End Function

    Private Shared Function dfProductMargin(ByVal Name As String, ByVal Obj As Object) As Object

        Dim Result As String
        Dim Opp As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)

        Dim totalCostPrice As Decimal
        Dim totalPrice As Decimal

        For Each OppProduct As Opportunities.OpportunityProduct In Opp.GetProducts(Nothing)
            ' ItemNumber must equal "Product" exactly, including case. Other items are ignored.
            If OppProduct.ItemNumber = "Product" Then
                totalPrice += OppProduct.Price
                totalCostPrice += OppProduct.Cost

            End If
        Next

        If totalPrice = 0 Then Return ""
        ' Decimal arithmetic avoids binary rounding before Math.Round. Cost above price gives a
        ' negative result, so price 100 and cost 120 give "-20%".
        Result = Math.Round(((totalPrice - totalCostPrice) / totalPrice) * 100, 2) & "%"
        Return Result

    End Function

    Private Shared Function dfServiceMargin(ByVal Name As String, ByVal Obj As Object) As Object

        Dim Result As String

        Dim Opp As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)

        Dim totalCostPrice As Decimal
        Dim totalPrice As Decimal

        For Each OppProduct As Opportunities.OpportunityProduct In Opp.GetProducts(Nothing)
            If OppProduct.ItemNumber = "Service" Then
                totalPrice += OppProduct.Price
                totalCostPrice += OppProduct.Cost

            End If
        Next

        If totalPrice = 0 Then Return ""
        Result = Math.Round(((totalPrice - totalCostPrice) / totalPrice) * 100, 2) & "%"
        Return Result
    End Function

    Private Shared Function dfTotalMargin(ByVal Name As String, ByVal Obj As Object) As Object

        Dim Result As String

        Dim Opp As Opportunities.Opportunity = CType(Obj, Opportunities.Opportunity)

        Dim totalCostPrice As Decimal
        Dim totalPrice As Decimal

        For Each OppProduct As Opportunities.OpportunityProduct In Opp.GetProducts(Nothing)
            ' Sums both kinds before dividing, so it is not an average of the two margins. A
            ' product at 200 with cost 150 and a service at 100 with cost 40 give (300 - 190) /
            ' 300, which is "36.67%".
            If OppProduct.ItemNumber = "Service" OrElse OppProduct.ItemNumber = "Product" Then
                totalPrice += OppProduct.Price
                totalCostPrice += OppProduct.Cost

            End If
        Next

        If totalPrice = 0 Then Return ""
        Result = Math.Round(((totalPrice - totalCostPrice) / totalPrice) * 100, 2) & "%"
        Return Result
    End Function

    ''' <summary>
    ''' Selects whether GetField matches on a field's display name or on its internal name.
    ''' </summary>
    Public Enum FieldNameType
        DisplayName
        Name
    End Enum
    ''' <summary>
    ''' Rebuilds the entire field list for the type, then returns the first case-insensitive match
    ''' in list order. Framework fields therefore win over dynamic fields with the same label.
    ''' </summary>
    Public Shared Function GetField(ByVal ComponentType As Globals.ComponentTypes, ByVal NameType As FieldNameType, ByVal Name As String) As IField

        Dim Fields As ArrayList = Nothing

        ' CorporateParent and PrimaryCompany use company fields, and ParentGroup uses group
        ' fields. CustomEntity and unlisted types leave Fields as Nothing.
        Select Case ComponentType
            Case Globals.ComponentTypes.Activity
                Fields = GetActivityFields()

            Case Globals.ComponentTypes.CorporateParent
                Fields = GetCompanyFields()

            Case Globals.ComponentTypes.PrimaryCompany
                Fields = GetCompanyFields()

            Case Globals.ComponentTypes.Contact
                Fields = GetContactFields()

            Case Globals.ComponentTypes.Company
                Fields = GetCompanyFields()

            Case Globals.ComponentTypes.ParentGroup
                Fields = GetGroupFields()

            Case Globals.ComponentTypes.Group
                Fields = GetGroupFields()

            Case Globals.ComponentTypes.History
                Fields = GetHistoryFields()

            Case Globals.ComponentTypes.Note
                Fields = GetNoteFields()

            Case Globals.ComponentTypes.Opportunity
                Fields = GetOpportunityFields()

            Case Globals.ComponentTypes.CustomEntity

            Case Globals.ComponentTypes.Product
                Fields = GetProductFields()

            Case Globals.ComponentTypes.User
                Fields = GetUserFields()

            Case Globals.ComponentTypes.Sync
                Fields = GetSyncFields()

        End Select

        If Not Fields Is Nothing Then

            Dim ReturnField As IField
            For Each ReturnField In Fields
                If NameType = FieldNameType.DisplayName AndAlso LCase(ReturnField.DisplayName) = LCase(Name) Then Return ReturnField
                ' Internal names are compared after removing "$" and the "TBL_OPPORTUNITY."
                ' prefix, so a descriptor named "TBL_OPPORTUNITY.NAME" matches a request for
                ' "name".
                If NameType = FieldNameType.Name AndAlso LCase(ReturnField.Name.Replace("$", "").Replace("TBL_OPPORTUNITY.", "")) = LCase(Name) Then Return ReturnField
            Next

        Else
            Logging.WriteToLog("Cannot find field: " & ComponentType.ToString & "." & Name, Logging.DiagnosticLevel.Critical)
            Return Nothing

        End If

        ' Reached when the list was built but had no match. It is logged at the same critical
        ' level as a missing list.
        Logging.WriteToLog("Cannot find field: " & ComponentType.ToString & "." & Name, Logging.DiagnosticLevel.Critical)
        Return Nothing

    End Function

End Class
