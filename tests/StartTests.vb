Imports Infragistics.Win.UltraWinExplorerBar

''' <summary>
''' The product's start as the ACT! host joins it: the add-in's entry class gets the host window over a logged-on
''' demo framework, logon adds View > WelvoVia Dash and the navigation group, the command shows the dashboard as a view,
''' closing the window asks to save and logoff takes the menu item and the group away again.
''' </summary>
<Collection("WelvoVia.Globals")>
Public Class StartTests
    Implements IDisposable

    Private Const Command As String = "act-ui://com.act/application/menu/View/TLRDashboard"
    Private ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "start-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Framework As New Act.Framework.ActFramework()
    Private ReadOnly App As Act.UI.ActApplication
    Private ReadOnly Dialogs As New List(Of String)
    Private WithEvents Closer As New Timer With {.Interval = 100}
    Private AnswerYes As Boolean

    Public Sub New()
        Directory.CreateDirectory(Temp)
        Globals.AppDataFolder = Temp
        Globals.SavesFolder = Temp
        Framework.LogOn(Path.Combine(Temp, "demo.db"), "Chris Huffman", "")
        App = New Act.UI.ActApplication(Framework)
        Dim AddIn As New DashboardAddIn()
        App.PlugIns.Add(AddIn)
        AddIn.OnLoad(App)
        App.Show()
        App.OnAfterLogon()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Closer.Stop()
        App.Dispose()
        If Framework.IsLoggedOn Then Framework.LogOff()
        Globals.Args.Clear()
        Globals.SavesFolder = Nothing
        Try
            Directory.Delete(Temp, True)
        Catch
        End Try
    End Sub

    ''' <summary>Answers the modal windows the start opens (wizard, save prompt) and notes their text.</summary>
    Private Sub Closer_Tick(sender As Object, e As EventArgs) Handles Closer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f Is App OrElse Not f.Modal Then Continue For
            Dialogs.Add(f.GetType.Name & ": " & String.Join(" ", AllTexts(f)))
            Dim Yes = AllControls(f).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
            If AnswerYes AndAlso Yes IsNot Nothing Then Yes.PerformClick() Else f.Close()
        Next
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    Private Shared Function AllTexts(c As Control) As IEnumerable(Of String)
        Return {c.Text}.Concat(AllControls(c).Select(Function(x) x.Text)).Where(Function(t) t <> "")
    End Function

    ''' <summary>Lets the window's timers run until the navigation group is there (the driver polls for the bar).</summary>
    Private Function NavGroup() As UltraExplorerBarGroup
        Dim Bar = CType(App.Controls.Find("ultraExplorerBar1", True)(0), UltraExplorerBar)
        Dim Until = DateTime.Now.AddSeconds(5)
        Do
            Application.DoEvents()
            Dim g = Bar.Groups.FirstOrDefault(Function(x) x.Key = "WelvoVia Dash")
            If g IsNot Nothing OrElse DateTime.Now > Until Then Return g
            Threading.Thread.Sleep(50)
        Loop
    End Function

    Private Function ShowDashboardView() As Dashboard
        Closer.Start()
        Assert.True(App.ExecuteCommand(Command))
        Closer.Stop()
        Dim View = CType(App.CurrentView.View, Control)
        Assert.Equal("WelvoVia Dash", App.CurrentView.DisplayName)
        Assert.True(View.Visible AndAlso View.Parent IsNot Nothing AndAlso View.FindForm() Is App)
        Return View.Controls.OfType(Of Dashboard).Single()
    End Function

    <Fact>
    Public Sub AddInOnLoadAndLogonPutTheDashboardIntoTheActWindow()
        Assert.Same(App, Globals.Args("ActApplication"))
        Assert.Same(Framework, Globals.Args("ActFramework"))
        Dim Menu = App.Explorer.CommandBarCollection("Connected Menus").ControlCollection(Command)
        Assert.NotNull(Menu)
        Assert.NotNull(NavGroup())

        Dim Dash = ShowDashboardView()
        ' A first start (no settings yet) shows the getting-started wizard over the dashboard.
        Assert.Contains(Dialogs, Function(d) d.StartsWith("GettingStartedWizard"))
        Assert.Equal("New Dashboard", Dash.Title)
    End Sub

    <Fact>
    Public Sub ContactDetailsShowsItsContactAgainWhenPanelSetupIsCancelled()
        Assert.NotNull(NavGroup())
        Dim Setup As New PanelSetup(New BlankPanel)
        AddHandler Application.Idle, AddressOf PanelSetupTests.AcceptSettings
        Try
            PanelSetupTests.Choose(Setup.Controls.Find("cboPanelType", True)(0), "ACT Panel")
            PanelSetupTests.Choose(Setup.Controls.Find("cboComponent", True)(0), "Contact - Contact Details")
            PanelSetupTests.Choose(Setup.Controls.Find("cboStyle", True)(0), "Contact Details (Contact Details)")
            Dim Panel As BasePanel = Setup.ResultPanel
            Panel.BeginRefreshData()
            Setup = New PanelSetup(Panel)
            Setup.Show()
            PanelSetupTests.Choose(Setup.Controls.Find("cboComponent", True)(0), "Contact - Contact Query")
            Setup.Close()
            ' The Contact Details style is back with ACT!'s contact view (its field grid) in it.
            Assert.Single(Panel.DisplayStyle.Controls.Find("Fields", True))

            ' Another contact waits while the shown one's edits fail to save (text in a date field).
            Dim Contacts = Framework.Contacts.GetContactsByID(Nothing, Nothing)
            Dim Details = CType(Panel.DisplayStyle, WelvoVia.ACTPanels12.ContactDetails)
            Details.SetContact(Contacts(0))
            Dim Grid = CType(Panel.DisplayStyle.Controls.Find("Fields", True)(0), DataGridView)
            Dim JoinDate = Grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells(0).Value) = "Join Date")
            JoinDate.Cells(1).Value = "someday"
            Details.SetContact(Contacts(1))
            Assert.Same(Contacts(0), CType(Panel.DisplayStyle.Controls.Find("ContactDetailView", True)(0), Act.UI.ContactDetailView).Contact)
            Assert.Equal("someday", JoinDate.Cells(1).Value)
            Assert.Contains(JoinDate, Grid.Rows.Cast(Of DataGridViewRow))
        Finally
            RemoveHandler Application.Idle, AddressOf PanelSetupTests.AcceptSettings
        End Try
    End Sub

    <Fact>
    Public Sub ClosingTheWindowOffersToSaveThenLogoffRemovesMenuAndGroup()
        Dim Bar = CType(App.Controls.Find("ultraExplorerBar1", True)(0), UltraExplorerBar)
        Assert.NotNull(NavGroup())
        ' Logged off, another group can be clicked; logged on again, the group is back once.
        App.OnBeforeLogoff()
        Bar.Controls.OfType(Of Button).Single(Function(b) b.Text = "Contacts").PerformClick()
        App.OnAfterLogon()
        Assert.NotNull(NavGroup())
        Assert.Single(Bar.Groups, Function(g) g.Key = "WelvoVia Dash")
        Dim Dash = ShowDashboardView()
        Dim File As String = Path.Combine(Temp, "Pipeline.tld")
        Dash.Title = "Pipeline"
        Dash.SaveDashboard(File)
        Dash.Title = "Pipeline changed"
        Dialogs.Clear()
        AnswerYes = True
        Closer.Start()
        App.Close()
        Closer.Stop()

        ' The logoff prompt: a message box titled "Dashboard" asking Yes/No to save the changes.
        Assert.Contains("MessageBoxForm: Dashboard Yes No", Dialogs)
        Assert.Contains("Title=""Pipeline changed""", IO.File.ReadAllText(File))
        Assert.False(App.ExecuteCommand(Command))
        Assert.Null(App.Explorer.CommandBarCollection("Connected Menus").ControlCollection(Command))
        Assert.DoesNotContain(Bar.Groups, Function(g) g.Key = "WelvoVia Dash")
    End Sub
End Class
