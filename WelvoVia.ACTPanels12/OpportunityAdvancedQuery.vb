' Plugs opportunities into the advanced-query framework by supplying the table name, display text,
' default columns, graph fields and navigation actions for result rows. Reading PropertiesForm
' first runs LoadQueries, which clears the global query engine's base-query list and refills it
' with three joins from opportunities to contacts, companies and groups, then adds the main-entity
' queries. The base class then builds the form from that list. Fields attaches a stage comparer so
' stage columns sort by stage number rather than by text. The right-click handlers turn the
' selected result rows into opportunity IDs and open the linked records in the host UI, dropping
' duplicate IDs.
Imports System.ComponentModel
Imports Act.Framework.Opportunities
Imports Act.Framework
Imports Act.Shared.Collections
Imports Act.Framework.MutableEntities
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports System
Imports Act.WelvoVia.AdvancedQuery
Imports System.Drawing
Imports Act.WelvoVia.QueryFramework
Imports System.Windows.Forms

Public Class OpportunityAdvancedQuery
    Inherits AdvancedQueryInfo

#Region " Class Overrides "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Opportunity Query"
        End Get
    End Property
    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Returns a list of opportunities using advanced querying.  Get special lists of opportunities such as opportunities " _
            & "with history, or opportunities without history."
        End Get
    End Property
    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Opportunity"
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.OpportunityAdvancedQuery
        End Get
    End Property
    Public Overrides ReadOnly Property BaseTable() As String
        Get
            Return "OPPORTUNITY"
        End Get
    End Property
    Protected Overrides ReadOnly Property BaseTableDisplayName() As String
        Get
            Return "Opportunities"     'UI is plural, so must be plural
        End Get
    End Property
    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get
            ' Both branches return True, so the edition check never changes the result.
            If Globals.IsWelvoViaEdition Then
                Return True
            Else
                'Always allowed, no matter the edition.
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Clears the engine's list before adding, so rebuilding on every PropertiesForm read replaces
    ''' the entries instead of stacking duplicates; the list ends with three join queries followed
    ''' by whatever LoadMainEntityQueries adds.
    ''' </summary>
    Protected Sub LoadQueries()
        Globals.QueryEngine.BaseQueries.Clear()
        ' {0} is the linked table. With CONTACT this joins OPPORTUNITY to CONTACT_OPPORTUNITY and
        ' then inner joins "CONTACT" on CONTACTID. The inner join drops opportunities with no
        ' link, and an opportunity yields one row per link, which is why the descriptions warn
        ' about repeats. Quoting the table name lets GROUP, a reserved SQL word, be used as a
        ' table.
        Dim baseSQL As String = _
            "SELECT OPPORTUNITY.OPPORTUNITYID FROM OPPORTUNITY LEFT OUTER JOIN {0}_OPPORTUNITY ON OPPORTUNITY.OPPORTUNITYID = {0}_OPPORTUNITY.OPPORTUNITYID " _
            & "INNER JOIN ""{0}"" ON ""{0}"".{0}ID = {0}_OPPORTUNITY.{0}ID"
        ' {0} is the returned table and {1} the linked one. The text ends at an open IN list, and
        ' each caller appends " {0})" after formatting, so a literal {0} placeholder survives
        ' inside the parentheses.
        Dim returnSQL As String = _
         "SELECT ""{0}"".{0}ID, ""{0}"".*, ""{1}"".* FROM ""{0}"" LEFT OUTER JOIN ""{1}_OPPORTUNITY"" ON OPPORTUNITY.OPPORTUNITYID = ""{1}_OPPORTUNITY"".OPPORTUNITYID " _
         & "INNER JOIN ""{1}"" ON ""{1}"".""{1}ID"" = ""{1}_OPPORTUNITY"".""{1}ID"" WHERE ""{0}"".{0}ID IN ("

        'Create a base query for opportunities & contact
        Dim opportunitiesforcontacts As String = String.Format(baseSQL, "CONTACT")
        ' BaseTableDisplayName is "Opportunities", so all three {0} slots read in the plural.
        Dim desc1 As String = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that have a " _
                                            & "contact associated with it that meets the criteria that you specify below.  " _
                                            & "If more than one contact is linked to an opportunity, the opportunity will be listed more than once.", BaseTableDisplayName)

        ' The query is named "Opportunities linked to Contacts" and returns OPPORTUNITY rows;
        ' QueryEntities names the two tables the joined SQL spans.
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " linked to Contacts", _
                                            .Description = desc1, _
                                            .ReturnEntity = BaseTable, _
                                            .ReturnSQL = String.Format(returnSQL, BaseTable, "CONTACT") & " {0})", _
                                            .QuerySQL = opportunitiesforcontacts, _
                                            .QueryEntities = New String() {"OPPORTUNITY", "CONTACT"}})
        'Create a base query for opportunities & companies
        Dim opportunitiesforcompanies As String = String.Format(baseSQL, "COMPANY")
        ' Builds the same pattern for COMPANY, giving COMPANY_OPPORTUNITY joined to "COMPANY" on
        ' COMPANYID.
        Dim desc2 As String = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that have a " _
                                            & "COMPANY associated with it that meets the criteria that you specify below.  " _
                                            & "If more than one contact is linked to an opportunity, the opportunity will be listed more than once.", BaseTableDisplayName)

        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " linked to Companies", _
                                            .Description = desc2, _
                                            .ReturnEntity = BaseTable, _
                                            .ReturnSQL = String.Format(returnSQL, BaseTable, "COMPANY") & " {0})", _
                                            .QuerySQL = opportunitiesforcompanies, _
                                            .QueryEntities = New String() {"OPPORTUNITY", "COMPANY"}})
        'Create a base query for opportunities & groups
        Dim opportunitiesforgroups As String = String.Format(baseSQL, "GROUP")
        Dim desc3 As String = String.Format("Returns a list of {0}.  The {0} will be automatically filtered to show only {0} that have a " _
                                            & "group associated with it that meets the criteria that you specify below.  " _
                                            & "If more than one group is linked to an opportunity, the opportunity will be listed more than once.", BaseTableDisplayName)
        ' Same shape for GROUP; here the quoting in both SQL templates matters because GROUP is a
        ' reserved word.
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = BaseTableDisplayName & " linked to Groups", _
                                            .Description = desc3, _
                                            .ReturnEntity = BaseTable, _
                                            .ReturnSQL = String.Format(returnSQL, BaseTable, "GROUP") & " {0})", _
                                            .QuerySQL = opportunitiesforgroups, _
                                            .QueryEntities = New String() {"OPPORTUNITY", "GROUP"}})
        'Get base queries for the main entity (opportunities)
        LoadMainEntityQueries()
     End Sub
    ''' <summary>
    ''' Rebuilds the shared base queries before the base class creates the form, so the form always
    ''' sees this component's three opportunity joins, not those left by another component.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            LoadQueries()
            Return MyBase.PropertiesForm
        End Get
    End Property
    ''' <summary>
    ''' Detaches itself first so the handler fires only once for a given form. The sender must be an
    ''' AdvancedQuery or the cast throws. Query items are copied only on OK, so a cancelled dialog
    ''' keeps the previous criteria.
    ''' </summary>
    Private Sub aq_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        RemoveHandler DirectCast(sender, Form).Closing, AddressOf aq_Closing
        Dim aq As Act.WelvoVia.AdvancedQuery.AdvancedQuery = DirectCast(sender, Act.WelvoVia.AdvancedQuery.AdvancedQuery)
        If aq.DialogResult = Windows.Forms.DialogResult.OK Then
            QueryItems = aq.QueryItems
        End If
    End Sub
    ''' <summary>
    ''' Eight opportunity fields, looked up by display name in this fixed order, offered as the
    ''' short list for graphing.
    ''' </summary>
    Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
        Get
            Dim fieldList As New ArrayList
            fieldList.Add(GetField(BaseTable, "Actual Close Date"))
            fieldList.Add(GetField(BaseTable, "Competitor"))
            fieldList.Add(GetField(BaseTable, "Create Date"))
            fieldList.Add(GetField(BaseTable, "Estimated Close Date"))
            fieldList.Add(GetField(BaseTable, "Record Manager"))
            fieldList.Add(GetField(BaseTable, "Process"))
            fieldList.Add(GetField(BaseTable, "Stage"))
            fieldList.Add(GetField(BaseTable, "Status"))
            Return fieldList
        End Get
    End Property
    ''' <summary>
    ''' Seven columns, each 100 wide; the Company, Contact and ID/Status columns come from the
    ''' CONTACT table rather than from OPPORTUNITY.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
        Get
            Dim fieldList As New ArrayList
            fieldList.Add(New ListColumn(GetField(BaseTable, "Estimated Close Date"), 100))
            fieldList.Add(New ListColumn(GetField("CONTACT", "Company"), 100))
            fieldList.Add(New ListColumn(GetField("CONTACT", "Contact"), 100))
            fieldList.Add(New ListColumn(GetField(BaseTable, "Stage"), 100))
            fieldList.Add(New ListColumn(GetField(BaseTable, "Total"), 100))
            fieldList.Add(New ListColumn(GetField("CONTACT", "ID/Status"), 100))
            fieldList.Add(New ListColumn(GetField(BaseTable, "Record Manager"), 100))
            Return fieldList
        End Get
    End Property
    ''' <summary>
    ''' Graphs group their categories by record manager unless the user picks another field.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultGraphCategoryField() As WelvoVia.IField
        Get
            Return GetField(BaseTable, "Record Manager")
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
        Get
            ' No secondary grouping field by default.
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Every element is cast to OLEDBField, so a field of any other type throws here. Only the
    ''' field named OPPORTUNITY__STAGE (table, double underscore, field) gets the stage comparer.
    ''' </summary>
    Public Overrides ReadOnly Property Fields() As System.Collections.ICollection
        Get
            Dim allFields As System.Collections.ICollection = MyBase.Fields
            For Each field As OLEDBField In allFields
                If field.Name = "OPPORTUNITY__STAGE" Then
                    field.SetCompareDelegate(AddressOf sStageSort)
                End If
            Next
            Return allFields
        End Get
    End Property
    ''' <summary>
    ''' Turns each value into a stage number by a case-insensitive name match across every process,
    ''' then compares the numbers. A name with no match stays -1 and sorts before all real stages.
    ''' For example, if stage A is number 3 and stage B is number 1, comparing A with B gives 3 &gt;
    ''' 1 and returns 1. Any exception, such as a Nothing value failing ToString, returns 0, so the
    ''' two values count as equal.
    ''' </summary>
    Private Shared Function sStageSort(ByVal Component As IDataComponent, ByVal Field As IField, ByVal First As Object, ByVal Second As Object) As Integer
        'NOTE: This won't work well if you edit what a stage is actually called.
        Dim number1 As Integer = -1
        Dim number2 As Integer = -1
        Try
            For Each proc As Act.Framework.Opportunities.Process In Globals.ACTApp.StageManager.Processes
                For Each stg As Stage In proc.Stages

                    ' When the same name exists in several processes, a later match overwrites the
                    ' number until both values have been found.
                    If stg.Name.ToUpper() = First.ToString.ToUpper Then
                        number1 = stg.Number
                    End If
                    If stg.Name.ToUpper = Second.ToString().ToUpper Then
                        number2 = stg.Number
                    End If

                    ' Exit For only leaves the stage loop; the matching check after it is what
                    ' stops the process loop.
                    If number1 <> -1 AndAlso number2 <> -1 Then
                        Exit For
                    End If
                Next

                If number1 <> -1 AndAlso number2 <> -1 Then
                    Exit For
                End If
            Next
        Catch
            Return 0
        End Try
        ' The three branches cover every ordering of two integers, so one of them always returns.
        If number1 > number2 Then
            Return 1
        ElseIf number2 > number1 Then
            Return -1
        ElseIf number1 = number2 Then
            Return 0
        End If
    End Function
    Public Overloads Overrides Sub DoubleClickAction(ByVal Component As Object)
        'Do nothing.  We override so scheduler stops bugging us.
    End Sub
    ''' <summary>
    ''' Actions are offered only when the host UI is present; without it the list is empty. The "-"
    ''' entry has no handler and acts as a separator.
    ''' </summary>
    Default Overloads Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
        Get
            Dim actions As New List(Of RightClickAction)

            If Not Globals.ACTUI Is Nothing Then
                actions.Add(New RightClickAction("Go To Opportunity", My.Resources.ACTOpportunity, AddressOf GoToOpportunity))
                actions.Add(New RightClickAction("-", Nothing))
                actions.Add(New RightClickAction("Go To Contact", My.Resources.ACTContact, AddressOf GoToContact))
                actions.Add(New RightClickAction("Go To Company", My.Resources.ACTCompany, AddressOf GoToCompany))
                actions.Add(New RightClickAction("Go To Group", My.Resources.ACTGroup, AddressOf GoToGroup))

            End If

            Return actions
        End Get
    End Property
    ''' <summary>
    ''' Loads the selected opportunities, keeps each ID once, then reloads them by the distinct IDs
    ''' as the current list. It shows the list view for two or more, the detail view for one, and no
    ''' view for none, though the current list is still replaced. This handler has no Try, so errors
    ''' reach the caller.
    ''' </summary>
    Private Sub GoToOpportunity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        'Handles clicking on the listview and the scheduler
        Dim opportunities As New ArrayList
        Dim ids As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
        For Each opportunity As Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, ids.ToArray)
            If Not opportunities.Contains(opportunity.ID) Then
                opportunities.Add(opportunity.ID)
            End If
        Next
        ' The list is fetched again from the distinct IDs, so repeated rows in the selection open
        ' each opportunity only once.
        Globals.ACTUI.ApplicationState.SetCurrentOpportunityList(Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, opportunities.ToArray(GetType(Guid))), Nothing)
        If opportunities.Count > 1 Then
            Globals.ACTUI.UIOpportunityManager.ShowListView()
        ElseIf opportunities.Count = 1 Then
            Globals.ACTUI.UIOpportunityManager.ShowDetailView()
        End If
    End Sub
    ''' <summary>
    ''' Collects each contact linked to any selected opportunity once, then sets the current contact
    ''' list with its lookup. It shows the list view for several contacts and the detail view for
    ''' one. Any exception is swallowed by the empty Catch.
    ''' </summary>
    Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Try
            Dim contacts As New ArrayList
            Dim ids As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
            For Each opportunity As Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, ids.ToArray)
                For Each contact As Contact In opportunity.GetContacts(Nothing)
                    If Not contacts.Contains(contact.ID) Then
                        contacts.Add(contact.ID)
                    End If
                Next
            Next
            ' ToArray(GetType(Guid)) turns the untyped ArrayList into the Guid array the ID lookup
            ' takes.
            Dim contactlist As ContactList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, contacts.ToArray(GetType(Guid)))
            Globals.ACTUI.ApplicationState.SetCurrentContactList(contactlist, Globals.ACTApp.Lookups.LookupContacts(contactlist))
            If contacts.Count > 1 Then
                Globals.ACTUI.UIContactManager.ShowListView()
            ElseIf contacts.Count = 1 Then
                Globals.ACTUI.UIContactManager.ShowDetailView()
            End If
        Catch ex As Exception
            'Handles clicking on the scheduler
        End Try

    End Sub
    ''' <summary>
    ''' Gathers the distinct companies linked to the selected opportunities and sets them as the
    ''' current company list. For one or more it selects the first company, refetching by ID each
    ''' time, before switching view. Errors are swallowed.
    ''' </summary>
    Private Sub GoToCompany(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Try
            Dim companies As New ArrayList
            Dim ids As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
            For Each opportunity As Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, ids.ToArray)
                For Each company As Company In opportunity.GetCompanies(Nothing)
                    If Not companies.Contains(company.ID) Then
                        companies.Add(company.ID)
                    End If
                Next
            Next
            Globals.ACTUI.ApplicationState.CurrentCompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, companies.ToArray(GetType(Guid)))

            If companies.Count > 1 Then
                Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, companies.ToArray(GetType(Guid)))(0))
                Globals.ACTUI.UICompanyManager.ShowListView()
            ElseIf companies.Count = 1 Then
                Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, companies.ToArray(GetType(Guid)))(0))
                Globals.ACTUI.UICompanyManager.ShowDetailView()
            End If
        Catch ex As Exception
            'Handles clicking on the scheduler
        End Try

    End Sub
    ''' <summary>
    ''' Gathers the distinct groups linked to the selected opportunities, shows the first and then
    ''' the list view. With no linked groups, indexing (0) fails and the empty Catch swallows it, so
    ''' nothing changes on screen.
    ''' </summary>
    Private Sub GoToGroup(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Try
            Dim groups As New ArrayList
            Dim ids As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)
            For Each opportunity As Opportunity In Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, ids.ToArray)
                For Each group As Group In opportunity.GetGroups(Nothing)
                    If Not groups.Contains(group.ID) Then
                        groups.Add(group.ID)
                    End If
                Next
            Next
            Globals.ACTUI.UIGroupManager.ShowGroup(Globals.ACTApp.Groups.GetGroupsByID(Nothing, groups.ToArray(GetType(Guid)))(0))
            Globals.ACTUI.UIGroupManager.ShowListView()
        Catch ex As Exception
            'Handles clicking on the scheduler
        End Try

    End Sub
#End Region


End Class
