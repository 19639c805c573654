''' <summary>
''' A cell of the dashboard: a header (title, buttons, right-hand text), the display style showing the
''' component's records, and a status line with a progress bar.
''' </summary>
Public Class BasePanel

    ''' <summary>
    ''' Header buttons by key, including the designer's Setup and Refresh buttons, so that adding a
    ''' button under an existing key replaces that button.
    ''' </summary>
    Private HeaderButtons As New Dictionary(Of String, Button)

    Private _ID As String
    Private _Component As IDataComponent
    Private _DisplayStyle As BaseDisplayStyle
    Private _HostDashboard As DashboardGrid

    Public Event BeginningRefresh(ByVal sender As Object, ByVal e As EventArgs)
    Public Event RefreshComplete(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        ' Each panel created without an ID gets a fresh GUID string.
        Me.New(Guid.NewGuid.ToString)
    End Sub

    Public Sub New(ByVal ID As String)
        InitializeComponent()
        _ID = ID
        ' Fixed keys let ComponentPreferencesButtonVisible find the Setup button and let
        ' RemoveAllHeaderButtons keep both designer buttons.
        HeaderButtons("ComponentPreferences") = btnSetup
        HeaderButtons("Refresh") = btnRefresh
    End Sub

#Region "Properties"
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            _ID = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return lblName.Text
        End Get
        Set(ByVal value As String)
            lblName.Text = value
        End Set
    End Property

    Public Property RightHeaderText() As String
        Get
            Return lblRightHeader.Text
        End Get
        Set(ByVal value As String)
            lblRightHeader.Text = value
        End Set
    End Property

    Public Property StatusText() As String
        Get
            Return lblStatus.Text
        End Get
        Set(ByVal value As String)
            lblStatus.Text = value
            ' The status strip stays visible while the progress bar shows, even with empty text;
            ' ShowProgressBar applies the same rule from the other side.
            pnlStatus.Visible = (value <> "" OrElse pbProgress.Visible)
            ' An immediate repaint makes the text appear during long work on the UI thread; before
            ' the handle exists there is nothing to repaint.
            If Me.IsHandleCreated Then lblStatus.Refresh()
        End Set
    End Property

    Public Property HostDashboard() As DashboardGrid
        Get
            Return _HostDashboard
        End Get
        Set(ByVal value As DashboardGrid)
            _HostDashboard = value
            ' The header's gradient and text colours come from the host dashboard, so it is
            ' repainted whenever the host changes.
            pnlHeader.Invalidate()
        End Set
    End Property

    ''' <summary>The data source; the display style shows the same component.</summary>
    Public Property Component() As IDataComponent
        Get
            Return _Component
        End Get
        Set(ByVal value As IDataComponent)
            _Component = value
            ' Links the component back to this panel.
            If value IsNot Nothing Then value.ParentPanel = Me
            ' Keeps the shown style on the same component; the DisplayStyle setter does the same
            ' the other way, so either may be set first.
            If _DisplayStyle IsNot Nothing Then _DisplayStyle.Component = value
        End Set
    End Property

    ''' <summary>Replaces the shown style: the old one is closed and removed, the new one docked in.</summary>
    Public Property DisplayStyle() As BaseDisplayStyle
        Get
            Return _DisplayStyle
        End Get
        Set(ByVal value As BaseDisplayStyle)
            ' Re-assigning the current style returns early, so the style is not closed and removed
            ' from its own panel.
            If _DisplayStyle Is value Then Return
            If _DisplayStyle IsNot Nothing Then
                ' Close runs while the style is still attached, so it can still reach ParentPanel.
                _DisplayStyle.Close()
                _DisplayStyle.SetParentPanel(Nothing)
                pnlContent.Controls.Remove(_DisplayStyle)
            End If
            _DisplayStyle = value
            If value IsNot Nothing Then
                value.SetParentPanel(Me)
                If _Component IsNot Nothing Then value.Component = _Component
                value.Dock = DockStyle.Fill
                pnlContent.Controls.Add(value)
            End If
        End Set
    End Property

    Public WriteOnly Property ComponentPreferencesButtonVisible() As Boolean
        Set(ByVal value As Boolean)
            If HeaderButtons.ContainsKey("ComponentPreferences") Then HeaderButtons("ComponentPreferences").Visible = value
        End Set
    End Property
#End Region

#Region "Header buttons"
    ''' <summary>Adds (or replaces) a small image button in the header; HelperText becomes part of its tool tip.</summary>
    Public Sub AddButtonToHeader(ByVal Key As String, ByVal ToolTip As String, ByVal Image As Image, ByVal Handler As EventHandler, Optional ByVal HelperImage As Image = Nothing, Optional ByVal HelperText As String = "")
        RemoveHeaderButton(Key)
        Dim b As New Button
        b.Name = Key
        b.Size = New Size(20, 20)
        b.Margin = New Padding(1)
        b.FlatStyle = FlatStyle.Flat
        b.Image = Image
        ' Tag holds the handler so that RemoveHeaderButton can detach it later.
        b.Tag = Handler
        b.BackColor = Color.Transparent
        b.FlatAppearance.BorderSize = 0
        ' Without an image the button shows the tool tip's first character, or nothing for an
        ' empty tool tip.
        If Image Is Nothing Then b.Text = ToolTip.Substring(0, Math.Min(1, ToolTip.Length))
        AddHandler b.Click, Handler
        ToolTip1.SetToolTip(b, If(String.IsNullOrEmpty(HelperText), ToolTip, ToolTip & vbCrLf & HelperText))
        HeaderButtons(Key) = b
        flpButtons.Controls.Add(b)
        ' Index 0 puts the newest button first in the flow panel.
        flpButtons.Controls.SetChildIndex(b, 0)
        ' Each button takes 22 pixels, its 20 pixels plus a 1-pixel margin on each side; Setup,
        ' Refresh and one added button give a width of 66.
        flpButtons.Width = HeaderButtons.Count * 22
    End Sub

    Public Sub RemoveHeaderButton(ByVal Key As String, Optional ByVal Handler As EventHandler = Nothing)
        If Not HeaderButtons.ContainsKey(Key) Then Return
        Dim b As Button = HeaderButtons(Key)
        RemoveHandler b.Click, CType(b.Tag, EventHandler)
        flpButtons.Controls.Remove(b)
        HeaderButtons.Remove(Key)
        b.Dispose()
        flpButtons.Width = HeaderButtons.Count * 22
    End Sub

    ''' <summary>Removes the buttons display styles added; the panel's own Setup and Refresh stay.</summary>
    Public Sub RemoveAllHeaderButtons()
        ' The keys are copied first because RemoveHeaderButton changes the dictionary during the
        ' loop.
        For Each Key As String In New List(Of String)(HeaderButtons.Keys)
            If Key <> "ComponentPreferences" AndAlso Key <> "Refresh" Then RemoveHeaderButton(Key)
        Next
    End Sub

    Private Sub pnlHeader_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlHeader.Paint
        Dim c1 As Color = SystemColors.Control, c2 As Color = SystemColors.ControlLightLight, tc As Color = SystemColors.ControlText
        If _HostDashboard IsNot Nothing Then
            c1 = _HostDashboard.Color1
            c2 = _HostDashboard.Color2
            tc = _HostDashboard.TextColor
        End If
        If pnlHeader.Width > 0 AndAlso pnlHeader.Height > 0 Then
            ' LinearGradientBrush throws on an empty rectangle, hence the size check. The gradient
            ' runs from Color2 at the top to Color1 at the bottom, with alpha forced to 255 so
            ' partly transparent dashboard colours still paint opaque.
            Using b As New Drawing2D.LinearGradientBrush(pnlHeader.ClientRectangle, Color.FromArgb(255, c2), Color.FromArgb(255, c1), Drawing2D.LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(b, pnlHeader.ClientRectangle)
            End Using
        End If
        lblName.ForeColor = tc
        lblRightHeader.ForeColor = tc
    End Sub
#End Region

#Region "Progress"
    Public Sub ShowProgressBar(ByVal Show As Boolean)
        pbProgress.Visible = Show
        pnlStatus.Visible = Show OrElse lblStatus.Text <> ""
    End Sub
    Public Sub SetProgressBarMax(ByVal Max As Integer)
        ' A negative maximum is clamped to 0.
        pbProgress.Maximum = Math.Max(Max, 0)
    End Sub
    Public Sub SetProgressBarValue(ByVal Value As Integer)
        ' ProgressBar.Value throws outside Minimum..Maximum, so the value is clamped; with 0..100,
        ' a value of 150 becomes 100 and -5 becomes 0.
        pbProgress.Value = Math.Max(pbProgress.Minimum, Math.Min(Value, pbProgress.Maximum))
    End Sub
#End Region

#Region "Refresh"
    ''' <summary>Reads the component's records and hands them to the display style.</summary>
    Public Sub BeginRefreshData(Optional ByVal UseCurrentData As Boolean = False)
        RaiseEvent BeginningRefresh(Me, EventArgs.Empty)
        RightHeaderText = "    " ' four spaces: the display styles' mark for "no header text of its own"
        Try
            ' Without a component or a style nothing is drawn, but both events are still raised.
            If _Component IsNot Nothing AndAlso _DisplayStyle IsNot Nothing Then
                _DisplayStyle.RefreshDisplay(_Component.Components)
            End If
        Catch ex As Exception
            ' A failed refresh is logged and shown in the status line instead of escaping to the
            ' caller.
            Logging.WriteToLog("Error refreshing panel " & Title, Logging.DiagnosticLevel.ErrorLog, ex)
            StatusText = "Error refreshing: " & ex.Message
        End Try
        ' Raised on success and on failure alike, so handlers of BeginningRefresh always see a
        ' matching RefreshComplete.
        RaiseEvent RefreshComplete(Me, EventArgs.Empty)
    End Sub

    Private Sub Refresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRefresh.Click, btnRefresh.Click
        BeginRefreshData(False)
    End Sub
#End Region

#Region "Header menu"
    Private Sub Rename_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRename.Click, lblName.DoubleClick
        Using dlg As New ChangePanelName
            dlg.PanelTitle = Me.Title
            ' An empty name is ignored and the old title kept.
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso dlg.PanelTitle <> "" Then Me.Title = dlg.PanelTitle
        End Using
    End Sub

    Private Sub Setup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSetup.Click, btnSetup.Click
        ShowSetup()
    End Sub

    ''' <summary>Opens the panel setup: panel type (for a blank panel), data component, display style and their settings.</summary>
    Public Sub ShowSetup()
        Using dlg As New PanelSetup(Me)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Dim Target As BasePanel = dlg.ResultPanel
                ' The setup dialog may hand back a different panel; only with a host dashboard is
                ' it swapped in place of this one.
                If Target IsNot Me AndAlso _HostDashboard IsNot Nothing Then _HostDashboard.ReplacePanel(Me, Target)
                ' The resulting panel is refreshed whether or not it replaced this one.
                Target.BeginRefreshData(False)
            End If
        End Using
    End Sub

    Private Sub AddPanel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddPanel.Click
        If _HostDashboard IsNot Nothing Then _HostDashboard.AddPanelBeside(Me)
    End Sub
    Private Sub AddStrip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddStrip.Click
        If _HostDashboard IsNot Nothing Then _HostDashboard.AddStripBelow(Me)
    End Sub
    Private Sub RemovePanel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRemovePanel.Click
        If _HostDashboard IsNot Nothing Then _HostDashboard.RemovePanel(Me)
    End Sub
#End Region

End Class
