' Stand-in for ACT!'s UI state and UI managers (Act.UI: current lookups, "Go To" list/detail views, activity
' scheduling/editing), the history and note dialogs (Act.UI.History, Act.UI.Notes) and the layout list
' (Act.UI.LayoutDesigner). Each shows the records it is given in the main window or in a plain dialog; the schedule
' dialog also writes the activity.
Imports Act.Framework.Contacts
Imports Act.Framework.Companies
Imports Act.Framework.Groups
Imports Act.Framework.Opportunities
Imports Act.Framework.Activities

Namespace Act.UI

    ''' <summary>The current lookup of each record kind (Contact, Company, Group, Opportunity) and its current record.</summary>
    Public Class ApplicationState
        Private ReadOnly _lists As New Dictionary(Of String, IEnumerable)
        Private ReadOnly _current As New Dictionary(Of String, Object)

        Friend Function List(kind As String) As IEnumerable
            Return If(_lists.ContainsKey(kind), _lists(kind), Nothing)
        End Function

        Friend Function Current(kind As String) As Object
            Return If(_current.ContainsKey(kind), _current(kind), Nothing)
        End Function

        Friend Sub SetCurrent(kind As String, record As Object)
            _current(kind) = record
        End Sub

        Private Sub SetList(kind As String, list As IEnumerable)
            _lists(kind) = list
            _current(kind) = If(list Is Nothing, Nothing, list.Cast(Of Object)().FirstOrDefault())
        End Sub

        Public Sub SetCurrentContactList(list As ContactList, lookup As Object, Optional flag As Boolean = True)
            SetList("Contact", list)
        End Sub

        Public ReadOnly Property CurrentContact As Contact
            Get
                Return CType(Current("Contact"), Contact)
            End Get
        End Property

        Public Property CurrentCompanyList As CompanyList
            Get
                Return CType(List("Company"), CompanyList)
            End Get
            Set(value As CompanyList)
                SetList("Company", value)
            End Set
        End Property

        Public Property CurrentGroupList As GroupList
            Get
                Return CType(List("Group"), GroupList)
            End Get
            Set(value As GroupList)
                SetList("Group", value)
            End Set
        End Property

        Public Property CurrentOpportunities As OpportunityList
            Get
                Return CType(List("Opportunity"), OpportunityList)
            End Get
            Set(value As OpportunityList)
                SetList("Opportunity", value)
            End Set
        End Property

        Public Sub SetCurrentOpportunityList(list As OpportunityList, lookup As Object)
            SetList("Opportunity", list)
        End Sub
    End Class

    ''' <summary>Shows the current lookup of one record kind as a list view (its current record when it has none), or its current record as a detail view.</summary>
    Public Class UIRecordManager
        Protected ReadOnly App As ActApplication
        Private ReadOnly _kind As String

        Friend Sub New(app As ActApplication, kind As String)
            Me.App = app
            _kind = kind
        End Sub

        Public Sub ShowListView()
            App.ShowRecords(_kind & " List", If(App.ApplicationState.List(_kind), {App.ApplicationState.Current(_kind)}), False)
        End Sub

        Public Sub ShowDetailView()
            App.ShowRecords(_kind & " Detail", {App.ApplicationState.Current(_kind)}, True)
        End Sub

        ''' <summary>Makes the record current and shows it.</summary>
        Protected Sub Show(record As Object)
            App.ApplicationState.SetCurrent(_kind, record)
            ShowDetailView()
        End Sub
    End Class

    Public Class UIContactManager
        Inherits UIRecordManager
        Friend Sub New(app As ActApplication)
            MyBase.New(app, "Contact")
        End Sub
    End Class

    Public Class UICompanyManager
        Inherits UIRecordManager
        Friend Sub New(app As ActApplication)
            MyBase.New(app, "Company")
        End Sub
        Public Sub ShowCompany(company As Company)
            Show(company)
        End Sub
    End Class

    Public Class UIGroupManager
        Inherits UIRecordManager
        Friend Sub New(app As ActApplication)
            MyBase.New(app, "Group")
        End Sub
        Public Sub ShowGroup(group As Group)
            Show(group)
        End Sub
    End Class

    Public Class UIOpportunityManager
        Inherits UIRecordManager
        Friend Sub New(app As ActApplication)
            MyBase.New(app, "Opportunity")
        End Sub
        Public Sub ShowOpportunity(opportunity As Opportunity)
            Show(opportunity)
        End Sub
    End Class

    Public Class UIActivityManager
        Private ReadOnly _app As ActApplication
        Friend Sub New(app As ActApplication)
            _app = app
        End Sub

        ''' <summary>Opens the schedule dialog filled with the type, start and contacts given; OK writes the activity with the
        ''' type, start and regarding chosen (as long as the times given), scheduled with the contacts.</summary>
        Public Sub ScheduleNewActivity(activityType As ActivityPriority, startTime As DateTime, endTime As DateTime, contacts As ContactList)
            Using dlg As New ScheduleActivityDialog(_app, activityType, startTime, contacts)
                If dlg.ShowDialog(_app) <> DialogResult.OK Then Return
                _app.ActFramework.Activities.ScheduleActivity(dlg.ActivityType, dlg.StartTime, dlg.StartTime + (endTime - startTime), dlg.Regarding, contacts)
            End Using
        End Sub

        ''' <summary>Opens the activity dialog showing the activity's fields.</summary>
        Public Sub EditActivity(activity As Activity, readOnlyView As Boolean)
            Using dlg As New RecordDialog(_app, "Edit Activity")
                dlg.AddRecord(activity)
                dlg.ShowDialog(_app)
            End Using
        End Sub
    End Class

    ''' <summary>A plain dialog listing fields and values, with OK and Cancel.</summary>
    Public Class RecordDialog
        Inherits Form
        Private ReadOnly _app As ActApplication
        Private ReadOnly _grid As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True, .GridLines = True}

        Friend Sub New(app As ActApplication, title As String)
            _app = app
            Text = title
            Size = New Size(560, 440)
            StartPosition = FormStartPosition.CenterParent
            _grid.Columns.Add("Field", 180)
            _grid.Columns.Add("Value", 340)
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            buttons.Controls.Add(cancel)
            buttons.Controls.Add(ok)
            AcceptButton = ok
            CancelButton = cancel
            Controls.Add(_grid)
            Controls.Add(buttons)
        End Sub

        Friend Sub AddRow(name As String, value As String)
            _grid.Items.Add(New ListViewItem({name, value}))
        End Sub

        Friend Sub AddRecord(record As Object)
            If record Is Nothing Then Return
            For Each pd In RecordText.Fields(_app, record)
                AddRow(pd.DisplayName, RecordText.Value(pd, record))
            Next
        End Sub
    End Class

    ''' <summary>The schedule-activity dialog: the type, date/time and regarding to keep or change, and the contacts it is with.</summary>
    Friend Class ScheduleActivityDialog
        Inherits RecordDialog
        Private ReadOnly _type As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 340}
        Private ReadOnly _start As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .Width = 340}
        Private ReadOnly _regarding As New TextBox With {.Width = 340}

        Friend Sub New(app As ActApplication, activityType As ActivityPriority, startTime As DateTime, contacts As ContactList)
            MyBase.New(app, "Schedule Activity")
            For Each t As StandardActivityType In [Enum].GetValues(GetType(StandardActivityType))
                Dim item = app.ActFramework.Activities.GetActivityType(t)
                _type.Items.Add(item)
                If item.ID = activityType.ID Then _type.SelectedItem = item
            Next
            Dim format = Globalization.CultureInfo.CurrentCulture.DateTimeFormat
            _start.CustomFormat = format.ShortDatePattern & " " & format.ShortTimePattern
            _start.Value = startTime
            Dim fields As New TableLayoutPanel With {.Dock = DockStyle.Top, .Height = 96, .ColumnCount = 2}
            fields.Controls.Add(New Label With {.Text = "Activity Type", .AutoSize = True})
            fields.Controls.Add(_type)
            fields.Controls.Add(New Label With {.Text = "Date/Time", .AutoSize = True})
            fields.Controls.Add(_start)
            fields.Controls.Add(New Label With {.Text = "Regarding", .AutoSize = True})
            fields.Controls.Add(_regarding)
            Controls.Add(fields)
            AddRow("With", String.Join("; ", contacts.Select(Function(c) c.FullName)))
        End Sub

        Friend ReadOnly Property ActivityType As ActivityPriority
            Get
                Return CType(_type.SelectedItem, ActivityPriority)
            End Get
        End Property

        Friend ReadOnly Property StartTime As DateTime
            Get
                Return _start.Value
            End Get
        End Property

        Friend ReadOnly Property Regarding As String
            Get
                Return _regarding.Text
            End Get
        End Property
    End Class

End Namespace

Namespace Act.UI.History
    ''' <summary>The history record dialog: shows the history's fields and the contact it was opened from.</summary>
    Public Class NuRecordHistoryDialog
        Inherits Act.UI.RecordDialog
        Friend Sub New(application As Act.UI.ActApplication, history As Global.Act.Framework.Histories.History, userId As Guid, currentContact As Contact, supplementalFiles As Object)
            MyBase.New(application, "Record History")
            AddRecord(history)
            If currentContact IsNot Nothing Then AddRow("Current contact", Act.UI.RecordText.Caption(currentContact))
        End Sub
    End Class
End Namespace

Namespace Act.UI.Notes
    ''' <summary>The note dialog: shows the note's fields and the contact it was opened from.</summary>
    Public Class NuInsertNoteDialog
        Inherits Act.UI.RecordDialog
        Friend Sub New(application As Act.UI.ActApplication, note As Global.Act.Framework.Notes.Note, currentContact As Contact, userId As Guid)
            MyBase.New(application, "Note")
            AddRecord(note)
            If currentContact IsNot Nothing Then AddRow("Current contact", Act.UI.RecordText.Caption(currentContact))
        End Sub
    End Class
End Namespace

Namespace Act.UI.LayoutDesigner
    Public Enum LayoutType
        ContactDetail
    End Enum

    Public Class LayoutFileInfo
        Friend Sub New(file As String)
            layoutName = IO.Path.GetFileNameWithoutExtension(file)
        End Sub
        Public ReadOnly Property layoutName As String
    End Class

    ''' <summary>Lists the layout files of a kind found in the Layouts folder beside the host (contact layouts: *.cly).</summary>
    Public Class UILayoutDesignerManager
        Public Function GetAvailableLayouts(type As LayoutType) As LayoutFileInfo()
            Dim folder = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(UILayoutDesignerManager).Assembly.Location), "Layouts")
            If Not IO.Directory.Exists(folder) Then Return New LayoutFileInfo() {}
            Return IO.Directory.GetFiles(folder, "*.cly").OrderBy(Function(f) f).Select(Function(f) New LayoutFileInfo(f)).ToArray()
        End Function
    End Class
End Namespace
