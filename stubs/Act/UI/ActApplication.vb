' Stand-in for ACT!'s main window (Act.UI.ActApplication) and its add-in interface: the "Connected Menus" menu bar,
' the navigation bar "ultraExplorerBar1", a content area that shows one view at a time, logon/logoff events and the
' registry of menu commands.
Imports Act.Framework
Imports Act.UI.Core
Imports Infragistics.Win.UltraWinExplorerBar
Imports Act.UI.LayoutDesigner

Namespace Act.UI

    ''' <summary>An add-in: the host calls OnLoad after logon set-up and OnUnLoad after the window closed.</summary>
    Public Interface IPlugin
        Sub OnLoad(application As ActApplication)
        Sub OnUnLoad()
    End Interface

    Public Delegate Sub CommandHandler(commandId As String)

    ''' <summary>The command bars of the main window.</summary>
    Public Class Explorer
        Private ReadOnly _bars As New CommandBarCollection
        Friend Sub New(app As ActApplication)
            _bars.Application = app
        End Sub
        Public ReadOnly Property CommandBarCollection As CommandBarCollection
            Get
                Return _bars
            End Get
        End Property
    End Class

    Public Class ActApplication
        Inherits Form

        Private Const MenuRoot As String = "act-ui://com.act/application/menu/"
        Public Event AfterLogon As EventHandler
        Public Event BeforeLogoff As EventHandler
        Public Event CurrentViewChanged As EventHandler

        Private ReadOnly _framework As ActFramework
        Private ReadOnly _explorer As Explorer
        Private ReadOnly _commands As New Dictionary(Of String, CommandHandler)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _viewManager As New ViewManager
        Private ReadOnly _navigation As New UINavigationManager
        Private ReadOnly _agent As ViewAgent
        Private ReadOnly _state As New ApplicationState
        Private ReadOnly _content As New Panel With {.Dock = DockStyle.Fill, .Name = "ContentArea"}
        Private ReadOnly _caption As New Label With {.Dock = DockStyle.Top, .Height = 28, .Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _status As New StatusStrip
        Private ReadOnly _explorerBar As New UltraExplorerBar With {.Name = "ultraExplorerBar1", .Dock = DockStyle.Left, .Width = 210}
        Private _currentView As ViewPacket
        Private _loggedOn As Boolean
        Private _contacts, _companies, _groups, _opportunities As UIRecordManager
        Private _activities As UIActivityManager
        Private _layouts As UILayoutDesignerManager

        Public Sub New(framework As ActFramework)
            _framework = framework
            _explorer = New Explorer(Me)
            _agent = New ViewAgent(Me)
            _contacts = New UIContactManager(Me)
            _companies = New UICompanyManager(Me)
            _groups = New UIGroupManager(Me)
            _opportunities = New UIOpportunityManager(Me)
            _activities = New UIActivityManager(Me)
            _layouts = New UILayoutDesignerManager
            Text = "ACT! (stand-in)"
            Size = New Size(1200, 850)
            StartPosition = FormStartPosition.CenterScreen

            Dim menus As New CommandBar("Connected Menus", True)
            _explorer.CommandBarCollection.Add(menus)
            For Each m In {"File", "Edit", "View", "Lookup", "Schedule", "Tools", "Help"}
                menus.ControlCollection.Add(New CommandBarControl(m, m, MenuRoot & m, Nothing))
            Next
            AddCommand(menus, "File/Exit", "E&xit", Sub(id) Close())
            For Each kind In {"Contacts", "Companies", "Groups", "Opportunities"}
                Dim manager = RecordManager(kind)
                AddCommand(menus, "View/" & kind, kind, Sub(id) manager.ShowDetailView())
                AddCommand(menus, "View/" & kind & "List", kind & " List", Sub(id) manager.ShowListView())
            Next
            AddCommand(menus, "View/Back", "Back", Sub(id) GoBack())
            AddCommand(menus, "Lookup/MyRecord", "My Record", Sub(id) ShowMyRecord())

            For Each kind In {"Contacts", "Companies", "Groups", "Opportunities"}
                Dim container As New UltraExplorerBarContainerControl With {.Name = kind}
                Dim manager = RecordManager(kind)
                Dim list As New LinkLabel With {.Text = kind & " List", .Dock = DockStyle.Top, .Height = 24}
                Dim detail As New LinkLabel With {.Text = kind.TrimEnd("s"c).Replace("Companie", "Company") & " Detail", .Dock = DockStyle.Top, .Height = 24}
                AddHandler list.LinkClicked, Sub(s, e) manager.ShowListView()
                AddHandler detail.LinkClicked, Sub(s, e) manager.ShowDetailView()
                container.Controls.Add(detail)
                container.Controls.Add(list)
                Dim group As New UltraExplorerBarGroup(kind) With {.Text = kind}
                _explorerBar.Groups.Add(group)
                group.Container = container
            Next
            AddHandler _explorerBar.GroupClick, AddressOf OnGroupClick

            _content.Controls.Add(_caption)
            Controls.Add(_content)
            Controls.Add(New Splitter With {.Dock = DockStyle.Left})
            Controls.Add(_explorerBar)
            Controls.Add(menus.Strip)
            Controls.Add(_status)
            MainMenuStrip = CType(menus.Strip, MenuStrip)
        End Sub

        Private Sub AddCommand(menus As CommandBar, path As String, text As String, handler As CommandHandler)
            Dim key = MenuRoot & path
            menus.ControlCollection(key.Substring(0, key.LastIndexOf("/"c))).AddSubItem(New CommandBarButton(text, text, Nothing, key, Nothing, Nothing))
            RegisterCommand(key, handler)
        End Sub

        Private Function RecordManager(kind As String) As UIRecordManager
            Select Case kind
                Case "Contacts" : Return _contacts
                Case "Companies" : Return _companies
                Case "Groups" : Return _groups
                Case Else : Return _opportunities
            End Select
        End Function

        Private Sub OnGroupClick(sender As Object, e As GroupEventArgs)
            Select Case e.Group.Key
                Case "Contacts", "Companies", "Groups", "Opportunities" : RecordManager(e.Group.Key).ShowDetailView()
            End Select
        End Sub

#Region "Public surface"
        ''' <summary>The add-ins the host program has loaded into this window.</summary>
        Public ReadOnly Property PlugIns As New List(Of IPlugin)

        Public ReadOnly Property ActFramework As ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public ReadOnly Property Explorer As Explorer
            Get
                Return _explorer
            End Get
        End Property

        Public ReadOnly Property ApplicationState As ApplicationState
            Get
                Return _state
            End Get
        End Property

        Public ReadOnly Property CurrentView As ViewPacket
            Get
                Return _currentView
            End Get
        End Property

        Public ReadOnly Property UIContactManager As UIContactManager
            Get
                Return CType(_contacts, UIContactManager)
            End Get
        End Property

        Public ReadOnly Property UICompanyManager As UICompanyManager
            Get
                Return CType(_companies, UICompanyManager)
            End Get
        End Property

        Public ReadOnly Property UIGroupManager As UIGroupManager
            Get
                Return CType(_groups, UIGroupManager)
            End Get
        End Property

        Public ReadOnly Property UIOpportunityManager As UIOpportunityManager
            Get
                Return CType(_opportunities, UIOpportunityManager)
            End Get
        End Property

        Public ReadOnly Property UIActivityManager As UIActivityManager
            Get
                Return _activities
            End Get
        End Property

        Public ReadOnly Property UILayoutDesignerManager As UILayoutDesignerManager
            Get
                Return _layouts
            End Get
        End Property

        Public Sub RegisterCommand(key As String, handler As CommandHandler)
            _commands(key) = handler
        End Sub

        Public Sub RevokeCommand(key As String)
            _commands.Remove(key)
        End Sub

        ''' <summary>Runs the handler registered under the key (as a menu click does); False when none is.</summary>
        Public Function ExecuteCommand(key As String) As Boolean
            Dim handler As CommandHandler = Nothing
            If key Is Nothing OrElse Not _commands.TryGetValue(key, handler) Then Return False
            handler(key)
            Return True
        End Function

        ''' <summary>Called by the host once the framework is logged on: shows the user's own record and raises AfterLogon.</summary>
        Public Sub OnAfterLogon()
            _loggedOn = True
            Try
                Dim fw As Object = _framework
                Text = "ACT! (stand-in) - " & CStr(fw.CurrentDatabase) & " - " & CStr(fw.CurrentUser.UserLogOn)
                _status.Items.Add("Logged on as " & CStr(fw.CurrentUser.DisplayName))
            Catch
            End Try
            ShowMyRecord()
            _navigation.Initialize()
            RaiseEvent AfterLogon(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Raises BeforeLogoff once (closing the window calls it).</summary>
        Public Sub OnBeforeLogoff()
            If Not _loggedOn Then Return
            _loggedOn = False
            RaiseEvent BeforeLogoff(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            MyBase.OnFormClosing(e)
            If Not e.Cancel Then OnBeforeLogoff()
        End Sub
#End Region

#Region "Views (reached by add-ins through reflection)"
        Private ReadOnly Property ViewManager As ViewManager
            Get
                Return _viewManager
            End Get
        End Property

        Private ReadOnly Property UINavigationManager As UINavigationManager
            Get
                Return _navigation
            End Get
        End Property

        ''' <summary>Shows the packet's control in the content area and makes it the current view.</summary>
        Private Sub LoadView(packet As ViewPacket)
            Dim c = TryCast(packet.View, Control)
            If c Is Nothing Then Throw New ArgumentException("The view packet holds no control.")
            Dim f = TryCast(c, Form)
            If f IsNot Nothing AndAlso f.TopLevel Then
                f.TopLevel = False
                f.FormBorderStyle = FormBorderStyle.None
            End If
            c.Dock = DockStyle.Fill
            For Each other As Control In _content.Controls
                If other IsNot _caption AndAlso other IsNot c Then other.Visible = False
            Next
            If Not _content.Controls.Contains(c) Then _content.Controls.Add(c)
            c.Visible = True
            c.BringToFront()
            _caption.Text = "  " & packet.DisplayName
            _currentView = packet
            _navigation.Navigated(packet)
            RaiseEvent CurrentViewChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Shows records in the named built-in view (kept in the view manager), as a list or one record.</summary>
        Friend Sub ShowRecords(viewName As String, records As IEnumerable, detail As Boolean)
            Dim packet = TryCast(_viewManager.views(viewName), ViewPacket)
            If packet Is Nothing Then
                packet = New ViewPacket(New RecordView(Me), viewName, _agent, New CommandBarCollection, viewName)
                _viewManager.views(viewName) = packet
            End If
            CType(packet.View, RecordView).Fill(records, detail)
            LoadView(packet)
        End Sub

        ''' <summary>Makes a listed record the current one of its kind and shows its detail view.</summary>
        Friend Sub ShowRecord(record As Object)
            Dim kind = RecordText.RecordKind(record)
            Select Case kind
                Case "Contact", "Company", "Group", "Opportunity"
                    ApplicationState.SetCurrent(kind, record)
                    ShowRecords(kind & " Detail", {record}, True)
            End Select
        End Sub

        Private Sub GoBack()
            Dim packet = _navigation.Back()
            If packet IsNot Nothing Then LoadView(packet)
        End Sub

        Private Sub ShowMyRecord()
            Try
                Dim fw As Object = _framework
                _state.SetCurrentContactList(fw.Contacts.GetContactsByID(Nothing, New Guid() {fw.CurrentUser.Contact.ID}), Nothing)
            Catch
            End Try
            _contacts.ShowDetailView()
        End Sub
#End Region

    End Class

End Namespace
