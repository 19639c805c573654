Imports WelvoVia.ACTPanels12
Imports Act.Framework.CustomEntities
Imports Act.WelvoVia.QueryFramework

''' <summary>
''' The custom sub-entity components on the demo "Equipment" table, with the custom-tables product's add-in
''' put into WelvoVia.Globals.Args as the dashboard's entry class does.
''' </summary>
<Collection("WelvoVia.Globals")>
Public Class CustomSubEntityTests
    Implements IClassFixture(Of PanelsFixture), IDisposable

    ''' <summary>
    ''' The shared fixture: it holds the logged-on framework, and NewComponent builds plug-in
    ''' components from the types the fixture registered.
    ''' </summary>
    Private ReadOnly Fx As PanelsFixture
    ''' <summary>
    ''' A new ActApplication over the fixture's framework is made for each test instance and
    ''' disposed in Dispose.
    ''' </summary>
    Private ReadOnly App As Act.UI.ActApplication
    ''' <summary>
    ''' Loaded with App in the constructor and published in WelvoVia.Globals.Args, where the custom
    ''' sub-entity components look for the add-in.
    ''' </summary>
    Private ReadOnly AddIn As New WelvoVia.Designer.DesignerAddIn

    ''' <summary>
    ''' Each test gets this setup and the matching teardown in Dispose. ACTPanels12.Globals.Designer
    ''' is set to Nothing on both sides, so a test never starts with a value left behind by another
    ''' test in the same collection.
    ''' </summary>
    Public Sub New(ByVal fixture As PanelsFixture)
        Fx = fixture
        App = New Act.UI.ActApplication(Fx.Framework)
        AddIn.OnLoad(App)
        ' The key is the add-in's full type name. Dispose removes the same key, so the entry lasts
        ' only for the test.
        WelvoVia.Globals.Args(GetType(WelvoVia.Designer.DesignerAddIn).FullName) = AddIn
        ACTPanels12.Globals.Designer = Nothing
    End Sub

    ''' <summary>
    ''' Undoes the constructor: it removes the Args entry, clears Designer and disposes App.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WelvoVia.Globals.Args.Remove(GetType(WelvoVia.Designer.DesignerAddIn).FullName)
        ACTPanels12.Globals.Designer = Nothing
        App.Dispose()
    End Sub

    ''' <summary>
    ''' Gives one name per record, sorted with the default string comparer so that assertions do not
    ''' depend on row order. Duplicates are kept, which lets the advanced-query test expect "Scanner
    ''' X200" three times.
    ''' </summary>
    Private Shared Function Names(ByVal records As IEnumerable) As List(Of String)
        Dim list As New List(Of String)
        For Each r As Object In records
            ' A DataRow is named by its "EQUIPMENT__NAME" column. Any other record must be a
            ' CustomSubEntity, or CType throws InvalidCastException, and it is named by its
            ' ToString.
            list.Add(If(TypeOf r Is DataRow, CStr(CType(r, DataRow)("EQUIPMENT__NAME")), CType(r, CustomSubEntity).ToString))
        Next
        list.Sort()
        Return list
    End Function

    ''' <summary>The Equipment query of the advanced component with the rows of its base query (typed Object: the
    ''' plug-in binds only once the fixture has hooked its resolver).</summary>
    Private Function EquipmentQuery(ByVal baseQuery As String) As Object
        Dim aq As CustomSubEntityAdvancedQueryInfo = Fx.NewComponent(Of CustomSubEntityAdvancedQueryInfo)()
        ' Chooses the "Equipment" table among the component's multi-names. Find gives Nothing if
        ' no entry has that name.
        aq.SelectedMultiName = aq.MultiNames.Find(Function(n) n.Name = "Equipment")
        ' The form is created and disposed without being shown. The same create-and-dispose comes
        ' before every BaseQuery assignment in these tests.
        Using frm As Form = aq.PropertiesForm
        End Using
        ' The base query is looked up by name in the global query engine. A name that matches
        ' nothing leaves BaseQuery as Nothing.
        aq.QueryItems.BaseQuery = ACTPanels12.Globals.QueryEngine.BaseQueries.Find(Function(q) q.Name = baseQuery)
        ' Callers read Components from the returned Object through late binding.
        Return aq
    End Function

    <Fact>
    Public Sub ListSelectsByDateUserAndField()
        Dim c As CustomSubEntityInfo = Fx.NewComponent(Of CustomSubEntityInfo)()
        c.SubEntityName = "Equipment"
        ' Created within 200 days: Printer P9, Server R5, Scanner X200 (SN-1044); of Chris's and Jordan's: the last two.
        c.FilterByDate = True
        ' The start date is written as yyyy-MM-dd text, while the end uses the "Today" keyword.
        c.DateFromText = Date.Today.AddDays(-200).ToString("yyyy-MM-dd")
        c.DateToText = "Today"
        c.UserNames = New String() {"Chris Huffman", "Jordan Reyes"}
        ' First throws if no Equipment field has the display name "Equipment Name".
        c.Field = ACTComponentController.GetCustomSubEntityFields(c.SubEntityManager).Cast(Of ACTField)().First(Function(f) f.FieldDescriptor.DisplayName = "Equipment Name")
        c.Operator = "Contains"
        ' The lowercase "server" still has to match "Server R5", so the asserted result relies on
        ' Contains ignoring case. The filters combine: date, then users, then field, which narrows
        ' three records to two and then to one.
        c.Value = "server"
        Assert.Equal(New List(Of String) From {"Server R5"}, Names(c.Components))
    End Sub

    <Fact>
    Public Sub SettingsOfferTheDateFieldsOfEachTableChosenAndKeepTheChoice()
        Dim c As CustomSubEntityInfo = Fx.NewComponent(Of CustomSubEntityInfo)()
        c.FilterByDate = True
        Using frm As Form = c.PropertiesForm
            ' The combo boxes are non-public members of the preferences form, so they are reached
            ' by reflection. The frm from PropertiesForm must be a CustomSubEntityPreferences, or
            ' GetValue fails.
            Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
            Dim dateField As ComboBox = CType(GetType(CustomSubEntityPreferences).GetProperty("cboDateField", flags).GetValue(frm, Nothing), ComboBox)
            Dim table As ComboBox = CType(GetType(CustomSubEntityPreferences).GetProperty("cboTable", flags).GetValue(frm, Nothing), ComboBox)
            ' Re-reads the date combo's display names on every call, so each call sees the list as
            ' it is after the latest table switch.
            Dim offered = Function() dateField.Items.Cast(Of ACTField)().Select(Function(f) f.FieldDescriptor.DisplayName).ToList()
            ' Switching the table refills the date-field combo: ServiceVisit offers "Visit Date"
            ' and Equipment does not.
            table.SelectedItem = "ServiceVisit"
            Assert.Contains("Visit Date", offered())
            table.SelectedItem = "Equipment"
            Assert.DoesNotContain("Visit Date", offered())
            ' After the switch to Equipment, the preselected date field is "Create Date".
            Assert.Equal("Create Date", CType(dateField.SelectedItem, ACTField).FieldDescriptor.DisplayName)
            dateField.SelectedItem = dateField.Items.Cast(Of ACTField)().First(Function(f) f.FieldDescriptor.DisplayName = "Purchase Date")
            ' The base form's OK handler is invoked through reflection with a null sender. The
            ' assertions after the Using block show that it writes the chosen table and date field
            ' back into c.
            GetType(ACTPreferencesForm).GetMethod("btnOK_Click", flags).Invoke(frm, New Object() {Nothing, EventArgs.Empty})
        End Using
        Assert.Equal("Equipment", c.SubEntityName)
        Assert.Equal("Purchase Date", c.DateField.FieldDescriptor.DisplayName)
    End Sub

    <Fact>
    Public Sub AdvancedQueryLinkedToContactsListsTheLinkedRecords()
        Dim aq As Object = EquipmentQuery("Equipment linked to contacts")
        ' The late-bound Components is cast to ICollection so that Names can enumerate it.
        Dim rows As ICollection = CType(aq.Components, ICollection)
        ' Six rows come back for five distinct names: there is one row per link to a contact, and
        ' the rows are not merged.
        Assert.Equal(New List(Of String) From {"Printer P9", "Scanner X200", "Scanner X200", "Scanner X200", "Server R5", "Terminal T1"}, Names(rows))
    End Sub

    <Fact>
    Public Sub ContactQueryWithEquipmentSelectsByEquipmentFields()
        Dim aq As ContactAdvancedQuery = Fx.NewComponent(Of ContactAdvancedQuery)()
        Using frm As Form = aq.PropertiesForm
        End Using
        Dim engine As QueryEngine = ACTPanels12.Globals.QueryEngine
        ' "Contacts with Equipment" joins equipment to contacts, so a query item can test an
        ' equipment field.
        aq.QueryItems.BaseQuery = engine.BaseQueries.Find(Function(q) q.Name = "Contacts with Equipment")
        Dim tbl As Table = engine.TableController.GetTable("EQUIPMENT")
        ' The only item (Index 0) tests "Equipment Name" Contains "Scanner" on the EQUIPMENT
        ' alias, the same alias the table is registered under.
        aq.QueryItems.Add(New QueryItem With {.Index = 0, .Table = New QueryTable With {.Table = tbl, .TableAlias = "EQUIPMENT"}, .Field = tbl.GetField("Equipment Name"), .Operator = engine.Operators.Find(Function(o) o.Name = "Contains"), .Value = "Scanner"})
        ' The scanners belong to Nancy and Andrew (SN-1001) and Michael (SN-1044).
        Dim ids As List(Of String) = CType(aq.Components, ICollection).Cast(Of DataRow)().Select(Function(r) r(0).ToString.ToLowerInvariant).OrderBy(Function(x) x).ToList()
        Assert.Equal(New List(Of String) From {"30000000-0000-0000-0000-000000000001", "30000000-0000-0000-0000-000000000002", "30000000-0000-0000-0000-000000000006"}, ids)
    End Sub
End Class
