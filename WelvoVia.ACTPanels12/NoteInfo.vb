Imports WelvoVia.ACTPanels12.ACTComponentController
Imports WelvoVia

''' <summary>
''' Describes the Note list component. Its fixed properties give the name, group, type and the field
''' lists. FilterCriteria and Group feed the note query in Components. The right-click handlers act
''' on the ListViewItems whose Tag holds a Note.
''' </summary>
Public Class NoteInfo
    Inherits ACTEntityComponent
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Note"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "This item is no longer officially supported." & vbCrLf & "Selecting Note allows users to view all Notes in the ACT! database within a specified date range."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Legacy"
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.Note
        End Get
    End Property

    ''' <summary>
    ''' The component is offered only when the version check passes and an ACT! application object
    ''' exists; a failed version check gives False without looking at ACTApp.
    ''' </summary>
    Public Overrides ReadOnly Property IsAllowed() As Boolean
        Get
            If Globals.IsVersionAllowed Then Return Not (Globals.ACTApp Is Nothing) Else Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultDateTo() As String
        Get
            Return "Today"
        End Get
    End Property

    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            ' Each read builds a new preferences form, and SetComponent binds it to this instance,
            ' so settings changed in the form apply to this component.
            Dim frmProperties As New NoteListPreferences
            frmProperties.SetComponent(Me)
            Return frmProperties
        End Get
    End Property

    Public Overrides ReadOnly Property fdRecordManager() As IField
        Get
            ' Uses the same ManageUserName note field as DefaultGraphCategoryField, so graphs
            ' group by the managing user by default.
            Return GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "ManageUserName")
        End Get
    End Property
    Public Overrides ReadOnly Property Fields() As System.Collections.ICollection
        Get
            ' The order is note fields, then contact fields, then company fields, so note columns
            ' come first in any list built from this collection.
            Dim colFields As New ArrayList
            colFields.AddRange(GetNoteFields())
            colFields.AddRange(GetContactFields())
            colFields.AddRange(GetCompanyFields())
            Return colFields
        End Get
    End Property
    Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
        Get
            Dim colGraphShortFieldList As New ArrayList
            ' Two note fields come first, then the short list of a new ContactQueryInfo instance,
            ' so graphs can also use contact fields.
            colGraphShortFieldList.Add(GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "DisplayDate"))

            colGraphShortFieldList.Add(GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "ManageUserName"))
            colGraphShortFieldList.AddRange(New ContactQueryInfo().GraphShortFieldList)
            Return colGraphShortFieldList
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
        Get
            Dim colDefaultFields As New ArrayList
            ' Three starting columns, each 100 wide: date, contact summary, then note text.
            colDefaultFields.Add(New ListColumn(GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "DisplayDate"), 100))
            colDefaultFields.Add(New ListColumn(GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "ContactSummary"), 100))
            colDefaultFields.Add(New ListColumn(GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "NoteText"), 100))
            Return colDefaultFields
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphCategoryField() As IField
        Get
            Return GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "ManageUserName")
        End Get
    End Property
    Public Overrides ReadOnly Property DefaultGraphGroupField() As IField
        Get
            Return MyBase.DefaultGraphGroupField
        End Get
    End Property

    Protected Overrides Sub InnerSerialize(ByRef xw As System.Xml.XmlWriter)
        MyBase.InnerSerialize(xw)
    End Sub

    Protected Overrides Sub InnerDeserialize(ByVal reader As System.Xml.XmlReader)
        MyBase.InnerDeserialize(reader)
    End Sub

    Public Overrides ReadOnly Property DateField() As ACTField
        Get
            ' A date field chosen by the user wins; otherwise the date range filters on
            ' DisplayDate.
            If _DateField Is Nothing Then Return GetField(Globals.ComponentTypes.Note, FieldNameType.Name, "DisplayDate") Else Return _DateField
        End Get
    End Property
    Public Overrides ReadOnly Property Group() As Act.Framework.Groups.Group
        Get
            ' An empty GroupID means all contacts. Otherwise the stored text is parsed as a Guid,
            ' so text that is not a valid Guid throws here, and only the first group returned is
            ' used.
            If GroupID <> "" Then
                Return Globals.ACTApp.Groups.GetGroupsByID(Nothing, New Guid() {New Guid(GroupID)})(0)
            Else
                Return Globals.GetAllContactsGroup()
            End If
        End Get
    End Property

    Public NotOverridable Overrides ReadOnly Property FilterCriteria() As Act.Framework.IFilterCriteria()
        Get
            ' The list is rebuilt on every read, so criteria from earlier reads never pile up. The
            ' query gets two criteria: DateFrom to DateTo on DateField, and the note user name
            ' being one of UserNames.
            _FilterCriteria = New ArrayList
            'first the date criteria
            Dim dfcDateFilter As New Act.Framework.DateFilterCriteria(DateField.FieldDescriptor, DateFrom, DateTo)

            'add the user name criteria
            Dim inciUsers As New Act.Framework.InFilterCriteria(New Act.Framework.Notes.NoteFieldDescriptor(Act.Framework.Notes.NoteField.UserName), UserNames)
            'add the criterias to the list
            _FilterCriteria.Add(dfcDateFilter)
            _FilterCriteria.Add(inciUsers)
            'change from a collection to an array and return the array
            Return _FilterCriteria.ToArray(GetType(Act.Framework.IFilterCriteria))

        End Get

    End Property
    ''' <summary>
    ''' Results already stored in the base class are returned without a query. The setter is the
    ''' only place that stores them, so this getter runs the query on each read until a value is
    ''' set.
    ''' </summary>
    Public Overrides Property Components() As System.Collections.ICollection
        Get
            'If the overriding property has already run, then simply return the property
            If Not MyBase.Components Is Nothing Then Return MyBase.Components


            Dim nlActivities As Act.Framework.Notes.NoteList = Nothing

            ' Listeners get the begin event before the query. They get the complete event on a
            ' normal return and on a timeout. A non-timeout SQL error leaves this getter with no
            ' complete event.
            onRetrieveDataBegin(Me, New System.EventArgs)
            ' Sorts by creation date, newest first, which is a different field from the
            ' DisplayDate used for filtering.
            Dim srtDate() As Act.Framework.Notes.NoteSortCriteria = {New Act.Framework.Notes.NoteSortCriteria(New Act.Framework.Notes.NoteFieldDescriptor(Act.Framework.Notes.NoteField.DateCreated), System.ComponentModel.ListSortDirection.Descending)}
            Try
                'make the call.  This gets the list of note records
                nlActivities = (Globals.ACTApp.Notes.GetNotes(srtDate, Group, Act.Framework.ComponentModel.AggregationType.None, FilterCriteria, False))
            Catch sqlException As System.Data.SqlClient.SqlException
                ' On a timeout the user sees the error tagged with this context text, and the
                ' caller gets Nothing instead of an exception.
                If Globals.IsErrorATimeoutMessage(sqlException) Then
                    Globals.ShowTimeoutError(sqlException, "ActivitiesList - No Group")
                    onRetrieveDataComplete(Me, New System.EventArgs)
                    Return Nothing
                Else
                    ' Any other SQL error is rethrown inside an Exception with an empty message;
                    ' the SQL details are in its InnerException.
                    Throw New Exception("", sqlException)
                End If

            Catch ex As OutOfMemoryException
                ' After an out-of-memory error a log entry is written and the user is told.
                ' Execution falls through, so Nothing is returned.
                Logging.WriteToLog("There was too much data for ACT! to return.  Please refine your filters to show less data", Logging.DiagnosticLevel.CriticalError, ex, True)
            End Try

            onRetrieveDataComplete(Me, New System.EventArgs)
            Return nlActivities

        End Get
        Set(ByVal value As System.Collections.ICollection)
            MyBase.Components = value
        End Set
    End Property
    Public Overrides Sub DoubleClickAction(ByVal Note As Object)
        If Not Globals.ACTUI Is Nothing Then
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Delete Note is always offered. Go To Contact is added only when the ACT! UI object exists,
    ''' because that handler drives the ACT! UI.
    ''' </summary>
    Default Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
        Get
            Dim colList As New List(Of RightClickAction)
            colList.Add(New RightClickAction("Delete Note", AddressOf DeleteNote))
            If Not Globals.ACTUI Is Nothing Then colList.Add(New RightClickAction("Go To Contact", AddressOf GoToContact))
            Return colList
        End Get
    End Property

    ''' <summary>
    ''' An empty selection returns before any prompt. Otherwise, after a Yes, the tagged notes from
    ''' the selection are gathered and deleted in one DeleteNotes call.
    ''' </summary>
    Private Sub DeleteNote(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        'delete the note
        If e.SelectedObjects.Count = 0 Then Exit Sub
        If MsgBox("Warning: This will delete all selected notes.  Are you sure that you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

            Dim colNotes As New ArrayList
            For Each itm As ListViewItem In e.SelectedObjects
                ' Items without a Tag are skipped, so rows with no note behind them take no part
                ' in the delete.
                If Not itm.Tag Is Nothing Then
                    Try
                        colNotes.Add(itm.Tag)
                    Catch exc As Exception
                        Logging.WriteToLog("Could not get note", Logging.DiagnosticLevel.CriticalError, exc)
                    End Try
                End If
            Next
            If colNotes.Count > 0 Then
                Try
                    ' The conversion to a Note array is inside the Try as well, so a Tag of
                    ' another type is passed to HandleError together with any delete failure.
                    Globals.AcTApp.Notes.DeleteNotes(colNotes.ToArray(GetType(Act.Framework.Notes.Note)))
                Catch eX As Exception
                    ErrorController.HandleError(eX, "There was an error deleting notes")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the ID of every contact linked to each selected note. Nothing is removed as a
    ''' duplicate, so two notes on one contact add that contact's ID twice.
    ''' </summary>
    Private Sub GoToContact(ByVal sender As Object, ByVal e As RightClickAction.RightClickActionEventArgs)
        If e.SelectedObjects.Count > 0 Then
            'get the contact
            Dim colGuids As New ArrayList

            For Each itm As ListViewItem In e.SelectedObjects
                If Not itm.Tag Is Nothing Then
                    For Each con As Act.Framework.Contacts.Contact In CType(itm.Tag, Act.Framework.Notes.Note).ContactList
                        colGuids.Add(con.ID)
                    Next
                End If
            Next
            Dim clstContacts As Act.Framework.Contacts.ContactList = Globals.AcTApp.Contacts.GetContactsByID(Nothing, colGuids.ToArray(GetType(Guid)))
            ' The contact list and its lookup are set as ACT!'s current list before the view
            ' changes, so the view shows these contacts.
            Globals.ACTUI.ApplicationState.SetCurrentContactList(clstContacts, Globals.AcTApp.Lookups.LookupContacts(clstContacts))
            ' The view depends on the number of IDs gathered, duplicates included. For example,
            ' two notes for one contact give 2 IDs and the list view; one note with one contact
            ' gives the detail view; notes with no contacts give 0 IDs and the detail view.
            If colGuids.Count > 1 Then Globals.AcTUI.UIContactManager.ShowListView() Else Globals.AcTUI.UIContactManager.ShowDetailView()
        End If
    End Sub
End Class
