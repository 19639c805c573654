Imports WelvoVia.ACTPanels12.ACTComponentController

''' <summary>
''' Base of the record lists read through the ACT! framework (activities, companies, contacts,
''' groups, histories, products, users, sync remotes). The records of the kind are loaded by ID
''' (the IDs come from the reporting views) and kept when they pass the component's filters:
''' DateField between DateFrom and DateTo, record manager among the chosen users, linked to a
''' contact of the chosen group.
''' </summary>
Public MustInherit Class ACTRecordListInfo
    Inherits ACTEntityComponent

    ''' <summary>Every record of this kind in the logged-on database.</summary>
    Protected MustOverride Function LoadRecords() As IEnumerable

    ''' <summary>
    ''' Every list kind built on this base is placed under the same legacy display group, since no
    ''' subclass here overrides it.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return Globals.STR_ComponentLegacyGroup
        End Get
    End Property

    ''' <summary>
    ''' The text is built from Name, so each subclass gets its own wording without overriding it.
    ''' For example, ContactQueryInfo gives "Lists the Contact Selection records of the ACT!
    ''' database."
    ''' </summary>
    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Lists the " & Name & " records of the ACT! database."
        End Get
    End Property

    ''' <summary>Date range, record managers and group of the list.</summary>
    Public Overrides ReadOnly Property PropertiesForm() As Form
        Get
            ' A new form is built on each read of the property, and SetComponent ties it to this
            ' component so that its settings apply to this list. SyncInfo overrides this to return
            ' Nothing.
            Dim frm As New ACTEntityPreferencesForm
            frm.SetComponent(Me)
            Return frm
        End Get
    End Property

    ''' <summary>Reads one ID column of a reporting view.</summary>
    Protected Shared Function GetIDs(ByVal SQL As String) As Guid()
        ' Only the first column of each row is read. DBNull rows are skipped, and every other
        ' value goes through New Guid on its text. A value that is not in a GUID format throws,
        ' and the exception passes to the caller.
        Dim ids As New List(Of Guid)
        ' With no query engine, an empty array comes back. Each LoadRecords then returns an empty
        ' list instead of calling the ACT! framework.
        If Globals.QueryEngine Is Nothing Then Return ids.ToArray
        For Each row As DataRow In Globals.QueryEngine.ExecuteSQL(SQL).Rows
            If Not IsDBNull(row(0)) Then ids.Add(New Guid(row(0).ToString))
        Next
        Return ids.ToArray
    End Function

    Public Overrides Property Components() As ICollection
        Get
            ' A collection already held by the base is returned as it stands. The list built below
            ' is returned but not stored, so every read without an assigned collection reloads
            ' from the database. Setting the base value to Nothing brings back the reload.
            If MyBase.Components IsNot Nothing Then Return MyBase.Components
            Dim result As New ArrayList
            ' The begin and complete events bracket the load. The complete event still fires after
            ' an error, because the catch below does not rethrow.
            onRetrieveDataBegin(Me, EventArgs.Empty)
            Try
                Dim groupContacts As HashSet(Of Guid) = Nothing
                ' The member IDs of the chosen group are read once per load. PassesFilters then
                ' does one hash lookup per record instead of asking the group again.
                Dim grp As Act.Framework.Groups.Group = Group
                If grp IsNot Nothing Then
                    groupContacts = New HashSet(Of Guid)
                    For Each c As Act.Framework.Contacts.Contact In grp.GetContacts(Nothing)
                        groupContacts.Add(c.ID)
                    Next
                End If
                ' Each subclass supplies the raw records, and PassesFilters, which a subclass may
                ' override, decides which of them are kept.
                For Each record As Object In LoadRecords()
                    If PassesFilters(record, groupContacts) Then result.Add(record)
                Next
            Catch ex As Exception
                ' Records added before the failure stay in result, so the caller can get a partial
                ' list rather than an empty one.
                ErrorController.HandleError(ex, "There was an error retrieving the " & Name & " records", False)
            End Try
            onRetrieveDataComplete(Me, EventArgs.Empty)
            Return result
        End Get
        Set(ByVal value As ICollection)
            MyBase.Components = value
        End Set
    End Property

    Protected Overridable Function PassesFilters(ByVal Record As Object, ByVal GroupContacts As HashSet(Of Guid)) As Boolean
        ' The date filter applies only when at least one bound has text. Both bounds are
        ' inclusive: a value equal to DateFrom or DateTo is kept.
        If DateField IsNot Nothing AndAlso (DateFromText <> "" OrElse DateToText <> "") Then
            Dim v As Object = DateField.Value(Record)
            ' A record whose date field gives no date, such as Nothing for an empty date, is
            ' dropped whenever the date filter is active.
            If Not IsDate(v) Then Return False
            If CDate(v) < DateFrom OrElse CDate(v) > DateTo Then Return False
        End If
        If HasUserFilter AndAlso fdRecordManager IsNot Nothing Then
            ' The record manager value is turned into a string and must equal one of UserNames
            ' exactly. Array.IndexOf uses ordinary string equality, so case matters.
            If Array.IndexOf(UserNames, CStr(fdRecordManager.Value(Record))) < 0 Then Return False
        End If
        If GroupContacts IsNot Nothing Then
            ' The record is resolved to its contact. When that yields anything other than a
            ' Contact, the record is excluded while a group is chosen.
            Dim contact As Object = GetSubComponent(Nothing, Record, Globals.ComponentTypes.Contact, "", Nothing)
            If TypeOf contact Is Act.Framework.Contacts.Contact Then Return GroupContacts.Contains(CType(contact, Act.Framework.Contacts.Contact).ID)
            Return False
        End If
        Return True
    End Function

    ''' <summary>A list column of the field with that display name, or Nothing when there is no such field.</summary>
    Protected Shared Sub AddColumn(ByVal List As ArrayList, ByVal Table As Globals.ComponentTypes, ByVal DisplayName As String)
        ' A field that cannot be found by display name is skipped silently, so a default column
        ' list can end up shorter than the names it asks for.
        Dim f As IField = GetField(Table, FieldNameType.DisplayName, DisplayName)
        If f IsNot Nothing Then List.Add(New ListColumn(f, Globals.DefaultColumnWidth))
    End Sub

    ''' <summary>
    ''' Same lookup as AddColumn, but it adds the bare field. The graph field lists use this instead
    ''' of list columns.
    ''' </summary>
    Protected Shared Sub AddField(ByVal List As ArrayList, ByVal Table As Globals.ComponentTypes, ByVal DisplayName As String)
        Dim f As IField = GetField(Table, FieldNameType.DisplayName, DisplayName)
        If f IsNot Nothing Then List.Add(f)
    End Sub

    ''' <summary>
    ''' The base does nothing on double-click. Subclasses for activities, companies and groups
    ''' override this to open their record in ACT!.
    ''' </summary>
    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
    End Sub

    ''' <summary>Opens the contacts of the selected rows in ACT!.</summary>
    Protected Sub GoToContacts(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        ' The ids list keeps each contact ID once, even when several selected rows lead to the
        ' same contact.
        Dim ids As New List(Of Guid)
        For Each itm As ListViewItem In e.SelectedObjects
            If itm.Tag Is Nothing Then Continue For
            ' A group goes to its members, a company to the contacts working for it.
            Dim contacts As IEnumerable = {GetSubComponent(Nothing, itm.Tag, Globals.ComponentTypes.Contact, "", Nothing)}
            If TypeOf itm.Tag Is Act.Framework.Groups.Group Then contacts = CType(itm.Tag, Act.Framework.Groups.Group).GetContacts(Nothing)
            ' For a company, every contact ID is read from the view and every contact is loaded,
            ' then the result is filtered on CompanyID. The cost therefore grows with the whole
            ' contact table for each selected company.
            If TypeOf itm.Tag Is Act.Framework.Companies.Company Then contacts = Globals.ACTApp.Contacts.GetContactsByID(Nothing, GetIDs("SELECT CONTACTID FROM CONTACT")).Where(Function(c) c.CompanyID = CType(itm.Tag, Act.Framework.Companies.Company).ID)
            For Each contact As Object In contacts
                If TypeOf contact Is Act.Framework.Contacts.Contact AndAlso Not ids.Contains(CType(contact, Act.Framework.Contacts.Contact).ID) Then ids.Add(CType(contact, Act.Framework.Contacts.Contact).ID)
            Next
        Next
        ' Nothing happens when no contact was found or when the code is not running inside the
        ' ACT! user interface.
        If ids.Count = 0 OrElse Globals.ACTUI Is Nothing Then Exit Sub
        Dim list As Act.Framework.Contacts.ContactList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, ids.ToArray)
        ' The chosen contacts become ACT!'s current contact list before a view is shown, so the
        ' view opens on exactly these contacts.
        Globals.ACTUI.ApplicationState.SetCurrentContactList(list, Globals.ACTApp.Lookups.LookupContacts(list))
        ' For example, one contact opens the detail view, while two or more open the list view.
        If ids.Count > 1 Then Globals.ACTUI.UIContactManager.ShowListView() Else Globals.ACTUI.UIContactManager.ShowDetailView()
    End Sub

    ''' <summary>Opens the bulk field editor on the selected records (activities and histories).</summary>
    Protected Sub UpdateSelectedFields(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        ' Only rows that carry a record in their Tag are passed to the editor. With no such row,
        ' the dialog is not shown.
        Dim records As New ArrayList
        For Each itm As ListViewItem In e.SelectedObjects
            If itm.Tag IsNot Nothing Then records.Add(itm.Tag)
        Next
        If records.Count = 0 Then Exit Sub
        ' The editor is shown modally, so the code below runs only after the user has closed it.
        Using uf As New UpdateFields
            uf.Objects = records
            uf.ShowDialog()
        End Using
        ' Clearing the base collection makes the next read of Components load the records again,
        ' so the edits made in the dialog appear in the list.
        MyBase.Components = Nothing
    End Sub

    Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As ICollection) As List(Of RightClickAction)
        Get
            Dim list As New List(Of RightClickAction)
            ' Update Fields is offered only on activity and history lists. Go To Contact is
            ' offered only when the ACT! user interface is present.
            If ComponentType = Globals.ComponentTypes.Activity OrElse ComponentType = Globals.ComponentTypes.History Then list.Add(New RightClickAction("Update Fields", AddressOf UpdateSelectedFields))
            If Globals.ACTUI IsNot Nothing Then list.Add(New RightClickAction("Go To Contact", AddressOf GoToContacts))
            Return list
        End Get
    End Property
End Class

''' <summary>
''' Activities, each shown with the fields of its contact and company.
''' </summary>
Public Class ActivityInfo
    Inherits ACTRecordListInfo
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Activity"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.Activity
        End Get
    End Property
    Protected Overrides Function LoadRecords() As IEnumerable
        ' When the view gives no IDs, an empty list is returned without calling the activities
        ' manager.
        Dim ids As Guid() = GetIDs("SELECT ACTIVITYID FROM ACTIVITY")
        If ids.Length = 0 Then Return New ArrayList
        Return Globals.ACTApp.Activities.GetActivityInstancesByActivityId(ids)
    End Function
    Public Overrides ReadOnly Property fdRecordManager() As IField
        Get
            ' The user filter for activities is matched against the ScheduledFor field, found by
            ' its internal name and not its display name.
            Return GetField(Globals.ComponentTypes.Activity, FieldNameType.Name, "ScheduledFor")
        End Get
    End Property
    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            ' While _DateField is Nothing, the date filter falls back to the OccurDate field. A
            ' date field that has been set takes its place.
            If _DateField Is Nothing Then Return GetField(Globals.ComponentTypes.Activity, FieldNameType.Name, "OccurDate")
            Return _DateField
        End Get
    End Property
    ''' <summary>
    ''' The order sets the order of the field lists. Deserialize also walks this list and returns
    ''' the first field that matches, so an earlier group of fields wins a name clash.
    ''' </summary>
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Dim list As New ArrayList
            list.AddRange(GetActivityFields())
            list.AddRange(GetContactFields())
            list.AddRange(GetCompanyFields())
            Return list
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            AddColumn(list, Globals.ComponentTypes.Activity, "Date")
            AddColumn(list, Globals.ComponentTypes.Activity, "Scheduled Contacts")
            AddColumn(list, Globals.ComponentTypes.Activity, "Regarding")
            Return list
        End Get
    End Property
    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
        ' The double-clicked item is opened in ACT!'s activity editor, but only for an Activity
        ' and only inside the ACT! user interface.
        If Globals.ACTUI IsNot Nothing AndAlso TypeOf Component Is Act.Framework.Activities.Activity Then Globals.ACTUI.UIActivityManager.EditActivity(Component, False)
    End Sub
End Class

''' <summary>
''' Histories, each shown with the fields of its contact, company and group.
''' </summary>
Public Class HistoryInfo
    Inherits ACTRecordListInfo
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "History"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.History
        End Get
    End Property
    ''' <summary>Histories are loaded through ACT!'s history data manager, as the history query does.</summary>
    Protected Overrides Function LoadRecords() As IEnumerable
        Dim ids As Guid() = GetIDs("SELECT HISTORYID FROM HISTORY")
        ' An empty ID list returns an empty list, so GetHistory is only called with at least one
        ' ID.
        If ids.Length = 0 Then Return New ArrayList
        Return HistoryAdvancedQuery.GetHistory(ids)
    End Function
    Public Overrides ReadOnly Property fdRecordManager() As IField
        Get
            ' Histories, companies, contacts, groups and products all find their record manager by
            ' the display name "Record Manager".
            Return GetField(Globals.ComponentTypes.History, FieldNameType.DisplayName, "Record Manager")
        End Get
    End Property
    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            ' While _DateField is Nothing, the date filter uses the history's "Date" field.
            If _DateField Is Nothing Then Return GetField(Globals.ComponentTypes.History, FieldNameType.DisplayName, "Date")
            Return _DateField
        End Get
    End Property
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Dim list As New ArrayList
            list.AddRange(GetHistoryFields())
            list.AddRange(GetContactFields())
            list.AddRange(GetCompanyFields())
            list.AddRange(GetGroupFields())
            Return list
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            AddColumn(list, Globals.ComponentTypes.History, "Date")
            AddColumn(list, Globals.ComponentTypes.History, "Regarding")
            AddColumn(list, Globals.ComponentTypes.History, "Record Manager")
            Return list
        End Get
    End Property
    ''' <summary>
    ''' Graphs of histories are grouped by record manager by default, using the same field as the
    ''' user filter.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultGraphCategoryField() As IField
        Get
            Return fdRecordManager
        End Get
    End Property
End Class

''' <summary>
''' Companies, matched to a group through the companies of that group's contacts.
''' </summary>
Public Class CompanyInfo
    Inherits ACTRecordListInfo
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Company"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.Company
        End Get
    End Property
    Protected Overrides Function LoadRecords() As IEnumerable
        Dim ids As Guid() = GetIDs("SELECT COMPANYID FROM COMPANY")
        If ids.Length = 0 Then Return New ArrayList
        ' Loads the companies for all IDs read from the COMPANY view.
        Return Globals.ACTApp.Companies.GetCompaniesByID(Nothing, ids)
    End Function
    Public Overrides ReadOnly Property fdRecordManager() As IField
        Get
            Return GetField(Globals.ComponentTypes.Company, FieldNameType.DisplayName, "Record Manager")
        End Get
    End Property
    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            If _DateField Is Nothing Then Return GetField(Globals.ComponentTypes.Company, FieldNameType.DisplayName, "Create Date")
            Return _DateField
        End Get
    End Property
    ''' <summary>A company belongs to a group when one of the group's contacts works for it.</summary>
    Protected Overrides Function PassesFilters(ByVal Record As Object, ByVal GroupContacts As HashSet(Of Guid)) As Boolean
        ' The base is passed Nothing so that its contact-based group check is skipped. The group
        ' is tested by company below.
        If Not MyBase.PassesFilters(Record, Nothing) Then Return False
        ' With no group chosen, the date and user filters decide alone.
        If GroupContacts Is Nothing Then Return True
        Dim ids As New List(Of Guid)(GroupContacts)
        ' The group's contacts are loaded again for each company record, so a list costs roughly
        ' the number of companies times the group size. For example, 200 companies with a
        ' 50-contact group means 200 loads of 50 contacts.
        For Each c As Act.Framework.Contacts.Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, ids.ToArray)
            If c.CompanyID = CType(Record, Act.Framework.Companies.Company).ID Then Return True
        Next
        Return False
    End Function
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Return GetCompanyFields()
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            AddColumn(list, Globals.ComponentTypes.Company, "Company")
            AddColumn(list, Globals.ComponentTypes.Company, "Phone")
            AddColumn(list, Globals.ComponentTypes.Company, "Record Manager")
            Return list
        End Get
    End Property
    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
        If Globals.ACTUI IsNot Nothing AndAlso TypeOf Component Is Act.Framework.Companies.Company Then Globals.ACTUI.UICompanyManager.ShowCompany(Component)
    End Sub
End Class

''' <summary>Companies chosen by a query (the company selection).</summary>
Public Class CompanyQueryInfo
    Inherits CompanyInfo
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Company Selection"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.CompanySelection
        End Get
    End Property
End Class

''' <summary>
''' Contacts with their company fields. Deserialize builds this type for both the Contact and the
''' ContactSelection types.
''' </summary>
Public Class ContactQueryInfo
    Inherits ACTRecordListInfo
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Contact Selection"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.ContactSelection
        End Get
    End Property
    Protected Overrides Function LoadRecords() As IEnumerable
        Dim ids As Guid() = GetIDs("SELECT CONTACTID FROM CONTACT")
        If ids.Length = 0 Then Return New ArrayList
        ' Loads every contact whose ID the CONTACT view returned.
        Return Globals.ACTApp.Contacts.GetContactsByID(Nothing, ids)
    End Function
    Public Overrides ReadOnly Property fdRecordManager() As IField
        Get
            Return GetField(Globals.ComponentTypes.Contact, FieldNameType.DisplayName, "Record Manager")
        End Get
    End Property
    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            If _DateField Is Nothing Then Return GetField(Globals.ComponentTypes.Contact, FieldNameType.DisplayName, "Create Date")
            Return _DateField
        End Get
    End Property
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Dim list As New ArrayList
            list.AddRange(GetContactFields())
            list.AddRange(GetCompanyFields())
            Return list
        End Get
    End Property
    ''' <summary>
    ''' A short set of contact fields offered for graphs, each found by display name. Names that are
    ''' not found are left out.
    ''' </summary>
    Public Overrides ReadOnly Property GraphShortFieldList() As ICollection
        Get
            Dim list As New ArrayList
            AddField(list, Globals.ComponentTypes.Contact, "Company")
            AddField(list, Globals.ComponentTypes.Contact, "City")
            AddField(list, Globals.ComponentTypes.Contact, "State")
            AddField(list, Globals.ComponentTypes.Contact, "ID/Status")
            AddField(list, Globals.ComponentTypes.Contact, "Referred By")
            AddField(list, Globals.ComponentTypes.Contact, "Record Manager")
            Return list
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            AddColumn(list, Globals.ComponentTypes.Contact, "Contact")
            AddColumn(list, Globals.ComponentTypes.Contact, "Company")
            AddColumn(list, Globals.ComponentTypes.Contact, "Phone")
            Return list
        End Get
    End Property
End Class

''' <summary>
''' Groups of the database. Deserialize builds this type for both the Group and the GroupSelection
''' types.
''' </summary>
Public Class GroupQueryInfo
    Inherits ACTRecordListInfo
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Group Selection"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.GroupSelection
        End Get
    End Property
    ''' <summary>
    ''' The group button is hidden, because a group list is never filtered by group membership (see
    ''' PassesFilters below).
    ''' </summary>
    Public Overrides ReadOnly Property ShowSelectGroupButton() As Boolean
        Get
            Return False
        End Get
    End Property
    Protected Overrides Function LoadRecords() As IEnumerable
        ' GROUP is quoted because it is a reserved word in SQL. Without the quotes the statement
        ' would not parse.
        Dim ids As Guid() = GetIDs("SELECT GROUPID FROM ""GROUP""")
        If ids.Length = 0 Then Return New ArrayList
        Return Globals.ACTApp.Groups.GetGroupsByID(Nothing, ids)
    End Function
    Public Overrides ReadOnly Property fdRecordManager() As IField
        Get
            Return GetField(Globals.ComponentTypes.Group, FieldNameType.DisplayName, "Record Manager")
        End Get
    End Property
    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            If _DateField Is Nothing Then Return GetField(Globals.ComponentTypes.Group, FieldNameType.DisplayName, "Create Date")
            Return _DateField
        End Get
    End Property
    Protected Overrides Function PassesFilters(ByVal Record As Object, ByVal GroupContacts As HashSet(Of Guid)) As Boolean
        ' Passing Nothing keeps only the date and user filters. A group record is never tested for
        ' membership, even when a group is set.
        Return MyBase.PassesFilters(Record, Nothing)
    End Function
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Return GetGroupFields()
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            AddColumn(list, Globals.ComponentTypes.Group, "Group Name")
            AddColumn(list, Globals.ComponentTypes.Group, "Record Manager")
            Return list
        End Get
    End Property
    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
        If Globals.ACTUI IsNot Nothing AndAlso TypeOf Component Is Act.Framework.Groups.Group Then Globals.ACTUI.UIGroupManager.ShowGroup(Component)
    End Sub
End Class

''' <summary>The products (and services) of the opportunities.</summary>
Public Class ProductInfo
    Inherits ACTRecordListInfo
    ''' <summary>
    ''' Products are not read on their own. They are gathered from every opportunity found in the
    ''' OPPORTUNITY view.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Product"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.Product
        End Get
    End Property
    Protected Overrides Function LoadRecords() As IEnumerable
        Dim list As New ArrayList
        ' One list entry is added for each product that GetProducts returns for each opportunity.
        ' The list therefore grows with the number of opportunity product lines, not with a
        ' product catalogue.
        Dim ids As Guid() = GetIDs("SELECT OPPORTUNITYID FROM OPPORTUNITY")
        If ids.Length = 0 Then Return list
        For Each opp As Act.Framework.Opportunities.Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, ids)
            For Each p As Object In opp.GetProducts(Nothing)
                list.Add(p)
            Next
        Next
        Return list
    End Function
    Public Overrides ReadOnly Property fdRecordManager() As IField
        Get
            Return GetField(Globals.ComponentTypes.Product, FieldNameType.DisplayName, "Record Manager")
        End Get
    End Property
    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            If _DateField Is Nothing Then Return GetField(Globals.ComponentTypes.Product, FieldNameType.DisplayName, "Create Date")
            Return _DateField
        End Get
    End Property
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Dim list As New ArrayList
            list.AddRange(GetProductFields())
            list.AddRange(GetOpportunityFields())
            list.AddRange(GetContactFields())
            list.AddRange(GetCompanyFields())
            Return list
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            AddColumn(list, Globals.ComponentTypes.Product, "Name")
            AddColumn(list, Globals.ComponentTypes.Product, "Quantity")
            AddColumn(list, Globals.ComponentTypes.Product, "Price")
            Return list
        End Get
    End Property
End Class

''' <summary>The ACT! users of the database.</summary>
Public Class UserInfo
    Inherits ACTRecordListInfo
    ''' <summary>
    ''' Users of the database, with every user field shown as a column by default.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "User"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.User
        End Get
    End Property
    ''' <summary>
    ''' Returns False for users, which have no date filter.
    ''' </summary>
    Public Overrides ReadOnly Property UsesDateFields() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property ShowSelectGroupButton() As Boolean
        Get
            Return False
        End Get
    End Property
    Protected Overrides Function LoadRecords() As IEnumerable
        ' The users come from Globals.ACTUsers, not from a reporting view, so GetIDs is not used.
        Return Globals.ACTUsers
    End Function
    Protected Overrides Function PassesFilters(ByVal Record As Object, ByVal GroupContacts As HashSet(Of Guid)) As Boolean
        ' The base filters are bypassed: there is no date or group test. A user is kept when no
        ' user filter is set, or when its display name is one of the chosen names.
        Return Not HasUserFilter OrElse Array.IndexOf(UserNames, CType(Record, Act.Framework.Users.User).DisplayName) >= 0
    End Function
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Return GetUserFields()
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            ' Every user field becomes a default column, in the order GetUserFields returns them.
            For Each f As IField In GetUserFields()
                list.Add(New ListColumn(f, Globals.DefaultColumnWidth))
            Next
            Return list
        End Get
    End Property
End Class

''' <summary>
''' The remote databases synchronising with this one. Their figures come from the sync event log
''' and from the SQL Server sync tables (System.Data.SqlClient), which only exist on a real ACT!
''' server.
''' </summary>
Public Class SyncInfo
    Inherits ACTRecordListInfo
    ''' <summary>
    ''' Remote sync databases, read from the synchronization manager.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Sync Remotes"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.Sync
        End Get
    End Property
    Public Overrides ReadOnly Property UsesDateFields() As Boolean
        Get
            Return False
        End Get
    End Property
    Protected Overrides Function LoadRecords() As IEnumerable
        Return Globals.ACTApp.SynchronizationManager.GetSyncDBs()
    End Function
    ''' <summary>
    ''' No preferences form is offered, so the date, user and group settings cannot be chosen for
    ''' this list.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesForm() As Form
        Get
            Return Nothing
        End Get
    End Property
    Protected Overrides Function PassesFilters(ByVal Record As Object, ByVal GroupContacts As HashSet(Of Guid)) As Boolean
        ' Every sync database is kept. The list has no filters.
        Return True
    End Function
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Return GetSyncFields()
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As ICollection
        Get
            Dim list As New ArrayList
            ' Every sync field becomes a default column.
            For Each f As IField In GetSyncFields()
                list.Add(New ListColumn(f, Globals.DefaultColumnWidth))
            Next
            Return list
        End Get
    End Property
End Class

''' <summary>The contact shown by the Contact Details display style: the current ACT! contact.</summary>
Public Class ContactDetailsInfo
    Inherits BaseACTComponent
    ''' <summary>
    ''' Holds the current ACT! contact as a one-item list.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Contact Details"
        End Get
    End Property
    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Shows the ACT! detail view of the contact selected in another panel."
        End Get
    End Property
    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Contact"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.ContactDetails
        End Get
    End Property
    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get
            ' Beyond the base rule, this component is allowed only inside the ACT! user interface,
            ' since its data comes from that interface's current contact.
            Return MyBase.IsAllowed AndAlso Globals.ACTUI IsNot Nothing
        End Get
    End Property
    Public Overrides ReadOnly Property Fields() As ICollection
        Get
            Return GetContactFields()
        End Get
    End Property
    Public Overrides Property Components() As ICollection
        Get
            ' An assigned collection wins. Otherwise the list is rebuilt on each read, so it
            ' follows the contact currently selected in ACT!.
            If MyBase.Components IsNot Nothing Then Return MyBase.Components
            Dim list As New ArrayList
            ' The list holds at most one contact and is empty when ACT! has no current contact.
            If Globals.ACTUI IsNot Nothing AndAlso Globals.ACTUI.ApplicationState.CurrentContact IsNot Nothing Then list.Add(Globals.ACTUI.ApplicationState.CurrentContact)
            Return list
        End Get
        Set(ByVal value As ICollection)
            MyBase.Components = value
        End Set
    End Property
End Class

''' <summary>One saved filter condition of a custom sub-entity list: field, operator and value.</summary>
Public Class Criteria
    ''' <summary>
    ''' The field is stored by its name as a string, not as a field object.
    ''' </summary>
    Public Property FieldName As String
    ''' <summary>
    ''' Operator is a Visual Basic keyword, so the name must be bracketed.
    ''' </summary>
    Public Property [Operator] As String
    ''' <summary>
    ''' The value is kept as text whatever the field's data type.
    ''' </summary>
    Public Property Value As String
End Class
