' Stand-in for Infragistics.Win.UltraWinExplorerBar: a navigation bar whose group headers are buttons; clicking one
' shows that group's container control and raises GroupClick.

Namespace Infragistics.Win.UltraWinExplorerBar

    Public Enum GroupStyle
        [Default] = 0
        OutlookNavigationPaneContent = 5
    End Enum

    Public Class GroupSettings
        Public Property Style As GroupStyle
        Private _small As GroupAppearances
        Public ReadOnly Property AppearancesSmall As GroupAppearances
            Get
                If _small Is Nothing Then _small = New GroupAppearances
                Return _small
            End Get
        End Property
    End Class

    Public Class GroupAppearances
        Private _header As Infragistics.Win.Appearance
        Public Property HeaderAppearance As Infragistics.Win.Appearance
            Get
                If _header Is Nothing Then _header = New Infragistics.Win.Appearance
                Return _header
            End Get
            Set(value As Infragistics.Win.Appearance)
                _header = value
            End Set
        End Property
    End Class

    Public Class GroupEventArgs
        Inherits EventArgs
        Public Sub New(group As UltraExplorerBarGroup)
            Me.Group = group
        End Sub
        Public ReadOnly Property Group As UltraExplorerBarGroup
    End Class

    Public Class UltraExplorerBarContainerControl
        Inherits Panel
    End Class

    Public Class UltraExplorerBarGroup
        Friend Bar As UltraExplorerBar
        Private _text As String = ""
        Private _container As UltraExplorerBarContainerControl
        Private _settings As GroupSettings
        Public Sub New()
        End Sub
        Public Sub New(key As String)
            Me.Key = key
            _text = key
        End Sub
        Public Property Key As String
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                If Bar IsNot Nothing Then Bar.RefreshLayout()
            End Set
        End Property
        Public Property Container As UltraExplorerBarContainerControl
            Get
                Return _container
            End Get
            Set(value As UltraExplorerBarContainerControl)
                _container = value
                If Bar IsNot Nothing Then Bar.RefreshLayout()
            End Set
        End Property
        Public ReadOnly Property Settings As GroupSettings
            Get
                If _settings Is Nothing Then _settings = New GroupSettings
                Return _settings
            End Get
        End Property
    End Class

    Public Class GroupsCollection
        Inherits System.Collections.ObjectModel.Collection(Of UltraExplorerBarGroup)
        Private ReadOnly _bar As UltraExplorerBar
        Friend Sub New(bar As UltraExplorerBar)
            _bar = bar
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As UltraExplorerBarGroup)
            MyBase.InsertItem(index, item)
            item.Bar = _bar
            _bar.RefreshLayout()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Bar = Nothing
            MyBase.RemoveItem(index)
            _bar.RefreshLayout()
        End Sub
    End Class

    Public Class UltraExplorerBar
        Inherits Control
        Private ReadOnly _settings As New GroupSettings
        Private ReadOnly _buttons As New List(Of Button)
        Private _selected As UltraExplorerBarGroup
        Public Event GroupClick As EventHandler(Of GroupEventArgs)

        Public Sub New()
            _groups = New GroupsCollection(Me)
        End Sub
        Public ReadOnly Property Groups As GroupsCollection
        Public ReadOnly Property GroupSettings As GroupSettings
            Get
                Return _settings
            End Get
        End Property

        Friend Sub RefreshLayout()
            For Each b In _buttons
                Controls.Remove(b)
                b.Dispose()
            Next
            _buttons.Clear()
            If _selected Is Nothing OrElse Not _groups.Contains(_selected) Then _selected = _groups.FirstOrDefault()
            Const h As Integer = 28
            Dim y As Integer = ClientSize.Height - h * _groups.Count
            For Each g In _groups
                Dim b As New Button With {.Text = g.Text, .Tag = g, .Height = h, .Width = ClientSize.Width, .Top = y, .Left = 0,
                    .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom, .FlatStyle = FlatStyle.Flat,
                    .TextAlign = ContentAlignment.MiddleLeft, .ImageAlign = ContentAlignment.MiddleLeft, .TextImageRelation = TextImageRelation.ImageBeforeText}
                Dim img = g.Settings.AppearancesSmall.HeaderAppearance.Image
                If img IsNot Nothing Then b.Image = New Bitmap(img, New Size(h - 8, h - 8))
                If g Is _selected Then b.Font = New Font(Font, FontStyle.Bold)
                AddHandler b.Click, Sub(s, e) OnGroupButton(CType(CType(s, Button).Tag, UltraExplorerBarGroup))
                _buttons.Add(b)
                Controls.Add(b)
                y += h
            Next
            For Each g In _groups
                If g.Container Is Nothing Then Continue For
                If Not Controls.Contains(g.Container) Then Controls.Add(g.Container)
                g.Container.SetBounds(0, 0, ClientSize.Width, Math.Max(0, ClientSize.Height - h * _groups.Count))
                g.Container.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top Or AnchorStyles.Bottom
                g.Container.Visible = g Is _selected
            Next
        End Sub

        Private Sub OnGroupButton(g As UltraExplorerBarGroup)
            _selected = g
            RefreshLayout()
            RaiseEvent GroupClick(Me, New GroupEventArgs(g))
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            RefreshLayout()
        End Sub
    End Class

End Namespace
