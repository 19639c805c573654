''' <summary>
''' Set-up of one panel: the panel type (for a blank panel), the data component, the display style and
''' the settings pages of both. Choices apply to the panel at once; Cancel puts the previous ones back.
''' </summary>
Public Class PanelSetup
    Private ReadOnly _OriginalPanel As BasePanel
    Private _Panel As BasePanel
    Private ReadOnly _OldComponent As IDataComponent
    Private ReadOnly _OldStyle As BaseDisplayStyle
    Private ReadOnly _OldTitle As String
    Private _Loading As Boolean

    Private Class Item
        Public Text As String
        Public Value As Object
        Public Sub New(ByVal Text As String, ByVal Value As Object)
            Me.Text = Text
            Me.Value = Value
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Sub New(ByVal Panel As BasePanel)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _OriginalPanel = Panel
        _Panel = Panel
        _OldComponent = Panel.Component
        _OldStyle = Panel.DisplayStyle
        _OldTitle = Panel.Title

        _Loading = True
        For Each Name As String In Globals.Plugins.GetPanelTypeNames()
            Dim t As Type = Globals.Plugins.GetPanelType(Name)
            If t IsNot Nothing AndAlso Globals.Plugins.IsAllowed(t) Then
                cboPanelType.Items.Add(New Item(Name, t))
            End If
        Next
        For Each it As Item In cboPanelType.Items
            If it.Value Is Panel.GetType Then
                cboPanelType.SelectedItem = it
            End If
        Next
        cboPanelType.Enabled = TypeOf Panel Is BlankPanel AndAlso cboPanelType.Items.Count > 0
        If cboPanelType.SelectedItem Is Nothing AndAlso cboPanelType.Items.Count > 0 AndAlso cboPanelType.Enabled Then
            cboPanelType.SelectedIndex = 0
            UsePanelType()
        End If
        _Loading = False
        LoadComponents()
    End Sub

    ''' <summary>The panel to keep: the original, or a new one of the chosen type.</summary>
    Public ReadOnly Property ResultPanel() As BasePanel
        Get
            Return _Panel
        End Get
    End Property

    Private Sub UsePanelType()
        Dim it As Item = TryCast(cboPanelType.SelectedItem, Item)
        If it Is Nothing OrElse _Panel.GetType Is it.Value Then Return
        Dim p As BasePanel = DashboardGrid.NewPanel(CType(it.Value, Type), _OriginalPanel.ID)
        p.HostDashboard = _OriginalPanel.HostDashboard
        ' The new panel keeps the title the blank panel had (one the user gave stays).
        p.Title = _OriginalPanel.Title
        _Panel = p
    End Sub

    Private Sub LoadComponents()
        _Loading = True
        cboComponent.Items.Clear()
        For Each t As Type In Globals.Plugins.GetComponentTypes()
            Try
                Dim c As IDataComponent = CType(Activator.CreateInstance(t), IDataComponent)
                Dim Names As IEnumerable = If(Not c.IsAllowed OrElse t.GetProperty("MultiNames") Is Nothing, Nothing, TryCast(t.GetProperty("MultiNames").GetValue(c, Nothing), IEnumerable))
                If c.IsAllowed AndAlso Names Is Nothing Then
                    cboComponent.Items.Add(New Item(If(c.DisplayGroup <> "", c.DisplayGroup & " - ", "") & c.Name, c))
                End If
                ' A component over one of several tables is offered once per table, with that table chosen.
                For Each n As NameDescriptionPair In If(Names, New NameDescriptionPair() {})
                    Dim m As IDataComponent = CType(Activator.CreateInstance(t), IDataComponent)
                    t.GetProperty("SelectedMultiName").SetValue(m, n, Nothing)
                    cboComponent.Items.Add(New Item(If(c.DisplayGroup <> "", c.DisplayGroup & " - ", "") & c.Name & " - " & n.Name, m))
                Next
            Catch ex As Exception
                Logging.WriteToLog("Could not list component " & t.FullName, Logging.DiagnosticLevel.WarningLog, ex)
            End Try
        Next
        If _Panel.Component IsNot Nothing Then
            Dim Current As New Item(_Panel.Component.Name, _Panel.Component)
            ' The panel's component takes the place of its own entry (for a component over several tables, its table's).
            Dim MultiName = _Panel.Component.GetType.GetProperty("SelectedMultiName")
            Dim Chosen As NameDescriptionPair = If(MultiName Is Nothing, Nothing, TryCast(MultiName.GetValue(_Panel.Component, Nothing), NameDescriptionPair))
            For i As Integer = 0 To cboComponent.Items.Count - 1
                Dim Value As Object = CType(cboComponent.Items(i), Item).Value
                If Value.GetType Is _Panel.Component.GetType AndAlso (Chosen Is Nothing OrElse TryCast(MultiName.GetValue(Value, Nothing), NameDescriptionPair)?.Name = Chosen.Name) Then
                    Current.Text = cboComponent.Items(i).ToString
                    cboComponent.Items(i) = Current
                    Exit For
                End If
            Next
            If Not cboComponent.Items.Contains(Current) Then
                cboComponent.Items.Add(Current)
            End If
            cboComponent.SelectedItem = Current
        End If
        _Loading = False
        LoadStyles()
    End Sub

    Private Sub LoadStyles()
        _Loading = True
        cboStyle.Items.Clear()
        If _Panel.Component IsNot Nothing Then
            Dim Current As Item = Nothing
            For Each t As Type In Globals.Plugins.DisplayTypes
                Try
                    If _Panel.DisplayStyle IsNot Nothing AndAlso _Panel.DisplayStyle.GetType Is t Then
                        Current = New Item(StyleCaption(_Panel.DisplayStyle), _Panel.DisplayStyle)
                        cboStyle.Items.Add(Current)
                        Continue For
                    End If
                    Dim s As BaseDisplayStyle = CType(Activator.CreateInstance(t), BaseDisplayStyle)
                    If s.IsDisplayStyleAllowed(_Panel) Then
                        cboStyle.Items.Add(New Item(StyleCaption(s), s))
                    Else
                        s.Dispose()
                    End If
                Catch ex As Exception
                    Logging.WriteToLog("Could not list display style " & t.FullName, Logging.DiagnosticLevel.WarningLog, ex)
                End Try
            Next
            If Current IsNot Nothing Then
                cboStyle.SelectedItem = Current
            End If
        End If
        _Loading = False
        ShowStyleProperties()
    End Sub

    Private Shared Function StyleCaption(ByVal s As BaseDisplayStyle) As String
        Return If(s.StyleType <> "", s.StyleType & " (" & s.StyleName & ")", s.StyleName)
    End Function

    Private Sub ShowStyleProperties()
        ClearStyleProperties()
        If _Panel.DisplayStyle Is Nothing Then Return
        Dim pc As Control = _Panel.DisplayStyle.PropertiesControl
        If pc IsNot Nothing Then
            pnlStyleProperties.Controls.Add(pc)
        End If
    End Sub

    ''' <summary>Removing a settings page from its parent applies its settings.</summary>
    Private Sub ClearStyleProperties()
        For Each c As Control In New List(Of Control)(pnlStyleProperties.Controls.Cast(Of Control))
            pnlStyleProperties.Controls.Remove(c)
        Next
    End Sub

    ''' <summary>
    ''' Shows the settings form of the panel's component (its query, table or filters). The components
    ''' expect these settings before a display style asks for their fields. True when the component is
    ''' set up: its form closed with OK, or it has no settings form.
    ''' </summary>
    Private Function SetUpComponent() As Boolean
        Dim f As Form = _Panel.Component.PropertiesForm
        If f Is Nothing Then Return True
        Return f.ShowDialog(Me) = DialogResult.OK
    End Function

    ''' <summary>The table and name of every field the panel's component offers.</summary>
    Private Function FieldKeys() As String
        Dim Keys As New System.Text.StringBuilder
        For Each f As Object In If(_Panel.Component.Fields, New ArrayList)
            Dim fi As IField = If(TypeOf f Is ListColumn, CType(f, ListColumn).Field, TryCast(f, IField))
            If fi IsNot Nothing Then
                Keys.Append(fi.Table & "|" & fi.Name & ";")
            End If
        Next
        Return Keys.ToString
    End Function

    ''' <summary>
    ''' Puts the data item chosen on the panel and has it set up; only then are the display styles
    ''' offered and the first one built. Left without a style when its settings are cancelled.
    ''' </summary>
    Private Sub UseComponent()
        Dim it As Item = TryCast(cboComponent.SelectedItem, Item)
        If it Is Nothing OrElse it.Value Is _Panel.Component Then Return
        ' A title that is still a default one follows the data item chosen; a title the user gave stays.
        Dim DefaultTitle As Boolean = _Panel.Title = "" OrElse _Panel.Title = "Blank" OrElse (_Panel.Component IsNot Nothing AndAlso _Panel.Title = _Panel.Component.Name)
        ClearStyleProperties()
        _Panel.DisplayStyle = Nothing
        _Panel.Component = CType(it.Value, IDataComponent)
        If DefaultTitle Then
            _Panel.Title = _Panel.Component.Name
        End If
        cboStyle.Items.Clear()
        If Not SetUpComponent() Then Return
        LoadStyles()
        If cboStyle.SelectedItem Is Nothing AndAlso cboStyle.Items.Count > 0 Then
            cboStyle.SelectedIndex = 0
        End If
    End Sub

    Private Sub cboPanelType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboPanelType.SelectedIndexChanged
        If _Loading Then Return
        UsePanelType()
        LoadComponents()
    End Sub

    ''' <summary>
    ''' While the list is open, moving through it only marks an item: the item is used when the list
    ''' closes, so passing over data items neither sets them up nor names the panel after them.
    ''' </summary>
    Private Sub cboComponent_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboComponent.SelectedIndexChanged
        If _Loading OrElse cboComponent.DroppedDown Then Return
        UseComponent()
    End Sub

    Private Sub cboComponent_DropDownClosed(ByVal sender As Object, ByVal e As EventArgs) Handles cboComponent.DropDownClosed
        If _Loading Then Return
        UseComponent()
    End Sub

    Private Sub cboStyle_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboStyle.SelectedIndexChanged
        If _Loading Then Return
        Dim it As Item = TryCast(cboStyle.SelectedItem, Item)
        If it Is Nothing Then Return
        ClearStyleProperties()
        _Panel.DisplayStyle = CType(it.Value, BaseDisplayStyle)
        ShowStyleProperties()
    End Sub

    ''' <summary>
    ''' When the settings change the component's fields (another query), the style is built again of
    ''' the same kind from the component as it is now set up, so a list takes its columns from it.
    ''' </summary>
    Private Sub btnComponentSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnComponentSettings.Click
        If _Panel.Component Is Nothing Then Return
        Dim Before As String = If(_Panel.DisplayStyle Is Nothing, Nothing, FieldKeys())
        If Not SetUpComponent() Then Return
        Dim Kind As Type = Nothing
        If _Panel.DisplayStyle IsNot Nothing AndAlso FieldKeys() <> Before Then
            Kind = _Panel.DisplayStyle.GetType
            ClearStyleProperties()
            _Panel.DisplayStyle = Nothing
        End If
        LoadStyles()
        If cboStyle.SelectedItem Is Nothing AndAlso cboStyle.Items.Count > 0 Then
            Dim Index As Integer = 0
            For i As Integer = 0 To cboStyle.Items.Count - 1
                If CType(cboStyle.Items(i), Item).Value.GetType Is Kind Then
                    Index = i
                End If
            Next
            cboStyle.SelectedIndex = Index
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ClearStyleProperties()
        If Me.DialogResult <> DialogResult.OK Then
            Dim StyleReplaced As Boolean = _OriginalPanel.DisplayStyle IsNot _OldStyle
            _Panel = _OriginalPanel
            _OriginalPanel.Component = _OldComponent
            _OriginalPanel.DisplayStyle = _OldStyle
            _OriginalPanel.Title = _OldTitle
            ' A style that was replaced was closed (Contact Details gave back ACT!'s view): it shows its records again.
            If StyleReplaced Then _OriginalPanel.BeginRefreshData(False)
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
