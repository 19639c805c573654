''' <summary>
''' Shows up to 15 color swatches in a row and lets the user add, recolor and remove them. Each
''' swatch is a child panel kept in Boxes in display order, and its Tag holds its current index.
''' ColorPallet_Resize renumbers these Tags after every add or remove, so a click always maps to the
''' right entry. The remove button toggles a delete mode in which clicking a swatch removes it.
''' Outside that mode, clicking a swatch opens the shared color dialog. Any change the user makes
''' sets IsDirty, and the check button only raises SelectionClicked.
''' </summary>
Public Class ColorPallet
    Inherits Panel

    ''' <summary>
    ''' Upper limit on swatches. AddNewColor ignores colors beyond it and disables the add button
    ''' once the limit is reached.
    ''' </summary>
    Const MAXCOLORS As Integer = 15


    Private pnlActions As Panel
    Private pnlBoxes As Panel
    Private btnAdd As Button
    Private btnRemove As Button
    Private btnSelect As Button

    ''' <summary>
    ''' Reused by every swatch click and opened with FullOpen. The add button creates its own dialog
    ''' instead.
    ''' </summary>
    Public colorDialog As New System.Windows.Forms.ColorDialog
    Private Boxes As New ArrayList
    ''' <summary>
    ''' Toggled by the remove button. Box_Click and Box_MouseMove read it to choose between removing
    ''' and editing.
    ''' </summary>
    Private DeleteMode As Boolean = False

    Private _IsSelected As Boolean
    ''' <summary>
    ''' Starts False. It becomes True only through the add, recolor or remove actions in the UI, not
    ''' when AddNewColor is called from code.
    ''' </summary>
    Public Property IsDirty As Boolean

    Public Event SelectionClicked(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        Dim i As Integer
        IsDirty = False

        ' Seeds Rnd, so the six starting colors differ from run to run.
        Randomize()

        InitializeControls()

        For i = 1 To 6

            ' Rnd returns a value from 0 up to but not including 1, so each channel converts to a
            ' number from 0 to 255.
            AddNewColor(Color.FromArgb(Rnd() * 255, Rnd() * 255, Rnd() * 255))

        Next

    End Sub

    Public ReadOnly Property Colors As List(Of Color)
        Get
            Dim ColorList As New List(Of Color)
            Dim i As Integer

            For i = 0 To Boxes.Count - 1

                ColorList.Add(DirectCast(Boxes.Item(i), Panel).BackColor)

            Next

            Return ColorList
        End Get
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)

            _IsSelected = value

            If (IsSelected = True) Then
                Me.BackColor = Color.LightBlue
            Else
                Me.BackColor = Color.Transparent
            End If

        End Set
    End Property


    'initializes the buttons and sets default images
    Private Sub InitializeControls()

        Me.BackColor = Color.Transparent

        pnlActions = New Panel
        pnlBoxes = New Panel

        btnAdd = New Button
        btnRemove = New Button
        btnSelect = New Button

        pnlBoxes.Dock = DockStyle.Fill
        pnlActions.Dock = DockStyle.Right
        ' This width fits the three 35-pixel buttons placed at Left 0, 35 and 70.
        pnlActions.Width = 105

        Me.Controls.Add(pnlBoxes)
        Me.Controls.Add(pnlActions)

        btnAdd.BackgroundImage = My.Resources.appbar_add
        btnAdd.BackgroundImageLayout = ImageLayout.Stretch
        btnRemove.BackgroundImage = My.Resources.appbar_delete

        btnRemove.BackgroundImageLayout = ImageLayout.Stretch
        btnSelect.BackgroundImage = My.Resources.appbar_check
        btnSelect.BackgroundImageLayout = ImageLayout.Stretch
        btnAdd.FlatStyle = FlatStyle.Flat
        btnRemove.FlatStyle = FlatStyle.Flat
        btnSelect.FlatStyle = FlatStyle.Flat

        btnAdd.Width = 35
        btnAdd.Height = 35
        btnRemove.Width = 35
        btnRemove.Height = 35
        btnSelect.Width = 35
        btnSelect.Height = 35
        btnAdd.Left = 0
        btnRemove.Left = 35
        btnSelect.Left = 70
        btnAdd.Top = 3
        btnRemove.Top = 3
        btnSelect.Top = 3

        AddHandler btnAdd.Click, AddressOf btnAdd_Click
        AddHandler btnRemove.Click, AddressOf btnRemove_Click
        AddHandler btnSelect.Click, AddressOf btnSelect_Click

        pnlActions.Controls.Add(btnAdd)
        pnlActions.Controls.Add(btnRemove)
        pnlActions.Controls.Add(btnSelect)

    End Sub


    'adds a new panel containing a color to the list
    Public Sub AddNewColor(ByVal Color As Color)

        ' Once 15 swatches exist, further colors are ignored without notice.
        If Boxes.Count >= MAXCOLORS Then Return
        Dim p As New Panel
        p.Top = 5
        ' The new index is set before the panel joins Boxes, so SetColor can reach it at that
        ' index.
        p.Tag = Boxes.Count
        Boxes.Add(p)
        AddHandler p.Click, AddressOf Box_Click
        AddHandler p.MouseMove, AddressOf Box_MouseMove
        AddHandler p.MouseLeave, AddressOf Box_MouseLeave
        SetColor(p.Tag, Color)
        pnlBoxes.Controls.Add(p)

        ' Lays out every swatch again, including the new one.
        ColorPallet_Resize()

        If Boxes.Count = MAXCOLORS Then btnAdd.Enabled = False

    End Sub

    'Removes a certain color from the pallet
    Private Sub RemoveColor(ByVal Index As Integer)

        ' The handlers are unhooked and the panel disposed before RemoveAt, because Index refers
        ' to Boxes and the positions shift afterwards.
        RemoveHandler DirectCast(Boxes.Item(Index), Panel).Click, AddressOf Box_Click
        RemoveHandler DirectCast(Boxes.Item(Index), Panel).MouseMove, AddressOf Box_MouseMove
        RemoveHandler DirectCast(Boxes.Item(Index), Panel).MouseLeave, AddressOf Box_MouseLeave
        DirectCast(Boxes.Item(Index), Panel).Dispose()
        pnlBoxes.Controls.Remove(Boxes.Item(Index))

        Boxes.RemoveAt(Index)

        ColorPallet_Resize()

        ' After any removal the count is below the limit, so adding is allowed again.
        btnAdd.Enabled = True
    End Sub

    'removes all colors from the pallet
    Public Sub ClearColorList()

        ' The count is read once, and index 0 is removed each time. Each removal moves the rest
        ' down, so exactly that many passes empty the list.
        For i = 0 To Boxes.Count - 1
            RemoveColor(0)
        Next

    End Sub

    'sets the color of a certain box
    Public Sub SetColor(ByVal Index As Integer, ByVal Color As Color)

        ' An index outside Boxes is ignored.
        If Index >= 0 AndAlso Index < Boxes.Count Then

            DirectCast(Boxes.Item(Index), Panel).BackColor = Color

        End If

    End Sub


    Private Sub ColorPallet_Resize(Optional ByVal sender As Object = Nothing, Optional ByVal e As EventArgs = Nothing)
        If Boxes.Count = 0 Then Return


        Dim p As Panel
        Dim Entry As Integer
        ' Top serves as the 30-pixel swatch size, and each swatch sits 40 pixels to the right of
        ' the previous one: 0, 40, 80 and so on.
        Dim Top As Integer = 30
        Dim Left As Integer

        Left = 0
        Entry = 0

        For Each obj In Boxes

            p = DirectCast(obj, Panel)
            p.Width = Top
            p.Left = Left
            p.Height = Top
            ' Renumbers the Tags. After removing index 1 of 3 swatches, the old index 2 becomes 1.
            p.Tag = Entry
            Left += Top + 10
            Entry += 1
        Next
    End Sub


    Private Sub btnAdd_Click(ByVal sender As [Object], ByVal e As EventArgs)
        Dim d As New System.Windows.Forms.ColorDialog
        If d.ShowDialog = Windows.Forms.DialogResult.OK Then
            AddNewColor(d.Color)
            IsDirty = True
        End If
    End Sub


    Private Sub btnRemove_Click(ByVal sender As [Object], ByVal e As EventArgs)

        DeleteMode = Not DeleteMode
        ' The message appears only when the mode turns on. A second click turns it off silently.
        If DeleteMode Then MsgBox("Click a color to remove it from the list.", MsgBoxStyle.Information)

    End Sub

    Private Sub btnSelect_Click(ByVal sender As [Object], ByVal e As EventArgs)
        RaiseEvent SelectionClicked(Me, New EventArgs)
    End Sub


    Private Sub Box_MouseMove(ByVal sender As [Object], ByVal e As MouseEventArgs)

        If DeleteMode Then
            ' The delete icon is assigned once per hover, and MouseLeave disposes and clears it.
            If DirectCast(sender, Panel).BackgroundImage Is Nothing Then
                DirectCast(sender, Panel).BackgroundImage = My.Resources.appbar_page_delete
                DirectCast(sender, Panel).BackgroundImageLayout = ImageLayout.Stretch
            End If
        End If

    End Sub

    Private Sub Box_MouseLeave(ByVal sender As [Object], ByVal e As EventArgs)

        If Not DirectCast(sender, Panel).BackgroundImage Is Nothing Then DirectCast(sender, Panel).BackgroundImage.Dispose()
        DirectCast(sender, Panel).BackgroundImage = Nothing

    End Sub


    Private Sub Box_Click(ByVal sender As [Object], ByVal e As EventArgs)
        ' The Tag holds the swatch's current position in Boxes, which ColorPallet_Resize keeps up
        ' to date.
        Dim Index As Integer = DirectCast(sender, Panel).Tag

        If Not DeleteMode Then
            colorDialog.FullOpen = True
            colorDialog.Color = DirectCast(Boxes.Item(Index), Panel).BackColor

            If colorDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                SetColor(Index, colorDialog.Color)
                IsDirty = True

            End If
        Else
            ' After the removal, the remove button handler turns DeleteMode off again, so each
            ' delete mode removes one swatch.
            RemoveColor(Index)
            btnRemove_Click(Nothing, Nothing)
            IsDirty = True
        End If

    End Sub

End Class
