' Adapts the base advanced-query component to notes by supplying its names, base table, default
' columns, graph fields and a set of note-centred base queries. Opening the properties form
' reloads the shared base-query list first, so the form sees the note queries. Row actions start
' from the note IDs in column 0 of each result row. Full notes are loaded through a note manager
' built by reflection, then either opened in a dialog, deleted, or used to show their linked
' contacts, companies, groups or opportunities.
Imports Act.WelvoVia.AdvancedQuery
Imports Act.WelvoVia.QueryFramework

Public Class NoteAdvancedQueryInfo
    Inherits AdvancedQueryInfo

    'Constructor
    '===========
    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Note Query"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Returns a list of notes using advanced querying.  Get special lists of notes."
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayGroup() As String
        Get
            Return "Notes/History"
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType() As Globals.ComponentTypes
        Get
            Return Globals.ComponentTypes.NoteAdvancedQuery
        End Get
    End Property

    ''' <summary>
    ''' The return SQL in LoadQueries is built from this value, so renaming it changes every
    ''' generated statement's table and ID column (NOTE gives NOTEID).
    ''' </summary>
    Public Overrides ReadOnly Property BaseTable() As String
        Get
            'Return the tablename on which the return fields are based.
            Return "NOTE"
        End Get
    End Property

    Protected Overrides ReadOnly Property BaseTableDisplayName() As String
        Get
            Return "Notes"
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
    ''' Rebuilds the engine's shared BaseQueries list from scratch: one query over all notes plus
    ''' four that reach notes through a link table. Clearing first means repeated calls never pile
    ''' up duplicates, but it also drops any base queries another component had placed in the same
    ''' shared list.
    ''' </summary>
    Protected Sub LoadQueries()

        'Create Base List
        Globals.QueryEngine.BaseQueries.Clear()

        ' Template with {0} as the note table and {1} as the linked table. With NOTE and CONTACT
        ' it yields SELECT "NOTE".NOTEID, "NOTE".*, "CONTACT".* FROM "NOTE" LEFT OUTER JOIN
        ' "CONTACT_NOTE" ... INNER JOIN "CONTACT" ... WHERE "NOTE".NOTEID IN ( so each row also
        ' carries the linked record's columns. Table names are double-quoted so that GROUP, an SQL
        ' keyword, can be used as a table name.
        Dim SQLReturn As String = "SELECT ""{0}"".{0}ID, ""{0}"".*, ""{1}"".* FROM ""{0}"" LEFT OUTER JOIN ""{1}_NOTE"" ON NOTE.NOTEID = ""{1}_NOTE"".NOTEID INNER JOIN ""{1}"" ON ""{1}"".""{1}ID"" = ""{1}_NOTE"".""{1}ID"" WHERE ""{0}"".{0}ID IN ("

        Dim SQLQuery As String = "SELECT NOTE.NOTEID FROM NOTE"

        ' The " {0})" is appended after String.Format runs, so it stays a literal placeholder that
        ' closes the IN list for whatever formats ReturnSQL later. NOTEID comes first in the
        ' select list, which is what GetIDs and DoubleClickAction rely on when they read column 0.
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Notes", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = String.Format("SELECT ""{0}"".{0}ID, ""{0}"".* FROM ""{0}"" WHERE ""{0}"".{0}ID IN (", Me.BaseTable) + " {0})", .QuerySQL = SQLQuery})

        ' For CONTACT this becomes SELECT NOTE.NOTEID FROM "CONTACT" INNER JOIN CONTACT_NOTE ON
        ' "CONTACT".CONTACTID = CONTACT_NOTE.CONTACTID INNER JOIN NOTE ON CONTACT_NOTE.NOTEID =
        ' NOTE.NOTEID, returning only notes that have at least one link of that kind.
        SQLQuery = "SELECT NOTE.NOTEID FROM ""{0}"" INNER JOIN {0}_NOTE ON ""{0}"".{0}ID = {0}_NOTE.{0}ID INNER JOIN NOTE ON {0}_NOTE.NOTEID = NOTE.NOTEID"

        'Add Notes --> Contacts
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Notes Linked To Contacts", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = String.Format(SQLReturn, Me.BaseTable, "CONTACT") + " {0})", .QuerySQL = String.Format(SQLQuery, "CONTACT")})
        'Add Notes --> Companies
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Notes Linked To Companies", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = String.Format(SQLReturn, Me.BaseTable, "COMPANY") + " {0})", .QuerySQL = String.Format(SQLQuery, "COMPANY")})
        'Add Notes --> Groups
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Notes Linked To Groups", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = String.Format(SQLReturn, Me.BaseTable, "GROUP") + " {0})", .QuerySQL = String.Format(SQLQuery, "GROUP")})
        'Add Notes --> Opportunities
        Globals.QueryEngine.BaseQueries.Add(New BaseQuery With {.Name = "Notes Linked To Opportunities", .Description = "", .ReturnEntity = Me.BaseTable, .ReturnSQL = String.Format(SQLReturn, Me.BaseTable, "OPPORTUNITY") + " {0})", .QuerySQL = String.Format(SQLQuery, "OPPORTUNITY")})

    End Sub

    ''' <summary>
    ''' LoadQueries must run before the base form is fetched so the form is built against the note
    ''' queries, not whatever another component last left in the shared list.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesForm() As System.Windows.Forms.Form
        Get
            LoadQueries()
            Return MyBase.PropertiesForm
        End Get
    End Property
    Private Sub aq_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        RemoveHandler CType(sender, System.Windows.Forms.Form).Closing, AddressOf aq_Closing
        Dim aq As Act.WelvoVia.AdvancedQuery.AdvancedQuery = DirectCast(sender, Act.WelvoVia.AdvancedQuery.AdvancedQuery)
        If aq.DialogResult = System.Windows.Forms.DialogResult.OK Then
            Me.QueryItems = aq.QueryItems
        End If
    End Sub

    ''' <summary>
    ''' Short field set for graphs: note date and record manager, both read from the NOTE table.
    ''' </summary>
    Public Overrides ReadOnly Property GraphShortFieldList() As System.Collections.ICollection
        Get
            Dim ShortFieldList As New System.Collections.ArrayList
            ShortFieldList.Add(Me.GetField(Me.BaseTable, "Note Date"))
            ShortFieldList.Add(Me.GetField(Me.BaseTable, "Record Manager"))
            Return ShortFieldList
        End Get
    End Property

    ''' <summary>
    ''' Initial result columns, each 100 wide, in the order date, note text, record manager.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultFields() As System.Collections.ICollection
        Get
            Dim DefaultFieldList As New System.Collections.ArrayList

            DefaultFieldList.Add(New WelvoVia.ListColumn(Me.GetField(Me.BaseTable, "Note Date"), 100))
            DefaultFieldList.Add(New WelvoVia.ListColumn(Me.GetField(Me.BaseTable, "Note"), 100))
            DefaultFieldList.Add(New WelvoVia.ListColumn(Me.GetField(Me.BaseTable, "Record Manager"), 100))

            Return DefaultFieldList
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultGraphCategoryField() As IField
        Get
            Return Me.GetField(Me.BaseTable, "Record Manager")
        End Get
    End Property

    ''' <summary>
    ''' Nothing here means graphs have no default grouping field; only the record manager is offered
    ''' as the category.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultGraphGroupField() As IField
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Component is expected to be a result DataRow whose column 0 is the note's Guid. That cast
    ''' sits outside the Try, so only failures while loading the note or building and showing the
    ''' dialog reach the message box.
    ''' </summary>
    Public Overrides Sub DoubleClickAction(ByVal Component As Object)
        Dim NoteID As Guid = CType(CType(Component, DataRow)(0), Guid)
        Try
            Dim SingleNote As Act.Framework.Notes.Note = Me.GetNote(NoteID)
            If Not SingleNote Is Nothing Then
                Dim NoteDialog As Act.UI.Notes.NuInsertNoteDialog
                ' The dialog constructor is not public, so it is created by reflection with the UI
                ' object, the loaded note, the current contact and the current user's ID. The
                ' argument order must match that constructor exactly or CreateInstance throws,
                ' which ends in the message box below.
                NoteDialog = CType(Activator.CreateInstance(GetType(Act.UI.Notes.NuInsertNoteDialog), System.Reflection.BindingFlags.CreateInstance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance, Nothing, New Object() {Globals.ACTUI, SingleNote, Globals.ACTUI.ApplicationState.CurrentContact, Globals.ACTApp.CurrentUser.ID}, Nothing), Act.UI.Notes.NuInsertNoteDialog)
                NoteDialog.ShowDialog()
            End If
        Catch ex As Exception
            MsgBox("The note could not be shown.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a single note by ID through a NoteManagerDB instance created by reflection, because
    ''' that type is only reachable by name inside the framework assembly. On any failure it shows a
    ''' message and returns Nothing, so callers must check the result.
    ''' </summary>
    Private Function GetNote(ByVal ID As Guid) As Act.Framework.Notes.Note
        Dim NoteManager As Object
        'Create a proxy instance of NoteManagerDB
        Dim type As Object = GetType(Act.Framework.ActFramework).Assembly.GetType("Act.Framework.Notes.NoteManagerDB", True)
        Try
            Dim Note As Act.Framework.Notes.Note

            ' CommandLoader and GetAttachmentProxy are non-public members, so they are fetched
            ' with NonPublic binding flags. Their values become the second and fourth constructor
            ' arguments of the note manager, after the application object and before and after the
            ' user ID.
            Dim commandLoader = GetType(Act.Framework.Security.SessionManager).GetProperty("CommandLoader", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetProperty Or System.Reflection.BindingFlags.Instance)
            Dim getAttachmentProxy = GetType(Act.Framework.SupplementalFiles.SupplementalFileManager).GetMethod("GetAttachmentProxy", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
            NoteManager = Activator.CreateInstance(type, Globals.ACTApp, commandLoader.GetValue(Globals.ACTApp.SessionManager, Nothing), Globals.ACTApp.CurrentUser.ID, getAttachmentProxy.Invoke(Globals.ACTApp.SupplementalFileManager, {}))

            ' getdata is called late-bound on an Object, so its name is resolved only at run time
            ' and a mismatch surfaces as an exception caught below.
            Note = NoteManager.getdata(ID)
            Return Note
        Catch ex As Exception
            MsgBox("The note could not be retrieved.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, Nothing)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Array overload of GetNote: builds the same reflected manager, then fetches all requested
    ''' notes in one getdatarange call. It returns Nothing after showing a message if anything
    ''' fails, so an empty selection or a failed lookup reaches callers as Nothing rather than as an
    ''' empty array.
    ''' </summary>
    Private Function GetNote(ByVal ID() As Guid) As Act.Shared.Collections.IData()
        Dim NoteManager As Object
        'Create a proxy instance of NoteManagerDB
        Dim type As Object = GetType(Act.Framework.ActFramework).Assembly.GetType("Act.Framework.Notes.NoteManagerDB", True)
        Try
            Dim Note As Act.Shared.Collections.IData()

            Dim commandLoader = GetType(Act.Framework.Security.SessionManager).GetProperty("CommandLoader", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.GetProperty Or System.Reflection.BindingFlags.Instance)
            Dim getAttachmentProxy = GetType(Act.Framework.SupplementalFiles.SupplementalFileManager).GetMethod("GetAttachmentProxy", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
            NoteManager = Activator.CreateInstance(type, Globals.ACTApp, commandLoader.GetValue(Globals.ACTApp.SessionManager, Nothing), Globals.ACTApp.CurrentUser.ID, getAttachmentProxy.Invoke(Globals.ACTApp.SupplementalFileManager, {}))

            Note = NoteManager.getdatarange(ID)
            Return Note
        Catch ex As Exception
            MsgBox("The note could not be retrieved.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, Nothing)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Actions are offered only when the UI object exists; otherwise the list comes back empty. The
    ''' "-" entry with no image or handler sits between the four navigation actions and Delete Note.
    ''' </summary>
    Public Overrides ReadOnly Property RightClickActions(ByVal SampleData As System.Collections.ICollection) As System.Collections.Generic.List(Of RightClickAction)
        Get
            Dim ActionList As New List(Of RightClickAction)

            If Globals.ACTUI IsNot Nothing Then
                ActionList.Add(New RightClickAction("Go To Contact", My.Resources.ACTContact, AddressOf Me.GoToContact))

                ActionList.Add(New RightClickAction("Go To Company", My.Resources.ACTCompany, AddressOf Me.GoToCompany))

                ActionList.Add(New RightClickAction("Go To Group", My.Resources.ACTGroup, AddressOf Me.GoToGroup))

                ActionList.Add(New RightClickAction("Go To Opportunity", My.Resources.ACTOpportunity, AddressOf Me.GoToOpportunity))

                ActionList.Add(New RightClickAction("-", Nothing, Nothing))

                ActionList.Add(New RightClickAction("Delete Note", My.Resources.Delete, AddressOf mnuDeleteNote_Click))

            End If

            Return ActionList
        End Get
    End Property

    ''' <summary>
    ''' Each selected item's Tag must hold its result DataRow, and column 0 of that row must be the
    ''' note's Guid, matching the NOTEID column that every ReturnSQL places first. Items are read in
    ''' selection order and duplicates are kept.
    ''' </summary>
    Private Function GetIDs(ByVal LVIs As ICollection) As List(Of Guid)

        Dim IDs As New List(Of Guid)
        Dim Row As Data.DataRow
        Dim _ID As Guid

        For Each LVI As ListViewItem In LVIs
            Row = CType(LVI.Tag, Data.DataRow)
            _ID = CType(Row(0), Guid)
            IDs.Add(_ID)
        Next
        Return IDs
    End Function

    ''' <summary>
    ''' Confirmation comes before any lookup, so answering No loads nothing. Notes are then fetched
    ''' together and each is deleted with its own DeleteNote call.
    ''' </summary>
    Private Sub mnuDeleteNote_Click(ByVal sender As System.Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)

        If MsgBox("Are you sure you want to delete these notes?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Confirm") = MsgBoxResult.Yes Then
            Dim IDs As List(Of Guid) = Me.GetIDs(e.SelectedObjects)
            Dim ds As Act.Shared.Collections.IData() = Me.GetNote(IDs.ToArray())
            For i As Integer = 0 To ds.Length - 1
                Dim SingleNote As Act.Framework.Notes.Note = CType(ds(i), Act.Framework.Notes.Note)
                Globals.ACTApp.Notes.DeleteNote(SingleNote)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Gathers the distinct contacts linked to the selected notes, makes them the current contact
    ''' list, and opens the detail view for one contact or the list view for several. For example,
    ''' two notes both linked to contact A, one also linked to B, give IDs [A, B], so the list view
    ''' opens.
    ''' </summary>
    Private Sub GoToContact(ByVal sender As System.Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
        Dim IDs As List(Of Guid) = Me.GetIDs(e.SelectedObjects)
        Dim ContactIDs As New List(Of Guid)
        Dim ds As Act.Shared.Collections.IData() = Me.GetNote(IDs.ToArray())
        For i As Integer = 0 To ds.Length - 1
            Dim SingleNote As Act.Framework.Notes.Note = CType(ds(i), Act.Framework.Notes.Note)
            If SingleNote.ContactList IsNot Nothing AndAlso SingleNote.ContactList.Count > 0 Then
                For Each Contact As Act.Framework.Contacts.Contact In SingleNote.ContactList
                    ' Contains keeps each contact ID once even when several selected notes share a
                    ' contact.
                    If Not ContactIDs.Contains(Contact.ID) Then
                        ContactIDs.Add(Contact.ID)
                    End If
                Next
            End If
        Next
        Dim ContactList As Act.Framework.Contacts.ContactList = Globals.ACTApp.Contacts.GetContactsByID(Nothing, ContactIDs.ToArray())
        ' When no selected note has a contact, the list is empty and the current contact list and
        ' view stay unchanged.
        If ContactList IsNot Nothing AndAlso ContactList.Count > 0 Then
            ' The contact list is set together with a lookup built from it, and False is passed as
            ' the third argument.
            Globals.ACTUI.ApplicationState.SetCurrentContactList(ContactList, Globals.ACTApp.Lookups.LookupContacts(ContactList), False)
            If ContactList.Count = 1 Then
                Globals.ACTUI.UIContactManager.ShowDetailView()
            Else
                Globals.ACTUI.UIContactManager.ShowListView()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Same pattern as GoToContact but over each note's CompanyList. The list variable keeps the
    ''' name ContactIDs, although it holds company IDs here.
    ''' </summary>
    Private Sub GoToCompany(ByVal sender As System.Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
        Dim IDs As List(Of Guid) = Me.GetIDs(e.SelectedObjects)
        Dim ContactIDs As New List(Of Guid)
        Dim ds As Act.Shared.Collections.IData() = Me.GetNote(IDs.ToArray())
        For i As Integer = 0 To ds.Length - 1
            Dim SingleNote As Act.Framework.Notes.Note = CType(ds(i), Act.Framework.Notes.Note)
            If SingleNote.CompanyList IsNot Nothing AndAlso SingleNote.CompanyList.Count > 0 Then
                For Each Company As Act.Framework.Companies.Company In SingleNote.CompanyList
                    If Not ContactIDs.Contains(Company.ID) Then
                        ContactIDs.Add(Company.ID)
                    End If
                Next
            End If
        Next

        Dim CompanyList As Act.Framework.Companies.CompanyList = Globals.ACTApp.Companies.GetCompaniesByID(Nothing, ContactIDs.ToArray())
        If CompanyList IsNot Nothing AndAlso CompanyList.Count > 0 Then
            ' Companies are made current by assigning the list property directly instead of
            ' calling a setter method, and one company opens the detail view while several open
            ' the list view.
            Globals.ACTUI.ApplicationState.CurrentCompanyList = CompanyList
            If CompanyList.Count = 1 Then
                Globals.ACTUI.UICompanyManager.ShowDetailView()
            Else
                Globals.ACTUI.UICompanyManager.ShowListView()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Same collection and de-duplication as GoToContact, applied to each note's GroupList; the
    ''' resulting group IDs populate the current group list.
    ''' </summary>
    Private Sub GoToGroup(ByVal sender As System.Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
        Dim IDs As List(Of Guid) = Me.GetIDs(e.SelectedObjects)
        Dim ContactIDs As New List(Of Guid)
        Dim ds As Act.Shared.Collections.IData() = Me.GetNote(IDs.ToArray())
        For i As Integer = 0 To ds.Length - 1
            Dim SingleNote As Act.Framework.Notes.Note = CType(ds(i), Act.Framework.Notes.Note)
            If SingleNote.GroupList IsNot Nothing AndAlso SingleNote.GroupList.Count > 0 Then
                For Each Group As Act.Framework.Groups.Group In SingleNote.GroupList
                    If Not ContactIDs.Contains(Group.ID) Then
                        ContactIDs.Add(Group.ID)
                    End If
                Next
            End If
        Next

        Dim GroupList As Act.Framework.Groups.GroupList = Globals.ACTApp.Groups.GetGroupsByID(Nothing, ContactIDs.ToArray())
        If GroupList IsNot Nothing AndAlso GroupList.Count > 0 Then
            Globals.ACTUI.ApplicationState.CurrentGroupList = GroupList
            If GroupList.Count = 1 Then
                Globals.ACTUI.UIGroupManager.ShowDetailView()
            Else
                Globals.ACTUI.UIGroupManager.ShowListView()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Same collection and de-duplication as GoToContact, applied to each note's OpportunityList.
    ''' </summary>
    Private Sub GoToOpportunity(ByVal sender As System.Object, ByVal e As WelvoVia.RightClickAction.RightClickActionEventArgs)
        Dim IDs As List(Of Guid) = Me.GetIDs(e.SelectedObjects)
        Dim ContactIDs As New List(Of Guid)
        Dim ds As Act.Shared.Collections.IData() = Me.GetNote(IDs.ToArray())
        For i As Integer = 0 To ds.Length - 1
            Dim SingleNote As Act.Framework.Notes.Note = CType(ds(i), Act.Framework.Notes.Note)
            If SingleNote.OpportunityList IsNot Nothing AndAlso SingleNote.OpportunityList.Count > 0 Then
                For Each Opportunity As Act.Framework.Opportunities.Opportunity In SingleNote.OpportunityList
                    If Not ContactIDs.Contains(Opportunity.ID) Then
                        ContactIDs.Add(Opportunity.ID)
                    End If
                Next
            End If
        Next
        Dim OpportunityList As Act.Framework.Opportunities.OpportunityList = Globals.ACTApp.Opportunities.GetOpportunitiesByID(Nothing, ContactIDs.ToArray())
        If OpportunityList IsNot Nothing AndAlso OpportunityList.Count > 0 Then
            ' The opportunity list is made current with Nothing as the second argument, unlike
            ' contacts, which receive a lookup.
            Globals.ACTUI.ApplicationState.SetCurrentOpportunityList(OpportunityList, Nothing)
            If OpportunityList.Count = 1 Then
                Globals.ACTUI.UIOpportunityManager.ShowDetailView()
            Else
                Globals.ACTUI.UIOpportunityManager.ShowListView()
            End If

        End If


    End Sub

End Class
