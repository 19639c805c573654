' Defines a membership-renewal advanced query for contacts: it holds a join month and a date
' range, builds one SQL base query from them into the shared query engine, and points its query
' items at that query. Settings arrive either from the preferences dialog, whose OK close rebuilds
' the query, or from XML through Deserialize, which rebuilds it the same way; Serialize writes the
' same three values out. LoadQueries has to run before BaseQueries(0) is read, because it clears
' the engine's list and leaves a single entry. Right-click actions turn the selected rows into
' contact, company or opportunity lists in the host UI.
Imports Act.Framework
Imports System.Collections
Imports Act.Framework.Groups
Imports Act.Shared.Collections
Imports Act.Framework.MutableEntities
Imports Act.Framework.Contacts

Public Class JalbeDorAdvancedQueryInfo
	Inherits AdvancedQueryInfo

	''' <summary>
	''' Month number compared with DATEPART(m, Join Date) in the SQL, so only 1 through 12 can
	''' match; at its default of 0 no contact is listed.
	''' </summary>
	Public Property JoinDateMonth As Integer
	''' <summary>
	''' Both bounds default to 1 January of the current year. Because the payment filter is strictly
	''' between them, equal bounds make the exclusion subquery empty, so no contact is excluded for
	''' payments until a real range is set.
	''' </summary>
	Public Property StartDate As New Date(Now.Year, 1, 1)
	Public Property EndDate As New Date(Now.Year, 1, 1)

	Public Overrides ReadOnly Property Name() As String
		Get
			Return "Membership Renewals"
		End Get
	End Property

	Public Overrides ReadOnly Property Description() As String
		Get
			Return "Produces a list of contacts who joined within a specific month and have not paid a renewal fee for a given year."
		End Get
	End Property

	Public Overrides ReadOnly Property DisplayGroup() As String
		Get
			Return QUERY_CONTACT
		End Get
	End Property

	Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
		Get
			Return Globals.ComponentTypes.JalbeDorMembershipAdvancedQuery
		End Get
	End Property

	Public Overrides ReadOnly Property BaseTable() As String
		Get
			Return "CONTACT"
		End Get
	End Property

	Protected Overrides ReadOnly Property BaseTableDisplayName() As String
		Get
			Return "Contacts"
		End Get
	End Property

	''' <summary>
	''' The query is available in the WelvoVia edition, and otherwise only when the custom option
	''' "jalbedor" is on.
	''' </summary>
	Public Overrides ReadOnly Property IsAllowed() As Boolean
		Get
			If WelvoVia.Globals.IsWelvoViaEdition Then Return True

			If WelvoVia.Globals.CheckCustomOption("jalbedor") Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	''' <summary>
	''' Replaces the engine's whole BaseQueries list with this one query, built from the property
	''' values at the moment of the call. Earlier base queries are dropped, and callers read the
	''' result at index 0. It must run again after any property changes for the SQL to reflect them.
	''' </summary>
	Protected Sub LoadQueries()
		Globals.QueryEngine.BaseQueries.Clear()

		' Lists active contacts whose Join Date falls in JoinDateMonth, excluding Gold and
		' Platinum badges and anyone with a renewal, application, Membership Dues or Company
		' Replacement payment strictly between StartDate and EndDate. Both bounds are
		' exclusive: with a range of 1 Jan to 31 Dec, a payment dated 31 Dec does not exclude
		' the contact. The dates go into the SQL as text in the invariant yyyyMMdd HH:mm:ss
		' form.
		Dim sqlCreateYear As String = String.Format("SELECT CONTACT.CONTACTID, CONTACT.* FROM CONTACT WHERE CONTACT.UEStatus = 'Active' AND DATEPART(m, CONTACT.[Join Date]) = {0} AND NOT ISNULL(CONTACT.[Badge Color], '') = 'Gold' AND NOT ISNULL(CONTACT.[Badge Color], '') = 'Platinum' AND NOT CONTACT.CONTACTID IN (SELECT CONTACT.CONTACTID FROM CONTACT INNER JOIN CONTACT_TRANSACTIONS ON CONTACT.CONTACTID = CONTACT_TRANSACTIONS.CONTACTID INNER JOIN Transactions ON CONTACT_TRANSACTIONS.TransactionsID = Transactions.TransactionsID WHERE Transactions.[Date Paid] > '{1}' AND Transactions.[Date Paid] < '{2}' AND (Transactions.Type LIKE '%renewal%' OR Transactions.Type = 'Membership Dues' OR Transactions.Type = 'Company Replacement' OR Transactions.Type LIKE '%application%'))", JoinDateMonth, StartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), EndDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), Date.Now.Year)

		' ReturnEntity ties the results to the CONTACT table, and the query name matches this
		' component's Name.
		Globals.QueryEngine.BaseQueries.Add(New ACT.WelvoVia.QueryFramework.BaseQuery With {.Name = "Membership Renewals", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = "", .QuerySQL = sqlCreateYear})
	End Sub

	''' <summary>
	''' Builds the query from the current values before handing out the dialog, and hooks Closing so
	''' that settings accepted there take effect.
	''' </summary>
	Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
		Get
			LoadQueries()
			Dim aq As New JalbeDorAdvancedQueryPreferences()
			aq.SetComponent(Me)
			AddHandler aq.Closing, AddressOf aq_Closing
			Return aq
		End Get
	End Property

	''' <summary>
	''' The handler detaches itself first, so each dialog instance runs it at most once. On OK the
	''' query is rebuilt from the properties as they stand after the dialog, and the query items are
	''' pointed at the fresh entry. Any other result leaves the earlier query in place.
	''' </summary>
	Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
		RemoveHandler DirectCast(sender, System.Windows.Forms.Form).Closing, AddressOf aq_Closing
		Dim preferences As JalbeDorAdvancedQueryPreferences = DirectCast(sender, JalbeDorAdvancedQueryPreferences)
		If DirectCast(preferences, System.Windows.Forms.Form).DialogResult = Windows.Forms.DialogResult.OK Then
			LoadQueries()
			Me.QueryItems.BaseQuery = Globals.QueryEngine.BaseQueries(0)
		End If
	End Sub

	''' <summary>
	''' Writes an ACTComponent element carrying the numeric component type, with a nested element
	''' named after the type that holds the dates and the month as attributes; Deserialize reads
	''' this same shape back.
	''' </summary>
	Public Overrides Sub Serialize(ByRef xw As System.Xml.XmlWriter)
		xw.WriteStartElement("ACTComponent")
		xw.WriteAttributeString("Type", CInt(Me.ComponentType).ToString)
		xw.WriteStartElement(Me.ComponentType.ToString)
		xw.WriteAttributeString("StartDate", Me.StartDate.ToString)
		xw.WriteAttributeString("EndDate", Me.EndDate.ToString)
		xw.WriteAttributeString("JoinDateMonth", Me.JoinDateMonth)
		xw.WriteEndElement()
		xw.WriteEndElement()
	End Sub

	''' <summary>
	''' Reads forward until the reader sits on the element named after the component type, taking
	''' its three attributes there and passing over the ACTComponent element. A date that fails to
	''' parse falls back to 1 January of the current year. JoinDateMonth goes through CInt, which
	''' throws on a non-numeric value. Afterwards the query is rebuilt and assigned, as on an OK
	''' close of the dialog.
	''' </summary>
	Public Overrides Sub Deserialize(ByVal reader As System.Xml.XmlReader)
		Dim sStartDate As String
		Dim sEndDate As String
		Do
			reader.Read()
			If reader.NodeType = Xml.XmlNodeType.Element Then
				Select Case reader.LocalName
					Case "ACTComponent"
					Case Me.ComponentType.ToString
						sStartDate = reader("StartDate")
						sEndDate = reader("EndDate")
						If Not Date.TryParse(sStartDate, StartDate) Then StartDate = New Date(Now.Year, 1, 1)
						If Not Date.TryParse(sEndDate, EndDate) Then EndDate = New Date(Now.Year, 1, 1)
						Me.JoinDateMonth = CInt(reader("JoinDateMonth"))
				End Select
			End If
		Loop Until reader.LocalName = Me.ComponentType.ToString

		LoadQueries()

		Me.QueryItems.BaseQuery = Globals.QueryEngine.BaseQueries(0)
	End Sub

	''' <summary>
	''' Fields offered for graphing, all taken from the CONTACT table.
	''' </summary>
	Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
		Get
			Dim list As New ArrayList
			list.Add(GetField(BaseTable, "City"))
			list.Add(GetField(BaseTable, "Create Date"))
			list.Add(GetField(BaseTable, "ID/Status"))
			list.Add(GetField(BaseTable, "Record Manager"))
			list.Add(GetField(BaseTable, "State"))
			list.Add(GetField(BaseTable, "Referred By"))
			Return list
		End Get
	End Property

	''' <summary>
	''' Starting list columns, each 100 wide.
	''' </summary>
	Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
		Get
			Dim list As New ArrayList
			list.Add(New ListColumn(GetField(BaseTable, "Company"), 100))
			list.Add(New ListColumn(GetField(BaseTable, "Contact"), 100))
			list.Add(New ListColumn(GetField(BaseTable, "Phone"), 100))
			list.Add(New ListColumn(GetField(BaseTable, "Address 1"), 100))
			list.Add(New ListColumn(GetField(BaseTable, "City"), 100))
			list.Add(New ListColumn(GetField(BaseTable, "State"), 100))
			list.Add(New ListColumn(GetField(BaseTable, "E-mail"), 100))
			list.Add(New ListColumn(GetField(BaseTable, "ID/Status"), 100))
			Return list
		End Get
	End Property

	Public Overrides ReadOnly Property DefaultGraphCategoryField() As IField
		Get
			Return GetField(BaseTable, "Record Manager")
		End Get
	End Property

	Public Overrides ReadOnly Property DefaultGraphGroupField() As WelvoVia.IField
		Get
			' No grouping field is set for graphs by default.
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Double-clicking a row does nothing for this query.
	''' </summary>
	Public Overrides Sub DoubleClickAction(ByVal Component As Object)
	End Sub

	''' <summary>
	''' Looks up a single contact by ID and returns Nothing when no contact has that ID.
	''' </summary>
	Public Overrides Function GetComponent(ByVal ID As System.Guid) As Object
		Dim icon As MutableEntityList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, New Guid() {ID})
		If icon.Count > 0 Then Return icon.GetMutableEntity(0) Else Return Nothing
	End Function

	Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
		Get
			Dim actions As New List(Of RightClickAction)
			' Actions are offered only when ACTUI is set; otherwise the returned list is empty.
			If ACTUI IsNot Nothing Then
				actions.Add(New RightClickAction("Go To Contact", My.Resources.ACTContact, AddressOf GoToContact))
				actions.Add(New RightClickAction("-", Nothing))
				actions.Add(New RightClickAction("Go To Company", My.Resources.ACTCompany, AddressOf GoToCompany))
				actions.Add(New RightClickAction("Go To Opportunity", My.Resources.ACTOpportunity, AddressOf GoToOpportunity))
			End If
			Return actions
		End Get
	End Property

	''' <summary>
	''' Resolves the selected rows to contacts, so only IDs that exist as contacts are kept, and
	''' makes them the current contact list. It then opens the list view for several contacts or the
	''' detail view for one. With none, the list is still set but the view does not change.
	''' </summary>
	Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Dim alRecordIDs As New ArrayList
		Dim alIDs As List(Of Guid) = GetSelectedRecordIDs(e.SelectedObjects)
		For Each cont As Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, alIDs.ToArray)
			alRecordIDs.Add(cont.ID)
		Next
		Globals.ACTUI.ApplicationState.SetCurrentContactList(Globals.ACTApp.Contacts.GetContactsByID(Nothing, alRecordIDs.ToArray(GetType(System.Guid))), Nothing)
		If alRecordIDs.Count > 1 Then
			Globals.ACTUI.UIContactManager.ShowListView()
		ElseIf alRecordIDs.Count = 1 Then
			Globals.ACTUI.UIContactManager.ShowDetailView()
		End If
	End Sub

	''' <summary>
	''' Collects every opportunity of each selected contact, so two contacts with three
	''' opportunities each give six IDs and the list view. Exactly one opportunity in total opens
	''' the detail view instead.
	''' </summary>
	Private Sub GoToOpportunity(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Dim alRecordIDs As New ArrayList
		Dim alIDs As List(Of Guid) = GetSelectedRecordIDs(e.SelectedObjects)
		For Each cont As Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, alIDs.ToArray)
			For Each opp As Act.Framework.Opportunities.Opportunity In cont.GetOpportunities(Nothing, Nothing)
				alRecordIDs.Add(opp.ID)
			Next
		Next
		Globals.ACTUI.ApplicationState.SetCurrentOpportunityList(Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, alRecordIDs.ToArray(GetType(System.Guid))), Nothing)
		If alRecordIDs.Count > 1 Then
			Globals.ACTUI.UIOpportunityManager.ShowListView()
		ElseIf alRecordIDs.Count = 1 Then
			Globals.ACTUI.UIOpportunityManager.ShowDetailView()
		End If
	End Sub

	''' <summary>
	''' Maps each selected contact to its company through CompanyID, adding the ID once per contact.
	''' Two contacts at the same company therefore give a count of 2 and the list view. ShowCompany
	''' receives the first looked-up company before the view switches, and any exception ends the
	''' action without a message.
	''' </summary>
	Private Sub GoToCompany(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Try
			Dim alRecordIDs As New ArrayList
			Dim alIDs As List(Of Guid) = GetSelectedRecordIDs(e.SelectedObjects)
			For Each cont As Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, alIDs.ToArray)
				For Each comp As Act.Framework.Companies.Company In Globals.ACTApp.Companies.GetCompaniesByID(Nothing, New Guid() {cont.CompanyID})
					alRecordIDs.Add(comp.ID)
				Next
			Next
			Globals.ACTUI.ApplicationState.CurrentCompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, alRecordIDs.ToArray(GetType(System.Guid)))
			If alRecordIDs.Count > 1 Then
				Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, alRecordIDs.ToArray(GetType(System.Guid)))(0))
				Globals.ACTUI.UICompanyManager.ShowListView()
			ElseIf alRecordIDs.Count = 1 Then
				Globals.ACTUI.UICompanyManager.ShowCompany(Globals.ACTApp.Companies.GetCompaniesByID(Nothing, alRecordIDs.ToArray(GetType(System.Guid)))(0))
				Globals.ACTUI.UICompanyManager.ShowDetailView()
			End If
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Gathers the dynamic groups that each selected contact belongs to, shows the first of them,
	''' then switches to the group list view. Any exception ends the action without a message.
	''' </summary>
	Private Sub GoToGroup(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Try
			Dim alRecordIDs As New ArrayList
			Dim alIDs As List(Of Guid) = GetSelectedRecordIDs(e.SelectedObjects)
			For Each cont As Contact In Globals.ACTApp.Contacts.GetContactsByID(Nothing, alIDs.ToArray)
				For Each grp As Group In Globals.ACTApp.Groups.GetContactDynamicGroupMembership(cont, Nothing)
					alRecordIDs.Add(grp.ID)
				Next
			Next
			Globals.ACTUI.UIGroupManager.ShowGroup(Globals.ACTApp.Groups.GetGroupsByID(Nothing, alRecordIDs.ToArray(GetType(System.Guid)))(0))
			Globals.ACTUI.UIGroupManager.ShowListView()
		Catch ex As Exception
		End Try
	End Sub

End Class
