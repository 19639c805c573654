' Defines two advanced-query components, one over companies and one over contacts. Each supplies
' its names, base table, default list and graph columns, and right-click actions that jump to
' records in the host application. Both share the global QueryEngine: reading PropertiesForm first
' clears its base queries and reloads the ones for the class's own entity, so whichever class last
' built its form decides what the engine holds. The right-click handlers turn selected rows into
' record IDs with GetSelectedRecordIDs, fetch those records, drop duplicate IDs, set them as the
' application's current list and then open a list or detail view.
Imports Act.Framework
Imports Act.Framework.ComponentModel
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Interfaces
Imports Act.Framework.Groups
Imports Act.Framework.LookupTypes
Imports Act.Shared.Windows.Forms
Imports Act.Shared.Collections
Imports Act.WelvoVia.AdvancedQuery
Imports Act.WelvoVia.QueryFramework
Imports Infragistics.Win.UltraWinExplorerBar
Imports System.Collections.Generic

''' <summary>
''' Query component whose base table is COMPANY; the base AdvancedQueryInfo does the querying, and
''' this class fills in company-specific names, columns and navigation.
''' </summary>
Public Class CompanyAdvancedQueryInfo
    Inherits AdvancedQueryInfo

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Company Query"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Returns a list of companies using advanced querying.  " & _
                "Get special lists of companies such as companies with " & _
                "history, or companies without history."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Company"
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.CompanyAdvancedQuery
        End Get
    End Property

    Public Overrides ReadOnly Property BaseTable() As String
        Get
            Return "COMPANY"
        End Get
    End Property

    Protected Overloads Overrides ReadOnly Property BaseTableDisplayName() As String
        Get
            Return "Companies"
        End Get
    End Property

    ''' <summary>
    ''' Returns True whether or not Globals.IsWelvoViaEdition is set.
    ''' </summary>
    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get
            If Globals.IsWelvoViaEdition Then Return True

            Return True
        End Get
    End Property

    Protected Sub LoadQueries()
        ' The engine's base query list is shared with the contact component, so it is cleared
        ' first; otherwise queries from the last loaded entity would stay alongside the company
        ' ones.
        Globals.QueryEngine.BaseQueries.Clear()

        ' Load query items based on the base subject, company
        LoadMainEntityQueries()
    End Sub

    ''' <summary>
    ''' Reloads the engine's queries on every read so that the form built by the base class offers
    ''' company queries, even if the contact component filled the engine before.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            ' Load a list of querable queries into the QueryEngine from the local level
            LoadQueries()
            Return MyBase.PropertiesForm
        End Get
    End Property

    ''' <summary>
    ''' Detaches itself from the closing form before doing anything else, so a form that closes
    ''' again does not run it twice. The sender must be an AdvancedQuery for the cast to succeed.
    ''' The edited query items are kept only when the dialog closed with OK; on Cancel the earlier
    ''' QueryItems stay.
    ''' </summary>
    Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        RemoveHandler CType(sender, System.Windows.Forms.Form).Closing, AddressOf aq_Closing

        Dim aq As AdvancedQuery = CType(sender, AdvancedQuery)

        If aq.DialogResult = System.Windows.Forms.DialogResult.OK Then
            QueryItems = aq.QueryItems
        End If
    End Sub

    ''' <summary>
    ''' Three columns, each 100 wide, looked up by display name on the COMPANY table through the
    ''' base GetField.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultFields() As Collections.ICollection
        Get
            Dim lc As New ArrayList

            lc.Add(New ListColumn(GetField(Me.BaseTable, "Company"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "Record Manager"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "ID/Status"), 100))

            Return lc
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
        Get
            ' Graphs group companies by their record manager by default; no secondary group field
            ' is set.
            Return GetField(Me.BaseTable, "Record Manager")
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
        ' do nothing
    End Sub

    ''' <summary>
    ''' Actions are offered only when Globals.ACTUI is set; without a UI there is nothing to
    ''' navigate, so the list comes back empty.
    ''' </summary>
    Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of WelvoVia.RightClickAction)
        Get
            Dim actions As New List(Of RightClickAction)

            If Not Globals.ACTUI Is Nothing Then
                actions.Add(New RightClickAction("Go To Company", My.Resources.ACTCompany, AddressOf GoToCompany))
            End If

            Return actions
        End Get
    End Property

    ''' <summary>
    ''' The rows are company IDs, so duplicates come only from repeated selections: rows for A, A
    ''' and B give IDList A, B. That is a count of 2, so company A-or-B (whichever the lookup
    ''' returns first) is shown in list view. With zero IDs the current list is set to an empty
    ''' lookup and no view changes.
    ''' </summary>
    Private Sub GoToCompany(ByVal sender As Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
        Dim IDList As New ArrayList
        Dim selectedIds As List(Of System.Guid) = GetSelectedRecordIDs(e.SelectedObjects)

        For Each co As Act.Framework.Companies.Company In Globals.ACTApp.Companies.GetCompaniesByID(Nothing, selectedIds.ToArray())
            If Not IDList.Contains(co.ID) Then IDList.Add(co.ID)
        Next


        ' IDList is an ArrayList, so ToArray with the Guid type is needed to get the Guid array
        ' the lookup takes.
        Globals.ACTUI.ApplicationState.CurrentCompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, IDList.ToArray(GetType(System.Guid)))

        ' open the first company record
        If IDList.Count > 1 Then
            ' The same IDs are looked up again, and element 0 of that result is made the current
            ' company before the list view opens.
            Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, IDList.ToArray(GetType(System.Guid)))(0))
            Globals.ACTUI.UICompanyManager.ShowListView()

        ElseIf IDList.Count = 1 Then
            Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, IDList.ToArray(GetType(System.Guid)))(0))
            Globals.ACTUI.UICompanyManager.ShowDetailView()
        End If
    End Sub

End Class

''' <summary>
''' Query component whose base table is CONTACT. Besides the standard contact queries, it adds a
''' base query that pairs contacts through their relationships, and it offers navigation to
''' contacts, companies and opportunities.
''' </summary>
Public Class ContactAdvancedQuery
   Inherits AdvancedQueryInfo

   Public Overrides ReadOnly Property Name() As String
      Get
         Return "Contact Query"
      End Get
   End Property

   Public Overrides ReadOnly Property Description() As String
      Get
         Return "Returns a list of contacts using advanced querying.  " & _
             "Get special lists of contacts such as contacts with " & _
             "history, or contacts without history."
      End Get
   End Property

   Public Overrides ReadOnly Property DisplayGroup() As String
      Get
         Return "Contact"
      End Get
   End Property

   Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
      Get
         Return Globals.ComponentTypes.ContactAdvancedQuery
      End Get
   End Property

   Public Overrides ReadOnly Property BaseTable() As String
      Get
         Return "CONTACT"
      End Get
   End Property

   Protected Overloads Overrides ReadOnly Property BaseTableDisplayName() As String
      Get
         Return "Contacts"
      End Get
   End Property

   Public Overrides ReadOnly Property IsAllowed() As Boolean
      Get
         If Globals.IsWelvoViaEdition Then Return True

         Return True
      End Get
   End Property


   ''' <summary>
   ''' Runs on every PropertiesForm read. Clearing comes first so repeated opens do not add the
   ''' relationship query twice and no company queries remain.
   ''' </summary>
   Protected Sub LoadQueries()
      Globals.QueryEngine.BaseQueries.Clear()

      ' Load contact query items
      Dim q As String = "SELECT Contact1.*, Contact2.*, Relationship.* " + _
          "FROM Contact AS Contact1 INNER JOIN Contact_Contact AS Relationship ON Contact1.ContactId = Relationship.ContactId1 " + _
          "INNER JOIN Contact AS Contact2 ON Contact2.ContactId = Relationship.ContactId2"

      ' Load query items based on the base subject, contact
      Globals.QueryEngine.BaseQueries.Add(New BaseQuery With _
          {.Name = "Contacts with Relationships", _
           .Description = "Allows you to query the relationships between Contact records.", _
           .ReturnEntity = BaseTable, _
           .ReturnSQL = "", _
           .QuerySQL = q})

      ' {0} is the slot inside IN where the list of contact IDs goes. The LEFT OUTER JOIN keeps
      ' contacts that have no company, with the company columns empty.
      ReturnSQL = "SELECT CONTACT.CONTACTID, CONTACT.*, COMPANY.* FROM CONTACT LEFT OUTER JOIN COMPANY ON CONTACT.COMPANYID = COMPANY.COMPANYID WHERE CONTACT.CONTACTID IN ({0})"

      ' Runs after the relationship query is added, so that query comes first among the base
      ' queries.
      LoadMainEntityQueries()
   End Sub

   ''' <summary>
   ''' Linear search over all contact field descriptors. The first descriptor whose DisplayName
   ''' matches exactly is returned, and Nothing is returned when none matches.
   ''' </summary>
   Private Function GetFD(ByVal DisplayName As String) As DBFieldDescriptor
      For Each fd As DBFieldDescriptor In Globals.ACTApp.Contacts.GetContactFieldDescriptors()
         If fd.DisplayName = DisplayName Then Return fd
      Next

      Return Nothing
   End Function

   Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
      Get
         ' Load a list of querable queries into the QueryEngine from the local level
         LoadQueries()

         Return MyBase.PropertiesForm

      End Get
   End Property

   ''' <summary>
   ''' Same behaviour as the company component: it unhooks itself, casts the sender to AdvancedQuery
   ''' and copies QueryItems back only on OK.
   ''' </summary>
   Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
      RemoveHandler CType(sender, System.Windows.Forms.Form).Closing, AddressOf aq_Closing

      Dim aq As AdvancedQuery = CType(sender, AdvancedQuery)

      If aq.DialogResult = System.Windows.Forms.DialogResult.OK Then
         QueryItems = aq.QueryItems
      End If
   End Sub

   ''' <summary>
   ''' Six contact fields offered as the short list for graphing, looked up by display name.
   ''' </summary>
   Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
      Get
         Dim lc As New ArrayList

         lc.Add(GetField(Me.BaseTable, "City"))
         lc.Add(GetField(Me.BaseTable, "Create Date"))
         lc.Add(GetField(Me.BaseTable, "ID/Status"))
         lc.Add(GetField(Me.BaseTable, "Record Manager"))
         lc.Add(GetField(Me.BaseTable, "State"))
         lc.Add(GetField(Me.BaseTable, "Referred By"))

         Return lc
      End Get
   End Property

   Public Overrides ReadOnly Property DefaultFields() As Collections.ICollection
      Get
         Dim lc As New ArrayList

         ' The name must match the one given to the relationship query in LoadQueries exactly; if
         ' either is renamed alone, the relationship results fall back to the plain contact
         ' columns.
         If QueryItems.BaseQuery.Name = "Contacts with Relationships" Then
            ' CONTACT1, CONTACT2 and RELATIONSHIP match the table aliases in the relationship
            ' query. The columns show each pair as first contact, relationship label, then second
            ' contact.
            lc.Add(New ListColumn(GetField("RELATIONSHIP", "Relationship From"), 100))
            lc.Add(New ListColumn(GetField("CONTACT1", "Company"), 100))
            lc.Add(New ListColumn(GetField("CONTACT1", "Contact"), 100))
            lc.Add(New ListColumn(GetField("CONTACT1", "ID/Status"), 100))
            lc.Add(New ListColumn(GetField("RELATIONSHIP", "Relationship"), 100))
            lc.Add(New ListColumn(GetField("CONTACT2", "Company"), 100))
            lc.Add(New ListColumn(GetField("CONTACT2", "Contact"), 100))
            lc.Add(New ListColumn(GetField("CONTACT2", "ID/Status"), 100))

         Else
            lc.Add(New ListColumn(GetField(Me.BaseTable, "Company"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "Contact"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "Phone"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "Address 1"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "City"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "State"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "E-mail"), 100))
            lc.Add(New ListColumn(GetField(Me.BaseTable, "ID/Status"), 100))

         End If

         Return lc
      End Get
   End Property

   Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
      Get
         Return GetField(Me.BaseTable, "Record Manager")
      End Get
   End Property

   Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
      Get
         Return Nothing
      End Get
   End Property

   Public Overrides Sub DoubleClickAction(ByVal Component As Object)
      ' do nothing
   End Sub

   ''' <summary>
   ''' Loads the contact with the given ID and returns its mutable entity. When no contact has that
   ''' ID, it returns Nothing.
   ''' </summary>
   Public Overrides Function GetComponent(ByVal ID As System.Guid) As Object
      Dim contacts As ContactList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, {ID})

      If contacts.Count > 0 Then
         Return contacts.GetMutableEntity(0)
      Else
         Return Nothing
      End If
   End Function

   Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of WelvoVia.RightClickAction)
      Get
         Dim actions As New List(Of RightClickAction)

         If Not Globals.ACTUI Is Nothing Then
            actions.Add(New RightClickAction("Go To Contact", My.Resources.ACTContact, AddressOf GoToContact))
            ' A "-" entry with no handler sits between the contact entry and the company and
            ' opportunity entries.
            actions.Add(New RightClickAction("-", Nothing))
            actions.Add(New RightClickAction("Go To Company", My.Resources.ACTCompany, AddressOf GoToCompany))
            actions.Add(New RightClickAction("Go To Opportunity", My.Resources.ACTOpportunity, AddressOf GoToOpportunity))
         End If

         Return actions
      End Get
   End Property

    ''' <summary>
    ''' Duplicate selected rows collapse to one ID each. The contact list is handed over together
    ''' with its lookup, and one contact opens in detail view while several open in list view. With
    ''' none, no view is changed.
    ''' </summary>
    Private Sub GoToContact(ByVal sender As Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
        Dim IDList As New ArrayList
        Dim contacts As ContactList
        Dim selectedIds As List(Of System.Guid) = GetSelectedRecordIDs(e.SelectedObjects)

        For Each con As Act.Framework.Contacts.Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, selectedIds.ToArray())
            If Not IDList.Contains(con.ID) Then IDList.Add(con.ID)
        Next

        contacts = Globals.ACTApp.Contacts.GetContactsByID(Nothing, IDList.ToArray(GetType(System.Guid)))
        ' SetCurrentContactList takes both the contacts and a lookup built from them with
        ' LookupContacts.
        Globals.ACTUI.ApplicationState.SetCurrentContactList(contacts, Globals.ACTApp.Lookups.LookupContacts(contacts))

        ' open the first contact record
        If IDList.Count > 1 Then
            Globals.ACTUI.UIContactManager.ShowListView()
        ElseIf IDList.Count = 1 Then
            Globals.ACTUI.UIContactManager.ShowDetailView()
        End If
    End Sub

   ''' <summary>
   ''' Collects the opportunities linked to every selected contact, without repeats across contacts.
   ''' For example, contact 1 with O and P and contact 2 with O give IDList O, P, a count of 2, so
   ''' list view opens. If no selected contact has an opportunity, the current list is set empty and
   ''' no view changes.
   ''' </summary>
   Private Sub GoToOpportunity(ByVal sender As Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
      Dim IDList As New ArrayList
      Dim selectedIds As List(Of System.Guid) = GetSelectedRecordIDs(e.SelectedObjects)

      For Each con As Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, selectedIds.ToArray())
         For Each opp As Act.Framework.Opportunities.Opportunity In con.GetOpportunities(Nothing, Nothing)
            If Not IDList.Contains(opp.ID) Then IDList.Add(opp.ID)
         Next
      Next

      Globals.ACTUI.ApplicationState.SetCurrentOpportunityList(Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, IDList.ToArray(GetType(System.Guid))), Nothing)

      ' open the first opportunity record
      If IDList.Count > 1 Then
         Globals.ACTUI.UIOpportunityManager.ShowListView()
      ElseIf IDList.Count = 1 Then
         Globals.ACTUI.UIOpportunityManager.ShowDetailView()
      End If
   End Sub

   ''' <summary>
   ''' Maps each selected contact to its company by CompanyID and removes repeats: three contacts,
   ''' two at X and one at Y, give X, Y and open list view with the first returned company. Any
   ''' exception stops the action without a message.
   ''' </summary>
   Private Sub GoToCompany(ByVal sender As Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
      Try
         Dim IDList As New ArrayList
         Dim selectedIds As List(Of System.Guid) = GetSelectedRecordIDs(e.SelectedObjects)

         For Each con As Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, selectedIds.ToArray())
            For Each comp As Act.Framework.Companies.Company In Globals.ACTApp.Companies.GetCompaniesByID(Nothing, {con.CompanyID})
               If Not IDList.Contains(comp.ID) Then IDList.Add(comp.ID)
            Next
         Next

        Globals.ACTUI.ApplicationState.CurrentCompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, IDList.ToArray(GetType(System.Guid)))


        ' open the first company record
        If IDList.Count > 1 Then
            Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, IDList.ToArray(GetType(System.Guid)))(0))
            Globals.ACTUI.UICompanyManager.ShowListView()
        ElseIf IDList.Count = 1 Then
            Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, IDList.ToArray(GetType(System.Guid)))(0))
            Globals.ACTUI.UICompanyManager.ShowDetailView()
        End If
      Catch ex As Exception

      End Try
   End Sub

    ''' <summary>
    ''' Gathers the dynamic groups each selected contact belongs to, without repeats, then shows the
    ''' first returned group in list view. If no group is found, indexing the empty result throws,
    ''' and the catch ends the action quietly.
    ''' </summary>
    Private Sub GoToGroup(ByVal sender As Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
        Try
            Dim IDList As New ArrayList
            Dim selectedIds As List(Of System.Guid) = GetSelectedRecordIDs(e.SelectedObjects)

            For Each con As Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, selectedIds.ToArray())
                For Each grp As Act.Framework.Groups.Group In Globals.ACTApp.Groups.GetContactDynamicGroupMembership(con, Nothing)
                    If Not IDList.Contains(grp.ID) Then IDList.Add(grp.ID)
                Next

            Next

            Globals.ACTUI.UIGroupManager.ShowGroup(Globals.ACTApp.Groups.GetGroupsByID(Nothing, IDList.ToArray(GetType(System.Guid)))(0))
            Globals.ACTUI.UIGroupManager.ShowListView()
        Catch ex As Exception

        End Try
    End Sub

End Class
