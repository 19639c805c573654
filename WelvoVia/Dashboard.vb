' Hosts a dashboard editor as a user control. It activates the product, reads global settings from
' an XML file, shows saved .tld dashboards from a saves folder as buttons, and loads and saves
' each dashboard as XML whose body DashboardGrid and PrintOptions write and read. The constructor
' runs Activate, then global-settings deserialization, then the save list, in that order. The
' startup dashboard is then opened either by the Load event (interactive) or by the constructor
' itself (headless, when PrintAtStartup or OutputToExcel is set together with OutputFile); in
' headless mode the grid's first PanelsRefreshComplete exports to PDF or Excel and exits the
' application. OriginalXML holds the XML as last loaded or saved, and comparing it with a fresh
' Serialize is how unsaved changes are found.
Imports Ascend

Imports System.Xml
Imports System.Text
Imports System.IO
Imports Infragistics.Win.UltraWinGrid
Imports System.Drawing.Printing

Imports WelvoVia.cHelper
Imports WelvoVia.Structure
Imports System.Data.SqlClient

Public Class Dashboard
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Both arguments are stored before Activate runs, because Activate passes them on to the
    ''' activation object's VerifyActivation call. A failed activation does not stop construction.
    ''' The edition it leaves in Globals later decides whether btnI1 is shown.
    ''' </summary>
    Public Sub New(ByVal ActivationContactInfoObject As Object, ByVal Version As Integer)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.ActivationContactInfoObject = ActivationContactInfoObject
        Me.ParentVersion = Version

        ' The Boolean result is ignored here. What matters is the edition and serial number
        ' Activate stores in Globals.
        Me.Activate()

        Try
            'Deserialize Colors
            Globals.DeserializeColors()

            'Deserialize global settings
            DeserializeGlobalSettings()

            ' Taken before LoadSaveList: its CreateGraphics can raise Load (under Mono), which opens StartupDash.
            If (Not Globals.Args Is Nothing) AndAlso Globals.Args.ContainsKey("StartupDash") Then _
                Me.StartupDash = Globals.Args("StartupDash")

            'Load saves to the save panel
            LoadSaveList()

            ' This is set before the custom-option block below, so that block can still override
            ' it and hide the Alerts button.
            btnAlerts.Visible = Globals.IsAlertsInstalled

            ToolTip1.SetToolTip(picSelectColors, "Select the titlebar colors for your dashboard.")


            Try
                ' The headless condition is repeated in Activate, Dashboard_Load and
                ' PanelsRefreshComplete. It must match in all of them so that the constructor
                ' opens the startup dashboard in headless runs and Dashboard_Load does so in
                ' interactive runs, never both.
                If (Globals.Args("PrintAtStartup") = True OrElse Globals.Args("OutputToExcel") = True) AndAlso Globals.Args.ContainsKey("OutputFile") Then
                    ' This is assigned before LoadDashboard, which can reach
                    ' ErrorController.HandleError through Deserialize.
                    WelvoVia.ErrorController.Dashboard = Me

                    Logging.WriteToLog("Startup Dash: " & Me.StartupDash, Logging.DiagnosticLevel.InfoLog, Nothing)

                    If Not Me.StartupDash Is Nothing AndAlso Me.StartupDash.Length > 0 Then
                        ' "Last" is a reserved value meaning reopen LastOpenedDash. Any other
                        ' non-empty value is treated as a file path, and LoadDashboard appends
                        ' .tld when it is missing.
                        If Me.StartupDash = "Last" Then 'Open the last dash
                            If Not Me.LastOpenedDash Is Nothing AndAlso Me.LastOpenedDash.Length > 0 Then
                                LoadDashboard(Me.LastOpenedDash)
                            End If
                        Else
                            LoadDashboard(Me.StartupDash)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A headless run has no user to answer a dialog. Any failure is therefore logged,
                ' copied to the Windows event log, and followed by an exit.
                Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)


                Try
                    AlertsWriteToLog("WelvoVia Dash encountered an error.  Full details are stored in " & Globals.AppDataFolder & ".  The error is " & ex.ToString, EventLogEntryType.Error)
                Finally


                    ' Exit sits in Finally so the process ends even if the event-log write itself
                    ' throws.
                    Application.Exit()
                End Try
            End Try

        Catch ex As Exception
            'Could not load file.  Oh well.
            Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)
        End Try

        ' This runs after btnAlerts.Visible has been set from IsAlertsInstalled, so it overrides
        ' that choice whenever this custom option is on.
        If Globals.CheckCustomOption("norlelio") Then
            btnNew.Visible = False
            btnLoad.Visible = False
            btnPreferences.Visible = False
            btnHelp.Visible = False
            btnAbout.Visible = False
            btnAlerts.Visible = False

        End If



        ' btnI1 depends only on the edition flag in Globals, which Activate has already set by
        ' this point.
        If Globals.IsWelvoViaEdition Then
            btnI1.Visible = True
        Else
            btnI1.Visible = False
        End If


    End Sub


    ''' <summary>
    ''' Writes a message to the Windows event log under the TLAlerts source and log, registering the
    ''' source first when it does not exist yet.
    ''' </summary>
    Public Sub AlertsWriteToLog(ByVal Message As String, ByVal type As EventLogEntryType)
        Dim EventLogger As New EventLog
        Try

            'Get AppName Source
            If Not EventLog.SourceExists("TLAlerts") Then
                EventLog.CreateEventSource("TLAlerts", "TLAlerts")
            End If

            EventLogger.Source = "TLAlerts"
            Try
                ' Asking the log to overwrite old entries when full can fail without sufficient
                ' rights. That failure is ignored so the entry below is still written.
                EventLogger.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 1)
            Catch
                'It was worth a try
            End Try

            'Put log message on system log
            EventLog.WriteEntry("TLAlerts", Message, type)

        Catch ex As System.Exception
            ' The fallback records the original exception and then a second, informational entry,
            ' both under the same source name.
            EventLogger.Source = "TLAlerts"
            'Unable to write to the application log
            EventLog.WriteEntry("TLAlerts", "Error Writing to the Event Log: " & ex.ToString, EventLogEntryType.Error)
            EventLog.WriteEntry("TLAlerts", "EventLog Cleared", EventLogEntryType.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the activation assembly by file path from the install folder and drives it entirely
    ''' through reflection. The object is created with one string constructor argument, given a file
    ''' name through ActivationFilename, and registered with three AddCode pairs of a character and
    ''' a name. Any failure, such as a missing DLL, type, member or constructor, is logged and
    ''' yields Nothing, which Activate treats as unregistered.
    ''' </summary>
    Private Function CreateActivationObject() As Object
        Try
            Dim ASM As Reflection.Assembly = Reflection.Assembly.LoadFrom(Globals.InstallPath & "\WelvoVia.Activation.dll")
            Dim Type As Type = ASM.GetType("WelvoVia.Activation.PrimaryActivation")
            Dim ActivationFilenameProperty As Reflection.PropertyInfo = Type.GetProperty("ActivationFilename")
            Dim AddCodeMethod As Reflection.MethodInfo = Type.GetMethod("AddCode")
            Dim ActivationObject As Object = Activator.CreateInstance(Type, New Object() {"WelvoVia Dashboard"})
            ActivationFilenameProperty.SetValue(ActivationObject, "TLDReg", Nothing)
            AddCodeMethod.Invoke(ActivationObject, New Object() {"a"c, "Manager"})
            AddCodeMethod.Invoke(ActivationObject, New Object() {"b"c, "Personal"})
            AddCodeMethod.Invoke(ActivationObject, New Object() {"i"c, "Manager"})
            Return ActivationObject
        Catch ex As Exception
            Logging.WriteToLog("Unable to load activation DLL.", Logging.DiagnosticLevel.ErrorLog, ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Headless export runs skip the activation DLL entirely and are marked with serial "Auto" and
    ''' edition "Manager". Otherwise the string returned by VerifyActivation becomes the edition:
    ''' "None" means unregistered, and anything else is stored as the edition along with the serial
    ''' number read from the same object.
    ''' </summary>
    Private Function Activate() As Boolean
        If (Globals.Args("PrintAtStartup") = True OrElse Globals.Args("OutputToExcel") = True) AndAlso Globals.Args.ContainsKey("OutputFile") Then
            Globals.SetSerialNumber("Auto")
            Globals.SetEdition("Manager")
            Return True
        End If

        Dim AddDash As String = "None"
        Dim ActivationObject As Object = CreateActivationObject()


        If Not ActivationObject Is Nothing Then

            ' AddDash starts as "None", so this call always happens. Calling VerifyActivation on
            ' an Object is resolved at run time, which requires late binding (Option Strict Off)
            ' in this file.
            If AddDash = "None" Then AddDash = ActivationObject.VerifyActivation(True, True, "Manager", "tldash.dat", Me.ActivationContactInfoObject, Me.ParentVersion)
            If AddDash = "None" Then
                Globals.SetEdition("None")
                Globals.SetSerialNumber("Unregistered")
                Return False
            Else
                ' GetSerialNumber is read only after a successful verification. Unregistered runs
                ' store the fixed text "Unregistered" instead.
                Globals.SetSerialNumber(ActivationObject.GetSerialNumber)
                Globals.SetEdition(AddDash)
                Return True
            End If

        Else
            Globals.SetEdition("None")
            Globals.SetSerialNumber("Unregistered")
            Return False
        End If


    End Function

    ''' <summary>
    ''' In interactive runs the startup dashboard is opened here, once the control exists, rather
    ''' than in the constructor. Headless runs have already done this in the constructor and skip
    ''' it.
    ''' </summary>
    Private Sub Dashboard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Logging.WriteToLog("Dashboard Loaded", Logging.DiagnosticLevel.InfoLog, Nothing)
        If (Globals.Args("PrintAtStartup") = True OrElse Globals.Args("OutputToExcel") = True) AndAlso Globals.Args.ContainsKey("OutputFile") Then
            'noop
        Else
            WelvoVia.ErrorController.Dashboard = Me

            If Not Me.StartupDash Is Nothing AndAlso Me.StartupDash.Length > 0 Then
                If Me.StartupDash = "Last" Then 'Open the last dash
                    If Not Me.LastOpenedDash Is Nothing AndAlso Me.LastOpenedDash.Length > 0 Then
                        LoadDashboard(Me.LastOpenedDash)
                    End If
                Else
                    LoadDashboard(Me.StartupDash)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' The dictionary is created empty on first access and exposed so callers can add entries.
    ''' btnI1_Click reads the DatabaseName, UserName and Company keys from it.
    ''' </summary>
    Private _CustomGlobalSettings As Dictionary(Of String, Object)
    Public ReadOnly Property CustomGlobalSettings() As Dictionary(Of String, Object)
        Get
            If _CustomGlobalSettings Is Nothing Then _CustomGlobalSettings = New Dictionary(Of String, Object)
            Return _CustomGlobalSettings
        End Get
    End Property

    ''' <summary>
    ''' PanelsRefreshComplete assigns the PDF or Excel provider for a headless export here.
    ''' </summary>
    Friend _PrintProvider As PrintProvider
    Friend Property PrintProvider() As PrintProvider
        Get
            Return _PrintProvider
        End Get
        Set(ByVal value As PrintProvider)
            _PrintProvider = value
        End Set
    End Property

#Region "Saved File List"
    ''' <summary>
    ''' An empty string means the root saves folder (Globals.SavesFolder). Otherwise it holds the
    ''' subfolder chosen through the Folders menu. LoadSaveList(), SaveDashboard and the right-click
    ''' move menu all read it.
    ''' </summary>
    Private _CurrentSavesFolder As String = ""
    Private Property CurrentSavesFolder() As String
        Get
            Return _CurrentSavesFolder
        End Get
        Set(ByVal value As String)
            Me._CurrentSavesFolder = value
        End Set
    End Property


    ''' <summary>
    ''' Refreshes the list for the folder currently shown, falling back to the root when no
    ''' subfolder has been chosen.
    ''' </summary>
    Private Sub LoadSaveList()
        If CurrentSavesFolder = "" Then
            LoadSaveList(Globals.SavesFolder)
        Else
            LoadSaveList(CurrentSavesFolder) 'The SavesFolder is the "root" of the saves folder and will only contain folders in it.
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the save buttons for one folder. The fixed "New" and "Folders" buttons stay in the
    ''' panel, every other button is removed, and then one button is added per .tld file.
    ''' </summary>
    Private Sub LoadSaveList(ByVal SavesFolder As String)


        ' i points at the next control to inspect. It advances past a kept button and stays put
        ' after a removal, because the following control shifts into slot i. Example with [New,
        ' Folders, A]: New is kept (i=1), Folders is kept (i=2), A is removed at 2. The loop runs
        ' once per original control, so every control is visited.
        Dim i As Integer = 0
        For j As Integer = 0 To pnlDashList.Controls.Count - 1
            If pnlDashList.Controls(i).Text = "New" Then
                i += 1
            ElseIf pnlDashList.Controls(i).Text = "Folders" Then
                i += 1
            Else
                pnlDashList.Controls.RemoveAt(i)
            End If
        Next

        ' A missing folder leaves only the fixed buttons in the panel.
        If Directory.Exists(SavesFolder) = True Then

            ' Only the top level of the folder is listed. Subfolders are reached through the
            ' Folders menu instead.
            Dim FileList As String() = Directory.GetFiles(SavesFolder, "*.tld")

            For Each File As String In FileList

                Dim FileGNB As New Ascend.Windows.Forms.GradientNavigationButton
                FileGNB.Text = Path.GetFileNameWithoutExtension(File)

                FileGNB.Height = 19
                Using g As Graphics = Me.CreateGraphics, MeasureFont As New Font("Microsoft Sans Serif", 7.5, FontStyle.Regular, GraphicsUnit.Point, Byte.MinValue)
                    ' Each button is sized to its name: the measured width in the same 7.5 pt font
                    ' plus 12 pixels of padding. A name measuring 88 pixels gives a 100-pixel
                    ' button.
                    FileGNB.Width = CInt(g.MeasureString(Path.GetFileNameWithoutExtension(File), MeasureFont).Width + 12)
                End Using

                FileGNB.StayActiveAfterClick = False
                FileGNB.Margin = New System.Windows.Forms.Padding(2)

                FileGNB.CornerRadius = New CornerRadius(8)

                FileGNB.HighlightGradientLowColor = SystemColors.Highlight
                FileGNB.GradientLowColor = SystemColors.Control
                FileGNB.GradientHighColor = SystemColors.ControlLightLight


                FileGNB.AntiAlias = True
                FileGNB.TextAlign = ContentAlignment.MiddleCenter
                FileGNB.Font = New Font("Microsoft Sans Serif", 7.5, FontStyle.Regular, GraphicsUnit.Point, Byte.MinValue)


                ' The folder goes in Tag and the bare name in Text. gnb_MouseClick joins them as
                ' Tag\Text.tld to rebuild the full path, so Text must stay without its extension.
                FileGNB.Tag = SavesFolder
                AddHandler FileGNB.MouseClick, AddressOf gnb_MouseClick


                pnlDashList.Controls.Add(FileGNB)

            Next
        End If


        ' The highlight is re-applied because the buttons were just recreated. With no file open,
        ' FileName is empty and no button matches.
        HighlightOpenDash(Path.GetFileNameWithoutExtension(Me.FileName))

    End Sub

    ''' <summary>
    ''' Returns True only for an existing file with the ReadOnly attribute. An empty name, a missing
    ''' file or any error while reading attributes gives False, so callers treat unknown files as
    ''' writable.
    ''' </summary>
    Private Function FileIsReadonly(ByVal Filename As Object) As Boolean

        Try
            If Filename = "" OrElse File.Exists(Filename) = False Then Return False

            If (File.GetAttributes(Filename) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                Return True
            End If
        Catch
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Holds the full path of the save last right-clicked. The Rename, read-only and Delete
    ''' handlers act on this path, not on the open dashboard.
    ''' </summary>
    Private _ClickedGNB As String = ""
    Private Sub gnb_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If e.Button = MouseButtons.Left Then
            ' A left click opens the save. For example, Tag "Saves" and Text "Sales" become
            ' Saves\Sales.tld.
            LoadDashboard(DirectCast(sender, Ascend.Windows.Forms.GradientNavigationButton).Tag & "\" & DirectCast(sender, Ascend.Windows.Forms.GradientNavigationButton).Text & ".tld")
        ElseIf e.Button = MouseButtons.Right Then
            'PopupContextMenu
            _ClickedGNB = DirectCast(sender, Ascend.Windows.Forms.GradientNavigationButton).Tag & "\" & DirectCast(sender, Ascend.Windows.Forms.GradientNavigationButton).Text & ".tld"

            ' The menu is rebuilt on every right click, because its read-only entry and its move
            ' targets depend on the clicked file and the folder being shown.
            cmSaves.Items.Clear()

            cmSaves.Items.Add("Rename", Nothing, AddressOf Me.mnuRename_Click)
            If FileIsReadonly(_ClickedGNB) Then
                cmSaves.Items.Add("Remove Read-only Attribute", Nothing, AddressOf Me.mnuRemoveReadonly_Click)
            Else
                cmSaves.Items.Add("Make Read-only", Nothing, AddressOf Me.mnuReadonly_Click)
            End If
            cmSaves.Items.Add("Delete", Nothing, AddressOf Me.mnuDelete_Click)


            cmSaves.Show(DirectCast(sender, Ascend.Windows.Forms.GradientNavigationButton), New Point(0, 0))


            ' From the root, a save can move into any direct subfolder. From a subfolder, the only
            ' target is back to the root, so folders stay one level deep.
            If CurrentSavesFolder = "" OrElse CurrentSavesFolder = Globals.SavesFolder Then
                Dim Directories() As String = Directory.GetDirectories(Globals.SavesFolder)
                If Directories.Length > 0 Then
                    Dim MoveFolderMenu As System.Windows.Forms.ToolStripMenuItem = cmSaves.Items.Add("Move to Folder")

                    For Each Folder As String In Directories
                        Dim newItem As ToolStripItem = MoveFolderMenu.DropDownItems.Add(Path.GetFileName(Folder), Nothing, AddressOf mnuMoveToFolder_Click)
                        ' Tag packs OldFolder|Filename|NewFolder for mnuMoveToFolder_Click, for
                        ' example Saves|Sales.tld|Saves\Archive.
                        newItem.Tag = Globals.SavesFolder & "|" & DirectCast(sender, Ascend.Windows.Forms.GradientNavigationButton).Text & ".tld" & "|" & Folder 'OldFolder|Filename|NewFolder
                    Next
                End If
            Else
                Dim MoveParentFolderMenuItem As System.Windows.Forms.ToolStripMenuItem = cmSaves.Items.Add("Move to Parent Folder", Nothing, AddressOf mnuMoveToFolder_Click)
                MoveParentFolderMenuItem.Tag = CurrentSavesFolder & "|" & DirectCast(sender, Ascend.Windows.Forms.GradientNavigationButton).Text & ".tld" & "|" & Globals.SavesFolder 'OldFolder|Filename|NewFolder
            End If
        End If

    End Sub


    Private Sub mnuMoveToFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Old Folder | Filename | New Folder
        Dim TheMenuItem As System.Windows.Forms.ToolStripItem = CType(sender, System.Windows.Forms.ToolStripItem)

        ' The parts are picked by position after splitting on "|". Windows paths cannot contain
        ' that character, so each path stays in one piece.
        Dim OldFolder As String = CStr(TheMenuItem.Tag).Split("|"c)(0)
        Dim Filename As String = CStr(TheMenuItem.Tag).Split("|"c)(1)
        Dim NewFolder As String = CStr(TheMenuItem.Tag).Split("|"c)(2)


        Try
            ' File.Move throws when the target folder already holds a file of that name, and that
            ' failure ends in the message box below.
            IO.File.Move(OldFolder & "\" & Filename, NewFolder & "\" & Filename)
            ' The refresh shows the folder currently selected, where the moved save no longer
            ' appears.
            LoadSaveList()
        Catch ex As Exception
            MsgBox("The dashboard could not be moved")
        End Try
    End Sub


    Private Sub mnuRename_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim NewName As String = InputBox("Enter the new name for this dashboard:", , Path.GetFileNameWithoutExtension(_ClickedGNB))
        If NewName <> "" Then
            ' ".tld" is added unless the typed name already ends with it (ordinal comparison).
            ' "Q3" becomes folder\Q3.tld, and "Q3.tld" is kept as typed. The new file stays in the
            ' clicked save's folder.
            NewName = Path.GetDirectoryName(_ClickedGNB) & "\" & NewName & IIf(NewName.EndsWith(".tld", StringComparison.Ordinal), "", ".tld")
            ' The target is checked first because File.Move would throw when a file already exists
            ' there.
            If Not System.IO.File.Exists(NewName) Then
                Try
                    System.IO.File.Move(_ClickedGNB, NewName)
                    LoadSaveList()
                Catch ex As Exception
                    MsgBox("Unable to Rename file.  Check the file permissions", MsgBoxStyle.Critical)
                End Try
            Else
                MsgBox("That name already exists", MsgBoxStyle.Information)
            End If

        End If
    End Sub


    Private Sub mnuReadonly_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MsgBox("Warning: Any changes you make to this dashboard from now on will not be saved to disk")
        ' SetAttributes replaces every attribute with ReadOnly alone. Save is disabled because
        ' writing to a read-only file throws UnauthorizedAccessException.
        System.IO.File.SetAttributes(_ClickedGNB, FileAttributes.ReadOnly)
        btnSave.Enabled = False

    End Sub

    Private Sub mnuRemoveReadonly_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MsgBox("Warning: Any changes you make from now on will be saved to disk as you make the changes")
        ' Normal clears all attributes, ReadOnly included, and Save is enabled again.
        System.IO.File.SetAttributes(_ClickedGNB, FileAttributes.Normal)
        btnSave.Enabled = True
    End Sub


    ''' <summary>
    ''' This handler serves both the designer's mnuDelete item and the Delete entry added at right
    ''' click. A failed delete is only logged, and the list is then not reloaded.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        If MsgBox("Are you sure that you want to delete this dashboard?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Try
                System.IO.File.Delete(_ClickedGNB)
                LoadSaveList()
            Catch ex As Exception
                'No perms to delete, or file in use.
                Logging.WriteToLog("Unable to delete dashboard.  You may not have permission to delete this dashboard.", Logging.DiagnosticLevel.ErrorLog, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks the button whose text equals Filename with a wider margin and an active-caption
    ''' gradient, and resets all others. Every control in pnlDashList is cast with DirectCast, so
    ''' the panel must hold only GradientNavigationButton controls.
    ''' </summary>
    Private Sub HighlightOpenDash(ByVal Filename As String)
        For Each Dash As Control In pnlDashList.Controls
            If Dash.Text = Filename Then
                DirectCast(Dash, Ascend.Windows.Forms.GradientNavigationButton).Margin = New System.Windows.Forms.Padding(6, 2, 6, 2)
                DirectCast(Dash, Ascend.Windows.Forms.GradientNavigationButton).GradientHighColor = SystemColors.ControlLight
                DirectCast(Dash, Ascend.Windows.Forms.GradientNavigationButton).GradientLowColor = SystemColors.GradientActiveCaption
            Else
                DirectCast(Dash, Ascend.Windows.Forms.GradientNavigationButton).GradientHighColor = SystemColors.ControlLightLight
                DirectCast(Dash, Ascend.Windows.Forms.GradientNavigationButton).GradientLowColor = SystemColors.Control
                DirectCast(Dash, Ascend.Windows.Forms.GradientNavigationButton).Margin = New System.Windows.Forms.Padding(2)
                btnListNew.GradientLowColor = SystemColors.ButtonShadow
                btnListGroups.GradientLowColor = SystemColors.ButtonShadow
            End If
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Full path of the open save, or empty for an unsaved dashboard. Only LoadDashboard,
    ''' SaveDashboard and btnNew_Click change it.
    ''' </summary>
    Private _FileName As String = ""
    Public ReadOnly Property FileName() As String
        Get
            Return _FileName
        End Get
    End Property

    ''' <summary>
    ''' A per-dashboard instance created on first access. It is a separate member from the shared
    ''' WelvoVia.ErrorController.Dashboard set in the constructor and in Load.
    ''' </summary>
    Private _ErrorController As ErrorController
    Public ReadOnly Property ErrorController() As ErrorController
        Get
            If _ErrorController Is Nothing Then _ErrorController = New ErrorController(Me)
            Return _ErrorController
        End Get
    End Property


    ''' <summary>
    ''' Stays True until the grid first reports PanelsRefreshComplete. While it is True,
    ''' LoadDashboard skips the save-changes prompt and the refresh handler runs the headless
    ''' export.
    ''' </summary>
    Private _IsInitialStartup As Boolean = True
    Public ReadOnly Property IsInitialStartup() As Boolean
        Get
            Return _IsInitialStartup
        End Get
    End Property


    Private _Title As String = "New Dashboard"
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
            ' The title label always shows the current title, including one restored by
            ' Deserialize.
            lblTitle.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Persisted in the global settings file and edited through Preferences.
    ''' </summary>
    Private _ShowGettingStartedWizard As Boolean = True
    Public Property ShowGettingStartedWizard() As Boolean
        Get
            Return _ShowGettingStartedWizard
        End Get
        Set(ByVal Value As Boolean)
            _ShowGettingStartedWizard = Value
        End Set
    End Property

    ''' <summary>
    ''' Persisted in the global settings file and edited through Preferences. This class only stores
    ''' the value.
    ''' </summary>
    Private _RefreshInterval As Integer
    Public Property RefreshInterval() As Integer
        Get
            Return _RefreshInterval
        End Get
        Set(ByVal Value As Integer)
            _RefreshInterval = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "Last", meaning reopen LastOpenedDash at startup. The settings file and the
    ''' Preferences dialog can replace it with a path.
    ''' </summary>
    Private _StartupDash As String = "Last"
    Public Property StartupDash() As String
        Get
            Return _StartupDash
        End Get
        Set(ByVal Value As String)
            _StartupDash = Value
        End Set
    End Property


    Private _LastOpenedDash As String
    Public Property LastOpenedDash() As String
        Get
            Return _LastOpenedDash
        End Get
        Set(ByVal Value As String)
            _LastOpenedDash = Value
            ' A non-empty path rewrites the global settings file at once, so the latest dashboard
            ' is on disk before the next start. An empty value is kept only in memory.
            If Value <> "" Then SerializeGlobalSettings()
        End Set
    End Property

    Private _PrintOptions As PrintOptions
    Public Property PrintOptions() As PrintOptions
        Get
            ' Created on first read, so this getter never returns Nothing.
            If _PrintOptions Is Nothing Then _PrintOptions = New PrintOptions
            Return _PrintOptions
        End Get
        Set(ByVal value As PrintOptions)
            _PrintOptions = value
        End Set
    End Property

    ''' <summary>
    ''' XML of the dashboard as last loaded or saved. Deserialize sets it only after a successful
    ''' load, and SaveDashboard sets it after writing. HasChanges and LoadDashboard compare it with
    ''' a fresh Serialize to detect unsaved edits.
    ''' </summary>
    Private _OriginalXML As String
    Private Property OriginalXML() As String
        Get
            Return _OriginalXML
        End Get
        Set(ByVal value As String)
            _OriginalXML = value
        End Set
    End Property

    Private _ShowPanelWizardWelcome As Boolean = True
    Public Property ShowPanelWizardWelcome() As Boolean
        Get
            Return _ShowPanelWizardWelcome
        End Get
        Set(ByVal value As Boolean)
            ' The settings file is written only when the value actually changes.
            If _ShowPanelWizardWelcome <> value Then
                _ShowPanelWizardWelcome = value
                SerializeGlobalSettings()
            End If
        End Set
    End Property

#Region "Serialization/Deserilization of Global Settings"

    ''' <summary>
    ''' Writes application-wide preferences, which are not tied to any one dashboard, to
    ''' GlobalSettingsPath as a WelvoViaDashGlobal root holding one General element. It returns the
    ''' same XML text.
    ''' </summary>
    Public Function SerializeGlobalSettings() As String

        Dim Settings As New XmlWriterSettings()
        Settings.NewLineChars = ControlChars.NewLine
        Settings.Indent = True
        Settings.IndentChars = vbTab


        Dim sb As New StringBuilder
        Dim writer As XmlWriter = XmlWriter.Create(sb, Settings)

        writer.WriteStartElement("WelvoViaDashGlobal")
        Try
            ' GetEntryAssembly returns Nothing when the code is hosted from unmanaged code. The
            ' resulting exception is caught and written as version 0.0.
            writer.WriteAttributeString("Version", Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString)
        Catch
            writer.WriteAttributeString("Version", "0.0")
        End Try

        'Dash General
        writer.WriteStartElement("General")
        ' Booleans and Integers are turned into text such as True or 30 by VB's implicit
        ' conversion, and DeserializeGlobalSettings converts them back the same way.
        writer.WriteAttributeString("ShowGettingStartedWizard", Me.ShowGettingStartedWizard)
        writer.WriteAttributeString("DashSavesPath", Globals.SavesFolder)
        writer.WriteAttributeString("RefreshInterval", Me.RefreshInterval)
        writer.WriteAttributeString("StartupDash", Me.StartupDash)
        writer.WriteAttributeString("LastOpenedDash", Me.LastOpenedDash)
        writer.WriteAttributeString("ShowPanelWizardWelcome", Me.ShowPanelWizardWelcome)

        writer.WriteAttributeString("ErrorName", Globals.ErrorName)
        writer.WriteAttributeString("ErrorEmail", Globals.ErrorEmail)

        writer.WriteEndElement() 'General

        writer.WriteEndElement() 'WelvoViaDashGlobal


        writer.Flush()
        ' The whole settings file is overwritten with the XML just built.
        Dim x As New System.IO.StreamWriter(Globals.GlobalSettingsPath)
        x.Write(sb.ToString)
        x.Flush()
        x.Close()

        Return sb.ToString


    End Function

    ''' <summary>
    ''' Reads the settings file written by SerializeGlobalSettings back into this control and into
    ''' Globals. A missing file is only logged, and the defaults of the fields stay in effect.
    ''' </summary>
    Public Sub DeserializeGlobalSettings()

        Logging.WriteToLog("Deserializing Global Settings", Logging.DiagnosticLevel.InfoLog, Nothing)

        If System.IO.File.Exists(Globals.GlobalSettingsPath) Then


            ' The whole file is read into a string first. That closes the file before the
            ' LastOpenedDash and ShowPanelWizardWelcome setters below rewrite it.
            Dim x As New System.IO.StreamReader(Globals.GlobalSettingsPath)
            Dim FileContents As String = x.ReadToEnd
            x.Close()

            Logging.WriteToLog("Globals XML is: " & FileContents.Replace(vbLf, "").Replace(vbCr, ""), Logging.DiagnosticLevel.InfoLog, Nothing)

            Dim Settings As New XmlReaderSettings()
            Dim Reader As XmlReader = XmlReader.Create(New StringReader(FileContents), Settings)
            Dim NodeName As String

            ' The loop reads node by node until end of input, where NodeType is None and LocalName
            ' is empty.
            Do
                Reader.Read()
                If (Reader.NodeType = XmlNodeType.Element) Then
                    NodeName = Reader.LocalName

                    Select Case NodeName

                        ' Only the General element carries settings. The root and any other
                        ' element are passed over.
                        Case "General"
                            ' Attribute text is converted by VB's implicit conversion, so an
                            ' unparsable value throws out of this method. The constructor's Catch
                            ' logs that, and startup continues with whatever had already been
                            ' assigned.
                            Me.ShowGettingStartedWizard = Reader.Item("ShowGettingStartedWizard")
                            Globals.SavesFolder = Reader.Item("DashSavesPath")
                            Me.RefreshInterval = Reader.Item("RefreshInterval")
                            Me.StartupDash = Reader.Item("StartupDash")
                            Me.LastOpenedDash = Reader.Item("LastOpenedDash")
                            Me.ShowPanelWizardWelcome = Reader.Item("ShowPanelWizardWelcome")
                            Globals.ErrorName = Reader.Item("ErrorName")
                            Globals.ErrorEmail = Reader.Item("ErrorEmail")
                    End Select

                End If

            Loop While (Reader.NodeType <> XmlNodeType.None OrElse Reader.LocalName <> "")

        Else
            Logging.WriteToLog("Could not find global settings file " & Globals.GlobalSettingsPath, Logging.DiagnosticLevel.WarningLog, Nothing)
        End If
    End Sub
#End Region

#Region "Serializing and Deserializing"

    ''' <summary>
    ''' Builds the dashboard XML in memory: a WelvoViaDash root with Version, a General element with
    ''' the title and four colors, then whatever DashboardGrid.Serialize and PrintOptions.Serialize
    ''' write into the same writer. HasChanges compares this exact text with OriginalXML. Anything
    ''' that alters the output without a user edit, such as a different entry-assembly version,
    ''' therefore makes a loaded dashboard count as changed.
    ''' </summary>
    Private Function Serialize() As String
        Dim Settings As New XmlWriterSettings()
        Settings.NewLineChars = ControlChars.NewLine
        Settings.Indent = True
        Settings.IndentChars = vbTab


        Dim sb As New StringBuilder
        Dim writer As XmlWriter = XmlWriter.Create(sb, Settings)

        writer.WriteStartElement("WelvoViaDash")
        Try
            writer.WriteAttributeString("Version", Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString)
        Catch
            writer.WriteAttributeString("Version", 0)
        End Try

        'Dash General
        writer.WriteStartElement("General")
        writer.WriteAttributeString("Title", Me.Title)
        ' ToArgb packs alpha, red, green and blue into one signed Integer. Opaque white becomes
        ' -1, which Color.FromArgb in Deserialize turns back into the same color.
        writer.WriteAttributeString("Color1", Me.DashboardGrid.Color1.ToArgb)
        writer.WriteAttributeString("Color2", Me.DashboardGrid.Color2.ToArgb)
        writer.WriteAttributeString("Color3", Me.DashboardGrid.Color3.ToArgb)
        writer.WriteAttributeString("TextColor", Me.DashboardGrid.TextColor.ToArgb)
        writer.WriteEndElement() 'General

        Me.DashboardGrid.Serialize(writer) 'structure

        If Not Me.PrintOptions Is Nothing Then Me.PrintOptions.Serialize(writer)

        writer.WriteEndElement() 'WelvoViaDash
        writer.Flush()
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Replaces the current dashboard with the one described by XMLString. Any failure is reported
    ''' through HandleError and logged instead of being thrown to the caller.
    ''' </summary>
    Private Sub Deserialize(ByVal XMLString As String)
        Try
            Dim Settings As New XmlReaderSettings()
            Dim Reader As XmlReader = XmlReader.Create(New StringReader(XMLString), Settings)
            Dim NodeName As String

            Me.DashboardGrid.Reset()
            Do
                Reader.Read()
                If (Reader.NodeType = XmlNodeType.Element) Then
                    NodeName = Reader.LocalName

                    Select Case NodeName

                        Case "General"
                            Me.Title = Reader.Item("Title")
                            Me.DashboardGrid.Color1 = Color.FromArgb(Reader.Item("Color1"))
                            Me.DashboardGrid.Color2 = Color.FromArgb(Reader.Item("Color2"))
                            Me.DashboardGrid.Color3 = Color.FromArgb(Reader.Item("Color3"))
                            Me.DashboardGrid.TextColor = Color.FromArgb(Reader.Item("TextColor"))

                        ' DashboardGrid.Deserialize and PrintOptions.Deserialize receive the
                        ' reader positioned on their own element. The loop continues from wherever
                        ' they leave it.
                        Case "Structure"
                            Me.DashboardGrid.Deserialize(Reader)

                        Case "PrintSettings"
                            Me.PrintOptions.Deserialize(Reader)

                    End Select

                End If
            Loop While (Reader.NodeType <> XmlNodeType.None OrElse Reader.LocalName <> "")
            ' OriginalXML is set only after parsing and the panel refresh both succeed. On any
            ' exception it keeps its previous value, which is how LoadDashboard tells a failed
            ' load from a good one.
            Me.DashboardGrid.RefreshAllPanels()
            OriginalXML = XMLString

        Catch ex As Exception
            WelvoVia.ErrorController.HandleError(ex, "There was an unexpected problem loading the dashboard.", False, True)

            Logging.WriteToLog("Error Dashboard.Deserialize.", Logging.DiagnosticLevel.ErrorLog, ex)
        End Try
        ' The grid is made visible whether or not loading succeeded.
        Me.DashboardGrid.Visible = True
    End Sub


#End Region

#Region "Commonly Used information"

    ''' <summary>
    ''' These delegate types and instances exist for Control.Invoke, which needs a delegate to run
    ''' each UI update on the thread that created this control.
    ''' </summary>
    Private Delegate Function dGetFooterText() As String
    Protected Delegate Sub dMaxProgressBar(ByVal Max As Integer)
    Private Delegate Sub dSetStatusTag(ByVal Tag As Object)
    Private Delegate Sub dSetStatusText(ByVal Text As String)
    Private Delegate Sub dUpdateProgressBar(ByVal Value As Integer)

    Private SetStatusText As dSetStatusText = AddressOf mSetStatusText
    Private GetFooterText As dGetFooterText = AddressOf mGetFooterText 'used to get the status text without first reverting back to another status
    Private SetStatusTag As dSetStatusTag = AddressOf mSetStatusTag
    Private UpdateProgressBar As dUpdateProgressBar = AddressOf mUpdateProgressBar
    Protected MaxProgressBar As dMaxProgressBar = AddressOf mMaxProgressBar


    ''' <summary>
    ''' Both accessors run on the UI thread through Invoke, and only once the control is Created,
    ''' because Invoke needs a window handle. Before that, or on any error, the getter returns an
    ''' empty string and the setter drops the value.
    ''' </summary>
    Public Property StatusText() As String
        Get
            Try
                If (Me.Created AndAlso GetFooterText IsNot Nothing) Then
                    Return CStr(Me.Invoke(GetFooterText))
                End If
            Catch
                ' If the invocation causes problems, just drop the message.
            End Try
            Return ""
        End Get
        Set(ByVal Value As String)
            Try
                If (Me.Created AndAlso SetStatusText IsNot Nothing) Then
                    Me.Invoke(SetStatusText, New Object() {Value})
                End If
            Catch
                ' If the invocation causes problems, just drop the message.
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Empty text hides the status strip. DoEvents lets the label repaint even while the UI thread
    ''' is busy with a long operation.
    ''' </summary>
    Private Sub mSetStatusText(ByVal Text As String)
        lblStatus.Text = Text
        If Text = "" Then
            StatusStrip1.Visible = False
        Else
            StatusStrip1.Visible = True
        End If
        Logging.WriteToLog("Status Message Changed: " & Text, Logging.DiagnosticLevel.InfoLog, Nothing)

        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Function mGetFooterText() As String
        Return lblStatus.Text
    End Function


    ''' <summary>
    ''' Stores an object on the status label. btnSendErrorReport_ButtonClick casts it to Exception,
    ''' so only an exception or Nothing belongs here.
    ''' </summary>
    Public WriteOnly Property StatusTag() As Object
        Set(ByVal value As Object)
            Try
                If Me.Created AndAlso SetStatusTag IsNot Nothing Then
                    Me.Invoke(SetStatusTag, New Object() {value})
                End If
            Catch
                ' noop
            End Try
        End Set
    End Property
    Private Sub mSetStatusTag(ByVal Tag As Object)
        lblStatus.Tag = Tag
    End Sub

    ''' <summary>
    ''' The value is set through Invoke like the status text. ProgressBar throws when the value lies
    ''' outside Minimum..Maximum, and this method swallows that exception.
    ''' </summary>
    Public Sub SetProgressBarValue(ByVal Value As Integer)
        Try
            If Me.Created AndAlso UpdateProgressBar IsNot Nothing Then
                Me.Invoke(UpdateProgressBar, New Object() {Value})
            End If
        Catch
            ' noop
        End Try

    End Sub
    ''' <summary>
    ''' The new maximum reaches pbStatus through Invoke, and any failure is swallowed, matching
    ''' SetProgressBarValue.
    ''' </summary>
    Public Sub SetProgressBarMax(ByVal Value As Integer)
        Try
            If Me.Created AndAlso MaxProgressBar IsNot Nothing Then
                Me.Invoke(MaxProgressBar, New Object() {Value})
            End If
        Catch
            ' noop
        End Try

    End Sub
    Private Sub mUpdateProgressBar(ByVal Value As Integer)
        pbStatus.Value = Value
    End Sub
    Private Sub mMaxProgressBar(ByVal Max As Integer)
        pbStatus.Maximum = Max
    End Sub

#End Region


#Region "Default Toolbar Events"
    ''' <summary>
    ''' The file name is cleared so the next Save goes through the file dialog. The list highlight
    ''' is removed, and Save is re-enabled in case the last file was read-only.
    ''' </summary>
    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click, btnListNew.Click

        _FileName = ""
        HighlightOpenDash("")
        Title = "New Dashboard"

        btnSave.Enabled = True
        Me.DashboardGrid.Reset(True)


    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        ' An empty name makes LoadDashboard show the open-file dialog.
        LoadDashboard("")
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.ButtonClick
        ' With no file open, FileName is empty, so this takes SaveDashboard's dialog path.
        SaveDashboard(Me.FileName)
    End Sub

    Private Sub SaveAsToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveAsToolStripMenuItem1.Click
        ' Passing an empty name forces the dialog even when a file is open.
        SaveDashboard("")
    End Sub

    Private Sub btnPreferences_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPreferences.Click
        Dim PreferencesForm As New Preferences

        ' The dialog is filled with the current values, and they are copied back only on OK. The
        ' settings file is then rewritten once.
        With PreferencesForm
            'Load Preferences window with current settings
            .ShowGettingStartedWizard = Me.ShowGettingStartedWizard
            .DashSavesPath = Globals.SavesFolder
            .RefreshInterval = Me.RefreshInterval
            .StartupDash = Me.StartupDash

            If .ShowDialog() = DialogResult.OK Then
                Me.ShowGettingStartedWizard = .ShowGettingStartedWizard
                Globals.SavesFolder = .DashSavesPath
                ' The list is reloaded at once so a new saves path shows without a restart.
                LoadSaveList()
                Me.RefreshInterval = .RefreshInterval
                Me.StartupDash = .StartupDash

                SerializeGlobalSettings()
            End If
        End With

    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click

        ' The print dialog works directly on the grid and does not change this control's
        ' PrintOptions.
        Dim PrintSetup As New PrintSetup(Me.DashboardGrid)
        PrintSetup.ShowDialog()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' Online help is tried when a network is reported available. Otherwise the local PDF is
        ' opened with its associated program. A Win32Exception means the file, or a program to
        ' open it, could not be found.
        If My.Computer.Network.IsAvailable() Then 'Attempt to open web page
            System.Diagnostics.Process.Start("http://www.vendor.example/dashhelp/default.htm")
        Else
            Try
                System.Diagnostics.Process.Start(Globals.InstallPath & "\DashboardHelp.pdf")
            Catch win32ex As System.ComponentModel.Win32Exception
                MsgBox("Unable to find file 'DashboardHelp.pdf'")
            Catch ex As Exception
                MsgBox("Unable to load the help file.  The help file is in PDF format.  If you do not have Adobe Acrobat Reader installed, please install it and try again")
            End Try
        End If
    End Sub

    Private Sub btnAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbout.Click
        Dim Dialog As New AboutBox
        Dialog.AppEntryAssembly = Reflection.Assembly.GetAssembly(GetType(Dashboard))
        Dialog.ShowDialog()

    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        Me.DashboardGrid.RefreshAllPanels()
    End Sub

    Private Sub btnAlerts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAlerts.Click

        If Globals.IsAlertsInstalled Then
            ' The install path and UI file name come from values under a key in
            ' HKEY_LOCAL_MACHINE, opened read-only. The folder and the file are each checked
            ' before Process.Start.
            Dim RegistryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\DalviVel\\WelvoViaAlerts\\", False)
            If RegistryKey IsNot Nothing Then
                Dim Path As String = RegistryKey.GetValue("InstallPath")
                If IO.Directory.Exists(Path) Then
                    Dim UIFile As String = RegistryKey.GetValue("UIFile")
                    If IO.File.Exists(Path & "\" & UIFile) Then
                        System.Diagnostics.Process.Start(Path & "\" & UIFile)
                    Else
                        MsgBox("Cannot find the Alerts application.", MsgBoxStyle.Critical)
                    End If
                Else
                    MsgBox("The WelvoVia Alerts installation appears to be corrupted.  Please uninstall and reinstall WelvoVia Alerts.", MsgBoxStyle.Critical)
                End If
                RegistryKey.Close()
            Else
                MsgBox("The Alerts application cannot be located.  Make sure that WelvoVia Alerts is correctly installed and try again", MsgBoxStyle.Critical)
            End If

        ElseIf Globals.IsAdminEdition Then
        End If

    End Sub

#End Region

#Region "File Handling"
    ''' <summary>
    ''' Compares a fresh Serialize with OriginalXML. Right after a load or a save they are equal, so
    ''' this returns False until an edit changes the output.
    ''' </summary>
    Public Function HasChanges() As Boolean
        Dim currentXML As String = Serialize()

        If OriginalXML = currentXML Then
            Return False 'If it has been saved already, or it is a readonly file.
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Opens a dashboard from a path, or from a file dialog when the path is empty, after offering
    ''' to save unsaved edits. On success it records the path as the open file and as
    ''' LastOpenedDash. A failed or cancelled load leaves the open file name empty or unchanged.
    ''' </summary>
    Private Sub LoadDashboard(ByVal Filename As String)
        Logging.WriteToLog("Loading dashboard: " & Filename, Logging.DiagnosticLevel.InfoLog, Nothing)
        ' The current state is serialized first so unsaved edits can be offered for saving before
        ' they are replaced. The prompt is skipped for a read-only open file, during initial
        ' startup, and when nothing changed.
        Dim CurrentXML As String = Serialize()

        'Save original
        If Not FileIsReadonly(Me._FileName) AndAlso Not Me.IsInitialStartup AndAlso OriginalXML <> CurrentXML Then
            If MsgBox("Would you like to save your changes?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                SaveDashboard(_FileName)
            End If
        End If

        'Load new Dashboard
        If Filename.Length > 0 AndAlso Not Filename.Contains(".tld") Then Filename &= ".tld"

        ' A non-empty name without ".tld" has just had it appended, so "Sales" becomes
        ' "Sales.tld", resolved against the working directory when it is not a full path. An empty
        ' name, coming from the Load button, opens a file dialog instead.
        If Filename = "" Then
            Dim OpenFileDialog As New OpenFileDialog
            OpenFileDialog.Filter = "Dashboard v6+ Save|*.tld"

            ' The user may create a missing saves folder. If they decline or creation fails, the
            ' dialog still opens with that folder as its starting directory.
            If Not Directory.Exists(Globals.SavesFolder) Then
                If MsgBox("The folder that stores your saved dashboards doesn't exist (" & Globals.SavesFolder & ").  Do you want to create this folder?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Try
                        Directory.CreateDirectory(Globals.SavesFolder)
                    Catch ex As Exception
                        MsgBox("Unable to create folder. -" & ex.ToString)
                    End Try
                End If
            End If

            OpenFileDialog.InitialDirectory = Globals.SavesFolder

            Select Case OpenFileDialog.ShowDialog()
                Case DialogResult.OK, DialogResult.Yes
                    If File.Exists(OpenFileDialog.FileName) Then
                        Dim x As New System.IO.StreamReader(OpenFileDialog.FileName)
                        Dim FileContents As String = x.ReadToEnd

                        x.Close()

                        Deserialize(FileContents)
                        ' Deserialize sets OriginalXML to this text only on success, so equality
                        ' means the load worked. On failure the dashboard is treated as unsaved,
                        ' and Filename stays empty so the method returns below.
                        If OriginalXML = FileContents Then
                            LastOpenedDash = OpenFileDialog.FileName
                            Filename = OpenFileDialog.FileName
                        Else
                            _FileName = ""
                        End If
                    Else
                        'MSG: File: Does not exist
                    End If
            End Select
        Else
            If File.Exists(Filename) Then
                Dim x As New System.IO.StreamReader(Filename)
                Dim FileContents As String = x.ReadToEnd

                x.Close()

                Deserialize(FileContents)
                ' On a failed load both names are cleared, so the method returns below without
                ' highlighting or recording the file.
                If OriginalXML = FileContents Then
                    LastOpenedDash = Filename
                Else
                    Filename = ""
                    _FileName = ""
                End If
            Else
                'MSG: File: Does not exist
                Exit Sub
            End If
        End If

        ' Only a successful load gets past this point. Its path becomes the open file, its button
        ' is highlighted, and Save is disabled for a read-only file. A missing file has already
        ' exited and left the current dashboard untouched.
        If Filename = "" Then Return
        _FileName = Filename
        HighlightOpenDash(Path.GetFileNameWithoutExtension(Filename))
        If FileIsReadonly(Filename) Then
            btnSave.Enabled = False
        Else
            btnSave.Enabled = True
        End If


    End Sub

    ''' <summary>
    ''' Saves to the open file, or through the file dialog when none is open.
    ''' </summary>
    Public Sub SaveDashboard()
        Me.SaveDashboard(Me.FileName)
    End Sub
    ''' <summary>
    ''' Writes the serialized dashboard to Filename, or to a path chosen in a dialog when Filename
    ''' is empty. Each successful write resets OriginalXML, so HasChanges turns False.
    ''' </summary>
    Public Sub SaveDashboard(ByVal Filename As String)
        Dim SaveFileDialog As New SaveFileDialog

        If Filename = "" Then
            SaveFileDialog.Filter = "Dashboard v6+ Save|*.tld"

            If Not Directory.Exists(Globals.SavesFolder) Then
                If MsgBox("The folder that stores your saved dashboards doesn't exist (" & Globals.SavesFolder & ").  Do you want to create this folder?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Try
                        Directory.CreateDirectory(Globals.SavesFolder)
                    Catch ex As Exception
                        MsgBox("Unable to create folder. -" & ex.ToString)
                    End Try
                End If
            End If
            ' The dialog suggests the dashboard title as the file name and opens in the folder
            ' currently listed.
            SaveFileDialog.FileName = Me.Title
            If CurrentSavesFolder = "" Then
                SaveFileDialog.InitialDirectory = Globals.SavesFolder
            Else
                SaveFileDialog.InitialDirectory = CurrentSavesFolder
            End If

            ' Cancelling leaves Filename empty, so the method returns below before touching the
            ' list or the open file.
            Select Case SaveFileDialog.ShowDialog
                Case DialogResult.OK, DialogResult.Yes

                    Try
                        Filename = SaveFileDialog.FileName
                        Dim SaveString As String = Serialize()
                        Using x As New System.IO.StreamWriter(SaveFileDialog.FileName)
                            x.Write(SaveString)
                            x.Flush()
                            x.Close()
                        End Using
                        OriginalXML = SaveString 'We have saved it, so reset the system.
                    Catch ex As Exception
                        WelvoVia.ErrorController.HandleError(ex, "Could not save file")
                    End Try
                Case Else
            End Select
        Else
            ' A known path is written without the dialog and without a Catch, so a write failure
            ' propagates to the caller.
            Dim SaveString As String = Serialize()
            Using x As New System.IO.StreamWriter(Filename)
                x.Write(SaveString)
                x.Flush()
                x.Close()
            End Using
            OriginalXML = SaveString 'We have saved it, so reset the system.
        End If
        If Filename = "" Then Return
        LoadSaveList() 'Refresh list because we might have saved a file to the current folder
        _FileName = Filename
        ' Setting LastOpenedDash also rewrites the global settings file.
        LastOpenedDash = Filename
        HighlightOpenDash(Path.GetFileNameWithoutExtension(Filename))
    End Sub


#End Region

    Private Sub lblTitle_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblTitle.DoubleClick
        ' Cancelling the InputBox returns an empty string, which leaves the title unchanged.
        Dim NewTitle As String = InputBox("Give this Dashboard a title", "Title", Title)
        If NewTitle <> "" Then Title = NewTitle
    End Sub

    Private Sub picSelectColors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picSelectColors.Click

        ' The dialog starts from the grid's current colors, and they are copied back only on OK.
        Dim SelectColorsDialog As New SelectDashColors()
        SelectColorsDialog.Color1 = DashboardGrid.Color1
        SelectColorsDialog.Color2 = DashboardGrid.Color2
        SelectColorsDialog.Color3 = DashboardGrid.Color3
        SelectColorsDialog.TextColor = DashboardGrid.TextColor

        If SelectColorsDialog.ShowDialog() = DialogResult.OK Then
            Me.DashboardGrid.Color1 = SelectColorsDialog.Color1
            Me.DashboardGrid.Color2 = SelectColorsDialog.Color2
            Me.DashboardGrid.Color3 = SelectColorsDialog.Color3
            Me.DashboardGrid.TextColor = SelectColorsDialog.TextColor
        End If
        ' The grid is redrawn even when the dialog is cancelled.
        Me.DashboardGrid.Refresh()

    End Sub


#Region "Printing"

    ''' <summary>
    ''' Runs every time the grid finishes refreshing its panels, but the export branch runs only on
    ''' the first call, because IsInitialStartup is cleared at once. PrintAtStartup takes precedence
    ''' over OutputToExcel. Either export ends the application in its Finally, whether or not the
    ''' file was produced.
    ''' </summary>
    Private Sub DashboardGrid_PanelsRefreshComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles DashboardGrid.PanelsRefreshComplete
        Try
            Logging.WriteToLog("Panels Refreshed", Logging.DiagnosticLevel.InfoLog, Nothing)

            If Me.IsInitialStartup Then
                _IsInitialStartup = False
                If (Globals.Args("PrintAtStartup") = True AndAlso Globals.Args.ContainsKey("OutputFile")) Then

                    Logging.WriteToLog("Printing to PDF: " & Globals.Args("OutputFile"), Logging.DiagnosticLevel.InfoLog, Nothing)
                    Try
                        ' DoEvents processes pending window messages before the provider reads the
                        ' grid.
                        System.Windows.Forms.Application.DoEvents()

                        Me.PrintProvider = New InfragisticsPDFPrintProvider(Me.DashboardGrid)
                        CType(Me.PrintProvider, InfragisticsPDFPrintProvider).PDFFilename = Globals.Args("OutputFile")

                        Dim Result = Me.PrintProvider.Print()

                        ' Success is judged by whether the output file exists after Print returns.
                        If System.IO.File.Exists(Globals.Args("OutputFile")) Then
                            Logging.WriteToLog("PDF Created Sucessfully", Logging.DiagnosticLevel.InfoLog, Nothing)
                        Else
                            Logging.WriteToLog("PDF file does not exist", Logging.DiagnosticLevel.WarningLog, Nothing)
                        End If
                    Catch ex As Exception
                        Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)
                        AlertsWriteToLog("WelvoVia Dash encountered an error.  Full details are stored in " & Globals.AppDataFolder & ".  The error is " & ex.ToString, EventLogEntryType.Error)
                    Finally


                        Application.Exit()
                    End Try

                Else
                    If Globals.Args("OutputToExcel") Then
                        Try
                            Logging.WriteToLog("Printing to Excel: " & Globals.Args("OutputFile"), Logging.DiagnosticLevel.InfoLog, Nothing)
                            System.Windows.Forms.Application.DoEvents()

                            ' The Excel branch mirrors the PDF branch with a different provider
                            ' and log messages.
                            Me.PrintProvider = New ExcelPrintProvider(Me.DashboardGrid)
                            CType(Me.PrintProvider, ExcelPrintProvider).Filename = Globals.Args("OutputFile")

                            Dim Result = Me.PrintProvider.Print()

                            If System.IO.File.Exists(Globals.Args("OutputFile")) Then
                                Logging.WriteToLog("Spreadsheet Created Sucessfully", Logging.DiagnosticLevel.InfoLog, Nothing)
                            Else
                                Logging.WriteToLog("Spreadsheet file does not exist", Logging.DiagnosticLevel.WarningLog, Nothing)
                            End If
                        Catch ex As Exception
                            Logging.WriteToLog("Could not export to excel.", Logging.DiagnosticLevel.ErrorLog, ex)
                            AlertsWriteToLog("WelvoVia Dash encountered an error.  Full details are stored in " & Globals.AppDataFolder & ".  The error is " & ex.ToString, EventLogEntryType.Error)
                        Finally
                            Application.Exit()
                        End Try
                    End If
                End If
            End If

        Catch ex As Exception
            Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)
            ' A failure outside the export blocks is reported through HandleError and does not
            ' exit the application.
            WelvoVia.ErrorController.HandleError(ex)
        End Try


    End Sub
#End Region


    Private Sub Dashboard_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged

    End Sub

    ''' <summary>
    ''' Set in the constructor before Activate, which passes it to VerifyActivation.
    ''' </summary>
    Private Property ActivationContactInfoObject As Object

    ''' <summary>
    ''' Set in the constructor before Activate, which passes it to VerifyActivation.
    ''' </summary>
    Private Property ParentVersion As Integer


    Private Sub picLogo_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picLogo.DoubleClick
        System.Diagnostics.Process.Start("http://www.vendor.example")
    End Sub


    Private Sub btnListNew_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnListNew.MouseDown

        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            'Context menu for folders
        End If

    End Sub

    Public Sub MakeDashboardGridVisible()
        Me.DashboardGrid.Visible = True
    End Sub

    ''' <summary>
    ''' Returns True when the grid's CellPanel lookup gives a non-Nothing panel for the given type
    ''' name.
    ''' </summary>
    Public Function PanelExists(ByVal PanelType As String) As Boolean
        Dim T As BaseDisplayStyle = Me.DashboardGrid.CellPanel(PanelType)

        If T Is Nothing Then Return False

        Return True

    End Function

    Private Sub lblStatus_ItemClicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblStatus.Click
        ' Clicking the status label shows its full text in a message box, in case the strip cuts
        ' it short.
        MsgBox(Me.lblStatus.Text, MsgBoxStyle.Information)
    End Sub

    Private Sub btnSendErrorReport_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendErrorReport.ButtonClick
        ' lblStatus.Tag is set through StatusTag and is cast to Exception here, so any other type
        ' stored there makes this cast throw.
        Dim ec As New ErrorInformationCollector(CType(lblStatus.Tag, Exception))
        ec.ShowDialog()
    End Sub


    ''' <summary>
    ''' Builds the folder menu on each click. "Create New Folder" and a separator always appear. The
    ''' root and its subfolders, each subfolder prefixed with "--", appear only when at least one
    ''' subfolder exists, and each entry's Tag holds its full path.
    ''' </summary>
    Private Sub btnListGroups_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnListGroups.Click
        Dim cm As New ContextMenuStrip
        Dim NewGroupStrip As ToolStripItem = cm.Items.Add("Create New Folder", Nothing, AddressOf Me.cmNewGroup_Click)
        cm.Items.Add("-")

        Dim Directories As String() = Directory.GetDirectories(Globals.SavesFolder)


        If Directories.Length > 0 Then
            Dim RootGroup As ToolStripItem = cm.Items.Add(Path.GetFileName(Globals.SavesFolder), Nothing, AddressOf Me.cmChangeSavesTabs_Click)
            RootGroup.Tag = Globals.SavesFolder

            For Each dir As String In Directories
                Dim tsmi As ToolStripMenuItem = cm.Items.Add("--" & Path.GetFileName(dir), Nothing, AddressOf Me.cmChangeSavesTabs_Click)
                tsmi.Tag = dir
            Next
        End If
        cm.Show(CType(sender, Control), New Point(0, 0))


    End Sub

    ''' <summary>
    ''' The choice is stored in CurrentSavesFolder so that later refreshes through LoadSaveList()
    ''' and the Save dialog stay in this folder.
    ''' </summary>
    Private Sub cmChangeSavesTabs_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tsmi As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Me.CurrentSavesFolder = tsmi.Tag
        LoadSaveList(CStr(tsmi.Tag))
    End Sub


    ''' <summary>
    ''' The name is checked against the existing subfolder names, and the folder is always created
    ''' directly under the root. The save list is not reloaded; the new folder appears the next time
    ''' the Folders menu is opened.
    ''' </summary>
    Private Sub cmNewGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim GroupName As String = InputBox("Enter the name of the group you would like to create", "Name")
        If Not String.IsNullOrEmpty(GroupName) Then
            For Each d As String In Directory.GetDirectories(Globals.SavesFolder)
                If Path.GetFileName(d) = GroupName Then
                    MsgBox("That group already exists", MsgBoxStyle.Information, "Already Exists")
                    Exit Sub
                End If
            Next

            Try
                Directory.CreateDirectory(Globals.SavesFolder & "\" & GroupName)
            Catch ex As Exception
                MsgBox("The group could not be created", MsgBoxStyle.Information, "Could not create group")
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Builds an HTML print provider over the grid and fills its database, user and company fields
    ''' from CustomGlobalSettings. It then shows the report options dialog with the print options'
    ''' report title. Nothing further happens on OK in this handler.
    ''' </summary>
    Private Sub btnI1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnI1.Click
        'DatabaseName
        'Organization
        'UserName

        Dim p As New HTMLPrintProvider(Me.DashboardGrid)


        Dim reportServices As New ReportServicesOptions()
        reportServices.PrintProvider = p
        reportServices.ReportTitle = Me.PrintOptions.ReportTitle


        ' The Dictionary indexer throws KeyNotFoundException when a key is absent, so all three
        ' keys must be set before this button is used.
        Dim databaseName As String = CStr(Me.CustomGlobalSettings("DatabaseName"))
        Dim username As String = CStr(Me.CustomGlobalSettings("UserName"))
        Dim organization As String = CStr(Me.CustomGlobalSettings("Company"))
        p.DatabaseName = databaseName
        p.UserName = username
        p.Company = organization
        If (reportServices.ShowDialog() = DialogResult.OK) Then

        End If



    End Sub

End Class
