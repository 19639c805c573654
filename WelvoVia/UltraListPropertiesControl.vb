''' <summary>
''' Settings page of a list: which fields are columns, in which order, and the list's font, grid lines
''' and maximum row height. Read from the list when the page is loaded, applied when the page leaves
''' its parent.
''' </summary>
Public Class UltraListPropertiesControl
    Private ReadOnly _List As UltraList
    Private ReadOnly _Component As IDataComponent
    Private _Loaded As Boolean
    ' The font chosen on this page; Nothing while the list keeps its own.
    Private _ListFont As Font

    Public Property ExistingColumns As ArrayList

    Public Sub New(ByVal List As UltraList, ByVal Component As IDataComponent)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        _List = List
        _Component = Component
    End Sub

    ''' <summary>
    ''' Lists the current columns (checked, in order) followed by the component's other fields, and
    ''' shows the list's font, grid lines and maximum row height.
    ''' </summary>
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
        If _List IsNot Nothing Then
            lblFont.Text = FontText(_List.ListFont)
            chkShowGridLines.Checked = _List.ShowGridLines
            nudMaxRowHeight.Value = Math.Max(nudMaxRowHeight.Minimum, Math.Min(nudMaxRowHeight.Maximum, _List.MaxRowHeight))
        End If
        _Loaded = True
        SetHasChanged(False)
    End Sub

    Private Shared Function Key(ByVal f As IField) As String
        Return f.Table & "|" & f.Name
    End Function

    Private Shared Function FontText(ByVal f As Font) As String
        If f Is Nothing Then Return ""
        Return f.Name & ", " & f.SizeInPoints & "pt"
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

    Private Sub btnUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUp.Click
        MoveItem(-1)
    End Sub

    Private Sub btnDown_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDown.Click
        MoveItem(1)
    End Sub

    Private Sub lstFields_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles lstFields.ItemCheck
        SetHasChanged(True)
    End Sub

    Private Sub btnFont_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFont.Click
        Using dlg As New FontDialog
            dlg.Font = If(_ListFont, _List.ListFont)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _ListFont = dlg.Font
                lblFont.Text = FontText(_ListFont)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The list keeps its sort as a column's place: the place in Cols of the column it is sorted by
    ''' (-1 when that column is left out).
    ''' </summary>
    Private Function SortedPlace(ByVal Cols As ArrayList) As Integer
        Dim Old As List(Of ListColumn) = ExistingColumns.Cast(Of ListColumn).Where(Function(c) c.Field IsNot Nothing).ToList
        Dim i As Integer = _List.SortColumn
        If i < 0 OrElse i >= Old.Count Then Return i
        Return Cols.IndexOf(Old(i))
    End Function

    ''' <summary>
    ''' Runs when the page is taken off its container: the columns reach the list only when they were
    ''' changed here; font, grid lines and maximum row height are written as the page shows them.
    ''' </summary>
    Private Sub UltraListPropertiesControl_ParentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ParentChanged
        If Me.Parent Is Nothing AndAlso _Loaded AndAlso _List IsNot Nothing Then
            If HasChanged Then
                Dim Cols As ArrayList = SelectedColumns()
                If Cols.Count > 0 Then
                    _List.SortColumn = SortedPlace(Cols)
                    _List.Columns = Cols
                End If
                SetHasChanged(False)
            End If
            If _ListFont IsNot Nothing Then _List.ListFont = _ListFont
            _List.ShowGridLines = chkShowGridLines.Checked
            _List.MaxRowHeight = CInt(nudMaxRowHeight.Value)
        End If
    End Sub
End Class
