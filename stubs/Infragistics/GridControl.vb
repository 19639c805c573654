' Stand-in for Infragistics.Win.UltraWinGrid.UltraGrid (the control): binds a list through its own property
' descriptors, builds the row model (sort, group-by, filters, summaries) and shows it in a DataGridView (virtual mode).

Namespace Infragistics.Win.UltraWinGrid

    Public MustInherit Class UltraGridBase
        Inherits Control
        Private ReadOnly _layout As UltraGridLayout
        Friend ReadOnly ExpandedPaths As New Dictionary(Of String, Boolean)
        Protected Sub New()
            _layout = New UltraGridLayout(Me)
        End Sub
        Public ReadOnly Property DisplayLayout As UltraGridLayout
            Get
                Return _layout
            End Get
        End Property
        Friend MustOverride Function GetRows() As RowsCollection
        Friend MustOverride Sub InvalidateRows()
        Friend MustOverride Sub RefreshLook()
    End Class

    Public Class UltraGrid
        Inherits UltraGridBase
        Implements ISupportInitialize

        Private _dataSource As Object
        Private _rows As RowsCollection
        Private ReadOnly _view As GridView
        Private _entries As New List(Of GridLine)
        Private _shownColumns As New List(Of UltraGridColumn)
        Private _menuColumn As UltraGridColumn
        Private _refreshPending, _building, _initializing, _userAction As Boolean

        Public Event AfterSortChange As EventHandler(Of BandEventArgs)
        Public Event AfterColPosChanged As EventHandler(Of AfterColPosChangedEventArgs)
        Public Event AfterRowFilterChanged As EventHandler(Of AfterRowFilterChangedEventArgs)
        ''' <summary>
        ''' CellDataError is declared but never raised in this stub, whereas UltraGrid raises it
        ''' when a value entered in a cell cannot be stored.
        ''' </summary>
        Public Event CellDataError As EventHandler(Of CellDataErrorEventArgs)
        Public Event AfterSummaryDialog As EventHandler(Of AfterSummaryDialogEventArgs)
        Public Event DoubleClickCell As EventHandler(Of DoubleClickCellEventArgs)
        Public Event AfterSelectChange As EventHandler(Of AfterSelectChangeEventArgs)

        Public Sub New()
            ' Cells are read-only here, whereas UltraGrid lets the user edit cells unless updating
            ' is turned off in its layout.
            _view = New GridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .ReadOnly = True,
                .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False,
                .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .AutoGenerateColumns = False, .BackgroundColor = SystemColors.Window, .BorderStyle = BorderStyle.None,
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize}
            Controls.Add(_view)
            AddHandler _view.CellValueNeeded, AddressOf View_CellValueNeeded
            AddHandler _view.CellFormatting, AddressOf View_CellFormatting
            AddHandler _view.CellPainting, AddressOf View_CellPainting
            AddHandler _view.ColumnHeaderMouseClick, AddressOf View_HeaderClick
            AddHandler _view.ColumnWidthChanged, AddressOf View_ColumnWidthChanged
            AddHandler _view.CellClick, AddressOf View_CellClick
            AddHandler _view.CellDoubleClick, AddressOf View_CellDoubleClick
            AddHandler _view.SelectionChanged, AddressOf View_SelectionChanged
            AddHandler _view.CellMouseDown, AddressOf View_CellMouseDown
            AddHandler _view.DoubleClick, AddressOf View_DoubleClick
            AddHandler _view.MouseClick, AddressOf View_MouseClick
            AddHandler _view.MouseDown, AddressOf View_MouseDown
            AddHandler _view.KeyDown, Sub(s, e) _userAction = True
            AddHandler _view.BindingContextChanged, Sub(s, e) _userAction = False
            AddHandler _view.LostFocus, Sub(s, e) OnLostFocus(e)
            AddHandler _view.GotFocus, Sub(s, e) OnGotFocus(e)
        End Sub

#Region "Binding"
        Private Function OnHeader() As Boolean
            Dim p = _view.PointToClient(MousePosition)
            Return _view.HitTest(p.X, p.Y).Type = DataGridViewHitTestType.ColumnHeader
        End Function

        Private _bindingList As IBindingList
        ''' <summary>Items added, removed or reset in the bound list: rows are read again, the layout stays.</summary>
        Private Sub Source_ListChanged(sender As Object, e As ListChangedEventArgs)
            If e.ListChangedType = ListChangedType.ItemChanged Then
                InvalidateRows()
            ElseIf e.ListChangedType <> ListChangedType.PropertyDescriptorAdded AndAlso e.ListChangedType <> ListChangedType.PropertyDescriptorDeleted AndAlso e.ListChangedType <> ListChangedType.PropertyDescriptorChanged Then
                DataBind()
            End If
        End Sub
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                DataBind()
            End Set
        End Property

        ''' <summary>Binds the source again: columns from its item properties (the same descriptor instances), one row per item.</summary>
        Public Sub DataBind()
            Dim bands = DisplayLayout.Bands.List
            Dim list As IList = Nothing
            If _bindingList IsNot Nothing Then RemoveHandler _bindingList.ListChanged, AddressOf Source_ListChanged
            _bindingList = Nothing
            If _dataSource IsNot Nothing Then
                Dim raw = ListBindingHelper.GetList(_dataSource)
                list = TryCast(raw, IList)
                If list Is Nothing AndAlso TypeOf raw Is IEnumerable Then
                    list = New ArrayList
                    For Each o In CType(raw, IEnumerable)
                        list.Add(o)
                    Next
                End If
            End If
            If list Is Nothing Then
                bands.Clear()
                bands.Add(New UltraGridBand(DisplayLayout, ""))
                _selected.Rows.List.Clear()
                InvalidateRows()
                Return
            End If
            Dim props = ListBindingHelper.GetListItemProperties(_dataSource)
            ' Properties whose type is a list, other than String, get no column and no child band
            ' here, whereas UltraGrid shows such child lists as child bands.
            Dim descs = props.Cast(Of PropertyDescriptor)().Where(Function(p) Not GetType(IList).IsAssignableFrom(p.PropertyType) OrElse p.PropertyType Is GetType(String)).ToList()
            Dim band As UltraGridBand = If(bands.Count > 0, bands(0), Nothing)
            Dim same = band IsNot Nothing AndAlso band.Columns.Count = descs.Count AndAlso
                descs.Select(Function(d, i) d.Name = band.Columns(i).Key).All(Function(b) b)
            If Not same Then
                bands.Clear()
                band = New UltraGridBand(DisplayLayout, ListBindingHelper.GetListName(_dataSource, Nothing))
                For Each d In descs
                    band.Columns.List.Add(New UltraGridColumn(band, d))
                Next
                bands.Add(band)
                ExpandedPaths.Clear()
            Else
                For i = 0 To descs.Count - 1
                    band.Columns(i).Rebind(descs(i))
                Next
            End If
            band.Items = list
            _bindingList = TryCast(list, IBindingList)
            If _bindingList IsNot Nothing Then AddHandler _bindingList.ListChanged, AddressOf Source_ListChanged
            band.DataRows = New List(Of UltraGridRow)(list.Count)
            For i = 0 To list.Count - 1
                band.DataRows.Add(New UltraGridRow(band, list(i)))
            Next
            _selected.Rows.List.Clear()
            InvalidateRows()
        End Sub
#End Region

#Region "Row model"
        Public ReadOnly Property Rows As RowsCollection
            Get
                Return GetRows()
            End Get
        End Property

        Public ReadOnly Property Selected As New Selected

        Friend Overrides Function GetRows() As RowsCollection
            If _rows Is Nothing Then _rows = BuildRows()
            Return _rows
        End Function

        Friend Overrides Sub InvalidateRows()
            _rows = Nothing
            RefreshLook()
        End Sub

        Private Function BuildRows() As RowsCollection
            If DisplayLayout.Bands.Count = 0 Then Return New RowsCollection(Nothing, Nothing)
            Dim band = DisplayLayout.Bands(0)
            For Each r In band.DataRows
                r.FilteredOut = Not band.ColumnFilters.Passes(r)
            Next
            Dim groupCols = band.GroupByColumns
            Dim order = groupCols.Concat(band.SortedColumns.List.Where(Function(c) Not groupCols.Contains(c))).ToList()
            Dim sorted As IEnumerable(Of UltraGridRow) = band.DataRows
            If order.Count > 0 Then sorted = band.DataRows.OrderBy(Function(r) r, New RowComparer(order))
            Return Group(band, sorted.ToList(), groupCols, 0, Nothing, "")
        End Function

        Private Function Group(band As UltraGridBand, rows As List(Of UltraGridRow), groupCols As List(Of UltraGridColumn), level As Integer, parent As UltraGridGroupByRow, path As String) As RowsCollection
            Dim result As New RowsCollection(band, parent)
            If level >= groupCols.Count Then
                For Each r In rows
                    r.ParentRow = parent
                    r.IndexValue = result.List.Count
                    result.List.Add(r)
                Next
                Return result
            End If
            Dim col = groupCols(level)
            Dim cmp As New RowComparer({col}.ToList())
            Dim start = 0
            While start < rows.Count
                Dim [end] = start + 1
                While [end] < rows.Count AndAlso cmp.Compare(rows(start), rows([end])) = 0
                    [end] += 1
                End While
                Dim first = rows(start).Cells(col)
                Dim p = path & "|" & col.Key & "=" & first.Text
                Dim children As New RowsCollection(band, Nothing)
                Dim g As New UltraGridGroupByRow(band, col, first.Text, children, p)
                g.ParentRow = parent
                children.ParentRowValue = g
                Dim expanded As Boolean
                If ExpandedPaths.TryGetValue(p, expanded) Then g.SetExpandedQuiet(expanded)
                Dim inner = Group(band, rows.GetRange(start, [end] - start), groupCols, level + 1, g, p)
                children.List.AddRange(inner.List)
                For Each c In children.List
                    c.ParentRow = g
                Next
                g.IndexValue = result.List.Count
                result.List.Add(g)
                start = [end]
            End While
            Return result
        End Function

        ''' <summary>Compares rows on several columns: the column's SortComparer receives the two cells, the direction is applied here.</summary>
        Private Class RowComparer
            Implements IComparer(Of UltraGridRow)
            Private ReadOnly _cols As List(Of UltraGridColumn)
            Public Sub New(cols As List(Of UltraGridColumn))
                _cols = cols
            End Sub
            Public Function Compare(x As UltraGridRow, y As UltraGridRow) As Integer Implements IComparer(Of UltraGridRow).Compare
                For Each c In _cols
                    Dim r As Integer
                    If c.SortComparer IsNot Nothing Then
                        r = c.SortComparer.Compare(x.Cells(c), y.Cells(c))
                    Else
                        r = SummarySettings.CompareValues(x.Cells(c).Value, y.Cells(c).Value)
                    End If
                    If r <> 0 Then Return If(c.Descending, -r, r)
                Next
                Return 0
            End Function
        End Class
#End Region

#Region "Display"
        Friend Overrides Sub RefreshLook()
            If _refreshPending OrElse _initializing Then Return
            If IsHandleCreated AndAlso Not IsDisposed Then
                _refreshPending = True
                BeginInvoke(New MethodInvoker(AddressOf RebuildView))
            End If
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            RebuildView()
        End Sub

        ' The grid's font is the font of its cells and headers (Mono's DataGridView keeps the font it was made with).
        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            _view.DefaultCellStyle.Font = Font
            _view.ColumnHeadersDefaultCellStyle.Font = Font
        End Sub

        Private Sub RebuildView()
            _refreshPending = False
            If IsDisposed Then Return
            _building = True
            Try
                Dim band = If(DisplayLayout.Bands.Count > 0, DisplayLayout.Bands(0), Nothing)
                Dim cols = If(band Is Nothing, New List(Of UltraGridColumn), band.Columns.List.Where(Function(c) Not c.Hidden).ToList())
                If Not cols.SequenceEqual(_shownColumns) Then
                    _view.Columns.Clear()
                    For Each c In cols
                        _view.Columns.Add(New DataGridViewTextBoxColumn With {.SortMode = DataGridViewColumnSortMode.Programmatic})
                    Next
                    _shownColumns = cols
                End If
                Dim ov = DisplayLayout.Override
                For i = 0 To cols.Count - 1
                    Dim vc = _view.Columns(i), c = cols(i)
                    vc.HeaderText = c.Header.Caption
                    vc.Width = Math.Max(c.Width, 5)
                    vc.HeaderCell.SortGlyphDirection = If(c.SortIndicator = SortIndicator.Descending, Windows.Forms.SortOrder.Descending,
                        If(c.SortIndicator = SortIndicator.Ascending, Windows.Forms.SortOrder.Ascending, Windows.Forms.SortOrder.None))
                    vc.DefaultCellStyle.Alignment = If(c.CellAppearance.TextHAlign = HAlign.Right, DataGridViewContentAlignment.TopRight, DataGridViewContentAlignment.TopLeft)
                    vc.DefaultCellStyle.WrapMode = If(ov.CellMultiLine = DefaultableBoolean.True OrElse c.CellMultiLine = DefaultableBoolean.True, DataGridViewTriState.True, DataGridViewTriState.False)
                Next
                If ov.HeaderAppearance.BackColor <> Color.Empty Then
                    _view.EnableHeadersVisualStyles = False
                    _view.ColumnHeadersDefaultCellStyle.BackColor = ov.HeaderAppearance.BackColor
                    If ov.HeaderAppearance.ForeColor <> Color.Empty Then _view.ColumnHeadersDefaultCellStyle.ForeColor = ov.HeaderAppearance.ForeColor
                End If
                _view.MultiSelect = ov.SelectTypeRow <> SelectType.Single
                _view.CellBorderStyle = If(ov.BorderStyleCell = UIElementBorderStyle.None, DataGridViewCellBorderStyle.None, DataGridViewCellBorderStyle.Single)
                Dim entries As New List(Of GridLine)
                Dim rows = GetRows()
                GridLine.Flatten(rows, 0, entries, False)
                Dim firstShown = _view.FirstDisplayedScrollingRowIndex
                _entries = entries
                _view.RowCount = 0
                _view.RowCount = entries.Count
                If firstShown > 0 AndAlso firstShown < entries.Count Then
                    Try
                        _view.FirstDisplayedScrollingRowIndex = firstShown
                    Catch ex As InvalidOperationException
                    End Try
                End If
                Dim lines = Math.Max(1, If(ov.RowSizingAutoMaxLines > 0, ov.RowSizingAutoMaxLines, 1))
                If _view.DefaultCellStyle.WrapMode = DataGridViewTriState.True OrElse cols.Any(Function(c) c.CellMultiLine = DefaultableBoolean.True) Then
                    _view.RowTemplate.Height = Font.Height + 6
                End If
                _view.ClearSelection()
                For i = 0 To entries.Count - 1
                    If entries(i).Kind = GridLineKind.Data AndAlso _selected.Rows.List.Contains(entries(i).Row) Then _view.Rows(i).Selected = True
                Next
                If lines > 1 AndAlso entries.Count < 500 Then
                    For i = 0 To entries.Count - 1
                        If entries(i).Kind = GridLineKind.Data Then AutoHeight(i, lines)
                    Next
                End If
            Finally
                _building = False
            End Try
        End Sub

        Private Sub AutoHeight(index As Integer, maxLines As Integer)
            Dim need = 1
            Dim row = _entries(index).Row
            For i = 0 To _shownColumns.Count - 1
                If _view.Columns(i).DefaultCellStyle.WrapMode <> DataGridViewTriState.True Then Continue For
                Dim t = row.Cells(_shownColumns(i)).Text
                If t.Length = 0 Then Continue For
                Dim sz = TextRenderer.MeasureText(t, Font, New Size(Math.Max(10, _view.Columns(i).Width - 4), 0), TextFormatFlags.WordBreak)
                need = Math.Max(need, CInt(Math.Ceiling(sz.Height / CDbl(Font.Height))))
            Next
            _view.Rows(index).Height = Math.Min(need, maxLines) * Font.Height + 6
        End Sub

        Private Sub View_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
            If e.RowIndex >= _entries.Count OrElse e.ColumnIndex >= _shownColumns.Count Then Return
            Dim en = _entries(e.RowIndex), col = _shownColumns(e.ColumnIndex)
            Select Case en.Kind
                Case GridLineKind.Data
                    e.Value = en.Row.Cells(col).Text
                Case GridLineKind.Group
                    If e.ColumnIndex = 0 Then
                        Dim g = CType(en.Row, UltraGridGroupByRow)
                        e.Value = New String(" "c, en.Level * 3) & If(g.Expanded, "[-] ", "[+] ") & g.Description
                    End If
                Case GridLineKind.Summary
                    Dim texts = en.Rows.SummaryValues.List.Where(Function(s) s.SummarySettings.SourceColumn Is col).Select(Function(s) s.SummaryText).ToList()
                    If texts.Count > 0 Then
                        e.Value = String.Join(Environment.NewLine, texts)
                    ElseIf e.ColumnIndex = 0 Then
                        e.Value = SummaryCaption(en.Rows)
                    End If
            End Select
        End Sub

        ''' <summary>The band's footer caption with [GROUPBYROWVALUE] replaced by the group's value.</summary>
        Friend Shared Function SummaryCaption(rows As RowsCollection) As String
            Dim caption = If(rows.Band Is Nothing, "", rows.Band.SummaryFooterCaption)
            If String.IsNullOrEmpty(caption) Then caption = "Summaries"
            Dim g = TryCast(rows.ParentRow, UltraGridGroupByRow)
            Return caption.Replace("[GROUPBYROWVALUE]", If(g Is Nothing, "", g.ValueAsDisplayText)).Trim()
        End Function

        Private Sub View_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
            If e.RowIndex >= _entries.Count Then Return
            Dim en = _entries(e.RowIndex), ov = DisplayLayout.Override
            Select Case en.Kind
                Case GridLineKind.Group
                    Dim a = ov.GroupByRowAppearance
                    e.CellStyle.BackColor = If(a.BackColor = Color.Empty, SystemColors.Control, a.BackColor)
                    If a.ForeColor <> Color.Empty Then e.CellStyle.ForeColor = a.ForeColor
                    e.CellStyle.Font = New Font(Font, FontStyle.Bold)
                    e.CellStyle.WrapMode = DataGridViewTriState.False
                Case GridLineKind.Summary
                    Dim a = ov.SummaryFooterCaptionAppearance
                    If a.BackColor <> Color.Empty Then e.CellStyle.BackColor = a.BackColor
                    If a.ForeColor <> Color.Empty Then e.CellStyle.ForeColor = a.ForeColor
                    e.CellStyle.Alignment = If(ov.SummaryValueAppearance.TextHAlign = HAlign.Left, DataGridViewContentAlignment.TopLeft, DataGridViewContentAlignment.TopRight)
                    If e.ColumnIndex = 0 AndAlso en.Rows.SummaryValues.List.All(Function(s) s.SummarySettings.SourceColumn IsNot _shownColumns(0)) Then e.CellStyle.Alignment = DataGridViewContentAlignment.TopLeft
                    e.CellStyle.WrapMode = DataGridViewTriState.True
                Case GridLineKind.Data
                    If en.Row.Appearance.BackColor <> Color.Empty Then e.CellStyle.BackColor = en.Row.Appearance.BackColor
            End Select
        End Sub

        ''' <summary>Group rows are painted across the whole row width (each cell paints its slice of the text).</summary>
        Private Sub View_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
            Dim en = EntryAt(e.RowIndex)
            If en Is Nothing OrElse en.Kind <> GridLineKind.Group OrElse e.ColumnIndex < 0 Then Return
            Dim a = DisplayLayout.Override.GroupByRowAppearance
            Dim selected = (e.State And DataGridViewElementStates.Selected) <> 0
            Using b As New SolidBrush(If(selected, SystemColors.Highlight, If(a.BackColor = Color.Empty, SystemColors.Control, a.BackColor)))
                e.Graphics.FillRectangle(b, e.CellBounds)
            End Using
            Dim offset = 0
            For i = 0 To e.ColumnIndex - 1
                offset += _view.Columns(i).Width
            Next
            Dim g = CType(en.Row, UltraGridGroupByRow)
            Dim text = New String(" "c, en.Level * 3) & If(g.Expanded, "[-] ", "[+] ") & g.Description
            Dim r As New Rectangle(e.CellBounds.Left - offset, e.CellBounds.Top, _view.Columns.GetColumnsWidth(DataGridViewElementStates.Visible), e.CellBounds.Height)
            Using f As New Font(Font, FontStyle.Bold), tb As New SolidBrush(If(selected, SystemColors.HighlightText, If(a.ForeColor = Color.Empty, SystemColors.ControlText, a.ForeColor))),
                  sf As New StringFormat With {.LineAlignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
                Dim clip = e.Graphics.Clip
                e.Graphics.SetClip(e.CellBounds, Drawing2D.CombineMode.Intersect)
                e.Graphics.DrawString(text, f, tb, New RectangleF(r.X + 2, r.Y, r.Width, r.Height), sf)
                e.Graphics.Clip = clip
            End Using
            e.Handled = True
        End Sub

        Private Function EntryAt(index As Integer) As GridLine
            If index < 0 OrElse index >= _entries.Count Then Return Nothing
            Return _entries(index)
        End Function
#End Region

#Region "User actions"
        Private Sub View_CellClick(sender As Object, e As DataGridViewCellEventArgs)
            Dim en = EntryAt(e.RowIndex)
            If en IsNot Nothing AndAlso en.Kind = GridLineKind.Group Then
                Dim g = CType(en.Row, UltraGridGroupByRow)
                g.Expanded = Not g.Expanded
            End If
        End Sub

        Private Sub View_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            Dim en = EntryAt(e.RowIndex)
            If en Is Nothing OrElse en.Kind <> GridLineKind.Data OrElse e.ColumnIndex < 0 Then Return
            RaiseEvent DoubleClickCell(Me, New DoubleClickCellEventArgs(en.Row.Cells(_shownColumns(e.ColumnIndex))))
        End Sub

        Private Sub View_DoubleClick(sender As Object, e As EventArgs)
            If Not OnHeader() Then OnDoubleClick(e)
        End Sub

        Private Sub View_MouseClick(sender As Object, e As MouseEventArgs)
            If Not OnHeader() Then OnMouseClick(e)
        End Sub

        Private Sub View_MouseDown(sender As Object, e As MouseEventArgs)
            _userAction = True
            OnMouseDown(e)
        End Sub

        Private Sub View_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
            _userAction = True
            If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 Then Return
            If Not _view.Rows(e.RowIndex).Selected Then
                _view.ClearSelection()
                _view.Rows(e.RowIndex).Selected = True
            End If
        End Sub

        ''' <summary>Selection made by the user fills Selected.Rows (the view's own initial selection is undone: no row starts selected).</summary>
        Private Sub View_SelectionChanged(sender As Object, e As EventArgs)
            If _building OrElse _view.KeepingSelection Then Return
            If Not _userAction Then
                _building = True
                _view.ClearSelection()
                _building = False
                Return
            End If
            Dim rows = _view.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index).
                Select(Function(r) EntryAt(r.Index)).Where(Function(en) en IsNot Nothing AndAlso en.Kind = GridLineKind.Data).
                Select(Function(en) en.Row).ToList()
            _selected.Rows.List.Clear()
            _selected.Rows.List.AddRange(rows)
            RaiseEvent AfterSelectChange(Me, New AfterSelectChangeEventArgs(GetType(UltraGridRow)))
        End Sub

        ''' <summary>The view under the grid: a right-click on a selected row keeps the whole selection (Mono's
        ''' DataGridView selects the clicked row, or with Ctrl unselects it, on a right button press too).</summary>
        Private Class GridView
            Inherits DataGridView
            Friend KeepingSelection As Boolean
            Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
                Dim hit = HitTest(e.X, e.Y)
                If e.Button <> MouseButtons.Right OrElse hit.RowIndex < 0 OrElse Not Rows(hit.RowIndex).Selected Then
                    MyBase.OnMouseDown(e)
                    Return
                End If
                Dim kept = SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) r.Index).ToList()
                KeepingSelection = True
                Try
                    MyBase.OnMouseDown(e)
                    ClearSelection()
                    For Each i In kept
                        Rows(i).Selected = True
                    Next
                Finally
                    KeepingSelection = False
                End Try
            End Sub
        End Class

        Private Sub View_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs)
            If _building OrElse e.Column.Index >= _shownColumns.Count Then Return
            Dim col = _shownColumns(e.Column.Index)
            col.Width = e.Column.Width
            RaiseEvent AfterColPosChanged(Me, New AfterColPosChangedEventArgs(PosChanged.Sized, {col.Header}))
        End Sub

        Private Sub View_HeaderClick(sender As Object, e As DataGridViewCellMouseEventArgs)
            If e.ColumnIndex < 0 OrElse e.ColumnIndex >= _shownColumns.Count Then Return
            Dim col = _shownColumns(e.ColumnIndex)
            If e.Button = MouseButtons.Left Then
                If DisplayLayout.Override.HeaderClickAction = HeaderClickAction.Select Then Return
                Dim sorted = col.Band.SortedColumns
                Dim desc = col.SortIndicator = SortIndicator.Ascending
                Dim multi = DisplayLayout.Override.HeaderClickAction <> HeaderClickAction.SortSingle AndAlso (ModifierKeys And Keys.Control) = Keys.Control
                If Not multi Then
                    For Each c In sorted.List.Where(Function(x) Not x.GroupBy AndAlso x IsNot col).ToList()
                        sorted.List.Remove(c)
                    Next
                End If
                sorted.Add(col, desc, col.IsGroupByColumn)
                RaiseEvent AfterSortChange(Me, New BandEventArgs(col.Band))
            ElseIf e.Button = MouseButtons.Right Then
                ShowColumnMenu(col, _view.PointToClient(Cursor.Position))
            End If
        End Sub

        ''' <summary>Column menu: filter by a value, summaries, group-by (the grid's filter, summary and group-by UI).</summary>
        Private Sub ShowColumnMenu(col As UltraGridColumn, at As Point)
            Dim menu As New ContextMenuStrip
            Dim band = col.Band
            _menuColumn = col
            If DisplayLayout.Override.AllowRowFiltering <> DefaultableBoolean.False Then
                Dim filterItem As New ToolStripMenuItem("Filter")
                filterItem.DropDownItems.Add("(All)", Nothing, Sub() SetFilter(col, Nothing, False))
                filterItem.DropDownItems.Add("(Blanks)", Nothing, Sub() SetFilter(col, DBNull.Value, True))
                Dim values = band.DataRows.Select(Function(r) r.Cells(col)).GroupBy(Function(c) c.Text).
                    Where(Function(gp) gp.Key <> "").Take(40).Select(Function(gp) gp.First()).ToList()
                For Each c In values.OrderBy(Function(x) x.Value, Comparer(Of Object).Create(AddressOf SummarySettings.CompareValues))
                    Dim v = c.Text
                    filterItem.DropDownItems.Add(v, Nothing, Sub() SetFilter(col, v, True))
                Next
                menu.Items.Add(filterItem)
            End If
            If DisplayLayout.Override.AllowRowSummaries <> AllowRowSummaries.False Then
                Dim sumItem As New ToolStripMenuItem("Summary")
                Dim numeric = SummarySettings.IsNumericType(col.DataType)
                For Each t As SummaryType In [Enum].GetValues(GetType(SummaryType))
                    If Not numeric AndAlso t <> SummaryType.Count AndAlso DisplayLayout.Override.AllowRowSummaries = AllowRowSummaries.BasedOnDataType Then Continue For
                    Dim tt = t
                    Dim has = band.Summaries.List.Any(Function(s) s.SourceColumn Is col AndAlso s.SummaryType = tt)
                    Dim mi = CType(sumItem.DropDownItems.Add(t.ToString(), Nothing, Sub() ToggleSummary(col, tt)), ToolStripMenuItem)
                    mi.Checked = has
                Next
                menu.Items.Add(sumItem)
            End If
            If DisplayLayout.ViewStyleBand = ViewStyleBand.OutlookGroupBy Then
                If col.IsGroupByColumn Then
                    menu.Items.Add("Ungroup", Nothing, AddressOf Ungroup_Click)
                Else
                    menu.Items.Add("Group By This Column", Nothing, AddressOf GroupBy_Click)
                End If
            End If
            menu.Show(_view, at)
        End Sub

        Private Sub Ungroup_Click(sender As Object, e As EventArgs)
            _menuColumn.Band.SortedColumns.Remove(_menuColumn)
            RaiseEvent AfterSortChange(Me, New BandEventArgs(_menuColumn.Band))
        End Sub

        Private Sub GroupBy_Click(sender As Object, e As EventArgs)
            _menuColumn.Band.SortedColumns.Add(_menuColumn, False, True)
            RaiseEvent AfterSortChange(Me, New BandEventArgs(_menuColumn.Band))
        End Sub

        Private Sub SetFilter(col As UltraGridColumn, value As Object, add As Boolean)
            Dim f = col.Band.ColumnFilters(col)
            f.FilterConditions.Clear()
            If add Then f.FilterConditions.Add(New FilterCondition(FilterComparisionOperator.Equals, value))
            RaiseEvent AfterRowFilterChanged(Me, New AfterRowFilterChangedEventArgs(col, f))
        End Sub

        Private Sub ToggleSummary(col As UltraGridColumn, t As SummaryType)
            Dim band = col.Band
            Dim existing = band.Summaries.List.FirstOrDefault(Function(s) s.SourceColumn Is col AndAlso s.SummaryType = t)
            If existing IsNot Nothing Then
                band.Summaries.Remove(existing)
            Else
                Dim key = col.Key & t.ToString()
                Dim n = 1
                While band.Summaries.List.Any(Function(s) s.Key = key)
                    n += 1
                    key = col.Key & t.ToString() & n
                End While
                band.Summaries.Add(key, t, col)
            End If
            RaiseEvent AfterSummaryDialog(Me, New AfterSummaryDialogEventArgs(col))
        End Sub
#End Region

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _initializing = True
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _initializing = False
            RefreshLook()
        End Sub
    End Class

End Namespace
