''' <summary>
''' Lets the user pick one of four ColorPallet controls, each seeded from a matching default color
''' list. Lists assigned through Colors are only stored; the Load handler clears each pallet,
''' refills it from its stored list and gives all four the one shared ColorDialog, so assignments
''' must happen before the form loads, while reading Colors returns the pallet's current list. A
''' click on any pallet deselects all four and then selects the sender, so SelectedIndex finds at
''' most one and returns 0 when none is selected. IsDirty reports whether any pallet changed, and
''' the click handlers are detached on FormClosing.
''' </summary>
Public Class Color_Selector


  Private DefaultColors As New List(Of List(Of Color))
  Private colorDialog As New System.Windows.Forms.ColorDialog
  Private ColorPallets As New List(Of ColorPallet)

  Public Sub New()
    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    DefaultColors.Add(New List(Of Color))
    DefaultColors.Add(New List(Of Color))
    DefaultColors.Add(New List(Of Color))
    DefaultColors.Add(New List(Of Color))

    ColorPallets.Add(Me.ColorPallet1)
    ColorPallets.Add(Me.ColorPallet2)
    ColorPallets.Add(Me.ColorPallet3)
    ColorPallets.Add(Me.ColorPallet4)

  End Sub

  Public ReadOnly Property IsDirty() As Boolean
    Get
      For n As Integer = 0 To 3
        If ColorPallets(n).IsDirty Then
          Return True
        End If
      Next
      Return False
    End Get
  End Property

  Public Property SelectedIndex() As Integer
    Get
      For n As Integer = 0 To 3
        If Me.ColorPallets(n).IsSelected = True Then
          Return n
        End If
      Next
      Return 0
    End Get
    Set(ByVal value As Integer)
      For n As Integer = 0 To 3
        Me.ColorPallets(n).IsSelected = False
      Next
      Me.ColorPallets(value).IsSelected = True
    End Set
  End Property

  Public Property Colors(ByVal Index As Integer) As List(Of Color)
    Get
      Return Me.ColorPallets(Index).Colors
    End Get
    Set(ByVal value As List(Of Color))
      Me.DefaultColors(Index) = value
    End Set
  End Property

  Private Sub Color_Selector_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    For n As Integer = 0 To 3
      AddHandler ColorPallets(n).SelectionClicked, AddressOf ColorPallet_SelectionClicked
      ColorPallets(n).colorDialog = colorDialog
      ColorPallets(n).ClearColorList()
      For Each defaultColor As Color In DefaultColors(n)
        ColorPallets(n).AddNewColor(defaultColor)
      Next defaultColor
    Next
  End Sub

  Private Sub Color_Selector_FormClosing(ByVal sender As Object, ByVal e As EventArgs) Handles Me.FormClosing
    For n As Integer = 0 To 3
      RemoveHandler ColorPallets(n).SelectionClicked, AddressOf ColorPallet_SelectionClicked
    Next
  End Sub

  Private Sub ColorPallet_SelectionClicked(ByVal sender As Object, ByVal e As EventArgs)

    ' Clear the Selected status of all Pallets...
    For n As Integer = 0 To 3
      ColorPallets(n).IsSelected = False
    Next
    ' Re-select the one clicked...
    CType(sender, ColorPallet).IsSelected = True

  End Sub

  Private Sub SetDefaultColors()

    Dim DefaultList1 As New List(Of Color)
    With DefaultList1
      .Add(Color.FromArgb(0, 0, 255))
      .Add(Color.FromArgb(255, 0, 0))
      .Add(Color.FromArgb(0, 255, 0))
      .Add(Color.FromArgb(0, 255, 255))
      .Add(Color.FromArgb(255, 0, 255))
      .Add(Color.FromArgb(255, 255, 0))
    End With
    DefaultColors.Add(DefaultList1)

    Dim DefaultList2 As New List(Of Color)
    With DefaultList2
      .Add(Color.FromArgb(0, 0, 128))
      .Add(Color.FromArgb(128, 0, 0))
      .Add(Color.FromArgb(0, 128, 0))
      .Add(Color.FromArgb(0, 128, 128))
      .Add(Color.FromArgb(128, 0, 128))
      .Add(Color.FromArgb(128, 128, 0))
    End With
    DefaultColors.Add(DefaultList2)

    Dim DefaultList3 As New List(Of Color)
    With DefaultList3
      .Add(Color.FromArgb(128, 128, 255))
      .Add(Color.FromArgb(255, 128, 128))
      .Add(Color.FromArgb(128, 255, 128))
      .Add(Color.FromArgb(128, 255, 255))
      .Add(Color.FromArgb(255, 128, 255))
      .Add(Color.FromArgb(255, 255, 128))
    End With
    DefaultColors.Add(DefaultList3)

    Dim DefaultList4 As New List(Of Color)
    With DefaultList4
      .Add(Color.FromArgb(112, 173, 71))
      .Add(Color.FromArgb(68, 114, 196))
      .Add(Color.FromArgb(255, 192, 0))
      .Add(Color.FromArgb(67, 104, 43))
      .Add(Color.FromArgb(38, 68, 120))
      .Add(Color.FromArgb(153, 115, 0))
    End With
    DefaultColors.Add(DefaultList4)

  End Sub

  Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
  End Sub
End Class
