Imports WelvoVia.ACTPanels12
Imports Act.WelvoVia.QueryFramework

''' <summary>
''' Logs on to a fresh copy of the ACT! demo database and loads the panels plug-in the way the
''' dashboard does: PluginController reads out/Plugins, ACTDriver.Init takes the framework from
''' Globals.Args.
''' </summary>
Public Class PanelsFixture
    Implements IDisposable

    ''' <summary>
    ''' The Plugins folder beside the test assembly. ResolvePlugin looks here for every assembly the
    ''' runtime cannot find itself.
    ''' </summary>
    Public Shared ReadOnly PluginsDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins")
    Public ReadOnly Framework As Act.Framework.ActFramework
    Public ReadOnly Controller As WelvoVia.PluginController
    ''' <summary>
    ''' A temporary database file unique to this fixture, deleted in Dispose.
    ''' </summary>
    Private ReadOnly DbFile As String

    ''' <summary>
    ''' Runs once per AppDomain, before any fixture is built, so AssemblyResolve is hooked before
    ''' the first reference to a plug-in type has to bind.
    ''' </summary>
    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolvePlugin
    End Sub

    ' The plug-in lives in out/Plugins; the test assembly binds to the copy PluginController loaded.
    Private Shared Function ResolvePlugin(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        ' Only the simple name is taken from the requested identity, so version and culture are
        ' ignored.
        Dim file As String = Path.Combine(PluginsDir, New AssemblyName(e.Name).Name & ".dll")
        If IO.File.Exists(file) Then Return Assembly.LoadFrom(file)
        ' Returning Nothing lets the bind fail normally when no such DLL is present.
        Return Nothing
    End Function

    Public Sub New()
        ' A Guid in "N" format (32 hex digits, no hyphens) makes the file name unique, so fixtures
        ' never share a database.
        DbFile = Path.Combine(Path.GetTempPath(), "panels-" & Guid.NewGuid.ToString("N") & ".db")
        Framework = New Act.Framework.ActFramework()
        Framework.LogOn(DbFile, "Chris Huffman", "")
        ' Clearing Args drops entries left by an earlier fixture before this framework is
        ' published under "ActFramework".
        WelvoVia.Globals.Args.Clear()
        WelvoVia.Globals.Args("ActFramework") = Framework
        ' Globals.Plugins is one controller for the whole process, so an earlier fixture may
        ' already have loaded the plug-in.
        Controller = WelvoVia.Globals.Plugins
        ' An empty type list means the plug-in has not been loaded yet, and loading it picks the
        ' framework up from Args. Otherwise the already loaded plug-in still refers to an earlier
        ' framework and must be given this one.
        If Controller.GetComponentTypes().Count = 0 Then
            Controller.LoadPanelTypes()
        Else
            UseFramework()
        End If
    End Sub

    ' The plug-in was loaded by an earlier fixture: hand it this framework as ACTDriver.Init does.
    ' (A method of its own, so the plug-in assembly is bound only after AssemblyResolve is hooked.)
    Private Sub UseFramework()
        ACTPanels12.Globals.SetACTApp(Framework)
    End Sub

    ''' <summary>A new instance of the component type PluginController registered under that class name.</summary>
    Public Function NewComponent(Of T)() As T
        ' Types are matched by simple name only. The first match is created through its
        ' parameterless constructor and cast to T.
        For Each type As Type In Controller.GetComponentTypes()
            If type.Name = GetType(T).Name Then Return CType(Activator.CreateInstance(type), T)
        Next
        ' Reached when no registered type has T's name, for example when the plug-in failed to
        ' load.
        Throw New InvalidOperationException(GetType(T).Name & " was not registered by PluginController")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The query engine is disposed before logging off. The file delete comes last, and any
        ' error it raises is swallowed so that cleanup cannot fail the test run.
        ACTPanels12.Globals.DisposeQueryEngine()
        Framework.LogOff()
        Try
            File.Delete(DbFile)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' One PanelsFixture, and so one database and logon, serves every test of this class.
''' </summary>
Public Class PanelsTests
    Implements IClassFixture(Of PanelsFixture)

    Private ReadOnly Fx As PanelsFixture

    Public Sub New(ByVal fixture As PanelsFixture)
        Fx = fixture
    End Sub

    ''' <summary>
    ''' Projects each record to its ID text, lowercased and sorted. A Nothing collection gives an
    ''' empty list, so the assertion reports a count mismatch instead of throwing.
    ''' </summary>
    Private Shared Function Ids(ByVal records As ICollection, ByVal getId As Func(Of Object, Object)) As List(Of String)
        Dim list As New List(Of String)
        If records IsNot Nothing Then
            For Each r As Object In records
                list.Add(getId(r).ToString.ToLowerInvariant)
            Next
        End If
        list.Sort()
        Return list
    End Function

    ''' <summary>
    ''' Writes the component's XML to a string with no declaration. Two components with equal output
    ''' count as the same settings.
    ''' </summary>
    Private Shared Function Serialize(ByVal c As WelvoVia.IDataComponent) As String
        Dim sb As New Text.StringBuilder
        Using xw As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            c.Serialize(xw)
        End Using
        Return sb.ToString
    End Function

    <Fact>
    Public Sub ContactQueryGoToCompanyMakesTheRowsCompanyCurrentInAct()
        Dim app As New Act.UI.ActApplication(Fx.Framework)
        ' Gives the plug-in an ActApplication to act on. The Finally block clears it again and
        ' disposes app, even when an assertion fails.
        ACTPanels12.Globals.SetACTUI(app)
        Try
            Dim aq As ContactAdvancedQuery = Fx.NewComponent(Of ContactAdvancedQuery)()
            Using frm As Form = aq.PropertiesForm
            End Using
            Dim engine As QueryEngine = ACTPanels12.Globals.QueryEngine
            aq.QueryItems.BaseQuery = engine.BaseQueries.Find(Function(q) q.Name = "Contacts")
            Dim tbl As Table = engine.TableController.GetTable("CONTACT")
            ' A single condition, Last Name Equals "Davolio", on the plain Contacts base query.
            aq.QueryItems.Add(New QueryItem With {.Index = 0, .Table = New QueryTable With {.Table = tbl, .TableAlias = "CONTACT"}, .Field = tbl.GetField("Last Name"), .Operator = engine.Operators.Find(Function(o) o.Name = "Equals"), .Value = "Davolio"})
            Dim items As New List(Of ListViewItem)
            For Each row As DataRow In aq.Components
                ' Each result row is wrapped as a ListViewItem tag, the form the right-click
                ' actions receive their selected records in.
                items.Add(New ListViewItem With {.Tag = row})
            Next
            Dim action As WelvoVia.RightClickAction = aq.RightClickActions(items).Find(Function(a) a.Name = "Go To Company")
            ' The action's handler is called directly with a null sender and event args that carry
            ' the action name and the items.
            action.Handler.Invoke(Nothing, New WelvoVia.RightClickAction.RightClickActionEventArgs(action.Name, items))
            Dim current As Act.Framework.Companies.CompanyList = app.ApplicationState.CurrentCompanyList
            ' Exactly one company becomes current, and it is the one with the expected ID.
            Assert.Equal(1, current.Count)
            Assert.Equal(New Guid("20000000-0000-0000-0000-000000000001"), CType(current(0), Act.Framework.Companies.Company).ID)
        Finally
            ACTPanels12.Globals.SetACTUI(Nothing)
            app.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub RelationshipQueryListsRelationshipColumns()
        Dim aq As ContactAdvancedQuery = Fx.NewComponent(Of ContactAdvancedQuery)()
        Using frm As Form = aq.PropertiesForm
        End Using
        aq.QueryItems.BaseQuery = ACTPanels12.Globals.QueryEngine.BaseQueries.Find(Function(q) q.Name = "Contacts with Relationships")
        Dim columns As List(Of WelvoVia.ListColumn) = aq.DefaultFields.Cast(Of WelvoVia.ListColumn)().ToList()
        ' The first default column belongs to the relationship itself.
        Assert.Equal("Relationship From", columns(0).Field.DisplayName)
        ' The related contact (CONTACT2) has its own Company, Contact and ID/Status columns.
        Assert.Equal(New String() {"CONTACT1", "CONTACT1", "CONTACT1", "CONTACT2", "CONTACT2", "CONTACT2"}, columns.Where(Function(col) col.Field IsNot Nothing AndAlso col.Field.Table.StartsWith("CONTACT")).Select(Function(col) col.Field.Table).ToArray())
        Dim related As WelvoVia.IField = columns(6).Field
        ' The field of column 6 is read from every row through IField.Value, and one of the rows
        ' must give "Andrew Fuller".
        Assert.Contains("Andrew Fuller", aq.Components.Cast(Of DataRow)().Select(Function(r) CStr(related.Value(r))))
        ' Selecting a row reaches its contact through the record ID the row starts with.
        Dim row As DataRow = aq.Components.Cast(Of DataRow)().First()
        ' Column 0 holds the record ID as a Guid, and GetComponent turns it back into a Contact.
        Assert.IsType(Of Act.Framework.Contacts.Contact)(aq.GetComponent(CType(row(0), Guid)))
    End Sub

    <Fact>
    Public Sub CompanyGoToContactMakesItsContactsTheCurrentLookup()
        Dim app As New Act.UI.ActApplication(Fx.Framework)
        ACTPanels12.Globals.SetACTUI(app)
        Try
            Dim c As CompanyInfo = Fx.NewComponent(Of CompanyInfo)()
            Dim items As New List(Of ListViewItem)
            For Each co As Act.Framework.Companies.Company In c.Components
                ' Only "Northwind Traders" is tagged. If it were missing, items would be empty and
                ' items(0) below would throw.
                If co.Name = "Northwind Traders" Then items.Add(New ListViewItem With {.Tag = co})
            Next
            Dim action As WelvoVia.RightClickAction = c.RightClickActions(items).Find(Function(a) a.Name = "Go To Contact")
            action.Handler.Invoke(Nothing, New WelvoVia.RightClickAction.RightClickActionEventArgs(action.Name, items))
            Dim current As Act.Framework.Contacts.Contact = app.ApplicationState.CurrentContact
            Assert.Equal("Nancy Davolio", current.FullName)
            ' The contact made current belongs to the company that was selected.
            Assert.Equal(CType(items(0).Tag, Act.Framework.Companies.Company).ID, current.CompanyID)
        Finally
            ACTPanels12.Globals.SetACTUI(Nothing)
            app.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ProductFieldsReachTheContactOfTheirOpportunity()
        Dim products As ICollection = Fx.NewComponent(Of ProductInfo)().Components
        Dim product As Object = products.Cast(Of Object)().First()
        ' Walks from the first product to its contact through GetSubComponent. The assertions
        ' check that this is the first contact of the product's first opportunity.
        Dim contact As Object = ACTComponentController.GetSubComponent(Nothing, product, ACTPanels12.Globals.ComponentTypes.Contact, "", Nothing)
        Dim opp As Act.Framework.Opportunities.Opportunity = CType(product, Act.Framework.Opportunities.OpportunityProduct).GetOpportunities(Nothing)(0)
        Assert.IsType(Of Act.Framework.Contacts.Contact)(contact)
        Assert.Equal(CType(opp.GetContacts(Nothing)(0), Act.Framework.Contacts.Contact).ID, CType(contact, Act.Framework.Contacts.Contact).ID)
    End Sub

    <Fact>
    Public Sub OpportunityFiltersSelectByStatusStageUserAndDate()
        Dim c As OpportunityInfo = Fx.NewComponent(Of OpportunityInfo)()
        c.DateFromText = ""
        c.ShowOpen = True
        ' Process and Stages together keep open opportunities whose stage is one of the two named.
        c.Process = "Standard Sales"
        c.Stages = New String() {"Proposal", "Qualify"}
        ' Open opportunities of Standard Sales at Proposal or Qualify: 1, 3 and 8.
        Assert.Equal(New List(Of String) From {"50000000-0000-0000-0000-000000000001", "50000000-0000-0000-0000-000000000003", "50000000-0000-0000-0000-000000000008"},
                     Ids(c.Components, Function(o) CType(o, Act.Framework.Opportunities.Opportunity).ID))
        ' Filters accumulate on the component: the earlier status, process and stage settings
        ' still apply, so the next read is the narrower intersection.
        c.UserNames = New String() {"Allison Mikola"}
        ' The window now ends 30 days from today. A close 5 days away falls inside it and one 45
        ' days away does not.
        c.DateToText = Date.Today.AddDays(30).ToString("yyyy-MM-dd")
        ' Of those, Allison's closing within 30 days: 8 (5 days) but not 3 (45 days).
        Assert.Equal(New List(Of String) From {"50000000-0000-0000-0000-000000000008"},
                     Ids(c.Components, Function(o) CType(o, Act.Framework.Opportunities.Opportunity).ID))
    End Sub

    <Fact>
    Public Sub OpportunityKpisArePerManager()
        Dim c As OpportunityInfo = Fx.NewComponent(Of OpportunityInfo)()
        c.DateFromText = ""
        c.ShowOpen = True
        c.ShowWon = True
        ' All three statuses are included, so the KPIs see won and lost opportunities as well as
        ' open ones.
        c.ShowLost = True
        Dim byName As New Dictionary(Of String, KPI)
        For Each k As KPI In c.KPIs
            ' KPIs are indexed by name, and with a repeated name the later one wins.
            byName(k.Name) = k
        Next
        ' GetValues computes the KPI over c and returns one value per user, keyed by full name.
        Dim count As KPI.KPIReturnSet = byName("# Won Opps").GetValues(c)
        Assert.Equal(1.0, count.Values("Chris Huffman"))
        Assert.Equal(1.0, count.Values("Jordan Reyes"))
        Assert.Equal(0.0, count.Values("Allison Mikola"))
        ' Allison won none of her three; Jordan won one of his two.
        Dim ratio As KPI.KPIReturnSet = byName("Winning Ratio").GetValues(c)
        Assert.Equal(0.0, ratio.Values("Allison Mikola"))
        ' Only the sign is checked for Jordan, since one win out of two gives a ratio above zero.
        Assert.True(ratio.Values("Jordan Reyes") > 0)
    End Sub

    <Fact>
    Public Sub NoteListsTheNotesOfItsDateRange()
        Dim c As NoteInfo = Fx.NewComponent(Of NoteInfo)()
        ' Only a start date is set: notes newer than 13 days are kept.
        c.DateFromText = Date.Today.AddDays(-13).ToString("yyyy-MM-dd")
        ' Notes of the last 13 days: 2 (12 days), 3 (8 days), 5 (5 days).
        Assert.Equal(New List(Of String) From {"80000000-0000-0000-0000-000000000002", "80000000-0000-0000-0000-000000000003", "80000000-0000-0000-0000-000000000005"},
                     Ids(c.Components, Function(n) CType(n, Act.Framework.Notes.Note).ID))
    End Sub

    <Fact>
    Public Sub UserListHoldsTheUsersChosen()
        Dim users As UserInfo = Fx.NewComponent(Of UserInfo)()
        users.UserNames = New String() {"Sam Patel", "Jordan Reyes"}
        Dim name As WelvoVia.IField = ACTComponentController.GetField(ACTPanels12.Globals.ComponentTypes.User, ACTComponentController.FieldNameType.DisplayName, "User Name")
        ' The users returned, read through their "User Name" field, are exactly the names chosen,
        ' compared after sorting.
        Assert.Equal(users.UserNames.OrderBy(Function(n) n), users.Components.Cast(Of Object).Select(Function(u) CStr(name.Value(u))).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub ProductsFollowTheRecordManagerAndDateFilters()
        Dim c As ProductInfo = Fx.NewComponent(Of ProductInfo)()
        c.UserNames = New String() {"Jordan Reyes"}
        ' Record manager and date filters both apply, so a product must belong to Jordan's
        ' opportunity and be within the last 30 days.
        c.DateFromText = Date.Today.AddDays(-30).ToString("yyyy-MM-dd")
        ' Jordan's products are those of opportunities 5 (70 days old) and 6 (6 days old): only 6's is recent.
        Assert.Equal(New List(Of String) From {"a0000000-0000-0000-0000-000000000009"},
                     Ids(c.Components, Function(p) CType(p, Act.Framework.Opportunities.OpportunityProduct).ID))
    End Sub

    ''' <summary>
    ''' A WinForms timer, so its Tick runs on the UI thread inside the modal loop of ShowDialog.
    ''' Every 100 ms it drives the Update Fields dialog.
    ''' </summary>
    Private WithEvents Presser As New Timer With {.Interval = 100}
    ''' <summary>
    ''' The dialog being driven. RunUpdateFields sets it and Presser_Tick and Ctl read it.
    ''' </summary>
    Private Dialog As Form
    Private Field As String
    ''' <summary>
    ''' Values still to be applied, one per OK press. The test reads the remaining count afterwards.
    ''' </summary>
    Private Values As Queue(Of String)
    Private SetEditors As Action(Of String)
    ''' <summary>
    ''' Counts the extra modal forms closed by the timer. It is never reset, so it counts across
    ''' every RunUpdateFields call in the test.
    ''' </summary>
    Private MessagesClosed As Integer

    ''' <summary>
    ''' Reads a control of the dialog through a property of that name, public or not. A missing name
    ''' throws NullReferenceException.
    ''' </summary>
    Private Function Ctl(ByVal name As String) As Control
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Return CType(Dialog.GetType.GetProperty(name, flags).GetValue(Dialog, Nothing), Control)
    End Function

    ''' <summary>Shows Update Fields on the records as the list's right-click does; for each value in turn the field is
    ''' picked, the editors set and OK pressed, and a message box in between is closed.</summary>
    Private Function RunUpdateFields(ByVal records As ArrayList, ByVal fieldName As String, ByVal setter As Action(Of String), ByVal ParamArray valuesInTurn As String()) As DialogResult
        ' All the state the timer reads is set before ShowDialog, because ticks can begin as soon
        ' as the modal loop runs.
        Field = fieldName
        SetEditors = setter
        Values = New Queue(Of String)(valuesInTurn)
        Using uf As New UpdateFields
            Dialog = uf
            uf.Objects = records
            ' ShowDialog blocks until the dialog closes, and the timer keeps working inside its
            ' message loop. The timer is stopped once the dialog has closed.
            Presser.Start()
            Dim result As DialogResult = uf.ShowDialog()
            Presser.Stop()
            Return result
        End Using
    End Function

    Private Sub Presser_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Presser.Tick
        ' The open forms are copied with ToList first, because closing one changes
        ' Application.OpenForms during the loop.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Any other modal form, such as a message box opened by OK, is closed and counted. The
            ' tick then ends without touching the dialog.
            If f IsNot Dialog AndAlso f.Modal Then
                MessagesClosed += 1
                f.Close()
                Return
            End If
        Next
        ' Waits until the dialog is visible and stops once every value has been applied.
        If Not Dialog.Visible OrElse Values.Count = 0 Then Return
        Dim fields As ListBox = CType(Ctl("lstFields"), ListBox)
        For Each fd As Act.Framework.ComponentModel.DBFieldDescriptor In fields.Items
            ' Selects the field whose display name matches. If none matches, the selection is left
            ' as it was.
            If fd.DisplayName = Field Then fields.SelectedItem = fd
        Next
        ' The value is dequeued before OK is pressed, so a value the dialog rejects is still used
        ' up.
        SetEditors(Values.Dequeue())
        ' Pressed after the tick, so that the timer goes on ticking under a message box that OK opens.
        Dialog.BeginInvoke(New MethodInvoker(AddressOf PressOK))
    End Sub

    Private Sub PressOK()
        CType(Ctl("btnOK"), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Puts the dialog in replace-text mode with the given text.
    ''' </summary>
    Private Sub ReplaceText(ByVal value As String)
        CType(Ctl("optCharReplace"), RadioButton).Checked = True
        Ctl("txtCharText").Text = value
    End Sub

    ''' <summary>
    ''' Puts the dialog in relative mode counted in days, with the amount as typed, which may be
    ''' invalid.
    ''' </summary>
    Private Sub MoveDays(ByVal value As String)
        CType(Ctl("optRelative"), RadioButton).Checked = True
        CType(Ctl("optDay"), RadioButton).Checked = True
        Ctl("txtAmount").Text = value
    End Sub

    <Fact>
    Public Sub UpdateFieldsChangeShowsOnTheNextRefresh()
        Dim c As ActivityInfo = Fx.NewComponent(Of ActivityInfo)()
        Dim id As New Guid("60000000-0000-0000-0000-000000000009")
        Dim regarding As WelvoVia.IField = ACTComponentController.GetField(ACTPanels12.Globals.ComponentTypes.Activity, ACTComponentController.FieldNameType.DisplayName, "Regarding")
        ' Reads Components again on every call, so each call sees the current data rather than a
        ' cached list.
        Dim refresh = Function() c.Components.Cast(Of Act.Framework.Activities.Activity)().First(Function(a) a.ActivityID = id)
        Assert.NotEqual("Renewal call", regarding.Value(refresh()))
        ' A single value, so OK is pressed once and the dialog is expected to close.
        RunUpdateFields(New ArrayList From {refresh()}, "Regarding", AddressOf ReplaceText, "Renewal call")
        Assert.Equal("Renewal call", regarding.Value(refresh()))
    End Sub

    <Fact>
    Public Sub UpdateFieldsKeepsAnInvalidAmountOpenAndMovesTheDatesByAValidOne()
        Dim ids As Guid() = {New Guid("50000000-0000-0000-0000-000000000006"), New Guid("50000000-0000-0000-0000-000000000007")}
        Dim before As Act.Framework.Opportunities.OpportunityList = Fx.Framework.Opportunities.GetOpportunitiesByID(Nothing, ids)
        Dim oldDates As New List(Of Date)
        For Each o As Act.Framework.Opportunities.Opportunity In before
            oldDates.Add(o.EstimatedCloseDate)
        Next
        ' "abc" gets the invalid-amount message and the dialog stays open; "2" then closes it with OK.
        Assert.Equal(DialogResult.OK, RunUpdateFields(New ArrayList(CType(before, ICollection)), "Estimated Close Date", AddressOf MoveDays, "abc", "2"))
        Assert.Equal(1, MessagesClosed)
        ' Both values were used up, and the dialog was not pressed again after it closed.
        Assert.Equal(0, Values.Count)
        Dim after As Act.Framework.Opportunities.OpportunityList = Fx.Framework.Opportunities.GetOpportunitiesByID(Nothing, ids)
        For i As Integer = 0 To 1
            ' Both opportunities moved forward exactly 2 days. The check relies on the lookup
            ' returning them in the same order both times.
            Assert.Equal(oldDates(i).AddDays(2), CType(after(i), Act.Framework.Opportunities.Opportunity).EstimatedCloseDate)
        Next
    End Sub

    <Fact>
    Public Sub ColumnMovedOnTheListPageKeepsTheSortOnItsColumn()
        Dim panel As New ACTPanel
        panel.Component = Fx.NewComponent(Of ContactQueryInfo)()
        Dim list As New ACTUltraListControl
        panel.DisplayStyle = list
        ' Gives three list columns in order: Company (0), Phone (1), City (2).
        For Each name As String In {"Company", "Phone", "City"}
            list.Columns.Add(New WelvoVia.ListColumn(ACTComponentController.GetField(ACTPanels12.Globals.ComponentTypes.Contact, ACTComponentController.FieldNameType.DisplayName, name), 80))
        Next
        ' The refresh builds the grid and its band, which the sort below needs.
        panel.BeginRefreshData()
        Dim band As Infragistics.Win.UltraWinGrid.UltraGridBand = list.List.DisplayLayout.Bands(0)
        ' Sorts ascending (descending = False) on the City column, found by its header caption.
        band.SortedColumns.Add(band.Columns.Cast(Of Infragistics.Win.UltraWinGrid.UltraGridColumn)().First(Function(c) c.Header.Caption = "City"), False)
        ' On the list page Phone moves below City, then the page is taken off as Panel Setup's OK does.
        Dim page As Control = list.PropertiesControl
        Dim fields As CheckedListBox = CType(page.Controls.Find("lstFields", True)(0), CheckedListBox)
        ' Selects Phone at index 1. Moving it down puts it after City, so City's position changes.
        fields.SelectedIndex = 1
        CType(page.Controls.Find("btnDown", True)(0), Button).PerformClick()
        Using host As New Panel
            ' Adding the page to a parent and then removing it takes the page off as Panel Setup's
            ' OK does.
            host.Controls.Add(page)
            host.Controls.Remove(page)
        End Using
        panel.BeginRefreshData()
        band = list.List.DisplayLayout.Bands(0)
        ' After the refresh, exactly one column is sorted and it is still City. Single throws if
        ' there are none or several.
        Assert.Equal("City", band.SortedColumns.Cast(Of Infragistics.Win.UltraWinGrid.UltraGridColumn)().Single().Header.Caption)
    End Sub

    <Fact>
    Public Sub PanelWithItsListColumnsComesBackFromTheDashboardLayout()
        Dim grid As New WelvoVia.DashboardGrid
        Dim panel As New ACTPanel
        ' The panel is placed first in a new strip, so after the round trip it is read back from
        ' strip 0, panel 0.
        grid.AddStrip().Panel(0) = panel
        Dim c As OpportunityInfo = Fx.NewComponent(Of OpportunityInfo)()
        c.DateFromText = ""
        c.ShowOpen = True
        c.ShowWon = True
        c.Process = "Standard Sales"
        c.Stages = New String() {"Close"}
        c.UserNames = New String() {"Jordan Reyes"}
        c.GroupID = "40000000-0000-0000-0000-000000000001"
        c.DateToText = "Today"
        panel.Component = c
        Dim list As New ACTUltraListControl
        panel.DisplayStyle = list
        list.Columns.Add(New WelvoVia.ListColumn(ACTComponentController.GetField(ACTPanels12.Globals.ComponentTypes.Contact, ACTComponentController.FieldNameType.DisplayName, "City"), 80))
        panel.BeginRefreshData()
        ' A column's identity is its field's Name, which the columns are compared by before and
        ' after.
        Dim names = Function(l As WelvoVia.UltraList) l.Columns.Cast(Of WelvoVia.ListColumn)().Select(Function(col) col.Field.Name).ToList()
        Dim saved As List(Of String) = names(list)

        Dim sb As New Text.StringBuilder
        Using xw As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            ' The whole grid is written out, with the panel, its component and its list style.
            grid.Serialize(xw)
        End Using
        Dim loaded As New WelvoVia.DashboardGrid
        Using reader As XmlReader = XmlReader.Create(New StringReader(sb.ToString))
            ' MoveToContent puts the reader on the root element, where Deserialize expects to
            ' start.
            reader.MoveToContent()
            loaded.Deserialize(reader)
        End Using
        Dim back As WelvoVia.BasePanel = loaded.GetStrip(0).Panel(0)
        Assert.IsType(Of ACTPanel)(back)
        ' The component comes back with every setting, checked by comparing the two
        ' serializations.
        Assert.Equal(Serialize(c), Serialize(back.Component))
        Assert.Equal(New String() {"Close"}, CType(back.Component, OpportunityInfo).Stages)
        Assert.Equal(saved, names(CType(back.DisplayStyle, WelvoVia.UltraList)))

        ' A process chosen without stages is written as an empty Process element, and it reads back.
        c.Stages = New String() {}
        Dim reread As OpportunityInfo = Fx.NewComponent(Of OpportunityInfo)()
        Using reader As XmlReader = XmlReader.Create(New StringReader(Serialize(c)))
            ' Deserialize runs on a separate task and gets 10 seconds, so a hang fails the
            ' assertion instead of blocking the test run.
            Assert.True(Threading.Tasks.Task.Run(Sub() reread.Deserialize(reader)).Wait(10000))
        End Using
        Assert.Equal("Standard Sales", reread.Process)
    End Sub
End Class
