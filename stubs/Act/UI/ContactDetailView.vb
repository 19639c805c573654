' Stand-in for ACT!'s contact detail view (the control named "ContactDetailView" in the ACT! window that add-ins host
' elsewhere): the contact's fields (editable, written back by Save) above a splitter "Split", and the tabs "Tabs" with
' the contact's activities, opportunities and groups. A layout (Layouts\<name>.cly: one field name a line) picks the
' fields; a line that names no field, as the file's header does, picks none.
Imports Act.Framework.Contacts

Namespace Act.UI

    Partial Public Class ActApplication
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If Controls.Find(ContactDetailView.ViewName, True).Length = 0 Then _content.Controls.Add(New ContactDetailView(Me, _content))
        End Sub
    End Class

    Public Class ContactDetailView
        Inherits UserControl
        Public Const ViewName As String = "ContactDetailView"
        Private ReadOnly _app As ActApplication
        Private ReadOnly _home As Control
        Private ReadOnly _fields As New DataGridView With {.Name = "Fields", .Dock = DockStyle.Top, .Height = 300, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Private ReadOnly _split As New Splitter With {.Name = "Split", .Dock = DockStyle.Top}
        Private ReadOnly _tabs As New TabControl With {.Name = "Tabs", .Dock = DockStyle.Fill}
        Private _contact As Contact
        Private _layout As String()

        Public Sub New(app As ActApplication, home As Control)
            _app = app
            _home = home
            Name = ViewName
            Dock = DockStyle.Fill
            Visible = False
            _fields.Columns.Add("Field", "Field")
            _fields.Columns.Add("Value", "Value")
            _fields.Columns(0).ReadOnly = True
            For Each t In {"activities", "opportunities", "groups"}
                _tabs.TabPages.Add(t & "Tab", Char.ToUpper(t(0)) & t.Substring(1))
                _tabs.TabPages(t & "Tab").Controls.Add(New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False})
            Next
            Controls.Add(_tabs)
            Controls.Add(_split)
            Controls.Add(_fields)
        End Sub

        ''' <summary>Out of the ACT! window the view shows; in it, it stays hidden behind ACT!'s own views.</summary>
        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            Visible = Parent IsNot Nothing AndAlso Parent IsNot _home
        End Sub

        Public ReadOnly Property Contact As Contact
            Get
                Return _contact
            End Get
        End Property

        Public Sub ShowContact(contact As Contact)
            _contact = contact
            Fill()
        End Sub

        ''' <summary>Reads the shown contact again from the database (the current contact when none is shown).</summary>
        Public Sub RefreshView()
            Dim c = If(_contact, _app.ApplicationState.CurrentContact)
            If c IsNot Nothing Then
                Dim l = _app.ActFramework.Contacts.GetContactsByID(Nothing, New Guid() {c.ID})
                If l.Count > 0 Then c = l(0)
            End If
            ShowContact(c)
        End Sub

        ''' <summary>Writes the edited values into the contact and saves it.</summary>
        Public Sub Save()
            If _contact Is Nothing Then Return
            _fields.EndEdit()
            Dim changed = False
            For Each r As DataGridViewRow In _fields.Rows
                Dim pd = TryCast(r.Tag, System.ComponentModel.PropertyDescriptor)
                Dim text = If(r.Cells(1).Value, "").ToString()
                If pd Is Nothing OrElse pd.IsReadOnly OrElse text = RecordText.Value(pd, _contact) Then Continue For
                pd.SetValue(_contact, text)
                changed = True
            Next
            If changed Then _contact.Update()
        End Sub

        Public Sub LoadLayout(layoutName As String)
            Dim file = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ContactDetailView).Assembly.Location), "Layouts", layoutName & ".cly")
            _layout = If(IO.File.Exists(file), IO.File.ReadAllLines(file).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray(), Nothing)
            Fill()
        End Sub

        Private Sub Fill()
            _fields.Rows.Clear()
            For Each t As TabPage In _tabs.TabPages
                CType(t.Controls(0), ListBox).Items.Clear()
            Next
            If _contact Is Nothing Then Return
            For Each pd In RecordText.Fields(_app, _contact)
                If _layout IsNot Nothing AndAlso Not _layout.Contains(pd.DisplayName, StringComparer.OrdinalIgnoreCase) AndAlso Not _layout.Contains(pd.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim i = _fields.Rows.Add(pd.DisplayName, RecordText.Value(pd, _contact))
                _fields.Rows(i).Tag = pd
                _fields.Rows(i).ReadOnly = pd.IsReadOnly
            Next
            Dim fw = _app.ActFramework
            AddItems("activitiesTab", fw.Activities.GetActivitiesForContact(Nothing, Nothing, _contact, Nothing))
            AddItems("opportunitiesTab", _contact.GetOpportunities(Nothing, Nothing))
            AddItems("groupsTab", fw.Groups.GetContactDynamicGroupMembership(_contact, Nothing))
        End Sub

        Private Sub AddItems(tab As String, records As IEnumerable)
            If Not _tabs.TabPages.ContainsKey(tab) OrElse records Is Nothing Then Return
            For Each r In records
                CType(_tabs.TabPages(tab).Controls(0), ListBox).Items.Add(RecordText.Caption(r))
            Next
        End Sub
    End Class

End Namespace
