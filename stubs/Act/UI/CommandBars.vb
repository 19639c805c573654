' Stand-in for ACT!'s command bars (Act.UI.Core): menus and toolbars whose controls are keyed by command URIs
' (act-ui://com.act/application/menu/...). Each control is drawn as a ToolStripMenuItem; a click runs the command
' registered under its key with ActApplication.RegisterCommand.
Namespace Act.UI.Core

    Public Class CommandBarControl
        Public Enum ItemDisplayStyle
            TextOnly
            SmallIconAndText
        End Enum

        Friend ReadOnly Item As New ToolStripMenuItem
        Friend ParentControl As CommandBarControl
        Friend Bar As CommandBar
        Private ReadOnly _subItems As New List(Of CommandBarControl)
        Private _command As String
        Private _style As ItemDisplayStyle = ItemDisplayStyle.SmallIconAndText

        Friend Sub New(text As String, toolTip As String, command As String, smallImage As Image)
            _command = command
            Item.Text = text
            Item.ToolTipText = toolTip
            Item.Image = smallImage
            AddHandler Item.Click, Sub(s, e) OnClick()
        End Sub

        Public ReadOnly Property Command As String
            Get
                Return _command
            End Get
        End Property

        Public Property DisplayStyle As ItemDisplayStyle
            Get
                Return _style
            End Get
            Set(value As ItemDisplayStyle)
                _style = value
                Item.DisplayStyle = If(value = ItemDisplayStyle.TextOnly, ToolStripItemDisplayStyle.Text, ToolStripItemDisplayStyle.ImageAndText)
            End Set
        End Property

        Public Sub AddSubItem(control As CommandBarControl)
            control.ParentControl = Me
            _subItems.Add(control)
            Item.DropDownItems.Add(control.Item)
        End Sub

        Public Sub RemoveSubItem(control As CommandBarControl)
            If control Is Nothing OrElse Not _subItems.Remove(control) Then Return
            control.ParentControl = Nothing
            Item.DropDownItems.Remove(control.Item)
        End Sub

        ''' <summary>This control or the first of its sub-items (at any depth) whose command is the key.</summary>
        Friend Function Find(key As String) As CommandBarControl
            If String.Equals(_command, key, StringComparison.OrdinalIgnoreCase) Then Return Me
            For Each c In _subItems
                Dim f = c.Find(key)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

        Private Sub OnClick()
            Dim top As CommandBarControl = Me
            Do While top.ParentControl IsNot Nothing
                top = top.ParentControl
            Loop
            If top.Bar IsNot Nothing AndAlso top.Bar.Application IsNot Nothing AndAlso _subItems.Count = 0 Then
                top.Bar.Application.ExecuteCommand(_command)
            End If
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Private _large As Image

        Public Sub New(text As String, toolTip As String, tag As Object, command As String, largeImage As Image, smallImage As Image)
            MyBase.New(text, toolTip, command, smallImage)
            Item.Tag = tag
            _large = largeImage
        End Sub

        Public Property LargeImage As Image
            Get
                Return _large
            End Get
            Set(value As Image)
                _large = value
            End Set
        End Property
    End Class

    ''' <summary>The controls of one command bar: enumerates the top-level ones, finds keys at any depth.</summary>
    Public Class CommandBarControlCollection
        Implements IEnumerable(Of CommandBarControl)
        Private ReadOnly _bar As CommandBar
        Private ReadOnly _list As New List(Of CommandBarControl)

        Friend Sub New(bar As CommandBar)
            _bar = bar
        End Sub

        Default Public ReadOnly Property Item(key As String) As CommandBarControl
            Get
                For Each c In _list
                    Dim f = c.Find(key)
                    If f IsNot Nothing Then Return f
                Next
                Return Nothing
            End Get
        End Property

        Public Function Contains(key As String) As Boolean
            Return Item(key) IsNot Nothing
        End Function

        Public Sub Add(control As CommandBarControl)
            control.Bar = _bar
            _list.Add(control)
            _bar.Strip.Items.Add(control.Item)
        End Sub

        Public Sub Remove(control As CommandBarControl)
            If control Is Nothing OrElse Not _list.Remove(control) Then Return
            control.Bar = Nothing
            _bar.Strip.Items.Remove(control.Item)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of CommandBarControl) Implements IEnumerable(Of CommandBarControl).GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A menu bar or toolbar, drawn as a ToolStrip (a MenuStrip for menus).</summary>
    Public Class CommandBar
        Friend ReadOnly Strip As ToolStrip
        Friend Application As ActApplication
        Private ReadOnly _controls As CommandBarControlCollection

        Public Sub New(name As String, isMenu As Boolean)
            Me.Name = name
            Strip = If(isMenu, New MenuStrip, New ToolStrip)
            Strip.Name = name
            _controls = New CommandBarControlCollection(Me)
        End Sub

        Public ReadOnly Property Name As String

        Public ReadOnly Property ControlCollection As CommandBarControlCollection
            Get
                Return _controls
            End Get
        End Property
    End Class

    Public Class CommandBarCollection
        Implements IEnumerable(Of CommandBar)
        Private ReadOnly _list As New List(Of CommandBar)
        Friend Application As ActApplication

        Default Public ReadOnly Property Item(name As String) As CommandBar
            Get
                Return _list.FirstOrDefault(Function(b) String.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As CommandBar
            Get
                Return _list(index)
            End Get
        End Property

        Public Sub Add(bar As CommandBar)
            bar.Application = Application
            _list.Add(bar)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of CommandBar) Implements IEnumerable(Of CommandBar).GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
