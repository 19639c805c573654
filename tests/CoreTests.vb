Imports WelvoVia

' Plug-in types the loader finds when this assembly sits in the plug-ins folder as a "...Panels" dll.
Public Class CoreTestPanel
    Inherits BasePanel
    ''' <summary>
    ''' The loader finds this panel by PanelName and reports its DisplayGroup (the first test checks
    ''' both), and SecurityLevel "Manager" lets it through when the dashboard runs as the Manager
    ''' edition.
    ''' </summary>
    Public Shared ReadOnly Property PanelName As String = "Core Test Panel"
    Public Shared ReadOnly Property DisplayGroup As String = "Core Tests"
    Public Shared ReadOnly Property SecurityLevel As String = "Manager"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The loader test expects GetNewInstance(type, "id-7") to give a panel whose ID is "id-7",
    ''' which this constructor provides by handing the ID to the base panel.
    ''' </summary>
    Public Sub New(ID As String)
        MyBase.New(ID)
    End Sub
End Class

''' <summary>
''' The Admin level lets this panel through in edition "None" but not in edition "Manager", as
''' IsAllowedFollowsTheEditionTheDashboardActivated asserts.
''' </summary>
Public Class CoreTestAdminPanel
    Inherits BasePanel
    Public Shared ReadOnly Property PanelName As String = "Core Test Admin Panel"
    Public Shared ReadOnly Property SecurityLevel As String = "Admin"
End Class

''' <summary>
''' With AllowedToUse False the loader does not register the panel, so GetPanelType for its name
''' gives Nothing, the same as for a name nobody declared.
''' </summary>
Public Class CoreTestRefusedPanel
    Inherits BasePanel
    Public Shared ReadOnly Property PanelName As String = "Core Test Refused Panel"
    Public Shared ReadOnly Property AllowedToUse As Boolean = False
End Class

Public Class CoreTestDriver
    Implements IPluginDriver
    ''' <summary>
    ''' Init returns True with no other work, so this driver type does nothing when initialised.
    ''' </summary>
    Public Function Init() As Boolean Implements IPluginDriver.Init
        Return True
    End Function
End Class

''' <summary>A data component over a fixed list of words; its one setting is the word filter.</summary>
Public Class CoreTestComponent
    Implements IDataComponent
    ''' <summary>
    ''' Filter is the prefix the default word list is cut down by, and the only state that Clone,
    ''' Serialize and Deserialize carry.
    ''' </summary>
    Public Property Filter As String = ""
    ''' <summary>
    ''' Once something is assigned through Components, it is returned in place of the filtered word
    ''' list until it is set back to Nothing.
    ''' </summary>
    Private _Components As ICollection
    Public ReadOnly Property Name As String Implements IDataComponent.Name
        Get
            Return "Core Words"
        End Get
    End Property
    Public ReadOnly Property Description As String Implements IDataComponent.Description
        Get
            Return "Words"
        End Get
    End Property
    Public ReadOnly Property DisplayGroup As String Implements IDataComponent.DisplayGroup
        Get
            Return "Core Tests"
        End Get
    End Property
    Public ReadOnly Property PanelType As String Implements IDataComponent.PanelType
        Get
            Return "Core Test Panel"
        End Get
    End Property
    Public ReadOnly Property IsAllowed As Boolean = True Implements IDataComponent.IsAllowed
    Public ReadOnly Property PropertiesForm As Form = Nothing Implements IDataComponent.PropertiesForm
    Public Property ParentPanel As BasePanel Implements IDataComponent.ParentPanel
    Public Property Components As ICollection Implements IDataComponent.Components
        Get
            If _Components IsNot Nothing Then Return _Components
            ' With Filter "al" only "alpha" and "alpine" are kept, a list of 2, which is the count
            ' the saved-dashboard test expects the loaded style to show.
            Return New String() {"alpha", "beta", "gamma", "alpine"}.Where(Function(w) w.StartsWith(Filter)).ToList
        End Get
        Set(value As ICollection)
            _Components = value
        End Set
    End Property
    Public ReadOnly Property Fields As ICollection = New ArrayList Implements IDataComponent.Fields
    Public ReadOnly Property DefaultFields As ICollection = New ArrayList Implements IDataComponent.DefaultFields
    Public ReadOnly Property GraphShortFieldList As ICollection = New ArrayList Implements IDataComponent.GraphShortFieldList
    Public ReadOnly Property DefaultGraphCategoryField As IField = Nothing Implements IDataComponent.DefaultGraphCategoryField
    Public ReadOnly Property DefaultGraphGroupField As IField = Nothing Implements IDataComponent.DefaultGraphGroupField
    Public ReadOnly Property DefaultGraphValueField As IField = Nothing Implements IDataComponent.DefaultGraphValueField
    ''' <summary>
    ''' Points at CoreTestStyle, the count style the tests pair with this component.
    ''' </summary>
    Public ReadOnly Property DefaultListControl As Type = GetType(CoreTestStyle) Implements IDataComponent.DefaultListControl
    ''' <summary>
    ''' A new list is made for each instance and the KPI test adds to it directly; Clone does not
    ''' copy it.
    ''' </summary>
    Public ReadOnly Property KPIs As List(Of KPI) = New List(Of KPI) Implements IDataComponent.KPIs
    Default Public ReadOnly Property RightClickActions(SampleData As ICollection) As List(Of RightClickAction) Implements IDataComponent.RightClickActions
        Get
            Return New List(Of RightClickAction)
        End Get
    End Property
    Public Sub DoubleClickAction(Component As Object) Implements IDataComponent.DoubleClickAction
    End Sub
    Public Function DeserializeField(reader As XmlReader) As IField Implements IDataComponent.DeserializeField
        Return Nothing
    End Function
    Public Function Clone() As IDataComponent Implements IDataComponent.Clone
        ' Only Filter is copied; an assigned Components list, the KPIs and ParentPanel stay with
        ' the original.
        Return New CoreTestComponent With {.Filter = Filter}
    End Function
    Public Sub Serialize(ByRef xw As XmlWriter) Implements IDataComponent.Serialize
        ' Writes one empty CoreWords element whose Filter attribute Deserialize looks for.
        xw.WriteStartElement("CoreWords")
        xw.WriteAttributeString("Filter", Filter)
        xw.WriteEndElement()
    End Sub
    Public Sub Deserialize(reader As XmlReader) Implements IDataComponent.Deserialize
        ' Reads to the end of the reader and takes Filter from each CoreWords element it passes,
        ' so with several the last one wins and with none Filter keeps its current value.
        While reader.Read()
            If reader.NodeType = XmlNodeType.Element AndAlso reader.LocalName = "CoreWords" Then Filter = reader("Filter")
        End While
    End Sub
End Class

''' <summary>A display style that shows the record count; its one setting is the caption.</summary>
Public Class CoreTestStyle
    Inherits BaseDisplayStyle
    ''' <summary>
    ''' Caption is the only setting written by InnerSerialize; Shown is not saved.
    ''' </summary>
    Public Property Caption As String = "Count"
    ''' <summary>
    ''' Stays -1 until RefreshDisplay runs, so the value 2 seen after reopening a saved dashboard
    ''' shows that loading also refreshed the panel.
    ''' </summary>
    Public Shown As Integer = -1
    Public Overrides ReadOnly Property StyleType As String
        Get
            Return "List"
        End Get
    End Property
    Public Overrides Sub RefreshDisplay(Components As ICollection)
        ' Only the number of records is kept; with Filter "al" this is 2.
        Shown = Components.Count
    End Sub
    Protected Overrides Sub InnerSerialize(ByRef xw As XmlWriter)
        xw.WriteStartElement("CoreStyle")
        xw.WriteAttributeString("Caption", Caption)
        xw.WriteEndElement()
    End Sub
    Protected Overrides Sub InnerDeserialize(reader As XmlReader)
        ' Unlike the component's Deserialize this does not move the reader; it acts only if the
        ' reader already stands on a CoreStyle element.
        If reader.LocalName = "CoreStyle" Then Caption = reader("Caption")
    End Sub
End Class

''' <summary>
''' DisableParallelization makes every class in the "WelvoVia.Globals" collection run one at a time,
''' because they all change shared state in Globals such as Args, AppDataFolder, Plugins, Edition
''' and SavesFolder.
''' </summary>
<CollectionDefinition("WelvoVia.Globals", DisableParallelization:=True)>
Public Class WelvoViaGlobalsCollection
End Class

<Collection("WelvoVia.Globals")>
Public Class CoreTests
    Implements IDisposable

    ''' <summary>
    ''' Each fact gets its own folder, because xUnit builds a new instance of the class for every
    ''' fact, and the GUID in "N" form keeps the name free of dashes.
    ''' </summary>
    Private ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "core-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Shared, so the plug-in folder is read once per process although the constructor runs for
    ''' every fact.
    ''' </summary>
    Private Shared PluginsLoaded As Boolean

    Public Sub New()
        Directory.CreateDirectory(Temp)
        Globals.AppDataFolder = Temp
        ' Clears command-line pairs such as StartupDash or PrintAtStartup that an earlier fact may
        ' have left, since each Dashboard built afterwards reads them.
        Globals.Args.Clear()
        LoadTestPlugins()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears Args again and deletes the temp folder; a failed delete, for example while a file
        ' is still open, is swallowed so cleanup cannot fail the fact.
        Globals.Args.Clear()
        Try
            Directory.Delete(Temp, True)
        Catch
        End Try
    End Sub

    ''' <summary>Puts this assembly into the plug-ins folder under a "Panels" name and has the loader read the folder.</summary>
    Private Shared Sub LoadTestPlugins()
        If PluginsLoaded Then Return
        Directory.CreateDirectory(Globals.PluginsFolder)
        Dim Copy As String = Path.Combine(Globals.PluginsFolder, "CoreTestPanels.dll")
        ' The test assembly itself is copied under a name ending in "Panels.dll" so the loader
        ' treats it as a panels plug-in and finds the types above; True overwrites a copy left
        ' from an earlier run.
        File.Copy(GetType(CoreTests).Assembly.Location, Copy, True)
        Try
            Globals.Plugins = New PluginController()
            Globals.Plugins.LoadPanelTypes()
        Finally
            File.Delete(Copy)
        End Try
        PluginsLoaded = True
    End Sub

    ''' <summary>A dashboard in a shown window, as the host shows it.</summary>
    Private Shared Function ShowDashboard() As Dashboard
        ' ShowInTaskbar False keeps the test windows out of the taskbar, and DoEvents lets the
        ' shown form handle its pending messages before the test reads the dashboard.
        Dim f As New Form With {.Width = 900, .Height = 600, .ShowInTaskbar = False}
        Dim d As New Dashboard(Nothing, 12) With {.Dock = DockStyle.Fill}
        f.Controls.Add(d)
        f.Show()
        Application.DoEvents()
        Return d
    End Function

    Private Shared Function Grid(d As Dashboard) As DashboardGrid
        ' Searches all child controls by name; if no control is named DashboardGrid, Find gives an
        ' empty array and indexing it throws.
        Return CType(d.Controls.Find("DashboardGrid", True)(0), DashboardGrid)
    End Function

    <Fact>
    Public Sub PluginLoaderRegistersPanelsDriversComponentsAndStyles()
        ' Uses the controller LoadTestPlugins put in Globals; both a refused panel and an unknown
        ' name give Nothing, and the display group of an unknown name is an empty string.
        Dim pc As PluginController = Globals.Plugins
        Assert.Equal("CoreTestPanel", pc.GetPanelType("Core Test Panel").Name)
        Assert.Equal("Core Tests", pc.GetPanelDisplayGroup("Core Test Panel"))
        Assert.Null(pc.GetPanelType("Core Test Refused Panel"))
        Assert.Null(pc.GetPanelType("No Such Panel"))
        Assert.Equal("", pc.GetPanelDisplayGroup("No Such Panel"))
        Assert.Contains(pc.GetComponentTypes().Cast(Of Type), Function(t) t.Name = "CoreTestComponent")
        Dim p As BasePanel = pc.GetNewInstance(pc.GetPanelType("Core Test Panel"), "id-7")
        Assert.Equal("id-7", p.ID)
    End Sub

    <Fact>
    Public Sub IsAllowedFollowsTheEditionTheDashboardActivated()
        Dim pc As PluginController = Globals.Plugins
        Dim Manager As Type = pc.GetPanelType("Core Test Panel")
        Dim Admin As Type = pc.GetPanelType("Core Test Admin Panel")
        ' Without the activation library the product runs unregistered: edition "None" lets every panel through.
        Dim d As New Dashboard(Nothing, 12)
        Assert.Equal("None", Globals.Edition)
        Assert.Equal("Unregistered", Globals.SerialNumber)
        Assert.True(pc.IsAllowed(Admin))
        ' A headless export runs as the Manager edition.
        Globals.Args("PrintAtStartup") = "True"
        Globals.Args("OutputFile") = Path.Combine(Temp, "out.pdf")
        ' Building a new Dashboard reads Args again, so the edition changes only when a dashboard
        ' is built after Args has changed.
        d = New Dashboard(Nothing, 12)
        Assert.Equal("Manager", Globals.Edition)
        Assert.True(pc.IsAllowed(Manager))
        Assert.False(pc.IsAllowed(Admin))
        Globals.Args.Clear()
        ' Clearing Args and building another dashboard brings the edition back to "None", so the
        ' Manager edition does not stay on.
        d = New Dashboard(Nothing, 12)
        Assert.Equal("None", Globals.Edition)
    End Sub

    <Fact>
    Public Sub GlobalSettingsRoundTrip()
        Dim d As New Dashboard(Nothing, 12)
        d.ShowGettingStartedWizard = False
        d.RefreshInterval = 15
        d.StartupDash = ""
        Globals.SavesFolder = Path.Combine(Temp, "Saves")
        Globals.ErrorName = "Pat"
        ' The settings written here are read back by the constructor of the next Dashboard; the
        ' two globals are overwritten in between, so the asserts can pass only if their values
        ' came from the saved settings.
        d.SerializeGlobalSettings()
        Globals.SavesFolder = "elsewhere"
        Globals.ErrorName = ""
        Dim d2 As New Dashboard(Nothing, 12)
        Assert.False(d2.ShowGettingStartedWizard)
        Assert.Equal(15, d2.RefreshInterval)
        Assert.Equal("", d2.StartupDash)
        Assert.Equal(Path.Combine(Temp, "Saves"), Globals.SavesFolder)
        Assert.Equal("Pat", Globals.ErrorName)
    End Sub

    <Fact>
    Public Sub SavedDashboardOpensWithTheSameStructureAndSettings()
        Globals.SavesFolder = Temp
        Dim d As Dashboard = ShowDashboard()
        Dim g As DashboardGrid = Grid(d)
        ' After Reset(True), strip 0 takes a panel at index 1, and the reopened file has 2 panels
        ' in that strip, so only slot 1 is replaced here.
        g.Reset(True)
        Dim p As New CoreTestPanel() With {.Title = "Words with al"}
        p.Component = New CoreTestComponent With {.Filter = "al"}
        p.DisplayStyle = New CoreTestStyle With {.Caption = "How many"}
        g.GetStrip(0).Panel(1) = p
        ' AddStrip gives the second strip, which is why the reopened grid has 2 strips.
        g.AddStrip().Panel(0) = New BlankPanel() With {.Title = "Empty"}
        d.Title = "Core Dash"
        g.Color1 = Color.FromArgb(255, 10, 20, 30)
        ' What the print setup writes through a provider is kept in the dashboard's own print options.
        Dim Provider As New CSVPrintProvider(g)
        Provider.PrintOptions.ReportTitle = "Report"
        ' The print item is kept by panel ID, which the reopened dashboard gives back as
        ' PrintItems(0).
        Provider.AddPrintItem(p)
        Dim FileName As String = Path.Combine(Temp, "Core Dash.tld")
        d.SaveDashboard(FileName)
        ' Saving clears the changed state, and opening the file must not set it again (checked on
        ' d2).
        Assert.False(d.HasChanges())
        d.FindForm.Close()

        ' The StartupDash argument makes the next dashboard open this file as it is built.
        Globals.Args("StartupDash") = FileName
        Dim d2 As Dashboard = ShowDashboard()
        Dim g2 As DashboardGrid = Grid(d2)
        Assert.Equal("Core Dash", d2.Title)
        Assert.Equal(Color.FromArgb(255, 10, 20, 30).ToArgb, g2.Color1.ToArgb)
        Assert.Equal("Report", d2.PrintOptions.ReportTitle)
        Assert.Equal(p.ID, CStr(d2.PrintOptions.PrintItems(0)))
        Assert.Equal(2, g2.NumStrips)
        Assert.Equal(2, g2.GetStrip(0).NumPanels)
        Dim p2 As BasePanel = g2.GetStrip(0).Panel(1)
        Assert.Equal("CoreTestPanel", p2.GetType.Name)
        Assert.Equal(p.ID, p2.ID)
        Assert.Equal("Words with al", p2.Title)
        ' The panel's Component and DisplayStyle are read through Object, so Filter, Caption and
        ' Shown are found by late binding, which needs Option Strict Off.
        Assert.Equal("al", CType(p2.Component, Object).Filter)
        Assert.Equal("How many", CType(p2.DisplayStyle, Object).Caption)
        ' Filter "al" matches two of the four words, so a count of 2 shows that the loaded
        ' component and style were refreshed together.
        Assert.Equal(2, CType(p2.DisplayStyle, Object).Shown)
        Assert.Equal("Empty", g2.GetStrip(1).Panel(0).Title)
        Assert.Equal(FileName, d2.FileName)
        Assert.False(d2.HasChanges())
        d2.FindForm.Close()

        ' A file that does not load leaves no file name, so the next Save asks for one.
        Globals.Args("StartupDash") = Path.Combine(Temp, "Broken.tld")
        ' Only the first 200 characters of the saved file are written, which leaves XML that does
        ' not close.
        File.WriteAllText(Globals.Args("StartupDash"), File.ReadAllText(FileName).Substring(0, 200))
        Dim d3 As Dashboard = ShowDashboard()
        Assert.Equal("", d3.FileName)
        d3.FindForm.Close()
    End Sub

    <Fact>
    Public Sub UnknownPanelTypeInAFileOpensAsABlankPanel()
        Dim FileName As String = Path.Combine(Temp, "Unknown.tld")
        ' The panel type name is not registered and the component type cannot be found; the test
        ' expects a BlankPanel that still keeps the ID and Title from the file.
        File.WriteAllText(FileName, "<WelvoViaDash Version=""1""><General Title=""Old"" Color1=""-1"" Color2=""-1"" Color3=""-1"" TextColor=""-16777216""/>" &
            "<Structure><Strip><Panel Type=""Retired Panel"" ID=""x1"" Title=""Kept title""><Component Type=""No.Such.Component""/></Panel></Strip></Structure></WelvoViaDash>")
        Globals.Args("StartupDash") = FileName
        Dim d As Dashboard = ShowDashboard()
        Dim p As BasePanel = Grid(d).GetStrip(0).Panel(0)
        Assert.IsType(Of BlankPanel)(p)
        Assert.Equal("x1", p.ID)
        Assert.Equal("Kept title", p.Title)
        d.FindForm.Close()
    End Sub

    <Fact>
    Public Sub StartupDashArgumentWinsOverTheLastOpenedDashboard()
        Globals.SavesFolder = Temp
        Dim d As Dashboard = ShowDashboard()
        d.Title = "Last opened"
        ' The dashboard saved here is opened through its own file, but the StartupDash set below
        ' must still decide what the next dashboard opens.
        d.SaveDashboard(Path.Combine(Temp, "Last.tld"))
        d.FindForm.Close()
        Dim FileName As String = Path.Combine(Temp, "Startup.tld")
        ' A General element with an empty Structure is enough for the dashboard to load the file
        ' and take its title.
        File.WriteAllText(FileName, "<WelvoViaDash Version=""1""><General Title=""From the argument"" Color1=""-1"" Color2=""-1"" Color3=""-1"" TextColor=""-16777216""/><Structure/></WelvoViaDash>")
        Globals.Args("StartupDash") = FileName
        Dim d2 As Dashboard = ShowDashboard()
        Assert.Equal("From the argument", d2.Title)
        d2.FindForm.Close()
    End Sub

    <Fact>
    Public Sub RefreshOfOnePanelEndsInitialStartupAndAllPanelsRaiseRefreshCompleteOnce()
        Dim d As Dashboard = ShowDashboard()
        Dim g As DashboardGrid = Grid(d)
        g.Reset(True)
        Dim p As New CoreTestPanel()
        p.Component = New CoreTestComponent
        p.DisplayStyle = New CoreTestStyle
        g.GetStrip(0).Panel(1) = p
        Dim Raised As Integer = 0
        ' Counts each PanelsRefreshComplete; the test expects one after the single panel's refresh
        ' and one more after RefreshAllPanels, so the event comes once per round of refreshes
        ' rather than once per panel.
        AddHandler g.PanelsRefreshComplete, Sub(sender, e) Raised += 1
        ' IsInitialStartup stays True until the first refresh finishes, and the refresh of this
        ' one panel is enough to end it.
        Assert.True(d.IsInitialStartup)
        p.BeginRefreshData()
        Assert.Equal(1, Raised)
        Assert.False(d.IsInitialStartup)
        g.RefreshAllPanels()
        Assert.Equal(2, Raised)
        d.FindForm.Close()
    End Sub

    <Fact>
    Public Sub KpiTotalRowAddsUpCountsAndAmountsOnly()
        Dim c As New CoreTestComponent
        ' Both KPIs give values for the names "a" and "b"; the test expects the total of "# Words"
        ' to be 2 + 3 = 5 and the total of "Average Length" to be left empty, not 4 + 6 = 10.
        c.KPIs.Add(New KPI("# Words", Function(sender, e) New KPI.KPIReturnSet(New Dictionary(Of String, Double) From {{"a", 2}, {"b", 3}})))
        c.KPIs.Add(New KPI("Average Length", Function(sender, e) New KPI.KPIReturnSet(New Dictionary(Of String, Double) From {{"a", 4}, {"b", 6}})))
        Dim p As New CoreTestPanel()
        p.Component = c
        Dim k As New UltraKPIControl
        p.DisplayStyle = k
        p.BeginRefreshData()
        ' The total row is expected as the last row of the KPI table.
        Dim Total As DataRow = k.Table.Rows(k.Table.Rows.Count - 1)
        Assert.Equal("Total", Total("Name"))
        Assert.Equal(5.0, Total("# Words"))
        Assert.True(IsDBNull(Total("Average Length")))
    End Sub
End Class

''' <summary>Panel Setup and the list settings page, with the panels plug-in loaded as the dashboard loads it.</summary>
<Collection("WelvoVia.Globals")>
Public Class PanelSetupTests
    Implements IClassFixture(Of PanelsFixture)

    ''' <summary>
    ''' xUnit gives the shared PanelsFixture, which is made once for this class; the fixture is not
    ''' kept, since the tests rely only on its having been set up.
    ''' </summary>
    Public Sub New(ByVal fixture As PanelsFixture)
    End Sub

    Friend Shared Sub Choose(ByVal Box As Control, ByVal Text As String)
        Dim cbo As ComboBox = CType(Box, ComboBox)
        ' FindStringExact gives -1 when no item matches, and a SelectedIndex of -1 only clears the
        ' selection, so a misspelt name shows up only as a later failed assertion.
        cbo.SelectedIndex = cbo.FindStringExact(Text)
    End Sub

    ' Closes with OK the settings form that Panel Setup shows for a data item, as the user would.
    Friend Shared Sub AcceptSettings(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs on Application.Idle while a modal form opened by a selection waits, setting OK on
        ' every modal form to close it; OpenForms is copied first because closing forms changes
        ' that collection.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.Modal Then f.DialogResult = DialogResult.OK
        Next
    End Sub

    <Fact>
    Public Sub ContactQueryListMadeInPanelSetupTakesItsTitleAndColumnsFromTheQuery()
        Dim panel As New WelvoVia.ACTPanels12.ACTPanel
        Using dlg As New PanelSetup(panel)
            ' The handler is removed in Finally, so it cannot close forms in later tests even when
            ' a choice throws.
            AddHandler Application.Idle, AddressOf AcceptSettings
            Try
                Choose(dlg.Controls.Find("cboComponent", True)(0), "Legacy - Company")
                Choose(dlg.Controls.Find("cboComponent", True)(0), "Contact - Contact Query")
                Choose(dlg.Controls.Find("cboStyle", True)(0), "List (ACTList)")
            Finally
                RemoveHandler Application.Idle, AddressOf AcceptSettings
            End Try
            Assert.Equal("Contact Query", panel.Title)
            ' Turns columns into field names, with "" for a column that has no field, so the
            ' default fields and the list's columns compare as ordered string lists.
            Dim Names = Function(Columns As ICollection) Columns.Cast(Of ListColumn).Select(Function(c) If(c.Field Is Nothing, "", c.Field.Name)).ToList
            Assert.Equal(Names(panel.Component.DefaultFields), Names(CType(panel.DisplayStyle, UltraList).Columns))
        End Using
    End Sub

    <Fact>
    Public Sub TitleGivenToABlankPanelStaysWhenItGetsATypeAndData()
        Dim panel As New BlankPanel With {.Title = "My contacts"}
        Using dlg As New PanelSetup(panel)
            AddHandler Application.Idle, AddressOf AcceptSettings
            Try
                Choose(dlg.Controls.Find("cboPanelType", True)(0), "ACT Panel")
                Choose(dlg.Controls.Find("cboComponent", True)(0), "Contact - Contact Query")
            Finally
                RemoveHandler Application.Idle, AddressOf AcceptSettings
            End Try
            ' Choosing a panel type replaces the BlankPanel with a new panel in ResultPanel, and
            ' the title entered before must carry over to it.
            Assert.IsNotType(Of BlankPanel)(dlg.ResultPanel)
            Assert.Equal("My contacts", dlg.ResultPanel.Title)
        End Using
    End Sub

    Private Const ColoradoSql As String = "SELECT CONTACT, CITY FROM CONTACT WHERE STATE = 'CO'"

    ' Gives the SQL editor that Settings... opens another query and presses its OK, as the user would.
    Private Shared Sub EnterSql(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            ' The SQL editor is told apart from other modal forms by having a txtSQL control.
            If f.Modal AndAlso f.Controls.Find("txtSQL", True).Length > 0 Then
                f.Controls.Find("txtSQL", True)(0).Text = ColoradoSql
                CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
            End If
        Next
    End Sub

    <Fact>
    Public Sub ManualQuerySettingsOpenTheSqlEditorAndTheNewSqlFillsThePanel()
        Dim panel As New WelvoVia.ACTPanels12.ACTPanel
        Dim query As New WelvoVia.ACTPanels12.CustomOLEDBInfo With {.SQL = "SELECT CONTACT FROM CONTACT"}
        panel.Component = query
        panel.DisplayStyle = New WelvoVia.ACTPanels12.CustomOLEDBListControl
        Using dlg As New PanelSetup(panel)
            ' The setup dialog is shown without a modal loop so its button can be clicked from the
            ' test; the SQL editor that the click opens runs its own modal loop, during which
            ' EnterSql runs on Idle.
            dlg.Show()
            AddHandler Application.Idle, AddressOf EnterSql
            Try
                CType(dlg.Controls.Find("btnComponentSettings", True)(0), Button).PerformClick()
            Finally
                RemoveHandler Application.Idle, AddressOf EnterSql
            End Try
        End Using
        Assert.Equal(ColoradoSql, query.SQL)
        ' Robert King, Laura Callahan and Chris Huffman live in Colorado.
        Assert.Equal(3, query.Components.Count)

        ' A sum chosen in the column menu of a number the query counts.
        query.SQL = "SELECT CITY, COUNT(*) AS N FROM CONTACT GROUP BY CITY"
        ' The display is refreshed directly with the new query's rows instead of going through the
        ' panel.
        panel.DisplayStyle.RefreshDisplay(query.Components)
        Dim Grid = CType(panel.DisplayStyle.Controls.Find("grdData", True)(0), Infragistics.Win.UltraWinGrid.UltraGrid)
        ' ToggleSummary is not public, so reflection calls it to add a Sum on column N as the
        ' column menu would; with one count per city the sum is the number of contacts counted,
        ' which the test expects to be 12.
        GetType(Infragistics.Win.UltraWinGrid.UltraGrid).GetMethod("ToggleSummary", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Grid, {Grid.DisplayLayout.Bands(0).Columns("N"), Infragistics.Win.UltraWinGrid.SummaryType.Sum})
        Assert.Equal(12D, CDec(Grid.Rows.SummaryValues(0).Value))
    End Sub

    <Fact>
    Public Sub ListSettingsPageSetsGridLinesAndRowHeightAndShowsThemAgain()
        Dim list As New UltraList
        Dim page As Control = list.PropertiesControl
        ' The values are set on the page's controls, then the page is added to a host and removed
        ' again; the test expects the list to hold them after that, and a PropertiesControl read
        ' again to show them.
        CType(page.Controls.Find("chkShowGridLines", True)(0), CheckBox).Checked = True
        CType(page.Controls.Find("nudMaxRowHeight", True)(0), NumericUpDown).Value = 2
        Using host As New Panel
            host.Controls.Add(page)
            host.Controls.Remove(page)
        End Using
        Assert.True(list.ShowGridLines)
        Assert.Equal(2, list.MaxRowHeight)
        Assert.Equal(2D, CType(list.PropertiesControl.Controls.Find("nudMaxRowHeight", True)(0), NumericUpDown).Value)
    End Sub
End Class
