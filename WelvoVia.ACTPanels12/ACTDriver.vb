' Plugs a dashboard into the ACT! desktop application as a menu command, a navigation-pane group
' and a loaded view. Init applies the version gate, takes the framework and UI objects out of the
' plugin arguments, and subscribes to logon and logoff. After logon, a menu item is registered and
' a timer keeps retrying until the explorer bar's "Contacts" control exists. It then adds a
' "WelvoVia Dash" group that hosts a LeftNavControl. Opening the dashboard from the menu or that
' group builds a view through reflection on the host's non-public ViewAgent, ViewPacket and
' ViewManager members and loads it. Before logoff the changes may be saved, the query engine is
' disposed, designer settings are written, and the menu, toolbar and group are removed.
Imports Act.Framework
Imports System.IO
Imports Act.UI
Imports Act.UI.Core
Imports Act.Framework.Features
Imports System.Configuration
Imports Infragistics.Shared
Imports Infragistics.Win.UltraWinExplorerBar


Public Class ACTDriver
    Implements IPluginDriver

    ''' <summary>
    ''' Polls for the explorer bar after logon. AfterLogon sets the interval to 1000 ms, and
    ''' AddNavBarItem adds 500 ms after each failed attempt until it reaches 10000.
    ''' </summary>
    Private tmrNavBarButton As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Stays True from logon until MenuButton_Click first shows the grid. While it is True,
    ''' BeforeLogoff skips the save prompt.
    ''' </summary>
    Private _IsFirstRun As Boolean = True

    Private LeftPanel As LeftNavControl
    ''' <summary>
    ''' CC hosts LeftPanel and becomes barGroup's container. At logoff, barGroup is replaced with a
    ''' fresh instance so the next logon can add a group again.
    ''' </summary>
    Private CC As UltraExplorerBarContainerControl
    Private barGroup As New UltraExplorerBarGroup

    ''' <summary>
    ''' Set only by Init when the version is allowed. AfterLogon returns early when it is False.
    ''' </summary>
    Private LoadPlugin As Boolean = False

#Region "Dashboard Form"

    Private ReadOnly Property DashForm() As DashboardForm
        Get
            Return Globals.DashboardForm
        End Get
    End Property

#End Region

#Region "Properties"

    Private Property IsFirstRun() As Boolean
        Get
            Return _IsFirstRun
        End Get
        Set(ByVal value As Boolean)
            _IsFirstRun = value
        End Set
    End Property

#End Region

#Region "Init"
    ''' <summary>
    ''' Returns False when the version gate fails, and True otherwise, even if no UI object was
    ''' found.
    ''' </summary>
    Public Function Init() As Boolean Implements IPluginDriver.Init

        If Globals.IsVersionAllowed Then
            LoadPlugin = True
        End If

        If Not LoadPlugin Then
            Return False
        End If

        For Each o As Object In WelvoVia.Globals.Args.Values

            ' The runtime types are compared exactly with Is, so an argument of a derived type is
            ' matched by neither branch.
            If o.GetType Is GetType(ActFramework) Then
                Globals.SetACTApp(o)
            ElseIf o.GetType Is GetType(Act.UI.ActApplication) Then
                Globals.SetACTUI(o)
            End If
        Next


        ' Without a UI object no logon or logoff handlers are attached, so none of the menu,
        ' navigation or view work ever runs.
        If Not Globals.ACTUI Is Nothing Then
            AddHandler Globals.ACTUI.AfterLogon, AddressOf ACTApp_AfterLogon
            AddHandler Globals.ACTUI.BeforeLogoff, AddressOf ACTApp_BeforeLogoff

        End If


        Return True
    End Function
#End Region

#Region "Events"

    Private Sub ACTApp_AfterLogon(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not LoadPlugin Then
            Exit Sub
        End If

        IsFirstRun = True
        If Not Globals.ACTUI Is Nothing Then
            tmrNavBarButton.Interval = 1000
            AddHandler tmrNavBarButton.Tick, AddressOf AddNavBarItem
            tmrNavBarButton.Enabled = True
        End If
        ' The same "View/TLRDashboard" path is removed again in BeforeLogoff. AddMenuItem removes
        ' any existing item with this key first.
        AddMenuItem("View/TLRDashboard", "WelvoVia Dash", AddressOf MenuButton_Click)
        AddHandler Globals.ACTUI.CurrentViewChanged, AddressOf OnViewChanged


        Globals.PopulateUsers()

        ' Stores whether the current user's role grants the list-view Excel export feature, so
        ' that other code can read Globals.IsAllowedToExportToExcel.
        If Not Globals.ACTApp.CurrentUser.Role.CanI(Globals.ACTApp.CurrentUser, FeatureManager.DataExchange_ExportToExcel_ListViewsOnly) Then
            WelvoVia.Globals.IsAllowedToExportToExcel = False
        Else
            WelvoVia.Globals.IsAllowedToExportToExcel = True
        End If
        
    End Sub


    Private Sub ACTApp_BeforeLogoff(ByVal sender As Object, ByVal e As EventArgs)
        'first, see if we need to do a full save or a partial save
        Dim _DoFullSave As Integer
        ' A prompt is only needed when the dashboard was shown during this session and reports
        ' unsaved changes.
        If IsFirstRun OrElse Not Globals.DashboardForm.Dashboard1.HasChanges Then
            'do nothing
            _DoFullSave = 0
        Else
            _DoFullSave = 1
        End If

        ' The Integer is converted to Boolean here, so 1 prompts and 0 skips.
        If _DoFullSave Then
            If MsgBox("Would you like to save your changes?", vbYesNo, "Dashboard") = MsgBoxResult.Yes Then
                Globals.DashboardForm.Dashboard1.SaveDashboard()
            End If
        End If
        ''make sure the query framework is disposed properly before we dispose anything else.

        Globals.DisposeQueryEngine()
        ''then it's OK to close the form properly

        If Not Globals.Designer Is Nothing Then
            Dim appDataPath As String = _
               System.Environment.GetFolderPath( _
                  System.Environment.SpecialFolder.ApplicationData)

            ' The trailing backslash lets the file name be appended with &. For database "Sales"
            ' the file is "<AppData>\WelvoVia Results\WelvoVia
            ' Dashboard\Designer-Sales-Personal.xml".
            Dim spath As String = Path.Combine(appDataPath, "WelvoVia Results\WelvoVia Dashboard\")


            Try
                Globals.Designer.SavePersonalSettingsToFile(spath & "Designer-" & Globals.ACTApp.CurrentDatabase & "-Personal.xml")
            Catch
            End Try

        End If

        ' Only the Tick handler is detached here. The group and container are torn down in the
        ' block below.
        RemoveHandler tmrNavBarButton.Tick, AddressOf AddNavBarItem
        RemoveMenuItem("View/TLRDashboard")
        RemoveToolbarItem("View/TLRDashboard")
        Try
            ' Find(...)(0) throws when the bar is missing, and the Catch then skips the teardown.
            ' The container is detached from the group before the group is removed, and barGroup
            ' and CC are reset for the next logon.
            Dim uExpBar As UltraExplorerBar = DirectCast(Globals.ACTUI.Controls.Find("ultraExplorerBar1", True)(0), Infragistics.Win.UltraWinExplorerBar.UltraExplorerBar)
            RemoveHandler uExpBar.GroupClick, AddressOf GroupClick
            barGroup.Container = Nothing
            uExpBar.Controls.Remove(CC)
            uExpBar.Groups.Remove(barGroup)
            barGroup = New UltraExplorerBarGroup
            CC = Nothing
        Catch
        End Try

    End Sub

    Private Sub OnViewChanged(ByVal ViewNames As Object, ByVal e As EventArgs)
    End Sub

    Private Sub btnDashboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        MenuButton_Click("")

    End Sub

    Private Sub GroupClick(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinExplorerBar.GroupEventArgs)

        ' Only the dashboard group shows CC, and any other group hides it. The key matches the one
        ' set in AddNavBarItem and the view key used in MenuButton_Click.
        If e.Group.Key = "WelvoVia Dash" Then
            MenuButton_Click("")
            CC.Visible = True
        Else
            CC.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' CommandID is not used, so the menu command, btnDashboard_Click and GroupClick all follow the
    ''' same path.
    ''' </summary>
    Private Sub MenuButton_Click(ByVal CommandID As String)
        Try
            Try
                ' A failure in any of these three Adds is logged, and the view is still built.
                Globals.DashboardForm.Dashboard1.CustomGlobalSettings.Add("DatabaseName", Globals.ACTApp.CurrentDatabase)
                Globals.DashboardForm.Dashboard1.CustomGlobalSettings.Add("UserName", Globals.ACTApp.CurrentUser.UserLogOn)
                Globals.DashboardForm.Dashboard1.CustomGlobalSettings.Add("Company", Globals.ACTApp.CurrentUser.Contact.Company)
            Catch ex As Exception
                Logging.WriteToLog("There was a problem setting the custom settings.", Logging.DiagnosticLevel.Shortform, ex, False)
            End Try


            DashForm.Dashboard1.Dock = DockStyle.Fill

            Dim myView As Object = Nothing
            ' The host types are reached through its assembly with non-public instance binding.
            ' CreateInstance is given ignoreCase True, and it returns Nothing when no matching
            ' type is found, which leads to the Return below.
            Dim mybf As System.Reflection.BindingFlags = (System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            Dim mycul As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
            Dim myargs() As Object = {Globals.ACTUI}
            Dim myViewAgent As Act.UI.ViewAgent = _
                CType(Globals.ACTUI.GetType.Assembly.CreateInstance("ACT.UI.ViewAgent", True, mybf, Nothing, myargs, mycul, Nothing), Act.UI.ViewAgent)

            If Not myViewAgent Is Nothing Then
                Try
                    ' The ViewPacket constructor arguments are: the form, its display name, the
                    ' new agent, the form's command bars, and the display name again.
                    myargs = {DashForm, DashForm.InterfaceDisplayName, myViewAgent, DashForm.GetCommandBarCollection, DashForm.InterfaceDisplayName}
                    ' myView is assigned before the Add below. On a later click, Hashtable.Add
                    ' throws for the duplicate "WelvoVia Dash" key, but the exception is caught
                    ' and the new view is still loaded.
                    myView = Globals.ACTUI.GetType.Assembly.CreateInstance("ACT.UI.ViewPacket", True, mybf, Nothing, myargs, mycul, Nothing)

                    ' ViewManager is a non-public property of the application object. Its private
                    ' "views" field is read as a Hashtable so the view can be registered under the
                    ' same key as the navigation group.
                    Dim _viewManager As Act.UI.ViewManager = _
                                        DirectCast(Globals.ACTUI.GetType().GetProperty("ViewManager", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Globals.ACTUI, New Object() {}), Act.UI.ViewManager)
                    Dim _views As Hashtable = DirectCast(_viewManager.GetType().GetField("views", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(_viewManager), Hashtable)
                    _views.Add("WelvoVia Dash", myView)


                Catch ex As Exception
                    'cannot instantiate the view
                End Try

            Else
                Return
            End If

            If Not myView Is Nothing Then
                Dim _uiManager = Globals.ACTUI.GetType.GetProperty( _
                    "UINavigationManager", System.Reflection.BindingFlags.NonPublic Or _
                     System.Reflection.BindingFlags.Instance Or Reflection.BindingFlags.GetProperty).GetValue(Globals.ACTUI, Nothing)

                ' LoadView runs while the navigation manager's private "initialized" field is set
                ' to False. The field is set back to True right after the call.
                Dim _fldInit As System.Reflection.FieldInfo = _
                    _uiManager.GetType.GetField("initialized", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
                _fldInit.SetValue(_uiManager, False)

                Dim _methLoad As System.Reflection.MethodInfo = _
                    Globals.ACTUI.GetType.GetMethod("LoadView", mybf)
                _methLoad.Invoke(Globals.ACTUI, New Object() {myView})

                _fldInit.SetValue(_uiManager, True)

                ' LeftPanel is assigned only in AddNavBarItem. If it is still Nothing here, the
                ' call throws and the outer Catch ends the method before the grid is made visible.
                LeftPanel.RefreshTip()
            End If

            DashForm.Dashboard1.MakeDashboardGridVisible()
            ' From this point, BeforeLogoff will prompt to save when the dashboard has changes.
            IsFirstRun = False

            ' The wizard is modal and shown only on the dashboard's initial startup when its flag
            ' allows it.
            If DashForm.Dashboard1.IsInitialStartup AndAlso DashForm.Dashboard1.ShowGettingStartedWizard Then

                Dim frm = New GettingStartedWizard(DashForm.Dashboard1)
                frm.ShowDialog()
            End If

        Catch ex As Exception
            Try
            Catch ex2 As Exception
            End Try

        End Try
    End Sub

    Private Sub lnkAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim AboutBox As New AboutBox
        ' The version details shown come from the assembly that defines Dashboard.
        AboutBox.AppEntryAssembly = System.Reflection.Assembly.GetAssembly(GetType(Dashboard))
        AboutBox.ShowDialog()
    End Sub

#End Region

#Region "Menu Items"

    ''' <summary>
    ''' The key is the fixed URI prefix plus MenuPath, and the parent is the key up to its last
    ''' slash. For example, ".../menu/View/TLRDashboard" goes under ".../menu/View". Any failure,
    ''' such as a missing parent, leaves the menu unchanged.
    ''' </summary>
    Public Sub AddMenuItem(ByVal MenuPath As String, ByVal MenuText As String, ByVal Handler As Act.UI.CommandHandler)
        Try
            Dim parentcmd As CommandBarControl
            Dim btn As Act.UI.Core.CommandBarButton
            Dim key As String = "act-ui://com.act/application/menu/" & MenuPath
            If Not Globals.ACTUI.Explorer.CommandBarCollection("Connected Menus").ControlCollection(key) Is Nothing Then
                RemoveMenuItem(MenuPath)
            End If
            parentcmd = Globals.ACTUI.Explorer.CommandBarCollection("Connected Menus").ControlCollection(key.Substring(0, key.LastIndexOf("/")))
            btn = New Act.UI.Core.CommandBarButton(MenuText, MenuText, Nothing, key, Nothing, Nothing)
            btn.DisplayStyle = Act.UI.Core.CommandBarControl.ItemDisplayStyle.TextOnly
            Globals.ACTUI.RegisterCommand(key, Handler)
            parentcmd.AddSubItem(btn)

        Catch ex As NullReferenceException

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Adds the button only to command bars named like the first command bar of the current view,
    ''' and skips a bar that already contains the key. It then refreshes the children of the host's
    ''' eighth top-level control.
    ''' </summary>
    Public Sub AddToolBarItem(ByVal ToolbarPath As String, ByVal MenuText As String)
        Try
            Dim key As String = "act-ui://com.act/application/menu/" & ToolbarPath
            Dim LargeIconImage As Bitmap = My.Resources.TLD_Icon32
            Dim SmallIconImage As Bitmap = My.Resources.TLD_Icon16
            Dim btn As New CommandBarButton(MenuText, MenuText, Nothing, key, LargeIconImage, SmallIconImage)

            btn.DisplayStyle = CommandBarControl.ItemDisplayStyle.SmallIconAndText

            btn.LargeImage = LargeIconImage

            ' Each bar has its own Try, so one failing bar does not stop the others.
            For Each cbar As Act.UI.Core.CommandBar In Globals.ACTUI.Explorer.CommandBarCollection
                Try
                    If cbar.Name = Globals.ACTUI.CurrentView.GetCommandBarCollection.Item(0).Name Then
                        If Not cbar.ControlCollection.Contains(key) Then cbar.ControlCollection.Add(btn)
                    End If
                Catch ex As Exception
                    'CANT ADD BUTTON TO TOOL BAR
                End Try
            Next
            For Each ctl As Control In Globals.ACTUI.Controls(7).Controls

                For Each i As Control In ctl.Controls
                    i.Refresh()
                Next

            Next
        Catch ex As NullReferenceException
        Catch ex As Exception
            ErrorController.HandleError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Revokes the command first, then removes the button from the parent found with the same
    ''' prefix rule as AddMenuItem.
    ''' </summary>
    Private Sub RemoveMenuItem(ByVal MenuPath As String)
        Dim key As String = "act-ui://com.act/application/menu/" & MenuPath
        Try
            Globals.ACTUI.RevokeCommand(key)
            Dim btn As CommandBarControl = Globals.ACTUI.Explorer.CommandBarCollection("Connected Menus").ControlCollection(key)
            Globals.ACTUI.Explorer.CommandBarCollection("Connected Menus").ControlCollection(key.Substring(0, key.LastIndexOf("/"))).RemoveSubItem(btn)
        Catch ex As NullReferenceException

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Every command bar is scanned. In each one, the last control whose Command equals the key is
    ''' removed.
    ''' </summary>
    Private Sub RemoveToolbarItem(ByVal ToolbarPath As String)
        Try
            Dim key As String = "act-ui://com.act/application/menu/" & ToolbarPath

            For Each cbar As Act.UI.Core.CommandBar In Globals.ACTUI.Explorer.commandBarcollection
                Try
                    Dim item As Act.UI.Core.CommandBarControl = Nothing
                    For Each ci As Act.UI.Core.CommandBarControl In cbar.ControlCollection
                        If ci.Command = key Then item = ci
                    Next

                    ' Removal happens after the loop so the collection is not changed while it is
                    ' being enumerated.
                    If Not item Is Nothing Then cbar.ControlCollection.Remove(item)
                Catch ex As Exception
                End Try
            Next

        Catch ex As NullReferenceException
        Catch ex As Exception
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' On each tick a new container is created. Once the "Contacts" control exists, the group is
    ''' built and the timer stops. Otherwise the interval grows 1000, 1500, ... 10000, which gives
    ''' at most 19 attempts before the timer is disabled.
    ''' </summary>
    Private Sub AddNavBarItem(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If Globals.ACTUI Is Nothing Then
                Exit Sub
            End If

            CC = New UltraExplorerBarContainerControl


            Dim uExpBar As UltraExplorerBar = DirectCast(Globals.ACTUI.Controls.Find("ultraExplorerBar1", True)(0), Infragistics.Win.UltraWinExplorerBar.UltraExplorerBar)


            Dim uBar() As Control = uExpBar.Controls.Find("Contacts", True)

            If uBar.Length > 0 Then
                barGroup.Text = "WelvoVia Dash"
                barGroup.Key = "WelvoVia Dash"
                barGroup.Settings.AppearancesSmall.HeaderAppearance.Image = My.Resources.TLD_Icon32


                Try
                    CC.Name = "WelvoVia Dash"
                    LeftPanel = New LeftNavControl
                    LeftPanel.Dock = DockStyle.Fill
                    CC.Controls.Add(LeftPanel)

                    ' The container must be in the bar's Controls before it can be assigned as the
                    ' group's container.
                    uExpBar.Controls.Add(CC)
                    barGroup.Container = CC

                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
                ' The group's content is shown in an Outlook-style navigation pane, and the
                ' GroupClick handler toggles CC's visibility.
                uExpBar.GroupSettings.Style = Infragistics.Win.UltraWinExplorerBar.GroupStyle.OutlookNavigationPaneContent
                uExpBar.Groups.Add(barGroup)
                AddHandler uExpBar.GroupClick, AddressOf GroupClick
                tmrNavBarButton.Enabled = False
            Else
                'don't want this looping forever and interfering with closing
                If tmrNavBarButton.Interval < 10000 Then
                    tmrNavBarButton.Interval += 500
                Else
                    tmrNavBarButton.Enabled = False
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub


End Class
