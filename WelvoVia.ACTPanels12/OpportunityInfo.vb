' Lists opportunity records for a legacy panel, filtered by process, stage, record manager, status
' and a date range, and computes per-manager KPIs over them. FilterCriteria turns the ShowOpen,
' ShowWon, ShowLost, Process and Stages settings into framework criteria, and the Components
' getter passes those criteria to the opportunity query when the inherited Components value is
' empty. The KPI handlers loop over Components and total values by manager display name.
' Right-click handlers act on the Tag objects of the selected list items. InnerSerialize and
' InnerDeserialize save and restore the filter settings as a nested Opportunity XML element.
Imports Act.Framework
Imports Act.Framework.Opportunities
Imports Act.Framework.Entities
Imports Act.Framework.Persistence
Imports System.Xml
Imports System.Reflection
Imports Act.Shared.Collections

Public Class OpportunityInfo
    Inherits ACTEntityComponent
    ''' <summary>
    ''' The "Today" string is the starting date used when no other date is set for the date filter.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultDateFrom() As String
        Get
            Return "Today"
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Opportunity"
        End Get
    End Property
    Public Overrides ReadOnly Property Description() As String
        Get
            ' The text is assembled from Globals values on every read, so changing the query
            ' feature name also changes this message.
            Return "This item is no longer officially supported.  Use " & Globals.QueryFeatureName & " instead." &
            Globals.LineBreak &
            "Selecting Opportunity allows users to view filtered opportunities."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return Globals.STR_ComponentLegacyGroup
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.Opportunity
        End Get
    End Property

	Public Overrides ReadOnly Property IsAllowed As Boolean
		Get
			' Both conditions must hold, so without a running application object the component is
			' reported as not allowed even when the version check passes.
			Return Globals.IsVersionAllowed AndAlso Globals.ACTApp IsNot Nothing
		End Get
	End Property

	Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
		Get
			' A new preferences form is built on every read and bound to this instance through
			' SetComponent, so its edits apply to this component.
			Dim ipf As New OpportunityListPreferences
			ipf.SetComponent(Me)
			Return ipf
		End Get
	End Property

    Public Overrides ReadOnly Property fdRecordManager As IField
        Get
            ' The record manager field is looked up by its internal name "Manager", not by a
            ' display name.
            Return ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.Name, "Manager")
        End Get
    End Property

    ''' <summary>
    ''' The field list covers opportunity, contact, company and activity fields, in that order.
    ''' </summary>
    Public Overrides ReadOnly Property Fields() As System.Collections.ICollection
        Get
            Dim fieldList As New ArrayList
            fieldList.AddRange(ACTComponentController.GetOpportunityFields)
            fieldList.AddRange(ACTComponentController.GetContactFields)
            fieldList.AddRange(ACTComponentController.GetCompanyFields)
            fieldList.AddRange(ACTComponentController.GetActivityFields)
            ' Icon margin fields are added only when either of the two custom options is set.
            If WelvoVia.Globals.CheckCustomOption("Icon") OrElse WelvoVia.Globals.CheckCustomOption("WelvoVia") Then
                fieldList.AddRange(ACTComponentController.GetIconIdentityMarginFields)
            End If
            Return fieldList
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
        Get
            ' Some columns are looked up by internal name and others by display name, so each
            ' string must match the lookup kind passed next to it.
            Dim Fields As New ArrayList
            Fields.Add(New ListColumn(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.Name, "EstimatedCloseDate"), Globals.DefaultColumnWidth))
            Fields.Add(New ListColumn(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Company"), Globals.DefaultColumnWidth))
            Fields.Add(New ListColumn(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Contact"), Globals.DefaultColumnWidth))
            Fields.Add(New ListColumn(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Stage"), Globals.DefaultColumnWidth))
            Fields.Add(New ListColumn(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Total"), Globals.DefaultColumnWidth))
            ' This is the only default column taken from the contact component rather than the
            ' opportunity component.
            Fields.Add(New ListColumn(ACTComponentController.GetField(Globals.ComponentTypes.Contact, ACTComponentController.FieldNameType.Name, "TBL_CONTACT.CATEGORY"), Globals.DefaultColumnWidth))
            Fields.Add(New ListColumn(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Record Manager"), Globals.DefaultColumnWidth))
            Return Fields
        End Get
    End Property

    ''' <summary>
    ''' The date range in FilterCriteria is applied to this field.
    ''' </summary>
    Public Overrides ReadOnly Property DateField As ACTField
        Get
            ' When no date field has been chosen, the estimated close date field is looked up
            ' again on each read and is not stored in the backing field.
            If _DateField Is Nothing Then
                Return CType(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.Name, "EstimatedCloseDate"), ACTField)
            End If
            Return _DateField
        End Get
    End Property

    Private _Process As String
    ''' <summary>
    ''' A non-empty process name adds an equality filter on the process field and is also the
    ''' condition for writing Stages to XML.
    ''' </summary>
    Public Property Process() As String
        Get
            Return _Process
        End Get
        Set(ByVal value As String)
            _Process = value
        End Set
    End Property

    Private _ShowOpen As Boolean
    ''' <summary>
    ''' The three Show flags select which status codes FilterCriteria asks for and which status KPIs
    ''' the KPIs property offers.
    ''' </summary>
    Public Property ShowOpen() As Boolean
        Get
            Return _ShowOpen
        End Get
        Set(ByVal value As Boolean)
            _ShowOpen = value
        End Set
    End Property

    Private _ShowWon As Boolean
    Public Property ShowWon() As Boolean
        Get
            Return _ShowWon
        End Get
        Set(ByVal value As Boolean)
            _ShowWon = value
        End Set
    End Property

    Private _ShowLost As Boolean
    Public Property ShowLost() As Boolean
        Get
            Return _ShowLost
        End Get
        Set(ByVal value As Boolean)
            _ShowLost = value
        End Set
    End Property

    Private _Stages() As String
    ''' <summary>
    ''' Stages never returns Nothing: a missing array reads as empty, so callers can test Length
    ''' without a null check.
    ''' </summary>
    Public Property Stages() As String()
        Get
            If _Stages Is Nothing Then Return New String() {}
            Return _Stages
        End Get
        Set(ByVal value As String())
            _Stages = value
        End Set
    End Property

    ''' <summary>
    ''' A new criteria list is built on every read, so changes to the filter properties take effect
    ''' on the next query.
    ''' </summary>
    Public Overrides ReadOnly Property FilterCriteria() As Act.Framework.IFilterCriteria()
        Get
            _FilterCriteria = New ArrayList
            Dim dfdDate As Act.Framework.ComponentModel.DBFieldDescriptor
            Dim List As New System.Collections.ArrayList
            ' The status codes 0, 1 and 2 are paired with the open, won and lost switches. For
            ' example, ShowWon and ShowLost give {1, 2}.
            If ShowOpen Then List.Add(0)
            If ShowWon Then List.Add(1)
            If ShowLost Then List.Add(2)
            ' With all three switches off, the list falls back to {0}, so the status filter is
            ' never empty.
            If List.Count = 0 Then List.Add(0)
            Dim fdProcess As Act.Framework.ComponentModel.DBFieldDescriptor = ACTApp.Opportunities.GetProcessFieldDescriptor
            Dim fdStatus = ACTApp.Opportunities.GetStatusFieldDescriptor
            dfdDate = DateField.FieldDescriptor
            Dim fdStage = ACTApp.Opportunities.GetStageFieldDescriptor(False)
            Dim fdRecordManager = ACTApp.Opportunities.GetRecordManagerFieldDescriptor
            ' The process and stage filters are independent, so stages can narrow the results even
            ' when no process is set.
            If Not String.IsNullOrEmpty(Process) Then _FilterCriteria.Add(New ComparisonFilterCriteria(fdProcess, ComparisonFilterCriteria.Operation.EqualTo, Process))
            If Stages.Length <> 0 Then _FilterCriteria.Add(New InFilterCriteria(fdStage, Stages))
            If UserNames.Length <> 0 Then _FilterCriteria.Add(New InFilterCriteria(fdRecordManager, UserNames))
            ' The status and date criteria are added on every read, while the process, stage and
            ' record manager criteria are added only when they have values.
            _FilterCriteria.Add(New InFilterCriteria(fdStatus, List.ToArray(GetType(Integer))))
            _FilterCriteria.Add(New DateFilterCriteria(dfdDate, DateFrom, DateTo))
            Return _FilterCriteria.ToArray(GetType(IFilterCriteria))
        End Get
    End Property

    ''' <summary>
    ''' Each item in the collection is cast to Opportunity, so the argument must hold only
    ''' opportunities. An empty collection gives 0.
    ''' </summary>
    Public Shared Function GetOpportunitiesTotal(ByVal Components As System.Collections.ICollection) As Double
        Dim ProductTotal As Double = 0
        For Each Opp As Opportunity In Components
            ProductTotal += Opp.ProductTotal
        Next
        Return ProductTotal
    End Function

    Public Overrides Sub DoubleClickAction(ByVal Opportunity As Object)
        ' Double-click opens the opportunity only when a UI object exists, so the component does
        ' nothing on double-click without one.
        If ACTUI IsNot Nothing Then ACTUI.UIOpportunityManager.ShowOpportunity(Opportunity)
    End Sub
    ''' <summary>
    ''' Each action is bound to a private handler in this class, and the handler receives the
    ''' selected list items in its event arguments.
    ''' </summary>
    Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
        Get
            Dim list As New List(Of RightClickAction)
            list.Add(New RightClickAction("Update Record Manager", AddressOf UpdateRecordManager))
            list.Add(New RightClickAction("Update Stage", AddressOf UpdateStage))
            list.Add(New RightClickAction("Update Status", AddressOf UpdateStatus))
            list.Add(New RightClickAction("Delete Opportunity", AddressOf DeleteOpportunity))
            list.Add(New RightClickAction("Update Fields", AddressOf UpdateFields))
            ' Create Follow Up and Go To Contact need the UI object, and Create Follow Up is
            ' offered only when the sample holds exactly one item.
            If ACTUI IsNot Nothing Then
                If SampleData.Count = 1 Then list.Add(New RightClickAction("Create Follow Up", AddressOf CreateFollowUp))
                list.Add(New RightClickAction("Go To Contact", AddressOf GoToContact))
            End If
            Return list
        End Get
    End Property
    ''' <summary>
    ''' The four Update handlers differ only in the field name the UpdateFields dialog starts on.
    ''' Here the dialog starts on the estimated close date.
    ''' </summary>
    Private Sub UpdateFields(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Dim list As ArrayList = GetSelectedComponents(e.SelectedObjects)
        Dim uf As New UpdateFields
        uf.Objects = list
        uf.DefaultFieldName = "EstimatedCloseDate"
        uf.ShowDialog()

    End Sub
    Private Sub UpdateRecordManager(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Dim list As ArrayList = GetSelectedComponents(e.SelectedObjects)
        Dim uf As New UpdateFields
        uf.Objects = list
        uf.DefaultFieldName = "Manager"
        uf.ShowDialog()
    End Sub
    Private Sub UpdateStage(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Dim list As ArrayList = GetSelectedComponents(e.SelectedObjects)
		Dim uf As New UpdateFields
		uf.Objects = list
        uf.DefaultFieldName = "Stage"
		uf.ShowDialog()
	End Sub
    Private Sub UpdateStatus(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Dim list As ArrayList = GetSelectedComponents(e.SelectedObjects)
        Dim uf As New UpdateFields
        uf.Objects = list
        uf.DefaultFieldName = "Status"
        uf.ShowDialog()
    End Sub

    ''' <summary>
    ''' The handler checks the count again because it works only for exactly one selected
    ''' opportunity, and a larger selection does nothing.
    ''' </summary>
    Private Sub CreateFollowUp(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        Dim list As ArrayList = GetSelectedComponents(e.SelectedObjects)
        If list.Count = 1 Then
            Dim idList As New ArrayList
            Dim lsContact As Global.Act.Framework.Contacts.ContactList
            ' The IDs of the opportunity's contacts are collected so that the contact list passed
            ' to the scheduler can be loaded by ID.
            For Each Cont As Global.Act.Framework.Contacts.Contact In CType(list(0), Opportunity).GetContacts(Nothing)
                idList.Add(Cont.ID)
            Next
            lsContact = ACTApp.Contacts.GetContactsByID(Nothing, idList.ToArray(GetType(Guid)))
            ' The follow-up is a standard Call activity with both start and end set to the current
            ' time, so the scheduling dialog opens with those values filled in.
            ACTUI.UIActivityManager.ScheduleNewActivity(ACTApp.Activities.GetActivityType(Act.Framework.Activities.StandardActivityType.Call), Now, Now, lsContact)
        End If
    End Sub
    Private Sub DeleteOpportunity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        ' The selection is resolved twice, once for the count and again for the loop. Nothing is
        ' deleted unless the user answers Yes.
        If GetSelectedComponents(e.SelectedObjects).Count > 0 Then
            If MsgBox("Warning: This will delete all selected opportunities.  Are you sure that you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                For Each Opp As Opportunity In GetSelectedComponents(e.SelectedObjects)
                    If Opp IsNot Nothing Then
                        ' Each delete has its own Try block, so a failure is reported through
                        ' ErrorController and the loop goes on to the remaining opportunities.
                        Try
                            ACTApp.Opportunities.DeleteEntity(Opp)
                        Catch ex As Exception
                            ErrorController.HandleError(ex, "Could not Delete Opportunity")
                        End Try
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' The contacts of every selected opportunity are merged into one contact list. A contact
    ''' linked to more than one selected opportunity adds its ID more than once.
    ''' </summary>
    Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        If GetSelectedComponents(e.SelectedObjects).Count > 0 Then
            Dim idList As New ArrayList
            Dim lsContact As Global.Act.Framework.Contacts.ContactList
            For Each Opp As Opportunity In GetSelectedComponents(e.SelectedObjects)
                If Opp IsNot Nothing Then
                    For Each Cont As Global.Act.Framework.Contacts.Contact In Opp.GetContacts(Nothing)
                        idList.Add(Cont.ID)
                    Next
                End If
            Next
            lsContact = ACTApp.Contacts.GetContactsByID(Nothing, idList.ToArray(GetType(Guid)))
            ACTUI.ApplicationState.SetCurrentContactList(lsContact, ACTApp.Lookups.LookupContacts(lsContact))
            ' The choice depends on the number of collected IDs, not distinct contacts. For
            ' example, two opportunities sharing one contact give 2 IDs and open the list view,
            ' while zero or one ID opens the detail view.
            If idList.Count > 1 Then
                ACTUI.UIContactManager.ShowListView()
            Else
                ACTUI.UIContactManager.ShowDetailView()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each selected object must be a ListViewItem, because the loop casts it, and items with no
    ''' Tag are skipped. The result holds the Tag objects in selection order.
    ''' </summary>
    Protected Overridable Function GetSelectedComponents(ByVal SelectedObjects As System.Collections.ICollection) As ArrayList
        Dim selectedObjectList As New ArrayList
        For Each item As ListViewItem In SelectedObjects
            If item.Tag IsNot Nothing Then
                selectedObjectList.Add(item.Tag)
            End If
        Next
        Return selectedObjectList
    End Function

    ''' <summary>
    ''' "# of Opps" is always offered. The other KPIs depend on the Show flags, and the winning
    ''' ratio needs both won and lost shown.
    ''' </summary>
    Public Overrides ReadOnly Property KPIs() As System.Collections.Generic.List(Of KPI)
        Get
            Dim list As New List(Of KPI)
            ' All count KPIs share one handler, which reads the words Won, Lost and Open in the
            ' KPI name, so renaming a label changes what it counts.
            list.Add(New KPI("# of Opps", AddressOf KPINumOpportunities))

            If ShowOpen Then list.Add(New KPI("# Open Opps", AddressOf KPINumOpportunities))
            If ShowWon Then list.Add(New KPI("# Won Opps", AddressOf KPINumOpportunities))
            If ShowLost Then list.Add(New KPI("# Lost Opps", AddressOf KPINumOpportunities))

            If ShowOpen Then list.Add(New KPI("$ Open Opps", True, AddressOf KPIAmtOpportunities))
            If ShowWon Then list.Add(New KPI("$ Won Opps", True, AddressOf KPIAmtOpportunities))
            If ShowLost Then list.Add(New KPI("$ Lost Opps", True, AddressOf KPIAmtOpportunities))

            If ShowOpen Then list.Add(New KPI("$ Weighted Open Opps", True, AddressOf KPIAmtOpportunities))
            If ShowWon Then list.Add(New KPI("$ Weighted Won Opps", True, AddressOf KPIAmtOpportunities))
            If ShowLost Then list.Add(New KPI("$ Weighted Lost Opps", True, AddressOf KPIAmtOpportunities))

            If ShowWon Then list.Add(New KPI("Average Sale", True, AddressOf KPIAvgSale))
            If ShowWon AndAlso ShowLost Then list.Add(New KPI("Winning Ratio", False, AddressOf KPIWinningRatio))
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Every user starts at 0, so managers with no matching opportunities still appear.
    ''' Opportunities whose manager name matches no user's display name are ignored.
    ''' </summary>
    Private Function KPINumOpportunities(ByVal sender As Object, ByVal e As KPI.KPIEventHandlerEventArgs) As KPI.KPIReturnSet

      Dim summaries As New Dictionary(Of String, Double)
      Dim userLookup As New Dictionary(Of String, Act.Framework.Users.User)

      For Each currentUser As Act.Framework.Users.User In Me.Users
          ' Display names are used as dictionary keys, so two users with the same display name
          ' make Add throw.
          summaries.Add(currentUser.DisplayName, 0)
          userLookup.Add(currentUser.DisplayName, currentUser)
      Next

      Dim wonOnly As Boolean
      Dim lostOnly As Boolean
      Dim openOnly As Boolean
      Dim all As Boolean

      ' Won is tested before Lost and Open, so a name containing more than one of these words is
      ' treated by the first match, and a name with none counts every opportunity.
      If e.KPIName.Contains("Won") Then
          wonOnly = True
      ElseIf e.KPIName.Contains("Lost") Then
          lostOnly = True
      ElseIf e.KPIName.Contains("Open") Then
          openOnly = True
      Else
          all = True
      End If


      For Each opp As Opportunity In Me.Components
          ' The all flag bypasses the status test, so "# of Opps" counts every loaded opportunity
          ' regardless of status.
          If all OrElse (wonOnly AndAlso opp.Status = OpportunityStatus.Won) OrElse (lostOnly AndAlso opp.Status = OpportunityStatus.Lost) OrElse (openOnly AndAlso opp.Status = OpportunityStatus.Open) Then
              If userLookup.ContainsKey(opp.Manager) Then
                  If Not summaries.ContainsKey(opp.Manager) Then
                      summaries.Add(opp.Manager, 1)
                  Else
                      summaries(opp.Manager) += 1
                  End If
              End If
          End If
      Next

      Return New KPI.KPIReturnSet(summaries)

    End Function

    ''' <summary>
    ''' The ratio is the percentage of each manager's opportunities that are Won, rounded to two
    ''' places. For example, 3 won and 1 other gives 3 / 4 * 100 = 75.
    ''' </summary>
    Private Function KPIWinningRatio(ByVal sender As Object, ByVal e As KPI.KPIEventHandlerEventArgs) As KPI.KPIReturnSet
        Dim won As New Dictionary(Of String, Double)
        Dim lost As New Dictionary(Of String, Double)
        Dim summaries As New Dictionary(Of String, Double)
        Dim userLookup As New Dictionary(Of String, Act.Framework.Users.User)

        For Each currentUser As Act.Framework.Users.User In Me.Users
            won.Add(currentUser.DisplayName, 0)
            lost.Add(currentUser.DisplayName, 0)
            summaries.Add(currentUser.DisplayName, 0)
            userLookup.Add(currentUser.DisplayName, currentUser)
        Next

        For Each opp As Opportunity In Me.Components
            Dim manager As String = opp.Manager
            If userLookup.ContainsKey(manager) Then
                ' Every status other than Won is added to the lost count, so open opportunities in
                ' the loaded set also lower the ratio.
                If opp.Status = OpportunityStatus.Won Then
                    If Not won.ContainsKey(manager) Then
                        won.Add(manager, 1)
                    Else
                        won(manager) += 1
                    End If
                Else
                    If Not lost.ContainsKey(manager) Then
                        lost.Add(manager, 1)
                    Else
                        lost(manager) += 1
                    End If
                End If
            End If
        Next

        Dim total As Decimal
        Dim mgr As String

        ' The won and lost dictionaries are filled from the same user list and only matched
        ' managers are added to them, so each key in won also exists in lost.
        For Each mgr In won.Keys
            total = won(mgr) + lost(mgr)
            ' A manager with no matching opportunities has a total of 0 and gets 0 instead of
            ' dividing by zero.
            If total <> 0 Then
                summaries(mgr) = System.Math.Round((won(mgr) / total) * 100, 2)
            Else
                summaries(mgr) = 0
            End If
        Next

        Return New KPI.KPIReturnSet(summaries)


    End Function

    ''' <summary>
    ''' One handler serves the plain and weighted amount KPIs. It chooses the status from the words
    ''' in the KPI name and, when the name contains Weighted, sums WeightedTotal instead of
    ''' ProductTotal.
    ''' </summary>
    Private Function KPIAmtOpportunities(ByVal sender As Object, ByVal e As KPI.KPIEventHandlerEventArgs) As KPI.KPIReturnSet

        Dim wonOnly As Boolean
        Dim lostOnly As Boolean
        Dim openOnly As Boolean
        Dim summaries As New Dictionary(Of String, Double)
        Dim all As Boolean
        Dim userLookup As New Dictionary(Of String, Act.Framework.Users.User)
        Dim weighted As Boolean

        For Each currentUser As Act.Framework.Users.User In Me.Users
            summaries.Add(currentUser.DisplayName, 0)
            userLookup.Add(currentUser.DisplayName, currentUser)
        Next


        If e.KPIName.Contains("Won") Then
            wonOnly = True
        ElseIf e.KPIName.Contains("Lost") Then
            lostOnly = True
        ElseIf e.KPIName.Contains("Open") Then
            openOnly = True
        Else
            all = True
        End If

        ' The Weighted test is independent of the status test. For example, "$ Weighted Won Opps"
        ' sums the weighted totals of won opportunities only.
        If e.KPIName.Contains("Weighted") Then
            weighted = True
        Else
            weighted = False
        End If

        For Each opp As Opportunity In Me.Components
            If all OrElse (wonOnly AndAlso opp.Status = OpportunityStatus.Won) OrElse (lostOnly AndAlso opp.Status = OpportunityStatus.Lost) OrElse (openOnly AndAlso opp.Status = OpportunityStatus.Open) Then
                Dim mgr As String = opp.Manager
                ' The product total passes through a Decimal local before it is added to the
                ' Double dictionary.
                Dim total As Decimal = opp.ProductTotal

                If userLookup.ContainsKey(mgr) Then
                    If Not summaries.ContainsKey(mgr) Then
                        If weighted Then
                            summaries.Add(mgr, opp.WeightedTotal)
                        Else
                            summaries.Add(mgr, total)
                        End If
                    Else
                        If weighted Then
                            summaries(mgr) += opp.WeightedTotal
                        Else
                            summaries(mgr) += total
                        End If
                    End If
                End If
            End If
        Next

        Return New KPI.KPIReturnSet(summaries)
    End Function

	''' <summary>
	''' The average is the mean ProductTotal of each manager's won opportunities. For example, won
	''' totals of 100 and 300 give (100 + 300) / 2 = 200, and a manager with no wins gets 0.
	''' </summary>
	Private Function KPIAvgSale(ByVal sender As Object, ByVal e As KPI.KPIEventHandlerEventArgs) As KPI.KPIReturnSet
		Dim summaries As New Dictionary(Of String, Double)
		Dim wonSummaries As New Dictionary(Of String, System.Collections.ArrayList)
		Dim userLookup As New Dictionary(Of String, Act.Framework.Users.User)

		For Each currentUser As Act.Framework.Users.User In Me.Users
			summaries.Add(currentUser.DisplayName, 0)
			' Each user starts with an empty list, so every user gets an entry in the result even
			' with no won opportunities.
			wonSummaries.Add(currentUser.DisplayName, New ArrayList())
			userLookup.Add(currentUser.DisplayName, currentUser)
		Next

		For Each opp As Opportunity In Me.Components
			If opp.Status = OpportunityStatus.Won Then
				Dim manager As String = opp.Manager
				If userLookup.ContainsKey(manager) Then
					If Not wonSummaries.ContainsKey(manager) Then
						Dim mgrList As New ArrayList()
						mgrList.Add(opp)
						wonSummaries.Add(manager, mgrList)
					Else
						wonSummaries(manager).Add(opp)
					End If
				End If
			End If
		Next
		For Each mgr As String In wonSummaries.Keys
			If Not summaries.ContainsKey(mgr) Then summaries.Add(mgr, 0)
			If wonSummaries(mgr).Count > 0 Then
				' The per-manager total comes from GetOpportunitiesTotal, so the average uses the
				' same ProductTotal values as the other amount KPIs.
				summaries(mgr) = GetOpportunitiesTotal(wonSummaries(mgr)) / wonSummaries(mgr).Count
			Else
				summaries(mgr) = 0
			End If
		Next
		Return New KPI.KPIReturnSet(summaries)
	End Function

	''' <summary>
	''' A collection set through the setter is returned unchanged. Otherwise the getter runs the
	''' query, raising the begin and complete events around it.
	''' </summary>
	Public Overrides Property Components() As System.Collections.ICollection
		Get
			' The query result is returned but not stored in the base property, so each read while
			' the base value is Nothing runs the query again.
			If MyBase.Components IsNot Nothing Then Return MyBase.Components
			onRetrieveDataBegin(Me, New System.EventArgs())
			Dim opportunitiesByContact As OpportunityList = Nothing
			' Without a group, the query covers all opportunities that match the criteria. With a
			' group, it covers only the opportunities of the group's contacts.
			If Group Is Nothing Then
				Try
					opportunitiesByContact = ACTApp.Opportunities.GetOpportunities(Nothing, FilterCriteria)
                Catch ex As InvalidOperationException
                    ' A "Collection was modified" error runs the query once more. Any
                    ' other InvalidOperationException, and any SqlException, leaves the result
                    ' Nothing.
                    If ex.Message.Contains("Collection was modified") Then
                        opportunitiesByContact = ACTApp.Opportunities.GetOpportunities(Nothing, FilterCriteria)
                    End If
                Catch ex As System.Data.SqlClient.SqlException
					' A SqlException goes to ShowTimeoutError with a context label and leaves the
					' result Nothing, so callers must handle a Nothing collection.
					ShowTimeoutError(ex, "OpportunityInfo - No Group")
				End Try
			Else
				Try
					' On the group path only SqlException is caught, and no retry is attempted.
					opportunitiesByContact = ACTApp.Opportunities.GetOpportunitiesByGroupContacts(Group, Nothing, FilterCriteria)
				Catch ex As System.Data.SqlClient.SqlException
					ShowTimeoutError(ex, "OpportunityInfo - Group")
				End Try
			End If
			' The complete event is raised even when a query failed, so every begin event is
			' matched by a complete event.
			onRetrieveDataComplete(Me, New System.EventArgs())
			Return opportunitiesByContact
		End Get
		Set(value As System.Collections.ICollection)
			MyBase.Components = value
		End Set
	End Property

    Protected Overrides Sub InnerSerialize(ByRef xw As System.Xml.XmlWriter)
        ' The base data is written first, and the Opportunity element follows. InnerDeserialize
        ' reads them back in that order.
        MyBase.InnerSerialize(xw)
        xw.WriteStartElement("Opportunity")
        ' The flags are written with CStr, and CBool reads them back as the same Boolean values.
        xw.WriteAttributeString("ShowOpen", CStr(ShowOpen))
        xw.WriteAttributeString("ShowWon", CStr(ShowWon))
        xw.WriteAttributeString("ShowLost", CStr(ShowLost))
        ' Stages are written only inside a Process element, so stages saved without a process name
        ' are lost on reload.
        If Process <> "" Then
            xw.WriteStartElement("Process")
            xw.WriteAttributeString("Name", Process)
            If Stages.Length > 0 Then
                xw.WriteStartElement("Stages")
                For Each item As String In Stages
                    xw.WriteStartElement("Stage")
                    xw.WriteAttributeString("Name", item)
                    xw.WriteEndElement()
                Next
                xw.WriteEndElement()
            End If
            xw.WriteEndElement()
        End If
        xw.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Reads nodes after the base data until the end of the Opportunity element, or until that
    ''' element is found empty. Element names must match those written by InnerSerialize.
    ''' </summary>
    Protected Overrides Sub InnerDeserialize(ByVal reader As System.Xml.XmlReader)
        MyBase.InnerDeserialize(reader)
        ' This local ArrayList has the same name as the Stages property, so the property is
        ' reached through Me.Stages.
        Dim Stages As ArrayList
        Dim ElementName As String
        Dim InnerElementName As String
        Do
            reader.Read()
            If reader.NodeType = XmlNodeType.Element Then
                ElementName = reader.LocalName
                If ElementName = "Opportunity" Then
                    ShowOpen = CBool(reader.Item("ShowOpen"))
                    ShowWon = CBool(reader.Item("ShowWon"))
                    ShowLost = CBool(reader.Item("ShowLost"))
                ElseIf ElementName = "Process" Then
                    Process = reader.Item("Name")
                    Stages = New ArrayList
                    ' An empty Process element has no children, so the inner loop is skipped and
                    ' Stages becomes an empty array.
                    If Not reader.IsEmptyElement Then
                        Do
                            ' The inner loop reads up to the Process end tag and keeps the Name
                            ' attribute of each Stage element. The Stages wrapper element is
                            ' skipped because its name is not Stage.
                            reader.Read()
                            InnerElementName = reader.LocalName
                            If InnerElementName = "Stage" Then Stages.Add(reader.Item("Name"))
                        Loop While Not (reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "Process")
                    End If
                    Me.Stages = CType(Stages.ToArray(GetType(String)), String())
                End If
            End If
        Loop While Not (reader.LocalName = "Opportunity" AndAlso (reader.NodeType = XmlNodeType.EndElement OrElse reader.IsEmptyElement))
    End Sub

    Public Overrides ReadOnly Property DefaultGraphCategoryField As IField
        Get
            ' The graph groups values by record manager by default, matching how the KPIs group
            ' results by manager.
            Return ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Record Manager")
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphGroupField As IField
        Get
            Return MyBase.DefaultGraphGroupField
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphValueField As IField
        Get
            Return ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Total")
        End Get
    End Property

    Public Overrides ReadOnly Property GraphShortFieldList As System.Collections.ICollection
        Get
            Dim list As New ArrayList
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Actual Close Date"))
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Competitor"))
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Create Date"))
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Estimated Close Date"))
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Record Manager"))
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Process"))
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Stage"))
            list.Add(ACTComponentController.GetField(Globals.ComponentTypes.Opportunity, ACTComponentController.FieldNameType.DisplayName, "Status"))
            ' The contact query component's short graph fields are added after the opportunity
            ' fields, so opportunity graphs can also use contact fields.
            list.AddRange(New ContactQueryInfo().GraphShortFieldList)
            Return list
        End Get
    End Property
End Class
