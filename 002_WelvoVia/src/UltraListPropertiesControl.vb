''' <summary>Settings page of a list: which fields are columns, in which order. Applied when the page leaves its parent.</summary>
Public Class UltraListPropertiesControl
    Inherits BaseDisplayStyleProperties
    Private ReadOnly _List As UltraList
    Private ReadOnly _Component As IDataComponent
    Private lstFields As New CheckedListBox With {.CheckOnClick = True, .Location = New Point(8, 24), .Size = New Size(300, 280), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom}
    Private btnUp As New Button With {.Text = "Up", .Location = New Point(316, 24), .Size = New Size(70, 23)}
    Private btnDown As New Button With {.Text = "Down", .Location = New Point(316, 52), .Size = New Size(70, 23)}
    Private _Loaded As Boolean

    Public Property ExistingColumns As ArrayList

    Public Sub New(ByVal List As UltraList, ByVal Component As IDataComponent)
        _List = List
        _Component = Component
        Me.Size = New Size(400, 310)
        Me.Controls.Add(New Label With {.Text = "Columns:", .Location = New Point(8, 6), .AutoSize = True})
        Me.Controls.Add(lstFields)
        Me.Controls.Add(btnUp)
        Me.Controls.Add(btnDown)
        AddHandler btnUp.Click, Sub() MoveItem(-1)
        AddHandler btnDown.Click, Sub() MoveItem(1)
        AddHandler lstFields.ItemCheck, Sub() SetHasChanged(True)
    End Sub

    ''' <summary>Lists the current columns (checked, in order) followed by the component's other fields.</summary>
    Public Sub LoadItems()
        lstFields.Items.Clear()
        Dim Shown As New List(Of String)
        If ExistingColumns IsNot Nothing Then
            For Each lc As ListColumn In ExistingColumns
                If lc.Field Is Nothing Then Continue For
                lstFields.Items.Add(lc, True)
                Shown.Add(Key(lc.Field))
            Next
        End If
        If _Component IsNot Nothing AndAlso _Component.Fields IsNot Nothing Then
            For Each f As Object In _Component.Fields
                Dim fi As IField = If(TypeOf f Is ListColumn, CType(f, ListColumn).Field, TryCast(f, IField))
                If fi Is Nothing OrElse Shown.Contains(Key(fi)) Then Continue For
                lstFields.Items.Add(New ListColumn(fi, Globals.DefaultColumnWidth), False)
                Shown.Add(Key(fi))
            Next
        End If
        _Loaded = True
        SetHasChanged(False)
    End Sub

    Private Shared Function Key(ByVal f As IField) As String
        Return f.Table & "|" & f.Name
    End Function

    Private Sub MoveItem(ByVal Offset As Integer)
        Dim i As Integer = lstFields.SelectedIndex
        If i < 0 OrElse i + Offset < 0 OrElse i + Offset >= lstFields.Items.Count Then Return
        Dim it As Object = lstFields.Items(i)
        Dim chk As Boolean = lstFields.GetItemChecked(i)
        lstFields.Items.RemoveAt(i)
        lstFields.Items.Insert(i + Offset, it)
        lstFields.SetItemChecked(i + Offset, chk)
        lstFields.SelectedIndex = i + Offset
        SetHasChanged(True)
    End Sub

    ''' <summary>The checked fields, in order.</summary>
    Public Function SelectedColumns() As ArrayList
        Dim Result As New ArrayList
        For i As Integer = 0 To lstFields.Items.Count - 1
            If lstFields.GetItemChecked(i) Then Result.Add(lstFields.Items(i))
        Next
        Return Result
    End Function

    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
        If Me.Parent Is Nothing AndAlso _Loaded AndAlso HasChanged AndAlso _List IsNot Nothing Then
            Dim Cols As ArrayList = SelectedColumns()
            If Cols.Count > 0 Then _List.Columns = Cols
            SetHasChanged(False)
        End If
    End Sub
End Class
