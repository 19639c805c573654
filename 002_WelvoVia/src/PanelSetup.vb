''' <summary>
''' Set-up of one panel: the panel type (for a blank panel), the data component, the display style and
''' the settings pages of both. Choices apply to the panel at once; Cancel puts the previous ones back.
''' </summary>
Public Class PanelSetup
    Inherits BaseDialog
    Private cboPanelType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private cboComponent As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private btnComponentSettings As New Button With {.Text = "Settings...", .Size = New Size(80, 23)}
    Private cboStyle As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private pnlStyleProperties As New Panel With {.BorderStyle = BorderStyle.FixedSingle, .AutoScroll = True}
    Private ReadOnly _OriginalPanel As BasePanel
    Private _Panel As BasePanel
    Private ReadOnly _OldComponent As IDataComponent
    Private ReadOnly _OldStyle As BaseDisplayStyle
    Private _Loading As Boolean

    Private Class Item
        Public Text As String
        Public Value As Object
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Sub New(ByVal Panel As BasePanel)
        _OriginalPanel = Panel
        _Panel = Panel
        _OldComponent = Panel.Component
        _OldStyle = Panel.DisplayStyle
        Title = "Panel Setup"
        Dim y As Integer = 8
        y = AddRow("Panel type:", cboPanelType, y, 300)
        y = AddRow("Data:", cboComponent, y, 300)
        btnComponentSettings.Location = New Point(456, cboComponent.Top - 1) : pnlMain.Controls.Add(btnComponentSettings)
        y = AddRow("Show as:", cboStyle, y, 300)
        pnlStyleProperties.Location = New Point(12, y) : pnlStyleProperties.Size = New Size(526, 330)
        pnlMain.Controls.Add(pnlStyleProperties)
        FitMain(550, y + 338)
        Me.FormBorderStyle = FormBorderStyle.Sizable

        _Loading = True
        For Each Name As String In Globals.Plugins.GetPanelTypeNames()
            Dim t As Type = Globals.Plugins.GetPanelType(Name)
            If t IsNot Nothing AndAlso Globals.Plugins.IsAllowed(t) Then cboPanelType.Items.Add(New Item With {.Text = Name, .Value = t})
        Next
        For Each it As Item In cboPanelType.Items
            If it.Value Is Panel.GetType Then cboPanelType.SelectedItem = it
        Next
        cboPanelType.Enabled = TypeOf Panel Is BlankPanel AndAlso cboPanelType.Items.Count > 0
        If cboPanelType.SelectedItem Is Nothing AndAlso cboPanelType.Items.Count > 0 AndAlso cboPanelType.Enabled Then cboPanelType.SelectedIndex = 0 : UsePanelType()
        _Loading = False
        LoadComponents()
        AddHandler cboPanelType.SelectedIndexChanged, AddressOf cboPanelType_SelectedIndexChanged
        AddHandler cboComponent.SelectedIndexChanged, AddressOf cboComponent_SelectedIndexChanged
        AddHandler cboStyle.SelectedIndexChanged, AddressOf cboStyle_SelectedIndexChanged
        AddHandler btnComponentSettings.Click, AddressOf btnComponentSettings_Click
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
        Dim p As BasePanel
        Try
            p = Globals.Plugins.GetNewInstance(CType(it.Value, Type), _OriginalPanel.ID)
        Catch
            p = CType(Activator.CreateInstance(CType(it.Value, Type)), BasePanel)
            p.ID = _OriginalPanel.ID
        End Try
        p.HostDashboard = _OriginalPanel.HostDashboard
        _Panel = p
    End Sub

    Private Sub LoadComponents()
        _Loading = True
        cboComponent.Items.Clear()
        For Each t As Type In Globals.Plugins.GetComponentTypes()
            Try
                Dim c As IDataComponent = CType(Activator.CreateInstance(t), IDataComponent)
                Dim Names As IEnumerable = If(Not c.IsAllowed OrElse t.GetProperty("MultiNames") Is Nothing, Nothing, TryCast(t.GetProperty("MultiNames").GetValue(c, Nothing), IEnumerable))
                If c.IsAllowed AndAlso Names Is Nothing Then cboComponent.Items.Add(New Item With {.Text = If(c.DisplayGroup <> "", c.DisplayGroup & " - ", "") & c.Name, .Value = c})
                ' A component over one of several tables is offered once per table, with that table chosen.
                For Each n As NameDescriptionPair In If(Names, New NameDescriptionPair() {})
                    Dim m As IDataComponent = CType(Activator.CreateInstance(t), IDataComponent)
                    t.GetProperty("SelectedMultiName").SetValue(m, n, Nothing)
                    cboComponent.Items.Add(New Item With {.Text = If(c.DisplayGroup <> "", c.DisplayGroup & " - ", "") & c.Name & " - " & n.Name, .Value = m})
                Next
            Catch ex As Exception
                Logging.WriteToLog("Could not list component " & t.FullName, Logging.DiagnosticLevel.WarningLog, ex)
            End Try
        Next
        If _Panel.Component IsNot Nothing Then
            Dim Current As New Item With {.Text = _Panel.Component.Name, .Value = _Panel.Component}
            For i As Integer = 0 To cboComponent.Items.Count - 1
                If CType(cboComponent.Items(i), Item).Value.GetType Is _Panel.Component.GetType Then Current.Text = cboComponent.Items(i).ToString : cboComponent.Items(i) = Current
            Next
            If Not cboComponent.Items.Contains(Current) Then cboComponent.Items.Add(Current)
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
                        Current = New Item With {.Text = StyleCaption(_Panel.DisplayStyle), .Value = _Panel.DisplayStyle}
                        cboStyle.Items.Add(Current)
                        Continue For
                    End If
                    Dim s As BaseDisplayStyle = CType(Activator.CreateInstance(t), BaseDisplayStyle)
                    If s.IsDisplayStyleAllowed(_Panel) Then cboStyle.Items.Add(New Item With {.Text = StyleCaption(s), .Value = s}) Else s.Dispose()
                Catch ex As Exception
                    Logging.WriteToLog("Could not list display style " & t.FullName, Logging.DiagnosticLevel.WarningLog, ex)
                End Try
            Next
            If Current IsNot Nothing Then cboStyle.SelectedItem = Current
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
        If pc IsNot Nothing Then pnlStyleProperties.Controls.Add(pc)
    End Sub

    ''' <summary>Removing a settings page from its parent applies its settings.</summary>
    Private Sub ClearStyleProperties()
        For Each c As Control In New List(Of Control)(pnlStyleProperties.Controls.Cast(Of Control))
            pnlStyleProperties.Controls.Remove(c)
        Next
    End Sub

    Private Sub cboPanelType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _Loading Then Return
        UsePanelType()
        LoadComponents()
    End Sub

    Private Sub cboComponent_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _Loading Then Return
        Dim it As Item = TryCast(cboComponent.SelectedItem, Item)
        If it Is Nothing Then Return
        ClearStyleProperties()
        _Panel.DisplayStyle = Nothing
        _Panel.Component = CType(it.Value, IDataComponent)
        If _Panel.Title = "" OrElse _Panel.Title = "Blank" Then _Panel.Title = CType(it.Value, IDataComponent).Name
        LoadStyles()
        If cboStyle.SelectedItem Is Nothing AndAlso cboStyle.Items.Count > 0 Then cboStyle.SelectedIndex = 0
    End Sub

    Private Sub cboStyle_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _Loading Then Return
        Dim it As Item = TryCast(cboStyle.SelectedItem, Item)
        If it Is Nothing Then Return
        ClearStyleProperties()
        _Panel.DisplayStyle = CType(it.Value, BaseDisplayStyle)
        ShowStyleProperties()
    End Sub

    Private Sub btnComponentSettings_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _Panel.Component Is Nothing Then Return
        Dim f As Form = _Panel.Component.PropertiesForm
        If f IsNot Nothing Then
            f.ShowDialog(Me)
            LoadStyles()
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ClearStyleProperties()
        If Me.DialogResult <> DialogResult.OK Then
            _Panel = _OriginalPanel
            _OriginalPanel.Component = _OldComponent
            _OriginalPanel.DisplayStyle = _OldStyle
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class
