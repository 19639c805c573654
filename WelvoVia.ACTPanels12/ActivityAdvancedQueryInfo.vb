' Defines an activity query for a query framework: its name and base table, a set of base queries,
' default list and graph columns, and actions on result rows. Each access to the properties form
' first rebuilds the shared base query list on Globals.QueryEngine and only then returns the
' inherited form. Each base query selects only activity IDs, and ReturnSQL fetches the full rows
' plus the owning user's name for those IDs. Result rows are handled by ID: a double-click opens
' one activity, and the right-click action turns the selected activities' contacts into the
' current contact list.
Imports Act.Shared.Collections
Imports System.ComponentModel
Imports Act.WelvoVia.QueryFramework

Public Class ActivityAdvancedQueryInfo
  Inherits AdvancedQueryInfo

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "Activity Query"
    End Get
  End Property

  Public Overrides ReadOnly Property Description() As String
    Get
      Return "Returns a list of activities using advanced querying.  Get special lists of activities."
    End Get
  End Property

  Public Overrides ReadOnly Property DisplayGroup() As String
    Get
      Return "Activity"
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
    Get
      Return Globals.ComponentTypes.ActivityAdvancedQuery
    End Get
  End Property

  Public Overrides ReadOnly Property BaseTable() As String
    Get
      Return "ACTIVITY"
    End Get
  End Property

  Protected Overrides ReadOnly Property BaseTableDisplayName() As String
    Get
      Return "Activities"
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

  ''' <summary>
  ''' Clears the engine's shared BaseQueries before adding, so repeated calls from PropertiesForm do
  ''' not pile up duplicates, and any queries already in that list are dropped. All five entries
  ''' share one ReturnSQL and differ only in QuerySQL.
  ''' </summary>
  Protected Sub LoadQueries()
    Globals.QueryEngine.BaseQueries.Clear()

    ' {0} takes the ID list from a base query. ACTIVITYID is selected again ahead of ACTIVITY.*,
    ' so column 0 holds the ID, the column that DoubleClickAction casts to a Guid.
    ReturnSQL = "SELECT ACTIVITY.ACTIVITYID, ACTIVITY.*, ""ACT USER"".""NAME"" AS ""USER NAME"" FROM ACTIVITY INNER JOIN ACCESSOR AS ""ACT USER"" ON ACTIVITY.ACCESSORID = ""ACT USER"".ACCESSORID WHERE ACTIVITY.ACTIVITYID IN ({0})"
    Dim query As String
    Dim activitiesQuery As String

    'All Activities
    query = "SELECT ACTIVITY.ACTIVITYID FROM ACTIVITY INNER JOIN ACCESSOR AS ""ACT USER"" ON ACTIVITY.ACCESSORID = ""ACT USER"".ACCESSORID"
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Activities", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = Me.ReturnSQL, .QuerySQL = query})

    'Activities linked to contacts
    activitiesQuery = "SELECT ACTIVITY.ACTIVITYID FROM CONTACT INNER JOIN CONTACT_ACTIVITY ON CONTACT.CONTACTID = CONTACT_ACTIVITY.CONTACTID INNER JOIN ACTIVITY ON CONTACT_ACTIVITY.ACTIVITYID = ACTIVITY.ACTIVITYID INNER JOIN ACCESSOR AS ""ACT USER"" ON ACTIVITY.ACCESSORID = ""ACT USER"".ACCESSORID"
    ' An activity linked to several contacts appears once per link here, but the IN clause of
    ' ReturnSQL returns it only once.
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Activities Linked To Contacts", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = Me.ReturnSQL, .QuerySQL = activitiesQuery})

    'Activities linked to companies
    activitiesQuery = "SELECT ACTIVITY.ACTIVITYID FROM COMPANY INNER JOIN COMPANY_ACTIVITY ON COMPANY.COMPANYID = COMPANY_ACTIVITY.COMPANYID INNER JOIN ACTIVITY ON COMPANY_ACTIVITY.ACTIVITYID = ACTIVITY.ACTIVITYID INNER JOIN ACCESSOR AS ""ACT USER"" ON ACTIVITY.ACCESSORID = ""ACT USER"".ACCESSORID"
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Activities Linked To Companies", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = Me.ReturnSQL, .QuerySQL = activitiesQuery})

    'Activities linked to groups
    activitiesQuery = "SELECT ACTIVITY.ACTIVITYID FROM ""GROUP"" INNER JOIN GROUP_ACTIVITY ON ""GROUP"".GROUPID = GROUP_ACTIVITY.GROUPID INNER JOIN ACTIVITY ON GROUP_ACTIVITY.ACTIVITYID = ACTIVITY.ACTIVITYID INNER JOIN ACCESSOR AS ""ACT USER"" ON ACTIVITY.ACCESSORID = ""ACT USER"".ACCESSORID"
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Activities Linked To Groups", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = Me.ReturnSQL, .QuerySQL = activitiesQuery})

    'Activities linked to opportunities
    activitiesQuery = "SELECT ACTIVITY.ACTIVITYID FROM OPPORTUNITY INNER JOIN OPPORTUNITY_ACTIVITY ON OPPORTUNITY.OPPORTUNITYID = OPPORTUNITY_ACTIVITY.OPPORTUNITYID INNER JOIN ACTIVITY ON OPPORTUNITY_ACTIVITY.ACTIVITYID = ACTIVITY.ACTIVITYID INNER JOIN ACCESSOR AS ""ACT USER"" ON ACTIVITY.ACCESSORID = ""ACT USER"".ACCESSORID"
    Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Activities Linked To Opportunities", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = Me.ReturnSQL, .QuerySQL = activitiesQuery})

  End Sub

  Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
    Get
      ' The query list must be loaded before the base form is returned, and it is rebuilt on every
      ' access.
      LoadQueries()
      Return MyBase.PropertiesForm
    End Get
  End Property

  ''' <summary>
  ''' Removes itself first, so it runs once per form. Only an OK result copies the dialog's
  ''' QueryItems, so a cancelled dialog keeps the earlier items. A sender that is not an
  ''' AdvancedQuery makes the cast throw.
  ''' </summary>
  Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    RemoveHandler CType(sender, System.Windows.Forms.Form).Closing, AddressOf aq_Closing
    Dim selectedQuery As Act.WelvoVia.AdvancedQuery.AdvancedQuery = CType(sender, Act.WelvoVia.AdvancedQuery.AdvancedQuery)
    If selectedQuery.DialogResult = System.Windows.Forms.DialogResult.OK Then
      Me.QueryItems = selectedQuery.QueryItems
    End If
  End Sub

  Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
    Get
      Dim columnList As New ArrayList

      columnList.Add(GetField(Me.BaseTable, "Start Date/Time"))
      columnList.Add(GetField(Me.BaseTable, "Activity Type"))
      columnList.Add(GetField(Me.BaseTable, "Regarding"))
      columnList.Add(GetField("ACT USER", "Name"))

      Return columnList

    End Get
  End Property

  Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
    Get
      Dim columnList As New ArrayList

      ' The three activity columns get a width of 100. The user-name column uses the ListColumn
      ' constructor without a width.
      columnList.Add(New ListColumn(GetField(Me.BaseTable, "Start Date/Time"), 100))
      columnList.Add(New ListColumn(GetField(Me.BaseTable, "Activity Type"), 100))
      columnList.Add(New ListColumn(GetField(Me.BaseTable, "Regarding"), 100))
      columnList.Add(New ListColumn(GetField("ACT USER", "Name")))

      Return columnList

    End Get
  End Property

  Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
    Get
      Return GetField("ACT USER", "Name")
    End Get
  End Property

  ''' <summary>
  ''' Returning Nothing means no default group field for graphs.
  ''' </summary>
  Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
    Get
      Return Nothing
    End Get
  End Property

  Public Overrides Sub DoubleClickAction(ByVal Component As Object)
    ' These casts sit outside the Try, so a row whose first column is not a Guid throws instead of
    ' showing the message.
    Dim dr As DataRow = CType(Component, DataRow)
    Dim activityID As Guid = CType(dr(0), Guid)
    Try
      ' Takes element 0 of the returned array. An empty result throws and reaches the Catch, which
      ' also handles any failure in the editor.
      Dim selectedActivity As Act.Framework.Activities.Activity = Globals.ACTApp.Activities.GetActivityInstancesByActivityId(New Guid() {activityID})(0)
      If Not selectedActivity Is Nothing Then
        Globals.ACTUI.UIActivityManager.EditActivity(selectedActivity, False)
      End If
    Catch ex As Exception
      MsgBox("The activity could not be shown.", MsgBoxStyle.Information)
    End Try

  End Sub

  Default Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of WelvoVia.RightClickAction)
    Get
      Dim list As New List(Of RightClickAction)
      ' The action is offered only when ACTUI exists, because GoToContact drives it. SampleData is
      ' not read.
      If Not Globals.ACTUI Is Nothing Then
        list.Add(New RightClickAction("Go To Contact", My.Resources.ACTContact, AddressOf GoToContact))

      End If
      Return list

    End Get
  End Property

  Private Sub GoToContact(ByVal sender As System.Object, ByVal e As RightClickAction.RightClickActionEventArgs)
    'get the contacts of the selected activities
    Dim contactIDs As New ArrayList
    Dim selectedActivitiesIDs As List(Of System.Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
    Dim contacts As Act.Framework.Contacts.ContactList

    ' Collects distinct contact keys across all selected activities. For example, activity A with
    ' contacts X and Y plus activity B with Y gives X and Y.
    For Each activityItem As Act.Framework.Activities.Activity In Globals.ACTApp.Activities.GetActivityInstancesByActivityId(selectedActivitiesIDs.ToArray)
      For Each contact As Act.Framework.Activities.ActivityContact In activityItem.ActivityContacts
        If Not contactIDs.Contains(contact.Key) Then
          contactIDs.Add(contact.Key)
        End If
      Next
    Next

    ' ToArray(GetType(Guid)) yields a typed Guid() array, and Nothing is passed as the sort
    ' criteria.
    contacts = Globals.ACTApp.Contacts.GetContactsByID(CType(Nothing, SortCriteria()), DirectCast(contactIDs.ToArray(GetType(System.Guid)), Guid()))
    ' The current contact list is set even when no contacts were found.
    Globals.ACTUI.ApplicationState.SetCurrentContactList(contacts, Globals.ACTApp.Lookups.LookupContacts(contacts))

    ' Two or more contacts open the list view, exactly one opens the detail view, and zero leaves
    ' the view unchanged.
    If contactIDs.Count > 1 Then
      Globals.ACTUI.UIContactManager.ShowListView()
    ElseIf contactIDs.Count = 1 Then
      Globals.ACTUI.UIContactManager.ShowDetailView()
    End If
  End Sub
End Class
