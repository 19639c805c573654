Imports System.Threading

' The "i1" upload: ReportServicesOptions' account/user provisioning and HTMLPrintProvider's upload, through the real
' ReportUploader proxy against the report-service stand-in (out/ReportService.StandIn.exe) on a free loopback port.
' Each test starts its own server with an empty store. The product starts unregistered; a test that uploads sets the
' edition and serial number by its own call (the setters the activation uses) and starts the server with licences.
<Collection("WelvoVia.Globals")>
Public Class ReportServiceTests
    Implements IClassFixture(Of PanelsFixture), IDisposable

    Private ReadOnly Fx As PanelsFixture
    Private Server As StandInServer

    Public Sub New(ByVal fixture As PanelsFixture)
        Fx = fixture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Register("None", "Unregistered")
        If Server IsNot Nothing Then Server.Dispose()
    End Sub

    <Fact>
    Public Sub Provisioning_TheUnregisteredProductGetsNoLicenceFromTheDefaultServer()
        Assert.Equal("Unregistered", Globals.SerialNumber)
        Server = New StandInServer()
        Dim Login = Provision("Chris Huffman")
        Assert.True(String.IsNullOrEmpty(Login.UserId))
        Assert.Contains("You do not have enough licenses", Login.Status)
    End Sub

    <Fact>
    Public Sub Upload_PageHoldsTheDashboardsPanelsAndImages()
        Register("WelvoVia Results", "TL-1001")                     ' the edition that shows the i1 button
        Server = New StandInServer("licenses=1")
        Dim Grid = DemoDashboard()
        Dim Login = Provision("Chris Huffman", Grid)
        Assert.Equal("Status: Complete", Login.Status)
        Assert.Contains("General", Login.Categories)
        Dim p = Login.Provider
        For Each Panel In Grid.GetAllPanels
            p.AddPrintItem(Panel)
        Next
        Dim Statuses As New List(Of String)
        AddHandler p.StatusUpdate, Sub(s, e) Statuses.Add(e.Message)
        ' What ReportServicesOptions.btnUpload_Click hands the provider before Print.
        p.AccountId = Login.AccountId
        p.UserId = Login.UserId
        p.PrintOptions.ReportTitle = "Regional Sales"
        p.Category = "Quarterly"
        p.Print()

        Assert.False(String.IsNullOrEmpty(p.Id))
        Assert.Contains("Upload Complete", Statuses)
        Dim Html = New WebClient().DownloadString(Server.BaseUrl & "page/" & p.Id)
        Assert.Contains("Regional Sales", Html)
        For Each Panel In Grid.GetAllPanels
            Assert.Contains("<div id=""id" & Panel.ID & """ class=""panel"">", Html)
            Assert.Contains(Panel.Title, Html)
        Next
        Dim Companies = CType(Grid.GetAllPanels(0).DisplayStyle, UltraList).List.Rows
        Assert.Contains(Companies(0).Cells(0).Text, Html)           ' a row of the list panel
        Assert.Contains("Total Number of Records: " & Companies.Count, Html)
        Dim Src = "ShowPicture.aspx?WebPageId=" & p.Id & "&amp;PictureID=1"
        Assert.Contains(Src, Html)                                  ' the chart panel's image
        Dim ImageUrl = New Uri(New Uri(Server.BaseUrl & "page/" & p.Id), WebUtility.HtmlDecode(Src))
        Using Chart = Image.FromStream(New IO.MemoryStream(New WebClient().DownloadData(ImageUrl)))
            Assert.Equal(800, Chart.Width)
        End Using
        Dim Again = Provision("Chris Huffman")                      ' finds its account and user (one licence)
        Assert.Equal(Login.AccountId, Again.AccountId)
        Assert.Equal(Login.UserId, Again.UserId)
        Assert.Contains("Quarterly", Again.Categories)              ' the new category comes back
    End Sub

    <Fact>
    Public Sub Upload_WithoutTitleOrCategory_IsRefusedBeforeSending()
        Register("WelvoVia Results", "TL-1001")
        Server = New StandInServer("licenses=1")
        Dim Grid = DemoDashboard()
        Dim Login = Provision("Chris Huffman", Grid)
        Dim p = Login.Provider
        p.AddPrintItem(Grid.GetAllPanels(0))
        p.AccountId = Login.AccountId
        p.UserId = Login.UserId
        Dim PagesBefore = Server.PageCount
        Dim LogBefore = If(IO.File.Exists(Logging.LogFile), IO.File.ReadAllText(Logging.LogFile).Length, 0)

        p.PrintOptions.ReportTitle = "Regional Sales"
        p.Category = ""
        Assert.False(p.Print())
        p.PrintOptions.ReportTitle = ""
        p.Category = "Quarterly"
        Assert.False(p.Print())

        Assert.Null(p.Id)
        Assert.Equal(PagesBefore, Server.PageCount)
        Dim Logged = IO.File.ReadAllText(Logging.LogFile).Substring(LogBefore)
        Assert.Contains("Category cannot be blank", Logged)
        Assert.Contains("Report Title cannot be blank", Logged)
    End Sub

    ' ---- helpers -----------------------------------------------------------------------------------------------

    ''' <summary>Sets the edition and serial number through the setters the dashboard's activation calls.</summary>
    Private Shared Sub Register(ByVal Edition As String, ByVal SerialNumber As String)
        GetType(Globals).GetMethod("SetEdition", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {Edition})
        GetType(Globals).GetMethod("SetSerialNumber", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {SerialNumber})
    End Sub

    Private Class Provisioned
        Public AccountId, UserId, Status As String
        Public Categories As New List(Of String)
        Public Provider As HTMLPrintProvider
    End Class

    ''' <summary>Opens ReportServicesOptions as Dashboard.btnI1_Click does and waits for its category load.</summary>
    Private Function Provision(ByVal UserName As String, Optional ByVal Grid As DashboardGrid = Nothing) As Provisioned
        Dim Result As New Provisioned With {.Provider = New HTMLPrintProvider(If(Grid, New DashboardGrid()))}
        Result.Provider.DatabaseName = "ActDemo"
        Result.Provider.UserName = UserName
        Result.Provider.Company = "Demo Company"
        Dim OldContext = SynchronizationContext.Current
        Dim Context As New DialogContext
        WindowsFormsSynchronizationContext.AutoInstall = False
        SynchronizationContext.SetSynchronizationContext(Context)
        Try
            Using Dialog As New ReportServicesOptions()
                Context.Target = Dialog
                Dialog.PrintProvider = Result.Provider
                Dialog.Show()                                       ' runs its Load: the provisioning
                Dim Status = Function() CType(GetType(ReportServicesOptions).GetProperty("lblStatus", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Dialog), Label).Text
                Dim Until = DateTime.Now.AddSeconds(60)
                Do While Not String.IsNullOrEmpty(Dialog.UserId) AndAlso Status() <> "Status: Complete" AndAlso DateTime.Now < Until
                    Application.DoEvents()
                    Thread.Sleep(20)
                Loop
                Result.AccountId = Dialog.AccountId
                Result.UserId = Dialog.UserId
                Result.Status = Status()
                Dim Combo = CType(GetType(ReportServicesOptions).GetProperty("cboCategory", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Dialog), ComboBox)
                For Each Item In Combo.Items
                    Result.Categories.Add(CStr(Item))
                Next
                Dialog.Close()
            End Using
        Finally
            WindowsFormsSynchronizationContext.AutoInstall = True
            SynchronizationContext.SetSynchronizationContext(OldContext)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Hands the proxy's completed calls to the dialog's own thread, as the program's window thread gets them. Mono's
    ''' WindowsFormsSynchronizationContext posts through one control made on whichever thread first used it, which
    ''' need not be the thread this test runs on.
    ''' </summary>
    Private Class DialogContext
        Inherits SynchronizationContext
        Public Target As Control

        Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
            Target.BeginInvoke(d, state)
        End Sub
    End Class

    ''' <summary>A dashboard of two demo panels: the companies as a list and the opportunities as a graph.</summary>
    Private Function DemoDashboard() As DashboardGrid
        Dim Grid As New DashboardGrid()
        Dim Strip = Grid.AddStrip()
        Strip.Panel(0) = New WelvoVia.ACTPanels12.ACTPanel With {.Title = "Companies"}
        Strip.Panel(0).Component = Fx.NewComponent(Of WelvoVia.ACTPanels12.CompanyInfo)()
        Strip.Panel(0).DisplayStyle = New WelvoVia.ACTPanels12.ACTUltraListControl
        Strip.Panel(1) = New WelvoVia.ACTPanels12.ACTPanel With {.Title = "Pipeline"}
        Strip.Panel(1).Component = Fx.NewComponent(Of WelvoVia.ACTPanels12.OpportunityInfo)()
        Strip.Panel(1).DisplayStyle = New WelvoVia.ACTPanels12.ACTGraphControl
        For Each Panel In Grid.GetAllPanels
            Panel.BeginRefreshData()
        Next
        Return Grid
    End Function

    ''' <summary>Starts out/ReportService.StandIn.exe on a free loopback port with an empty data folder and the given
    ''' arguments (licenses=N), and points the proxy's URL setting at it.</summary>
    Public Class StandInServer
        Implements IDisposable
        Public ReadOnly BaseUrl As String
        Public ReadOnly DataFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "rs-tests-" & Guid.NewGuid.ToString("N"))
        Private ReadOnly Process As Diagnostics.Process

        Public Sub New(ByVal ParamArray Extra As String())
            Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            Dim Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
            Probe.Stop()
            BaseUrl = "http://127.0.0.1:" & Port & "/"
            Dim Exe = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(StandInServer).Assembly.Location), "ReportService.StandIn.exe")
            Dim Args = Port & " """ & DataFolder & """ " & String.Join(" ", Extra)
            Dim OnMono = Type.GetType("Mono.Runtime") IsNot Nothing
            Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(If(OnMono, "mono", Exe), If(OnMono, """" & Exe & """ ", "") & Args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Process.BeginOutputReadLine()                           ' its request log is not wanted here
            Dim Until = DateTime.Now.AddSeconds(20)
            Do
                Try
                    Using c As New Sockets.TcpClient("127.0.0.1", Port)
                    End Using
                    Exit Do
                Catch ex As Sockets.SocketException When DateTime.Now < Until
                    Thread.Sleep(100)
                End Try
            Loop
            ' The application-scoped setting ReportUploader reads; set in memory only.
            Dim Settings As Object = GetType(Dashboard).Assembly.GetType("WelvoVia.My.MySettings").GetProperty("Default", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(Nothing)
            Settings("Dashboard_ReportService_ReportUploader") = BaseUrl & "ReportService.asmx"
        End Sub

        Public ReadOnly Property PageCount As Integer
            Get
                Dim Pages = IO.Path.Combine(DataFolder, "pages")
                Return If(IO.Directory.Exists(Pages), IO.Directory.GetDirectories(Pages).Length, 0)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Process.Kill()
                Process.WaitForExit(5000)
            Catch
            End Try
            Try
                IO.Directory.Delete(DataFolder, True)
            Catch
            End Try
        End Sub
    End Class

End Class
