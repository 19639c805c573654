' Provides the group flavour of an advanced query component. It reports fixed metadata (the GROUP
' base table, the Record Manager graph category and default list columns), and reloads the shared
' query engine's base queries whenever its properties form is requested. It also offers
' right-click actions that are only available when an Act UI is present: one opens the first
' selected group, and the other collects the contacts of every selected group into the current
' contact list and shows them.
Imports System.Xml.Serialization
Imports Act.Shared.Utilities
Imports Act.Shared
Imports Act.WelvoVia.QueryFramework
Imports Act.Shared.Collections
Imports Act.Framework
Imports Act.Framework.Groups
Imports Act.Framework.Contacts

Public Class GroupAdvancedQueryInfo
    Inherits AdvancedQueryInfo

#Region "Overrides"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Group Query"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Returns a list of groups using advanced querying.  Get special lists of groups such as groups with history, or groups without history."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Group"
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.GroupAdvancedQuery
        End Get
    End Property

	Public Overrides ReadOnly Property BaseTable() As String
		Get
			Return "GROUP"
		End Get
	End Property

	Protected Overrides ReadOnly Property BaseTableDisplayName() As String
		Get
			Return "Groups"
		End Get
	End Property

	Public Overrides ReadOnly Property IsAllowed() As Boolean
		Get
			If Globals.IsWelvoViaEdition = True Then
				Return True
			Else
				Return True
			End If
		End Get
	End Property


    Protected Sub LoadQueries()
        ' The shared base query list is emptied first, so that it holds only what
        ' LoadMainEntityQueries adds for this component.
        Globals.QueryEngine.BaseQueries.Clear()

        LoadMainEntityQueries()
    End Sub

    Public Overrides ReadOnly Property PropertiesForm() As Form
        Get
            ' Queries are reloaded on every read of this property, before the base form is built,
            ' so the form always sees this component's queries.
            Me.LoadQueries()

            Return MyBase.PropertiesForm
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
        Get
            Dim ListColumns As New ArrayList

            ' Both default columns are looked up by display name on the GROUP table and given a
            ' width of 100.
            ListColumns.Add(New ListColumn(Me.GetField(Me.BaseTable, "Group Name"), 100))
            ListColumns.Add(New ListColumn(Me.GetField(Me.BaseTable, "Record Manager"), 100))

            Return ListColumns
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphCategoryField() As IField
        Get
            Return Me.GetField(Me.BaseTable, "Record Manager")
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphGroupField() As IField
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Sub DoubleClickAction(ByVal [Component] As Object)

    End Sub
#End Region
#Region " Right Click Actions "

	Default Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
		Get
			Dim Actions As New List(Of RightClickAction)

			' With no UI the list stays empty, so the handlers that use Globals.ACTUI can never be
			' invoked.
			If Globals.ACTUI Is Nothing = False Then
				Actions.Add(New RightClickAction("Go To Group", My.Resources.ACTGroup, AddressOf GoToGroup))
				Actions.Add(New RightClickAction("-", Nothing))
				Actions.Add(New RightClickAction("Go To Contacts", My.Resources.ACTContact, AddressOf GoToContact))
			End If

			Return Actions
		End Get
	End Property

	Private Sub GoToGroup(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Dim alSelectedIDs As New ArrayList
		Dim GroupIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

		' Find the selected IDs.
		For Each Group As Group In Globals.ACTApp.Groups.GetGroupsByID(Nothing, GroupIDs.ToArray)
			' Duplicate group IDs are skipped, so each group is kept once.
			If alSelectedIDs.Contains(Group.ID) = False Then
				alSelectedIDs.Add(Group.ID)
			End If
		Next

		' When none of the selected IDs match an existing group, nothing is shown.
		If alSelectedIDs.Count = 0 Then Return

		' Only the first group returned is opened. For example, with three groups selected, just
		' the first is shown before switching to the list view.
		Globals.ACTUI.UIGroupManager.ShowGroup(Globals.ACTApp.Groups.GetGroupsByID(Nothing, alSelectedIDs.ToArray(GetType(Guid)))(0))
		Globals.ACTUI.UIGroupManager.ShowListView()
	End Sub

	Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
		Try
			Dim alSelectedIDs As New ArrayList
			Dim Contacts As ContactList
			Dim contactIDs As List(Of Guid) = Me.GetSelectedRecordIDs(e.SelectedObjects)

			' Get the selected Contact IDs.
			For Each Group As Group In Globals.ACTApp.Groups.GetGroupsByID(Nothing, contactIDs.ToArray)
				' A contact that belongs to several selected groups is added only once.
				For Each Contact As Contact In Group.GetContacts(Nothing)
					If alSelectedIDs.Contains(Contact.ID) = False Then
						alSelectedIDs.Add(Contact.ID)
					End If
				Next
			Next

			Contacts = Globals.ACTApp.Contacts.GetContactsByID(Nothing, alSelectedIDs.ToArray(GetType(Guid)))
			' The current contact list is replaced even when no contacts were found.
			Globals.ACTUI.ApplicationState.SetCurrentContactList(Contacts, Globals.ACTApp.Lookups.LookupContacts(Contacts))

			' Several contacts open the list view and a single contact opens the detail view. With
			' zero contacts, neither view is switched.
			If alSelectedIDs.Count > 1 Then
				Globals.ACTUI.UIContactManager.ShowListView()
			ElseIf alSelectedIDs.Count = 1 Then
				Globals.ACTUI.UIContactManager.ShowDetailView()
			End If
		Catch ex As Exception
			' Any failure while gathering or showing contacts is reported in a message box instead
			' of propagating.
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Go To Contacts")
		End Try
	End Sub

#End Region
End Class
