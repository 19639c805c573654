''' <summary>
''' Shared state of the ACT! plug-in: the logged-on framework and UI, the users, the query engine
''' and the dashboard view. A Module, so its members are also reachable unqualified.
''' </summary>
Public Module Globals

    ''' <summary>Record and component kinds. The numbers are written into dashboard files: never renumber.</summary>
    Public Enum ComponentTypes
        Activity = 0
        Contact = 1
        History = 2
        Note = 3
        Opportunity = 4
        Product = 5
        Company = 6
        Group = 7
        CustomSubEntity = 8
        CustomEntity = 9
        CorporateParent = 10
        PrimaryCompany = 11
        ParentGroup = 12
        User = 13
        Sync = 14
        CompanySelection = 15
        ContactSelection = 16
        GroupSelection = 17
        ContactDetails = 18
        ACTCalendar = 19
        CustomOLEDBQuery = 20
        ActivityAdvancedQuery = 21
        CompanyAdvancedQuery = 22
        ContactAdvancedQuery = 23
        GroupAdvancedQuery = 24
        HistoryAdvancedQuery = 25
        NoteAdvancedQuery = 26
        OpportunityAdvancedQuery = 27
        ProductAdvancedQuery = 28
        CustomSubEntityAdvancedQuery = 29
        JalbeDorMembershipAdvancedQuery = 30
    End Enum

    Public Const QUERY_CONTACT As String = "Contact"
    Public Const STR_ComponentLegacyGroup As String = "Legacy"
    Public Const QueryFeatureName As String = "Advanced Query"
    Public ReadOnly LineBreak As String = vbCrLf

    Public ReadOnly Property DefaultColumnWidth() As Integer
        Get
            Return WelvoVia.Globals.DefaultColumnWidth
        End Get
    End Property

    ''' <summary>The dashboard's edition flag (kept by the core).</summary>
    Public ReadOnly Property IsWelvoViaEdition() As Boolean
        Get
            Return WelvoVia.Globals.IsWelvoViaEdition
        End Get
    End Property

    ''' <summary>A customer-specific switch (kept by the core).</summary>
    Public Function CheckCustomOption(ByVal OptionName As String) As Boolean
        Return WelvoVia.Globals.CheckCustomOption(OptionName)
    End Function

    ''' <summary>The ACT! framework major.minor this plug-in is built for.</summary>
    Public Const ACTMajorVersion As Integer = 12

    Private _ACTApp As Act.Framework.ActFramework
    Private _ACTUI As Act.UI.ActApplication
    Private _ACTUsers As New List(Of Act.Framework.Users.User)
    Private _QueryEngine As Act.WelvoVia.QueryFramework.QueryEngine
    Private _ACTDB As Act.WelvoVia.QueryFramework.ACTDB
    Private _DashboardForm As DashboardForm

    Public ReadOnly Property ACTApp() As Act.Framework.ActFramework
        Get
            Return _ACTApp
        End Get
    End Property

    Public Sub SetACTApp(ByVal o As Object)
        If o IsNot _ACTApp Then
            DisposeQueryEngine()
            _ACTDB = Nothing
        End If
        _ACTApp = CType(o, Act.Framework.ActFramework)
    End Sub

    Public ReadOnly Property ACTUI() As Act.UI.ActApplication
        Get
            Return _ACTUI
        End Get
    End Property

    Public Sub SetACTUI(ByVal o As Object)
        _ACTUI = CType(o, Act.UI.ActApplication)
    End Sub

    Private _Designer As Object

    ''' <summary>The custom-tables product (WelvoVia Designer), found among the host's add-ins in the
    ''' arguments; Nothing while it is not installed.</summary>
    Public Property Designer() As Object
        Get
            If _Designer Is Nothing Then
                For Each o As Object In WelvoVia.Globals.Args.Values
                    If o IsNot Nothing AndAlso o.GetType.FullName = "WelvoVia.Designer.DesignerAddIn" Then _Designer = o.Designer
                Next
            End If
            Return _Designer
        End Get
        Set(ByVal Value As Object)
            _Designer = Value
        End Set
    End Property

    ''' <summary>True when the loaded ACT! framework is the 12.x this plug-in is built for.</summary>
    Public ReadOnly Property IsVersionAllowed() As Boolean
        Get
            Try
                Return GetType(Act.Framework.ActFramework).Assembly.GetName().Version.Major = ACTMajorVersion
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>Reloads the ACT! users of the logged-on database.</summary>
    Public Sub PopulateUsers()
        _ACTUsers = New List(Of Act.Framework.Users.User)
        If ACTApp Is Nothing Then Exit Sub
        For Each u As Act.Framework.Users.User In ACTApp.Users.GetUsers()
            _ACTUsers.Add(u)
        Next
    End Sub

    Public ReadOnly Property ACTUsers() As List(Of Act.Framework.Users.User)
        Get
            If _ACTUsers.Count = 0 AndAlso ACTApp IsNot Nothing Then PopulateUsers()
            Return _ACTUsers
        End Get
    End Property

    ''' <summary>The query engine over the logged-on database, made on first use.</summary>
    Public ReadOnly Property QueryEngine() As Act.WelvoVia.QueryFramework.QueryEngine
        Get
            If _QueryEngine Is Nothing AndAlso ACTApp IsNot Nothing AndAlso ACTApp.IsLoggedOn Then
                _QueryEngine = New Act.WelvoVia.QueryFramework.QueryEngine(ACTApp)
            End If
            Return _QueryEngine
        End Get
    End Property

    Public Sub DisposeQueryEngine()
        If TypeOf CObj(_QueryEngine) Is IDisposable Then CType(CObj(_QueryEngine), IDisposable).Dispose()
        _QueryEngine = Nothing
    End Sub

    ''' <summary>The data layer of the logged-on database (command loader and processor).</summary>
    Public ReadOnly Property ACTDB() As Act.WelvoVia.QueryFramework.ACTDB
        Get
            If _ACTDB Is Nothing AndAlso ACTApp IsNot Nothing Then _ACTDB = New Act.WelvoVia.QueryFramework.ACTDB(ACTApp)
            Return _ACTDB
        End Get
    End Property

    ''' <summary>The control ACT! shows as the dashboard view; made once.</summary>
    Public ReadOnly Property DashboardForm() As DashboardForm
        Get
            If _DashboardForm Is Nothing OrElse _DashboardForm.IsDisposed Then _DashboardForm = New DashboardForm
            Return _DashboardForm
        End Get
    End Property

    ''' <summary>True once the dashboard view has been made.</summary>
    Friend ReadOnly Property HasDashboardForm() As Boolean
        Get
            Return _DashboardForm IsNot Nothing AndAlso Not _DashboardForm.IsDisposed
        End Get
    End Property

    ''' <summary>Nothing stands for every contact: ACT! then does not restrict to a group.</summary>
    Public Function GetAllContactsGroup() As Act.Framework.Groups.Group
        Return Nothing
    End Function

    Public Function IsErrorATimeoutMessage(ByVal ex As System.Data.SqlClient.SqlException) As Boolean
        Return ex.Number = -2 OrElse ex.Message.IndexOf("Timeout", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Public Sub ShowTimeoutError(ByVal ex As Exception, ByVal Context As String)
        Logging.WriteToLog("Query timed out: " & Context, Logging.DiagnosticLevel.ErrorLog, ex)
        MsgBox("ACT! took too long to return the data. Please narrow the filters of this panel and try again.", MsgBoxStyle.Exclamation, "Dashboard")
    End Sub

End Module
