' Supplies the history entry for the advanced query component: the display name, base table,
' default list and graph fields, and the base SQL queries the query framework offers. Each base
' query pairs an inner SQL that selects HISTORYID values with a return SQL whose IN (...) clause
' takes that ID list. Every SELECT list puts the history ID first, so the result rows that reach
' the double-click and right-click handlers carry it in column 0. Those handlers load History
' entities through a history manager built by reflection from non-public framework members. They
' then open the history dialog, delete the histories, or switch the application to the linked
' contacts, companies, groups or opportunities.
Imports System.Reflection
Imports Act.Framework
Imports Act.Shared.Collections
Imports Act.Framework.MutableEntities
Imports Act.Data
Imports Act.WelvoVia.QueryFramework
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Security
Imports Act.Framework.Contacts
Imports Act.WelvoVia.AdvancedQuery
Imports Act.Framework.Companies
Imports Act.Framework.Opportunities
Imports Act.Framework.Groups

Public Class HistoryAdvancedQuery
  Inherits AdvancedQueryInfo

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "History Query"
    End Get
  End Property

  Public Overrides ReadOnly Property Description() As String
    Get
      Return "Returns a list of histories using advanced querying.  Get special lists of histories."
    End Get
  End Property

  Public Overrides ReadOnly Property DisplayGroup() As String
    Get
      Return "Notes/History"
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
    Get
      Return Globals.ComponentTypes.HistoryAdvancedQuery
    End Get
  End Property

  ''' <summary>
  ''' "HISTORY" fills the {0} slot of the SQL templates in LoadQueries and names the table for every
  ''' GetField lookup below, so the SQL and the field lists must agree with it.
  ''' </summary>
  Public Overrides ReadOnly Property BaseTable() As String
    Get
      Return "HISTORY"
    End Get
  End Property

  Protected Overrides ReadOnly Property BaseTableDisplayName() As String
    Get
      Return "Histories"
    End Get
  End Property

  Public Overrides ReadOnly Property IsAllowed() As Boolean
    Get
      If Globals.IsWelvoViaEdition Then
        Return True
      Else
        Return True
      End If
    End Get
  End Property

  Protected Sub LoadQueries()
    ' Clearing first makes each call rebuild the list from scratch, so opening the properties form
    ' again does not add duplicate entries.
    Globals.QueryEngine.BaseQueries.Clear()
    ' Template for linked-entity results, where {0} is the base table and {1} is the linked
    ' entity; the ON clause for the link table names HISTORY.HISTORYID directly. For CONTACT it
    ' joins HISTORY to "CONTACT_HISTORY" and "CONTACT" and ends in WHERE "HISTORY".HISTORYID IN (,
    ' so each result row holds history columns followed by contact columns.
    Dim sReturn As String = "SELECT ""{0}"".{0}ID, ""{0}"".*, ""{1}"".* FROM ""{0}"" LEFT OUTER JOIN ""{1}_HISTORY"" ON HISTORY.HISTORYID = ""{1}_HISTORY"".HISTORYID INNER JOIN ""{1}"" ON ""{1}"".""{1}ID"" = ""{1}_HISTORY"".""{1}ID"" WHERE ""{0}"".{0}ID IN ("
    Dim sQuery As String = "SELECT HISTORY.HISTORYID FROM HISTORY"

    ' The " {0})" is appended after String.Format has run, so a literal {0} survives as the slot
    ' inside IN (...) where the selected history IDs go.
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery() With {.Name = "Histories", .Description = "", .ReturnEntity = BaseTable,
                                                              .ReturnSQL = String.Format("SELECT ""{0}"".{0}ID, ""{0}"".* FROM ""{0}"" WHERE ""{0}"".{0}ID IN (", BaseTable) & " {0})", .QuerySQL = sQuery})

    ' The entity table is quoted as "{0}" because GROUP is an SQL reserved word and could not be
    ' used as a bare table name. The link table {0}_HISTORY (for example GROUP_HISTORY) needs no
    ' quotes.
    sQuery = "SELECT HISTORY.HISTORYID FROM ""{0}"" INNER JOIN {0}_HISTORY ON ""{0}"".{0}ID = {0}_HISTORY.{0}ID INNER JOIN HISTORY ON {0}_HISTORY.HISTORYID = HISTORY.HISTORYID"
    ' Each linked query selects histories that have at least one link row to the entity. A history
    ' linked to two contacts appears once per link in the inner query.
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery() With {.Name = "Histories Linked To Contacts", .Description = "", .ReturnEntity = BaseTable,
                                                              .ReturnSQL = String.Format(sReturn, BaseTable, "CONTACT") & " {0})", .QuerySQL = String.Format(sQuery, "CONTACT")})
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery() With {.Name = "Histories Linked To Companies", .Description = "", .ReturnEntity = BaseTable,
                                                              .ReturnSQL = String.Format(sReturn, BaseTable, "COMPANY") & " {0})", .QuerySQL = String.Format(sQuery, "COMPANY")})
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery() With {.Name = "Histories Linked To Groups", .Description = "", .ReturnEntity = BaseTable,
                                                              .ReturnSQL = String.Format(sReturn, BaseTable, "GROUP") & " {0})", .QuerySQL = String.Format(sQuery, "GROUP")})
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery() With {.Name = "Histories Linked To Opportunities", .Description = "", .ReturnEntity = BaseTable,
                                                              .ReturnSQL = String.Format(sReturn, BaseTable, "OPPORTUNITY") & " {0})", .QuerySQL = String.Format(sQuery, "OPPORTUNITY")})

    ' This query is offered only in that edition or when the "evrivan" custom option is set.
    If Globals.IsWelvoViaEdition OrElse Globals.CheckCustomOption("evrivan") Then
      ' A history is reached only through a company that has at least one opportunity, because
      ' every join here is INNER. A history on a company with three opportunities yields three
      ' rows, one per opportunity, with the HISTORYID column still first.
      sQuery = "SELECT HISTORY.HISTORYID, HISTORY.*, COMPANY.*, OPPORTUNITY.* FROM COMPANY INNER JOIN COMPANY_HISTORY ON COMPANY.COMPANYID = COMPANY_HISTORY.COMPANYID INNER JOIN HISTORY ON COMPANY_HISTORY.HISTORYID = HISTORY.HISTORYID INNER JOIN COMPANY_OPPORTUNITY ON COMPANY_OPPORTUNITY.COMPANYID = COMPANY.COMPANYID INNER JOIN OPPORTUNITY ON OPPORTUNITY.OPPORTUNITYID = COMPANY_OPPORTUNITY.OPPORTUNITYID"
      Globals.QueryEngine.BaseQueries.Add(New BaseQuery() With {.Name = "Histories Linked To Companies and all Company Opportunities", .Description = "", .ReturnEntity = BaseTable,
                                                                .ReturnSQL = ReturnSQL, .QuerySQL = sQuery})
    End If

  End Sub

  ''' <summary>
  ''' Because the query list lives on the shared Globals.QueryEngine, it is reloaded here each time,
  ''' before the base form is built, so the form always offers the history queries.
  ''' </summary>
  Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
    Get
      LoadQueries()
      Return MyBase.PropertiesForm
    End Get
  End Property

  Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    RemoveHandler DirectCast(sender, System.Windows.Forms.Form).Closing, AddressOf Me.aq_Closing
    Dim aq As Act.WelvoVia.AdvancedQuery.AdvancedQuery = DirectCast(sender, Act.WelvoVia.AdvancedQuery.AdvancedQuery)
    If aq.DialogResult = Windows.Forms.DialogResult.OK Then
      Me.QueryItems = aq.QueryItems
    End If
  End Sub

  ''' <summary>
  ''' Gives the three history fields offered for short graph selections, all looked up on the base
  ''' table.
  ''' </summary>
  Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
    Get
      Dim ret As New ArrayList
      ret.Add(GetField(BaseTable, "Start Date/Time"))
      ret.Add(GetField(BaseTable, "History Type"))
      ret.Add(GetField(BaseTable, "Record Manager"))
      Return ret
    End Get
  End Property

  ''' <summary>
  ''' Default result columns, each 100 wide, in the order Start Date/Time, History Type, Regarding,
  ''' Record Manager.
  ''' </summary>
  Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
    Get
      Dim ret As New ArrayList
      ret.Add(New ListColumn(GetField(BaseTable, "Start Date/Time"), 100))
      ret.Add(New ListColumn(GetField(BaseTable, "History Type"), 100))
      ret.Add(New ListColumn(GetField(BaseTable, "Regarding"), 100))
      ret.Add(New ListColumn(GetField(BaseTable, "Record Manager"), 100))
      Return ret
    End Get
  End Property

  ''' <summary>
  ''' Graphs default to grouping histories into categories by Record Manager, with no secondary
  ''' group field.
  ''' </summary>
  Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
    Get
      Return GetField(BaseTable, "Record Manager")
    End Get
  End Property

  Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
    Get
      Return Nothing
    End Get
  End Property

  Public Overrides Sub DoubleClickAction(ByVal Component As Object)
    ' Column 0 of every base query's result is HISTORYID, so the row's first item can be cast
    ' straight to a Guid. A row without that layout fails here, before the Try.
    Dim id As Guid = CType(CType(Component, DataRow).Item(0), Guid)
    Try
      Dim hist As Act.Framework.Histories.History = GetHistory(id)
      If Not hist Is Nothing Then
        ' The binding flags let Activator match a non-public constructor. The argument array must
        ' match that constructor's parameters in order: UI, history, current user ID, current
        ' contact and supplemental file manager.
        Dim dlg As Act.UI.History.NuRecordHistoryDialog = CType(Activator.CreateInstance(GetType(Act.UI.History.NuRecordHistoryDialog), BindingFlags.CreateInstance Or BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {Globals.ACTUI, hist, Globals.ACTApp.CurrentUser.ID, Globals.ACTUI.ApplicationState.CurrentContact, Globals.ACTApp.SupplementalFileManager}, Nothing), Act.UI.History.NuRecordHistoryDialog)
        dlg.ShowDialog()
      End If
    Catch ex As Exception
      ' GetHistory already shows its own message and returns Nothing on failure, so this message
      ' covers errors from building or showing the dialog.
      MsgBox("The history could not be shown.", MsgBoxStyle.Information)
    End Try
  End Sub

  ''' <summary>
  ''' Loads one History by ID through a HistoryManagerDB instance created by reflection. It returns
  ''' Nothing after a message box if anything inside the Try fails.
  ''' </summary>
  Private Function GetHistory(ByVal ID As Guid) As Act.Framework.Histories.History
    Dim HMD As Object
    ' The lookup passes throwOnError True and runs before the Try, so a missing type throws to the
    ' caller rather than reaching the message box below.
    Dim tHMD As Object = GetType(Act.Framework.ActFramework).Assembly.GetType("Act.Framework.Histories.HistoryManagerDB", True)
    Dim miAttachmentProxy As Object
    Dim piCommandLoader As Object
    Try
      ' CommandLoader is a non-public instance property of SessionManager, and GetAttachmentProxy
      ' is a non-public method of SupplementalFileManager. Their values become the second and
      ' fourth constructor arguments of the manager.
      piCommandLoader = GetType(Act.Framework.Security.SessionManager).GetProperty("CommandLoader", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
      miAttachmentProxy = GetType(Act.Framework.SupplementalFiles.SupplementalFileManager).GetMethod("GetAttachmentProxy", BindingFlags.Instance Or BindingFlags.NonPublic)
      HMD = Activator.CreateInstance(tHMD, New Object() {Globals.ACTApp, CType(piCommandLoader, PropertyInfo).GetValue(Globals.ACTApp.SessionManager, Nothing), Globals.ACTApp.CurrentUser.ID, CType(miAttachmentProxy, MethodInfo).Invoke(Globals.ACTApp.SupplementalFileManager, New Object() {})})
      ' HMD is typed Object, so getdata is bound late at run time by name. A missing or changed
      ' method raises an exception that the Catch turns into Nothing.
      Dim aRet As Act.Framework.Histories.History = CType(HMD.getdata(ID), Act.Framework.Histories.History)

      Return aRet
    Catch ex As Exception
      MsgBox("The history could not be retrieved.", MsgBoxStyle.Information)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Batch form of GetHistory, shared by the right-click handlers: it builds the same manager and
  ''' calls getdatarange with all IDs at once. It returns Nothing after a message on failure, and
  ''' each caller checks for that.
  ''' </summary>
  Friend Shared Function GetHistory(ByVal ID As Guid()) As Act.Shared.Collections.IData()
    Dim HMD As Object
    Dim tHMD As Object = GetType(Act.Framework.ActFramework).Assembly.GetType("Act.Framework.Histories.HistoryManagerDB", True)
    Dim miAttachmentProxy As Object
    Dim piCommandLoader As Object
    Try
      piCommandLoader = GetType(Act.Framework.Security.SessionManager).GetProperty("CommandLoader", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.GetProperty)
      miAttachmentProxy = GetType(Act.Framework.SupplementalFiles.SupplementalFileManager).GetMethod("GetAttachmentProxy", BindingFlags.Instance Or BindingFlags.NonPublic)
      HMD = Activator.CreateInstance(tHMD, New Object() {Globals.ACTApp, CType(piCommandLoader, PropertyInfo).GetValue(Globals.ACTApp.SessionManager, Nothing), Globals.ACTApp.CurrentUser.ID, CType(miAttachmentProxy, MethodInfo).Invoke(Globals.ACTApp.SupplementalFileManager, New Object() {})})
      Dim aRet As Act.Shared.Collections.IData() = CType(HMD.getdatarange(ID), Act.Shared.Collections.IData())

      Return aRet
    Catch ex As Exception
      MsgBox("The history could not be retrieved.", MsgBoxStyle.Information)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The menu is built only when the application UI is available, since every action navigates or
  ''' deletes through Globals.ACTUI or the app. SampleData is not consulted, so the same six entries
  ''' appear for any selection.
  ''' </summary>
  Public Overrides Default ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
    Get
      Dim mnus As New List(Of RightClickAction)
      If Not Globals.ACTUI Is Nothing Then
        mnus.Add(New RightClickAction("Go To Contact", My.Resources.ACTContact, AddressOf GoToContact))
        mnus.Add(New RightClickAction("Go To Company", My.Resources.ACTCompany, AddressOf GoToCompany))
        mnus.Add(New RightClickAction("Go To Group", My.Resources.ACTGroup, AddressOf GoToGroup))
        mnus.Add(New RightClickAction("Go To Opportunity", My.Resources.ACTOpportunity, AddressOf GoToOpportunity))
        ' A "-" entry with no image and no handler sits between the navigation actions and the
        ' delete action.
        mnus.Add(New RightClickAction("-", Nothing, Nothing))
        mnus.Add(New RightClickAction("Delete History", My.Resources.Delete, AddressOf mnuDeleteHistory_Click))
      End If

      Return mnus
    End Get
  End Property

  ''' <summary>
  ''' Each selected ListViewItem must carry its result DataRow in Tag. Column 0 of that row is the
  ''' history ID, so the cast throws on any other kind of item.
  ''' </summary>
  Private Function GetIDs(ByVal LVIs As ICollection) As List(Of Guid)
    Dim listReturn As New List(Of Guid)
    Dim row As DataRow
    Dim id As Guid
    For Each lvi As ListViewItem In LVIs
      row = DirectCast(lvi.Tag, DataRow)
      id = CType(row(0), Guid)
      listReturn.Add(id)
    Next
    Return listReturn
  End Function

  ''' <summary>
  ''' One confirmation covers every selected item. The full History entities are then loaded in a
  ''' single batch, because DeleteHistory takes an entity rather than an ID.
  ''' </summary>
  Private Sub mnuDeleteHistory_Click(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
    If MsgBox("Are you sure you want to delete this history?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Confirm") = MsgBoxResult.Yes Then
      Dim ids As List(Of Guid) = GetIDs(e.SelectedObjects)
      Dim results As Act.Shared.Collections.IData() = GetHistory(ids.ToArray)
      If results Is Nothing Then Exit Sub
      For a As Integer = 0 To results.Length - 1
        Dim hf As Act.Framework.Histories.History = CType(results(a), Act.Framework.Histories.History)
        Globals.ACTApp.Histories.DeleteHistory(hf)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Gathers the distinct contacts linked to the selected histories and makes them the current
  ''' contact list. For example, if history 1 links contacts A and B and history 2 links A, the IDs
  ''' are [A, B]. That gives a count of 2, so the list view opens; a single contact opens the detail
  ''' view instead.
  ''' </summary>
  Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
    Dim ids As List(Of Guid) = GetIDs(e.SelectedObjects)
    Dim contactIDs As New List(Of Guid)

    Dim results As Act.Shared.Collections.IData() = GetHistory(ids.ToArray)
    If results Is Nothing Then Exit Sub
    For a As Integer = 0 To results.Length - 1
      Dim hf As Act.Framework.Histories.History = CType(results(a), Act.Framework.Histories.History)
      If Not hf.ContactList Is Nothing AndAlso hf.ContactList.Count > 0 Then
        For Each histContact As Act.Framework.Contacts.Contact In hf.ContactList
          ' Contains keeps each contact ID once, even when several selected histories share that
          ' contact.
          If Not contactIDs.Contains(histContact.ID) Then
            contactIDs.Add(histContact.ID)
          End If
        Next
      End If


    Next

    ' When no history has contacts the array is empty, and the Nothing/Count check below leaves
    ' the current view unchanged.
    Dim foundContacts As ContactList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, contactIDs.ToArray)
    If Not foundContacts Is Nothing AndAlso foundContacts.Count > 0 Then
      ' The contact list is set together with its lookup, built from the same found contacts,
      ' before a view is shown, so the detail or list view opens on these records.
      Globals.ACTUI.ApplicationState.SetCurrentContactList(foundContacts, Globals.ACTApp.Lookups.LookupContacts(foundContacts), False)
      If foundContacts.Count = 1 Then
        Globals.ACTUI.UIContactManager.ShowDetailView()
      Else
        Globals.ACTUI.UIContactManager.ShowListView()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same collection pattern as GoToContact, over each history's CompanyList. Here the current list
  ''' is set by assigning the property directly.
  ''' </summary>
  Private Sub GoToCompany(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
    Dim ids As List(Of Guid) = GetIDs(e.SelectedObjects)
    Dim companyIDs As New List(Of Guid)

    Dim results As Act.Shared.Collections.IData() = GetHistory(ids.ToArray)
    If results Is Nothing Then Exit Sub
    For a As Integer = 0 To results.Length - 1
      Dim hf As Act.Framework.Histories.History = CType(results(a), Act.Framework.Histories.History)
      If Not hf.CompanyList Is Nothing AndAlso hf.CompanyList.Count > 0 Then
        For Each comp As Act.Framework.Companies.Company In hf.CompanyList
          If Not companyIDs.Contains(comp.ID) Then
            companyIDs.Add(comp.ID)
          End If
        Next
      End If
    Next

    Dim foundCompanies As CompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, companyIDs.ToArray)
    If Not foundCompanies Is Nothing AndAlso foundCompanies.Count > 0 Then
      Globals.ACTUI.ApplicationState.CurrentCompanyList = foundCompanies
      If foundCompanies.Count = 1 Then
        Globals.ACTUI.UICompanyManager.ShowDetailView()
      Else
        Globals.ACTUI.UICompanyManager.ShowListView()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same pattern for groups: distinct group IDs from each history's GroupList, then a detail view
  ''' for one group or a list view for several.
  ''' </summary>
  Private Sub GoToGroup(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
    Dim ids As List(Of Guid) = GetIDs(e.SelectedObjects)
    Dim groupIDs As New List(Of Guid)

    Dim results As Act.Shared.Collections.IData() = GetHistory(ids.ToArray)
    If results Is Nothing Then Exit Sub
    For a As Integer = 0 To results.Length - 1
      Dim hf As Act.Framework.Histories.History = CType(results(a), Act.Framework.Histories.History)
      If Not hf.GroupList Is Nothing AndAlso hf.GroupList.Count > 0 Then
        For Each grp As Act.Framework.Groups.Group In hf.GroupList
          If Not groupIDs.Contains(grp.ID) Then
            groupIDs.Add(grp.ID)
          End If
        Next
      End If
    Next

    Dim foundGroups As GroupList = Globals.ACTApp.Groups.GetGroupsByID(Nothing, groupIDs.ToArray)
    If Not foundGroups Is Nothing AndAlso foundGroups.Count > 0 Then
      Globals.ACTUI.ApplicationState.CurrentGroupList = foundGroups
      If foundGroups.Count = 1 Then
        Globals.ACTUI.UIGroupManager.ShowDetailView()
      Else
        Globals.ACTUI.UIGroupManager.ShowListView()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same pattern for opportunities. The current list is set with SetCurrentOpportunityList,
  ''' passing Nothing as the second argument, before the view is chosen by count.
  ''' </summary>
  Private Sub GoToOpportunity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
    Dim ids As List(Of Guid) = GetIDs(e.SelectedObjects)
    Dim opportunityIDs As New List(Of Guid)

    Dim results As Act.Shared.Collections.IData() = GetHistory(ids.ToArray)
    If results Is Nothing Then Exit Sub
    For a As Integer = 0 To results.Length - 1
      Dim hf As Act.Framework.Histories.History = CType(results(a), Act.Framework.Histories.History)
      If Not hf.OpportunityList Is Nothing AndAlso hf.OpportunityList.Count > 0 Then
        For Each opp As Act.Framework.Opportunities.Opportunity In hf.OpportunityList
          If Not opportunityIDs.Contains(opp.ID) Then
            opportunityIDs.Add(opp.ID)
          End If
        Next
      End If
    Next

    Dim foundOpportunities As OpportunityList = Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, opportunityIDs.ToArray)
    If Not foundOpportunities Is Nothing AndAlso foundOpportunities.Count > 0 Then
      Globals.ACTUI.ApplicationState.SetCurrentOpportunityList(foundOpportunities, Nothing)
      If foundOpportunities.Count = 1 Then
        Globals.ACTUI.UIOpportunityManager.ShowDetailView()
      Else
        Globals.ACTUI.UIOpportunityManager.ShowListView()
      End If
    End If
  End Sub

End Class
