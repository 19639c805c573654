Imports System.Windows.Forms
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

    Private ReadOnly Fx As PanelsFixture
    Private ReadOnly App As Act.UI.ActApplication
    Private ReadOnly AddIn As New WelvoVia.Designer.DesignerAddIn
    Private ReadOnly MergeDir As String = Path.Combine(Path.GetTempPath(), "custom-merge-" & Guid.NewGuid.ToString("N"))

    Public Sub New(ByVal fixture As PanelsFixture)
        Fx = fixture
        App = New Act.UI.ActApplication(Fx.Framework)
        AddIn.OnLoad(App)
        AddIn.Designer.Settings("MergeFolder") = MergeDir
        AddIn.Designer.Settings("OpenMergedFiles") = "False"
        WelvoVia.Globals.Args(GetType(WelvoVia.Designer.DesignerAddIn).FullName) = AddIn
        ACTPanels12.Globals.Designer = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        WelvoVia.Globals.Args.Remove(GetType(WelvoVia.Designer.DesignerAddIn).FullName)
        ACTPanels12.Globals.Designer = Nothing
        App.Dispose()
        If Directory.Exists(MergeDir) Then Directory.Delete(MergeDir, True)
    End Sub

    Private Shared Function Names(ByVal records As IEnumerable) As List(Of String)
        Dim list As New List(Of String)
        For Each r As Object In records
            list.Add(If(TypeOf r Is DataRow, CStr(CType(r, DataRow)("EQUIPMENT__NAME")), CType(r, CustomSubEntity).ToString))
        Next
        list.Sort()
        Return list
    End Function

    ''' <summary>The Equipment query of the advanced component with the rows of its base query (typed Object: the
    ''' plug-in binds only once the fixture has hooked its resolver).</summary>
    Private Function EquipmentQuery(ByVal baseQuery As String) As Object
        Dim aq As CustomSubEntityAdvancedQueryInfo = Fx.NewComponent(Of CustomSubEntityAdvancedQueryInfo)()
        aq.SelectedMultiName = aq.MultiNames.Find(Function(n) n.Name = "Equipment")
        Using frm As Form = aq.PropertiesForm
        End Using
        aq.QueryItems.BaseQuery = ACTPanels12.Globals.QueryEngine.BaseQueries.Find(Function(q) q.Name = baseQuery)
        Return aq
    End Function

    Private Shared Sub Run(ByVal aq As Object, ByVal action As String, ByVal items As List(Of ListViewItem))
        Dim a As WelvoVia.RightClickAction = CType(aq.RightClickActions(items), List(Of WelvoVia.RightClickAction)).Find(Function(x) x.Name = action)
        a.Handler.Invoke(Nothing, New WelvoVia.RightClickAction.RightClickActionEventArgs(a.Name, items))
    End Sub

    Private Shared Function Items(ByVal rows As ICollection) As List(Of ListViewItem)
        Return rows.Cast(Of Object)().Select(Function(r) New ListViewItem With {.Tag = r}).ToList()
    End Function

    <Fact>
    Public Sub ListSelectsByDateUserAndField()
        Dim c As CustomSubEntityInfo = Fx.NewComponent(Of CustomSubEntityInfo)()
        c.SubEntityName = "Equipment"
        ' Created within 200 days: Printer P9, Server R5, Scanner X200 (SN-1044); of Chris's and Jordan's: the last two.
        c.FilterByDate = True
        c.DateFromText = Date.Today.AddDays(-200).ToString("yyyy-MM-dd")
        c.DateToText = "Today"
        c.UserNames = New String() {"Chris Huffman", "Jordan Reyes"}
        c.Field = ACTComponentController.GetCustomSubEntityFields(c.SubEntityManager).Cast(Of ACTField)().First(Function(f) f.FieldDescriptor.DisplayName = "Equipment Name")
        c.Operator = "Contains"
        c.Value = "server"
        Assert.Equal(New List(Of String) From {"Server R5"}, Names(c.Components))
    End Sub

    <Fact>
    Public Sub AdvancedQueryLinkedToContactsListsTheLinkedRecords()
        Dim aq As Object = EquipmentQuery("Equipment linked to contacts")
        Dim rows As ICollection = CType(aq.Components, ICollection)
        Assert.Equal(New List(Of String) From {"Printer P9", "Scanner X200", "Scanner X200", "Scanner X200", "Server R5", "Terminal T1"}, Names(rows))
    End Sub

    <Fact>
    Public Sub MergeToWordAndEmailWriteTheirFiles()
        Dim aq As Object = EquipmentQuery("Equipment")
        Dim rows As List(Of ListViewItem) = Items(CType(aq.Components, ICollection)).Take(2).ToList()
        Run(aq, "Merge to Word", rows)
        Run(aq, "Send Email Merge", rows)
        Assert.Single(Directory.GetFiles(MergeDir, "*.docx"))
        Assert.Equal(2, Directory.GetFiles(MergeDir, "*.eml").Length)
    End Sub

    <Fact>
    Public Sub ReplaceFieldValuesChangesTheSelectedRecords()
        Dim aq As Object = EquipmentQuery("Equipment")
        Dim rows As List(Of ListViewItem) = Items(CType(aq.Components, ICollection)).Where(Function(i) CStr(CType(i.Tag, DataRow)("EQUIPMENT__NAME")) = "Scanner X200").ToList()
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   Dim rf As WelvoVia.Designer.ReplaceField = TryCast(f, WelvoVia.Designer.ReplaceField)
                                   If rf Is Nothing Then Continue For
                                   t.Stop()
                                   rf.FieldName = "TBL_EQUIPMENT.SERIALNUMBER"
                                   rf.NewValue = "SN-NEW"
                                   CType(rf.AcceptButton, Button).PerformClick()
                                   Exit For
                               Next
                           End Sub
        t.Start()
        Run(aq, "Replace Field Values", rows)
        t.Dispose()
        Dim serials As DataTable = ACTPanels12.Globals.QueryEngine.ExecuteSQL("SELECT NAME, SERIALNUMBER FROM EQUIPMENT ORDER BY SERIALNUMBER")
        Assert.Equal(New String() {"SN-2002", "SN-3003", "SN-5005", "SN-NEW", "SN-NEW"}, serials.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("SERIALNUMBER"))).ToArray())
    End Sub

    <Fact>
    Public Sub ContactQueryWithEquipmentSelectsByEquipmentFields()
        Dim aq As ContactAdvancedQuery = Fx.NewComponent(Of ContactAdvancedQuery)()
        Using frm As Form = aq.PropertiesForm
        End Using
        Dim engine As QueryEngine = ACTPanels12.Globals.QueryEngine
        aq.QueryItems.BaseQuery = engine.BaseQueries.Find(Function(q) q.Name = "Contacts with Equipment")
        Dim tbl As Table = engine.TableController.GetTable("EQUIPMENT")
        aq.QueryItems.Add(New QueryItem With {.Index = 0, .Table = New QueryTable With {.Table = tbl, .TableAlias = "EQUIPMENT"}, .Field = tbl.GetField("Equipment Name"), .Operator = engine.Operators.Find(Function(o) o.Name = "Contains"), .Value = "Scanner"})
        ' The scanners belong to Nancy and Andrew (SN-1001) and Michael (SN-1044).
        Dim ids As List(Of String) = CType(aq.Components, ICollection).Cast(Of DataRow)().Select(Function(r) r(0).ToString.ToLowerInvariant).OrderBy(Function(x) x).ToList()
        Assert.Equal(New List(Of String) From {"30000000-0000-0000-0000-000000000001", "30000000-0000-0000-0000-000000000002", "30000000-0000-0000-0000-000000000006"}, ids)
    End Sub

    <Fact>
    Public Sub WithoutTheDesignerNeitherComponentIsOffered()
        WelvoVia.Globals.Args.Remove(GetType(WelvoVia.Designer.DesignerAddIn).FullName)
        ACTPanels12.Globals.Designer = Nothing
        Assert.False(Fx.NewComponent(Of CustomSubEntityInfo)().IsAllowed)
        Assert.False(Fx.NewComponent(Of CustomSubEntityAdvancedQueryInfo)().IsAllowed)
        Assert.True(Fx.NewComponent(Of ContactAdvancedQuery)().IsAllowed)
    End Sub
End Class
