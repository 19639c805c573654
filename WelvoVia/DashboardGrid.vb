''' <summary>One row of the dashboard: panels side by side, equal widths.</summary>
Public Class DashboardStrip
    Inherits TableLayoutPanel

    ''' <summary>
    ''' The grid that owns this strip; every panel placed here through Panel or Insert is passed to
    ''' _Grid.Host, which ties the panel's RefreshComplete event back to that grid.
    ''' </summary>
    Private ReadOnly _Grid As DashboardGrid
    ''' <summary>
    ''' Panels in column order. This list decides what the strip shows, and Layout_Panels makes the
    ''' child controls match it.
    ''' </summary>
    Private ReadOnly _Panels As New List(Of BasePanel)

    Public Sub New(ByVal Grid As DashboardGrid)
        _Grid = Grid
        Me.Dock = DockStyle.Fill
        Me.Margin = New Padding(0)
        ' A single row at full height; the columns are rebuilt from _Panels by Layout_Panels.
        Me.RowCount = 1
        Me.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
    End Sub

    Public ReadOnly Property NumPanels() As Integer
        Get
            Return _Panels.Count
        End Get
    End Property

    ''' <summary>The panel in column Index; setting it replaces that cell (or adds the next one).</summary>
    Public Property Panel(ByVal Index As Integer) As BasePanel
        Get
            ' Out-of-range reads return Nothing instead of throwing.
            If Index < 0 OrElse Index >= _Panels.Count Then Return Nothing
            Return _Panels(Index)
        End Get
        Set(ByVal value As BasePanel)
            ' Any Index at or beyond Count appends. On a two-panel strip, setting Panel(5) puts
            ' the panel in column 2, not 5. The panel being replaced only leaves Controls through
            ' Layout_Panels; it is not disposed here.
            If Index < _Panels.Count Then
                _Panels(Index) = value
            Else
                _Panels.Add(value)
            End If
            ' Host runs on every set, including setting the same panel again; Host removes its
            ' handler before adding it, so repeats do no harm.
            _Grid.Host(value)
            Layout_Panels()
        End Set
    End Property

    Public ReadOnly Property Panels() As List(Of BasePanel)
        Get
            ' Returns the list itself, so changes made through it skip Host and Layout_Panels.
            Return _Panels
        End Get
    End Property

    Friend Sub Insert(ByVal Index As Integer, ByVal Panel As BasePanel)
        ' Index may range from 0 to Count; List.Insert throws outside that range.
        _Panels.Insert(Index, Panel)
        _Grid.Host(Panel)
        Layout_Panels()
    End Sub
    Friend Sub Remove(ByVal Panel As BasePanel)
        ' Removing a panel that is not on this strip changes nothing but still lays out again.
        _Panels.Remove(Panel)
        Layout_Panels()
    End Sub

    Friend Sub Layout_Panels()
        Me.SuspendLayout()
        ' Loops over a copy because removing from Controls while enumerating it would change the
        ' collection. TryCast gives Nothing for children that are not BasePanel, and those are
        ' removed.
        For Each c As Control In New List(Of Control)(Me.Controls.Cast(Of Control))
            If Not _Panels.Contains(TryCast(c, BasePanel)) Then Me.Controls.Remove(c)
        Next
        Me.ColumnStyles.Clear()
        ' At least one column, so an empty strip still has a valid layout.
        Me.ColumnCount = Math.Max(1, _Panels.Count)
        For i As Integer = 0 To _Panels.Count - 1
            ' Equal shares: three panels get 33.33% each.
            Me.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / _Panels.Count))
            _Panels(i).Dock = DockStyle.Fill
            _Panels(i).Margin = New Padding(2)
            ' Panels already on this strip are only moved to column i. New ones are added at
            ' column i, row 0.
            If _Panels(i).Parent IsNot Me Then Me.Controls.Add(_Panels(i), i, 0) Else Me.SetCellPosition(_Panels(i), New TableLayoutPanelCellPosition(i, 0))
        Next
        Me.ResumeLayout()
    End Sub
End Class

''' <summary>The dashboard's panel grid: rows (strips) of panels, their colours and their XML (the Structure element).</summary>
Public Class DashboardGrid

    ''' <summary>
    ''' Rows from top to bottom. LayoutStrips mirrors this list into tlpStrips.
    ''' </summary>
    Private ReadOnly _Strips As New List(Of DashboardStrip)
    Private _Color1 As Color = SystemColors.Control
    Private _Color2 As Color = SystemColors.ControlLightLight
    Private _Color3 As Color = SystemColors.Control
    Private _TextColor As Color = SystemColors.ControlText
    ''' <summary>
    ''' Set when RefreshAllPanels is called before the window handle exists; OnHandleCreated then
    ''' posts the refresh.
    ''' </summary>
    Private _RefreshPending As Boolean
    ''' <summary>
    ''' True only while RefreshAllPanels loops, so panel RefreshComplete events raised during that
    ''' loop do not each raise PanelsRefreshComplete.
    ''' </summary>
    Private _RefreshingAll As Boolean
    ''' <summary>
    ''' Start of the auto-refresh interval. It is set at construction and reset each time
    ''' RefreshAllPanels actually runs.
    ''' </summary>
    Private _LastRefresh As DateTime = DateTime.Now

    Public Event PanelsRefreshComplete(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Colours"
    Public Property Color1() As Color
        Get
            Return _Color1
        End Get
        Set(ByVal value As Color)
            _Color1 = value
            ' Invalidates every panel, children included, so all of them repaint after the change.
            RepaintPanels()
        End Set
    End Property
    Public Property Color2() As Color
        Get
            Return _Color2
        End Get
        Set(ByVal value As Color)
            _Color2 = value
            RepaintPanels()
        End Set
    End Property
    Public Property Color3() As Color
        Get
            Return _Color3
        End Get
        Set(ByVal value As Color)
            _Color3 = value
            RepaintPanels()
        End Set
    End Property
    Public Property TextColor() As Color
        Get
            Return _TextColor
        End Get
        Set(ByVal value As Color)
            _TextColor = value
            RepaintPanels()
        End Set
    End Property
    Private Sub RepaintPanels()
        For Each p As BasePanel In GetAllPanels()
            p.Invalidate(True)
        Next
    End Sub
#End Region

    ''' <summary>The Dashboard control this grid belongs to.</summary>
    Public ReadOnly Property ParentDashboard() As Dashboard
        Get
            Dim c As Control = Me.Parent
            ' Walks up the parent chain. The result is Nothing when no Dashboard encloses the
            ' grid, for example before it is parented.
            While c IsNot Nothing AndAlso Not TypeOf c Is Dashboard
                c = c.Parent
            End While
            Return CType(c, Dashboard)
        End Get
    End Property

#Region "Strips and panels"
    Public ReadOnly Property NumStrips() As Integer
        Get
            Return _Strips.Count
        End Get
    End Property

    Public Function GetStrip(ByVal Index As Integer) As DashboardStrip
        ' Throws on an out-of-range index, unlike DashboardStrip.Panel.
        Return _Strips(Index)
    End Function

    ''' <summary>Adds an empty row at the bottom; its first cell is set through GetStrip(i).Panel(0).</summary>
    Public Function AddStrip() As DashboardStrip
        ' The new strip has no panels, so it shows a single empty column until a panel is set.
        Return InsertStrip(_Strips.Count)
    End Function

    Private Function InsertStrip(ByVal Index As Integer) As DashboardStrip
        Dim s As New DashboardStrip(Me)
        _Strips.Insert(Index, s)
        LayoutStrips()
        Return s
    End Function

    Private Sub LayoutStrips()
        tlpStrips.SuspendLayout()
        ' Clears and re-adds every strip in order, because inserting a strip in the middle shifts
        ' the row index of every strip below it.
        tlpStrips.Controls.Clear()
        tlpStrips.RowStyles.Clear()
        tlpStrips.RowCount = Math.Max(1, _Strips.Count)
        For i As Integer = 0 To _Strips.Count - 1
            ' Equal heights: two strips get 50% each.
            tlpStrips.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / _Strips.Count))
            tlpStrips.Controls.Add(_Strips(i), 0, i)
        Next
        tlpStrips.ResumeLayout()
    End Sub

    Public Function GetAllPanels() As List(Of BasePanel)
        Dim Result As New List(Of BasePanel)
        For Each s As DashboardStrip In _Strips
            ' Strip by strip from the top, left to right within each strip.
            Result.AddRange(s.Panels)
        Next
        Return Result
    End Function

    ''' <summary>The display style of the first panel whose title, style name or component name is Name; Nothing if none.</summary>
    Public Function CellPanel(ByVal Name As String) As BaseDisplayStyle
        For Each p As BasePanel In GetAllPanels()
            ' Panels without a display style are skipped, even when their title matches.
            If p.DisplayStyle Is Nothing Then Continue For
            ' Title is tested first, then style name, then component name; the first panel in
            ' GetAllPanels order that matches wins.
            If p.Title = Name OrElse p.DisplayStyle.StyleName = Name OrElse (p.Component IsNot Nothing AndAlso p.Component.Name = Name) Then Return p.DisplayStyle
        Next
        Return Nothing
    End Function

    Private Function StripOf(ByVal Panel As BasePanel) As DashboardStrip
        For Each s As DashboardStrip In _Strips
            ' Nothing when the panel is on no strip. Callers then do nothing, or append at the
            ' bottom in AddStripBelow.
            If s.Panels.Contains(Panel) Then Return s
        Next
        Return Nothing
    End Function

    Public Sub AddPanelBeside(ByVal Panel As BasePanel)
        Dim s As DashboardStrip = StripOf(Panel)
        ' The blank panel goes directly to the right: a panel in column 1 gets its neighbour
        ' inserted at 2.
        If s IsNot Nothing Then s.Insert(s.Panels.IndexOf(Panel) + 1, New BlankPanel())
    End Sub

    Public Sub AddStripBelow(ByVal Panel As BasePanel)
        Dim s As DashboardStrip = StripOf(Panel)
        ' When Panel is on no strip, the new row goes at the bottom.
        Dim NewStrip As DashboardStrip = InsertStrip(If(s Is Nothing, _Strips.Count, _Strips.IndexOf(s) + 1))
        ' Panel(0) on an empty strip appends, so the new row gets one blank panel.
        NewStrip.Panel(0) = New BlankPanel()
    End Sub

    ''' <summary>Removes a panel; an emptied row goes too, and the last panel of the dashboard becomes blank.</summary>
    Public Sub RemovePanel(ByVal Panel As BasePanel)
        Dim s As DashboardStrip = StripOf(Panel)
        If s Is Nothing Then Return
        ' The style is cleared before the panel leaves its strip, as Reset does before disposing.
        ' The panel itself is not disposed here.
        Panel.DisplayStyle = Nothing
        s.Remove(Panel)
        ' An emptied strip is dropped and the rows laid out again, so no zero-panel row stays on
        ' screen.
        If s.NumPanels = 0 Then
            _Strips.Remove(s)
            LayoutStrips()
        End If
        ' The grid always keeps at least one panel after a removal.
        If _Strips.Count = 0 Then AddStrip().Panel(0) = New BlankPanel()
    End Sub

    ''' <summary>Puts NewPanel in OldPanel's cell (same ID and title unless NewPanel has its own).</summary>
    Public Sub ReplacePanel(ByVal OldPanel As BasePanel, ByVal NewPanel As BasePanel)
        Dim s As DashboardStrip = StripOf(OldPanel)
        If s Is Nothing Then Return
        ' Goes through the Panel setter, which hosts NewPanel and re-lays out the strip in
        ' OldPanel's column.
        s.Panel(s.Panels.IndexOf(OldPanel)) = NewPanel
    End Sub

    ''' <summary>Removes every panel; NewDashboard leaves one blank panel to start from.</summary>
    Public Sub Reset(Optional ByVal NewDashboard As Boolean = False)
        ' GetAllPanels builds a new list, so disposing panels does not disturb this loop.
        For Each p As BasePanel In GetAllPanels()
            p.DisplayStyle = Nothing
            p.Dispose()
        Next
        _Strips.Clear()
        LayoutStrips()
        ' With NewDashboard False the grid is left with no strips at all.
        If NewDashboard Then AddStrip().Panel(0) = New BlankPanel()
    End Sub
#End Region

#Region "Refresh"
    ''' <summary>Refreshes every panel, then raises PanelsRefreshComplete once; waits for the window when it has none yet.</summary>
    Public Sub RefreshAllPanels()
        ' Without a handle the refresh is only flagged; OnHandleCreated posts it later.
        If Not Me.IsHandleCreated Then
            _RefreshPending = True
            Return
        End If
        _RefreshPending = False
        ' The timestamp is set before the panels start, so the auto-refresh interval counts from
        ' the start of this refresh.
        _LastRefresh = DateTime.Now
        _RefreshingAll = True
        ' Finally resets the flag even if a panel's BeginRefreshData throws. That exception then
        ' propagates, and PanelsRefreshComplete is not raised.
        Try
            For Each p As BasePanel In GetAllPanels()
                p.BeginRefreshData(False)
            Next
        Finally
            _RefreshingAll = False
        End Try
        ' Raised once, after BeginRefreshData has been called on every panel.
        RaiseEvent PanelsRefreshComplete(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Puts a panel on this grid; a refresh of that panel alone also raises PanelsRefreshComplete.</summary>
    Friend Sub Host(ByVal Panel As BasePanel)
        Panel.HostDashboard = Me
        ' Removing first keeps exactly one handler per panel, however often the panel is hosted.
        RemoveHandler Panel.RefreshComplete, AddressOf Panel_RefreshComplete
        AddHandler Panel.RefreshComplete, AddressOf Panel_RefreshComplete
    End Sub

    Private Sub Panel_RefreshComplete(ByVal sender As Object, ByVal e As EventArgs)
        ' Outside a full refresh, each single panel's refresh raises the grid event.
        If Not _RefreshingAll Then RaiseEvent PanelsRefreshComplete(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Auto refresh: every panel again once the dashboard's RefreshInterval (minutes, 0 = never) has passed.</summary>
    Private Sub tmrAutoRefresh_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAutoRefresh.Tick
        Dim Dash As Dashboard = ParentDashboard
        ' No enclosing Dashboard, or an interval of 0 or less, disables auto refresh.
        If Dash Is Nothing OrElse Dash.RefreshInterval <= 0 Then Return
        ' With an interval of 5, ticks earlier than 5 minutes after _LastRefresh do nothing; the
        ' first tick at or after that point refreshes.
        If DateTime.Now - _LastRefresh >= TimeSpan.FromMinutes(Dash.RefreshInterval) Then RefreshAllPanels()
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' The timer runs only while the handle exists; OnHandleDestroyed stops it.
        tmrAutoRefresh.Start()
        ' BeginInvoke posts the deferred refresh to the message loop, so it runs after handle
        ' creation has finished rather than inside this override.
        If _RefreshPending Then Me.BeginInvoke(New MethodInvoker(AddressOf RefreshAllPanels))
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        tmrAutoRefresh.Stop()
        MyBase.OnHandleDestroyed(e)
    End Sub
#End Region

#Region "Serialize"
    ''' <summary>
    ''' &lt;Structure&gt;&lt;Strip&gt;&lt;Panel Type ID Title&gt;&lt;Component Type&gt;...&lt;/Component&gt;&lt;DisplayStyle Type&gt;...
    ''' </summary>
    Public Sub Serialize(ByVal xw As XmlWriter)
        xw.WriteStartElement("Structure")
        For Each s As DashboardStrip In _Strips
            xw.WriteStartElement("Strip")
            For Each p As BasePanel In s.Panels
                xw.WriteStartElement("Panel")
                ' A panel type without a plug-in name is written as a blank panel.
                Dim PanelName As String = Globals.Plugins.GetPanelName(p.GetType)
                xw.WriteAttributeString("Type", If(PanelName = "", BlankPanel.PanelName, PanelName))
                xw.WriteAttributeString("ID", p.ID)
                xw.WriteAttributeString("Title", p.Title)
                If p.Component IsNot Nothing Then
                    xw.WriteStartElement("Component")
                    xw.WriteAttributeString("Type", p.Component.GetType.FullName)
                    p.Component.Serialize(xw)
                    xw.WriteEndElement()
                End If
                ' A style is written only alongside a component, matching CreatePanel, which reads
                ' a style only when a component was loaded.
                If p.DisplayStyle IsNot Nothing AndAlso p.Component IsNot Nothing Then p.DisplayStyle.Serialize(xw)
                xw.WriteEndElement()
            Next
            xw.WriteEndElement()
        Next
        xw.WriteEndElement()
    End Sub

    ''' <summary>Reads the Structure element the reader is on and builds the panels; the reader ends on its end tag.</summary>
    Public Sub Deserialize(ByVal reader As XmlReader)
        Dim Structure_ As XElement
        ' A subtree reader keeps XElement.Load from reading past the Structure element.
        Using sub_ As XmlReader = reader.ReadSubtree()
            Structure_ = XElement.Load(sub_)
        End Using
        For Each StripEl As XElement In Structure_.Elements("Strip")
            ' Strips are appended after any already on the grid; nothing is cleared first.
            Dim s As DashboardStrip = AddStrip()
            For Each PanelEl As XElement In StripEl.Elements("Panel")
                Try
                    ' Panel(NumPanels) appends. A panel that fails is logged and skipped, so later
                    ' panels move one column left.
                    s.Panel(s.NumPanels) = CreatePanel(PanelEl)
                Catch ex As Exception
                    Logging.WriteToLog("Could not load a panel", Logging.DiagnosticLevel.ErrorLog, ex)
                End Try
            Next
            ' A strip whose panels all failed still gets one blank panel.
            If s.NumPanels = 0 Then s.Panel(0) = New BlankPanel()
        Next
        If _Strips.Count = 0 Then AddStrip().Panel(0) = New BlankPanel()
    End Sub

    ''' <summary>A new panel of the type with the ID: through the constructor taking the ID, else the parameterless one.</summary>
    Friend Shared Function NewPanel(ByVal PanelType As Type, ByVal ID As String) As BasePanel
        Dim Panel As BasePanel
        Try
            ' Any exception from GetNewInstance falls back to the parameterless constructor, with
            ' the ID assigned afterwards.
            Panel = Globals.Plugins.GetNewInstance(PanelType, ID)
        Catch ex As Exception
            ' If this fails too, the exception reaches Deserialize, which logs it and skips the
            ' panel.
            Panel = CType(Activator.CreateInstance(PanelType), BasePanel)
            Panel.ID = ID
        End Try
        Return Panel
    End Function

    Private Function CreatePanel(ByVal PanelEl As XElement) As BasePanel
        ' CStr of a missing attribute is Nothing, so a panel with no ID gets a new GUID.
        Dim ID As String = If(CStr(PanelEl.Attribute("ID")), Guid.NewGuid.ToString)
        ' A missing Type attribute is looked up as "".
        Dim PanelType As Type = Globals.Plugins.GetPanelType(If(CStr(PanelEl.Attribute("Type")), ""))
        Dim Panel As BasePanel = Nothing
        If PanelType IsNot Nothing Then
            Panel = NewPanel(PanelType, ID)
        End If
        ' Panel is Nothing when the type is unknown or NewPanel returned Nothing.
        If Panel Is Nothing Then
            ' An unknown panel type (plug-in missing or not allowed) keeps its place as a blank panel.
            Panel = New BlankPanel()
            ' Panels saved as blank are not logged; only names that have no type are.
            If PanelType Is Nothing AndAlso CStr(PanelEl.Attribute("Type")) <> BlankPanel.PanelName Then
                Logging.WriteToLog("Unknown panel type " & CStr(PanelEl.Attribute("Type")), Logging.DiagnosticLevel.WarningLog)
            End If
        End If
        ' Set again on every path, so the stored ID also reaches blank panels.
        Panel.ID = ID
        If PanelEl.Attribute("Title") IsNot Nothing Then Panel.Title = CStr(PanelEl.Attribute("Title"))
        ' Unknown types stop here and their Component and DisplayStyle elements are ignored. A
        ' known BlankPanel type goes on.
        If Panel.GetType Is GetType(BlankPanel) AndAlso PanelType Is Nothing Then Return Panel

        Dim ComponentEl As XElement = PanelEl.Element("Component")
        If ComponentEl IsNot Nothing Then
            ' An unresolved component type leaves Panel.Component Nothing, so the display style is
            ' skipped too.
            Dim ComponentType As Type = FindType(CStr(ComponentEl.Attribute("Type")))
            If ComponentType IsNot Nothing Then
                Dim Component As IDataComponent = CType(Activator.CreateInstance(ComponentType), IDataComponent)
                ' The component reads from a fresh reader over its own element, starting before
                ' the Component tag.
                Using r As XmlReader = XmlReader.Create(New StringReader(ComponentEl.ToString))
                    Component.Deserialize(r)
                End Using
                Panel.Component = Component
            End If
        End If
        Dim StyleEl As XElement = PanelEl.Element("DisplayStyle")
        If StyleEl IsNot Nothing AndAlso Panel.Component IsNot Nothing Then
            Dim StyleType As Type = FindType(CStr(StyleEl.Attribute("Type")))
            If StyleType IsNot Nothing Then
                Dim Style As BaseDisplayStyle = CType(Activator.CreateInstance(StyleType), BaseDisplayStyle)
                Panel.DisplayStyle = Style
                Using r As XmlReader = XmlReader.Create(New StringReader(StyleEl.ToString))
                    Style.Deserialize(r)
                End Using
            End If
        End If
        Return Panel
    End Function

    ''' <summary>A type by full name from any loaded assembly (the core and the loaded plug-ins).</summary>
    Friend Shared Function FindType(ByVal FullName As String) As Type
        If String.IsNullOrEmpty(FullName) Then Return Nothing
        For Each a As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            Dim t As Type = Nothing
            Try
                ' With throwOnError False, a missing type gives Nothing. The Catch also ignores
                ' other errors, so the search moves on to the next assembly.
                t = a.GetType(FullName, False)
            Catch
            End Try
            If t IsNot Nothing Then Return t
        Next
        Return Nothing
    End Function
#End Region

End Class
