' Stand-in for Infragistics.Win.UltraWinGrid (object model): layout, bands, columns, sorting, group-by rows, column
' filters, summaries, rows and cells, computed from the bound list through the source's own property descriptors.

Namespace Infragistics.Win.UltraWinGrid

#Region "Enums"
    Public Enum SortIndicator
        None = 0
        Ascending = 1
        Descending = 2
    End Enum
    Public Enum ViewStyleBand
        Vertical = 0
        OutlookGroupBy = 2
    End Enum
    Public Enum ColumnStyle
        [Default] = 0
        CheckBox = 2
        [Date] = 3
        DateTime = 4
        DateTimeWithSpin = 5
        Time = 6
        [Integer] = 7
        [Double] = 8
        Currency = 9
        URL = 10
    End Enum
    Public Enum SummaryType
        Average = 0
        Sum = 1
        Minimum = 2
        Maximum = 3
        Count = 4
    End Enum
    Public Enum PosChanged
        Moved = 0
        Sized = 2
    End Enum
    Public Enum FilterLogicalOperator
        [And] = 0
        [Or] = 1
    End Enum
    Public Enum FilterComparisionOperator
        Equals = 0
        NotEquals = 1
        LessThan = 2
        LessThanOrEqualTo = 3
        GreaterThan = 4
        GreaterThanOrEqualTo = 5
        [Like] = 6
        Match = 7
        NotLike = 8
        DoesNotMatch = 9
        StartsWith = 11
        DoesNotStartWith = 12
        EndsWith = 13
        DoesNotEndWith = 14
        Contains = 15
        DoesNotContain = 16
    End Enum
    Public Enum LoadStyle
        PreloadRows = 0
        LoadOnDemand = 1
    End Enum
    Public Enum AllowColMoving
        [Default] = 0
        NotAllowed = 1
        WithinBand = 2
    End Enum
    Public Enum AllowColSwapping
        [Default] = 0
        NotAllowed = 1
        WithinBand = 2
    End Enum
    Public Enum AllowRowSummaries
        [Default] = 0
        [False] = 1
        BasedOnDataType = 3
    End Enum
    Public Enum CellClickAction
        [Default] = 0
        RowSelect = 2
    End Enum
    Public Enum HeaderClickAction
        [Default] = 0
        [Select] = 1
        SortSingle = 2
        SortMulti = 3
    End Enum
    Public Enum RowSizing
        [Default] = 0
        AutoFixed = 3
        AutoFree = 4
    End Enum
    Public Enum SelectType
        [Default] = 0
        None = 1
        [Single] = 2
        Extended = 3
    End Enum
    <Flags>
    Public Enum SummaryDisplayAreas
        None = 0
        Bottom = 4
        BottomFixed = 8
        GroupByRowsFooter = 16
        HideDataRowFooters = 64
    End Enum
    Public Enum ScrollBounds
        ScrollToLastItem = 0
    End Enum
    Public Enum ScrollStyle
        [Default] = 0
        Immediate = 1
    End Enum
#End Region

#Region "Layout, override, band"
    Public Class UltraGridLayout
        Private _viewStyleBand As ViewStyleBand = ViewStyleBand.Vertical
        Private _groupByBox As GroupByBox
        Friend Sub New(grid As UltraGridBase)
            _grid = grid
            _override.Layout = Me
            Bands.List.Add(New UltraGridBand(Me, ""))   ' like the library, band 0 exists before any binding
        End Sub
        Public ReadOnly Property Grid As UltraGridBase
        Public ReadOnly Property Bands As New BandsCollection
        Public ReadOnly Property Override As New UltraGridOverride
        Public Property ViewStyleBand As ViewStyleBand
            Get
                Return _viewStyleBand
            End Get
            Set(value As ViewStyleBand)
                If _viewStyleBand = value Then Return
                _viewStyleBand = value
                Changed()
            End Set
        End Property
        Public ReadOnly Property Rows As RowsCollection
            Get
                Return _grid.GetRows()
            End Get
        End Property
        Public ReadOnly Property GroupByBox As GroupByBox
            Get
                If _groupByBox Is Nothing Then _groupByBox = New GroupByBox
                Return _groupByBox
            End Get
        End Property
        Public Property Appearance As Appearance = New Appearance
        Public Property BorderStyle As UIElementBorderStyle
        Public Property CaptionVisible As DefaultableBoolean
        Public Property LoadStyle As LoadStyle
        Public Property MaxColScrollRegions As Integer
        Public Property MaxRowScrollRegions As Integer
        Public Property ScrollBounds As ScrollBounds
        Public Property ScrollStyle As ScrollStyle
        Friend Sub Changed()
            _grid.InvalidateRows()
        End Sub
    End Class

    Public Class GroupByBox
        Public Property Appearance As Appearance = New Appearance
        Public Property BandLabelAppearance As Appearance = New Appearance
        Public Property PromptAppearance As Appearance = New Appearance
        Public Property BorderStyle As UIElementBorderStyle
    End Class

    Public Class UltraGridOverride
        Friend Layout As UltraGridLayout
        Private _maxLines As Integer, _multiLine As DefaultableBoolean
        Private _header, _footerCaption, _groupRow, _summaryValue As Appearance
        Private Shared Function Make(ByRef a As Appearance) As Appearance
            If a Is Nothing Then a = New Appearance
            Return a
        End Function
        Public Property HeaderAppearance As Appearance
            Get
                Return Make(_header)
            End Get
            Set(v As Appearance)
                _header = v
            End Set
        End Property
        Public Property SummaryFooterCaptionAppearance As Appearance
            Get
                Return Make(_footerCaption)
            End Get
            Set(v As Appearance)
                _footerCaption = v
            End Set
        End Property
        Public Property GroupByRowAppearance As Appearance
            Get
                Return Make(_groupRow)
            End Get
            Set(v As Appearance)
                _groupRow = v
            End Set
        End Property
        Public Property SummaryValueAppearance As Appearance
            Get
                Return Make(_summaryValue)
            End Get
            Set(v As Appearance)
                _summaryValue = v
            End Set
        End Property
        ''' <summary>Most lines a row grows to (screen and export).</summary>
        Public Property RowSizingAutoMaxLines As Integer
            Get
                Return _maxLines
            End Get
            Set(v As Integer)
                _maxLines = v
                If Layout IsNot Nothing Then Layout.Grid.RefreshLook()
            End Set
        End Property
        Public Property CellMultiLine As DefaultableBoolean
            Get
                Return _multiLine
            End Get
            Set(v As DefaultableBoolean)
                _multiLine = v
                If Layout IsNot Nothing Then Layout.Grid.RefreshLook()
            End Set
        End Property
        Public Property BorderStyleCell As UIElementBorderStyle
        Public Property BorderStyleRow As UIElementBorderStyle
        Public Property ActiveCellAppearance As Appearance = New Appearance
        Public Property ActiveRowAppearance As Appearance = New Appearance
        Public Property CardAreaAppearance As Appearance = New Appearance
        Public Property CellAppearance As Appearance = New Appearance
        Public Property RowAppearance As Appearance = New Appearance
        Public Property TemplateAddRowAppearance As Appearance = New Appearance
        Public Property AllowColMoving As AllowColMoving
        Public Property AllowColSwapping As AllowColSwapping
        Public Property AllowDelete As DefaultableBoolean
        Public Property AllowUpdate As DefaultableBoolean
        Public Property AllowRowFiltering As DefaultableBoolean = DefaultableBoolean.True
        Public Property AllowRowSummaries As AllowRowSummaries = AllowRowSummaries.BasedOnDataType
        Public Property CellClickAction As CellClickAction
        Public Property CellPadding As Integer
        Public Property HeaderClickAction As HeaderClickAction = HeaderClickAction.SortMulti
        Public Property HeaderStyle As HeaderStyle
        Public Property MaxSelectedCells As Integer
        Public Property RowSelectors As DefaultableBoolean
        Public Property RowSizing As RowSizing
        Public Property SelectTypeCell As SelectType
        Public Property SelectTypeCol As SelectType
        Public Property SelectTypeRow As SelectType = SelectType.Extended
        Public Property SummaryDisplayArea As SummaryDisplayAreas = SummaryDisplayAreas.Bottom Or SummaryDisplayAreas.GroupByRowsFooter
        Public Property WrapHeaderText As DefaultableBoolean
    End Class

    ''' <summary>Base of the grid's collections: a list with Count, an index and a snapshot enumeration.</summary>
    Public MustInherit Class GridItems(Of T)
        Implements IEnumerable
        Friend ReadOnly List As New List(Of T)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return List(index)
            End Get
        End Property
        Private Function GetItemsEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class GridEnumerator(Of T)
        Implements IEnumerator
        Private ReadOnly _items As List(Of T)
        Private _pos As Integer = -1
        Friend Sub New(items As IEnumerable(Of T))
            _items = items.ToList()
        End Sub
        Public ReadOnly Property Current As T
            Get
                Return _items(_pos)
            End Get
        End Property
        Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _pos += 1
            Return _pos < _items.Count
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            _pos = -1
        End Sub
    End Class

    Public Class BandsCollection
        Inherits GridItems(Of UltraGridBand)
        Public ReadOnly Property All As Object()
            Get
                Return List.Cast(Of Object).ToArray()
            End Get
        End Property
    End Class

    Public Class UltraGridBand
        Private ReadOnly _sorted As SortedColumnsCollection
        Private ReadOnly _summaries As SummarySettingsCollection
        Private ReadOnly _filters As ColumnFiltersCollection
        Private _caption As String = ""
        Friend Items As IList
        Friend DataRows As New List(Of UltraGridRow)
        Friend Sub New(layout As UltraGridLayout, key As String)
            _layout = layout
            Me.Key = key
            _columns = New ColumnsCollection(Me)
            _sorted = New SortedColumnsCollection(Me)
            _summaries = New SummarySettingsCollection(Me)
            _filters = New ColumnFiltersCollection(Me)
        End Sub
        Public ReadOnly Property Key As String
        Public ReadOnly Property Layout As UltraGridLayout
        Public ReadOnly Property Columns As ColumnsCollection
        Public ReadOnly Property SortedColumns As SortedColumnsCollection
            Get
                Return _sorted
            End Get
        End Property
        Public ReadOnly Property Summaries As SummarySettingsCollection
            Get
                Return _summaries
            End Get
        End Property
        Public ReadOnly Property ColumnFilters As ColumnFiltersCollection
            Get
                Return _filters
            End Get
        End Property
        ''' <summary>Caption of summary footers; [GROUPBYROWVALUE] stands for the group's value.</summary>
        Public Property SummaryFooterCaption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value
                Changed()
            End Set
        End Property
        Friend Sub Changed()
            _layout.Changed()
        End Sub
        Friend ReadOnly Property GroupByColumns As List(Of UltraGridColumn)
            Get
                If _layout.ViewStyleBand <> ViewStyleBand.OutlookGroupBy Then Return New List(Of UltraGridColumn)
                Return _sorted.List.Where(Function(c) c.IsGroupByColumn).ToList()
            End Get
        End Property
    End Class
#End Region

#Region "Columns"
    Public Class ColumnsCollection
        Inherits GridItems(Of UltraGridColumn)
        Private ReadOnly _band As UltraGridBand
        Friend Sub New(band As UltraGridBand)
            _band = band
        End Sub
        Default Public Overloads ReadOnly Property Item(key As String) As UltraGridColumn
            Get
                Dim c = List.FirstOrDefault(Function(x) String.Equals(x.Key, key, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New ArgumentException("Key not found: " & key, NameOf(key))
                Return c
            End Get
        End Property
        Public ReadOnly Property All As Object()
            Get
                Return List.Cast(Of Object).ToArray()
            End Get
        End Property
        Public Function GetEnumerator() As ColumnEnumerator
            Return New ColumnEnumerator(List)
        End Function
    End Class

    Public Class ColumnEnumerator
        Inherits GridEnumerator(Of UltraGridColumn)
        Friend Sub New(items As IEnumerable(Of UltraGridColumn))
            MyBase.New(items)
        End Sub
    End Class

    Public Class UltraGridColumn
        Private ReadOnly _band As UltraGridBand
        Private _descriptor As PropertyDescriptor
        Private _cellAppearance As Appearance
        Private _width As Integer = 100
        Private _hidden As Boolean
        Private _format As String
        Private _style As ColumnStyle
        Private _comparer As IComparer
        Friend Descending As Boolean
        Friend GroupBy As Boolean
        Friend Sub New(band As UltraGridBand, descriptor As PropertyDescriptor)
            _band = band
            _descriptor = descriptor
            _header = New ColumnHeader(Me)
        End Sub
        Friend Sub Rebind(descriptor As PropertyDescriptor)
            _descriptor = descriptor
        End Sub
        Public ReadOnly Property Band As UltraGridBand
            Get
                Return _band
            End Get
        End Property
        ''' <summary>The very descriptor the data source exposes.</summary>
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor
            Get
                Return _descriptor
            End Get
        End Property
        Public ReadOnly Property Key As String
            Get
                Return _descriptor.Name
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return _band.Columns.List.IndexOf(Me)
            End Get
        End Property
        Public ReadOnly Property DataType As Type
            Get
                Return _descriptor.PropertyType
            End Get
        End Property
        Public ReadOnly Property Header As ColumnHeader
        Public ReadOnly Property CellAppearance As Appearance
            Get
                If _cellAppearance Is Nothing Then _cellAppearance = New Appearance
                Return _cellAppearance
            End Get
        End Property
        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                If _width = value Then Return
                _width = value
                _band.Layout.Grid.RefreshLook()
            End Set
        End Property
        Public Property Hidden As Boolean
            Get
                Return _hidden
            End Get
            Set(value As Boolean)
                _hidden = value
                _band.Changed()
            End Set
        End Property
        ''' <summary>.NET format string applied to the cell values (Cell.Text).</summary>
        Public Property Format As String
            Get
                Return _format
            End Get
            Set(value As String)
                _format = value
                _band.Changed()
            End Set
        End Property
        Public Property Style As ColumnStyle
            Get
                Return _style
            End Get
            Set(value As ColumnStyle)
                _style = value
                _band.Changed()
            End Set
        End Property
        Public Property CellMultiLine As DefaultableBoolean
        ''' <summary>Compares two UltraGridCell objects; the direction is applied by the grid.</summary>
        Public Property SortComparer As IComparer
            Get
                Return _comparer
            End Get
            Set(value As IComparer)
                _comparer = value
                _band.Changed()
            End Set
        End Property
        Public ReadOnly Property IsGroupByColumn As Boolean
            Get
                Return GroupBy AndAlso _band.SortedColumns.List.Contains(Me)
            End Get
        End Property
        Public Property SortIndicator As SortIndicator
            Get
                If Not _band.SortedColumns.List.Contains(Me) Then Return SortIndicator.None
                Return If(Descending, SortIndicator.Descending, SortIndicator.Ascending)
            End Get
            Set(value As SortIndicator)
                If value = SortIndicator.Ascending OrElse value = SortIndicator.Descending Then
                    Descending = (value = SortIndicator.Descending)
                    If Not _band.SortedColumns.List.Contains(Me) Then _band.SortedColumns.List.Add(Me)
                ElseIf Not GroupBy Then
                    _band.SortedColumns.List.Remove(Me)
                End If
                _band.Changed()
            End Set
        End Property

        ''' <summary>Display text of a value in this column (Format and Style applied).</summary>
        Friend Function FormatValue(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Dim f = TryCast(value, IFormattable)
            If f IsNot Nothing Then
                If Not String.IsNullOrEmpty(_format) Then Return f.ToString(_format, CultureInfo.CurrentCulture)
                If TypeOf value Is Date Then
                    Select Case _style
                        Case ColumnStyle.Date : Return CDate(value).ToString("d")
                        Case ColumnStyle.Time : Return CDate(value).ToString("t")
                        Case ColumnStyle.DateTime, ColumnStyle.DateTimeWithSpin : Return CDate(value).ToString("g")
                    End Select
                    If CDate(value).TimeOfDay = TimeSpan.Zero Then Return CDate(value).ToString("d")
                End If
            End If
            Return value.ToString()
        End Function
    End Class

    Public Class ColumnHeader
        Private ReadOnly _column As UltraGridColumn
        Private _caption As String
        Private _appearance As Appearance
        Friend Sub New(column As UltraGridColumn)
            _column = column
        End Sub
        Public ReadOnly Property Column As UltraGridColumn
            Get
                Return _column
            End Get
        End Property
        Public Property Caption As String
            Get
                If _caption IsNot Nothing Then Return _caption
                Return _column.PropertyDescriptor.DisplayName
            End Get
            Set(value As String)
                _caption = value
                _column.Band.Layout.Grid.RefreshLook()
            End Set
        End Property
        Public ReadOnly Property Appearance As Appearance
            Get
                If _appearance Is Nothing Then _appearance = New Appearance
                Return _appearance
            End Get
        End Property
    End Class

    ''' <summary>Sorted and group-by columns, in order (group-by columns included).</summary>
    Public Class SortedColumnsCollection
        Inherits GridItems(Of UltraGridColumn)
        Private ReadOnly _band As UltraGridBand
        Friend Sub New(band As UltraGridBand)
            _band = band
        End Sub
        Public Function Add(key As String, descending As Boolean, groupBy As Boolean) As UltraGridColumn
            Return Add(_band.Columns(key), descending, groupBy)
        End Function
        Public Function Add(column As UltraGridColumn, descending As Boolean) As UltraGridColumn
            Return Add(column, descending, False)
        End Function
        Public Function Add(column As UltraGridColumn, descending As Boolean, groupBy As Boolean) As UltraGridColumn
            column.Descending = descending
            column.GroupBy = groupBy
            If Not List.Contains(column) Then List.Add(column)
            _band.Changed()
            Return column
        End Function
        Public Sub Remove(column As UltraGridColumn)
            List.Remove(column)
            column.GroupBy = False
            _band.Changed()
        End Sub
    End Class
#End Region

#Region "Summaries"
    Public Class SummarySettingsCollection
        Inherits GridItems(Of SummarySettings)
        Private ReadOnly _band As UltraGridBand
        Friend Sub New(band As UltraGridBand)
            _band = band
        End Sub
        Public Function Add(key As String, summaryType As SummaryType, sourceColumn As UltraGridColumn) As SummarySettings
            Dim s As New SummarySettings(_band, key, summaryType, sourceColumn)
            List.Add(s)
            _band.Changed()
            Return s
        End Function
        Public Sub Remove(settings As SummarySettings)
            List.Remove(settings)
            _band.Changed()
        End Sub
    End Class

    Public Class SummarySettings
        Private ReadOnly _band As UltraGridBand
        Private _format As String
        Friend Sub New(band As UltraGridBand, key As String, type As SummaryType, column As UltraGridColumn)
            _band = band
            Me.Key = key
            SummaryType = type
            SourceColumn = column
            _format = type.ToString() & " = {0}"
        End Sub
        Public ReadOnly Property Key As String
        Public ReadOnly Property SummaryType As SummaryType
        Public ReadOnly Property SourceColumn As UltraGridColumn
        ''' <summary>Composite format turning the value into SummaryText, e.g. "S: {0:#,##0.00}".</summary>
        Public Property DisplayFormat As String
            Get
                Return _format
            End Get
            Set(value As String)
                _format = value
                _band.Changed()
            End Set
        End Property

        Friend Function Compute(rows As IEnumerable(Of UltraGridRow)) As Object
            Dim values = rows.Select(Function(r) r.Cells(SourceColumn).Value).
                Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
            Select Case SummaryType
                Case SummaryType.Count
                    Return rows.Count()
                Case SummaryType.Minimum, SummaryType.Maximum
                    If values.Count = 0 Then Return Nothing
                    Dim best = values(0)
                    For Each v In values
                        Dim c = CompareValues(v, best)
                        If (SummaryType = SummaryType.Minimum AndAlso c < 0) OrElse (SummaryType = SummaryType.Maximum AndAlso c > 0) Then best = v
                    Next
                    Return best
                Case Else
                    Dim sum As Decimal = 0, n As Integer = 0
                    For Each v In values
                        Dim d As Decimal
                        If TypeOf v Is Boolean Then
                            d = If(CBool(v), 1D, 0D)
                        ElseIf Not Decimal.TryParse(Convert.ToString(v, CultureInfo.CurrentCulture), NumberStyles.Any, CultureInfo.CurrentCulture, d) Then
                            Continue For
                        End If
                        sum += d
                        n += 1
                    Next
                    If SummaryType = SummaryType.Sum Then Return sum
                    Return If(n = 0, 0D, sum / n)
            End Select
        End Function

        Friend Shared Function CompareValues(a As Object, b As Object) As Integer
            Dim an = a Is Nothing OrElse TypeOf a Is DBNull, bn = b Is Nothing OrElse TypeOf b Is DBNull
            If an OrElse bn Then Return If(an, 0, 1) - If(bn, 0, 1)
            If a.GetType() Is b.GetType() AndAlso TypeOf a Is IComparable Then Return CType(a, IComparable).CompareTo(b)
            Dim da, db As Double
            If IsNumericValue(a) AndAlso IsNumericValue(b) Then
                da = Convert.ToDouble(a)
                db = Convert.ToDouble(b)
                Return da.CompareTo(db)
            End If
            Return String.Compare(a.ToString(), b.ToString(), StringComparison.CurrentCultureIgnoreCase)
        End Function

        Friend Shared Function IsNumericValue(v As Object) As Boolean
            Return IsNumericType(v.GetType())
        End Function

        Friend Shared Function IsNumericType(t As Type) As Boolean
            If t Is Nothing Then Return False
            t = If(Nullable.GetUnderlyingType(t), t)
            Select Case Type.GetTypeCode(t)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
            End Select
            Return False
        End Function
    End Class

    Public Class SummaryValue
        Friend Sub New(settings As SummarySettings, value As Object)
            SummarySettings = settings
            Me.Value = value
        End Sub
        Public ReadOnly Property SummarySettings As SummarySettings
        Public ReadOnly Property Value As Object
        Public ReadOnly Property SummaryText As String
            Get
                Try
                    Return String.Format(CultureInfo.CurrentCulture, SummarySettings.DisplayFormat, Value)
                Catch ex As FormatException
                    Return Convert.ToString(Value)
                End Try
            End Get
        End Property
    End Class

    Public Class SummaryValuesCollection
        Inherits GridItems(Of SummaryValue)
    End Class
#End Region

#Region "Filters"
    Public Class ColumnFiltersCollection
        Implements IEnumerable
        Private ReadOnly _band As UltraGridBand
        Private ReadOnly _filters As New Dictionary(Of UltraGridColumn, ColumnFilter)
        Friend Sub New(band As UltraGridBand)
            _band = band
        End Sub
        Default Public ReadOnly Property Item(column As UltraGridColumn) As ColumnFilter
            Get
                Dim f As ColumnFilter = Nothing
                If Not _filters.TryGetValue(column, f) Then
                    f = New ColumnFilter(column)
                    _filters(column) = f
                End If
                Return f
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _band.Columns.List.Select(Function(c) Item(c)).ToList().GetEnumerator()
        End Function
        Friend Function Passes(row As UltraGridRow) As Boolean
            For Each f In _filters.Values
                If Not f.Passes(row) Then Return False
            Next
            Return True
        End Function
    End Class

    Public Class ColumnFilter
        Private ReadOnly _column As UltraGridColumn
        Private ReadOnly _conditions As FilterConditionsCollection
        Private _op As FilterLogicalOperator
        Friend Sub New(column As UltraGridColumn)
            _column = column
            _conditions = New FilterConditionsCollection(column.Band)
        End Sub
        Public ReadOnly Property Column As UltraGridColumn
            Get
                Return _column
            End Get
        End Property
        Public ReadOnly Property FilterConditions As FilterConditionsCollection
            Get
                Return _conditions
            End Get
        End Property
        Public Property LogicalOperator As FilterLogicalOperator
            Get
                Return _op
            End Get
            Set(value As FilterLogicalOperator)
                _op = value
                _column.Band.Changed()
            End Set
        End Property
        Friend Function Passes(row As UltraGridRow) As Boolean
            If _conditions.Count = 0 Then Return True
            Dim cell = row.Cells(_column)
            If _op = FilterLogicalOperator.Or Then Return _conditions.List.Any(Function(c) c.Matches(cell))
            Return _conditions.List.All(Function(c) c.Matches(cell))
        End Function
    End Class

    Public Class FilterConditionsCollection
        Inherits GridItems(Of FilterCondition)
        Private ReadOnly _band As UltraGridBand
        Friend Sub New(band As UltraGridBand)
            _band = band
        End Sub
        Public Function Add(condition As FilterCondition) As Integer
            List.Add(condition)
            _band.Changed()
            Return List.Count - 1
        End Function
        Public Sub Clear()
            List.Clear()
            _band.Changed()
        End Sub
    End Class

    Public Class FilterCondition
        Public Sub New(comparisionOperator As FilterComparisionOperator, compareValue As Object)
            Me.ComparisionOperator = comparisionOperator
            Me.CompareValue = compareValue
        End Sub
        Public ReadOnly Property ComparisionOperator As FilterComparisionOperator
        Public ReadOnly Property CompareValue As Object

        ''' <summary>Tests a cell: typed comparison when the compare value converts to the cell's type, else text.</summary>
        Friend Function Matches(cell As UltraGridCell) As Boolean
            Dim v = cell.Value
            Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "")
            If CompareValue Is Nothing OrElse TypeOf CompareValue Is DBNull Then
                Select Case ComparisionOperator
                    Case FilterComparisionOperator.NotEquals : Return Not isNull
                    Case Else : Return isNull
                End Select
            End If
            Dim cmpText = Convert.ToString(CompareValue, CultureInfo.CurrentCulture)
            Dim texts = {cell.Text, Convert.ToString(v, CultureInfo.CurrentCulture)}
            Dim ci = StringComparison.CurrentCultureIgnoreCase
            Select Case ComparisionOperator
                Case FilterComparisionOperator.Equals
                    Return Not isNull AndAlso (texts.Any(Function(t) String.Equals(t, cmpText, ci)) OrElse TypedCompare(v) = 0)
                Case FilterComparisionOperator.NotEquals
                    Return isNull OrElse Not (texts.Any(Function(t) String.Equals(t, cmpText, ci)) OrElse TypedCompare(v) = 0)
                Case FilterComparisionOperator.LessThan : Return Not isNull AndAlso Ordered(v, cmpText) < 0
                Case FilterComparisionOperator.LessThanOrEqualTo : Return Not isNull AndAlso Ordered(v, cmpText) <= 0
                Case FilterComparisionOperator.GreaterThan : Return Not isNull AndAlso Ordered(v, cmpText) > 0
                Case FilterComparisionOperator.GreaterThanOrEqualTo : Return Not isNull AndAlso Ordered(v, cmpText) >= 0
                Case FilterComparisionOperator.Like : Return texts.Any(Function(t) LikeText(t, cmpText))
                Case FilterComparisionOperator.NotLike : Return Not texts.Any(Function(t) LikeText(t, cmpText))
                Case FilterComparisionOperator.Match : Return texts.Any(Function(t) System.Text.RegularExpressions.Regex.IsMatch(t, cmpText, System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                Case FilterComparisionOperator.DoesNotMatch : Return Not texts.Any(Function(t) System.Text.RegularExpressions.Regex.IsMatch(t, cmpText, System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                Case FilterComparisionOperator.StartsWith : Return texts.Any(Function(t) t.StartsWith(cmpText, ci))
                Case FilterComparisionOperator.DoesNotStartWith : Return Not texts.Any(Function(t) t.StartsWith(cmpText, ci))
                Case FilterComparisionOperator.EndsWith : Return texts.Any(Function(t) t.EndsWith(cmpText, ci))
                Case FilterComparisionOperator.DoesNotEndWith : Return Not texts.Any(Function(t) t.EndsWith(cmpText, ci))
                Case FilterComparisionOperator.Contains : Return texts.Any(Function(t) t.IndexOf(cmpText, ci) >= 0)
                Case FilterComparisionOperator.DoesNotContain : Return Not texts.Any(Function(t) t.IndexOf(cmpText, ci) >= 0)
            End Select
            Return True
        End Function

        Private Shared Function LikeText(t As String, pattern As String) As Boolean
            Return t.ToUpperInvariant() Like pattern.ToUpperInvariant()
        End Function

        ''' <summary>Compares the cell value with the compare value converted to the value's type; Nothing if it does not convert.</summary>
        Private Function TypedCompare(v As Object) As Integer?
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            Try
                Dim c As Object
                If TypeOf v Is Boolean Then
                    Dim s = Convert.ToString(CompareValue).Trim().ToLowerInvariant()
                    If s = "yes" OrElse s = "1" Then s = "true"
                    If s = "no" OrElse s = "0" Then s = "false"
                    c = Boolean.Parse(s)
                ElseIf TypeOf v Is Guid Then
                    c = New Guid(Convert.ToString(CompareValue))
                Else
                    c = Convert.ChangeType(CompareValue, v.GetType(), CultureInfo.CurrentCulture)
                End If
                Return CType(v, IComparable).CompareTo(c)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Function Ordered(v As Object, cmpText As String) As Integer
            Dim t = TypedCompare(v)
            If t.HasValue Then Return t.Value
            Return String.Compare(Convert.ToString(v, CultureInfo.CurrentCulture), cmpText, StringComparison.CurrentCultureIgnoreCase)
        End Function
    End Class
#End Region

#Region "Rows and cells"
    Public Class RowsCollection
        Inherits GridItems(Of UltraGridRow)
        Private ReadOnly _band As UltraGridBand
        Private _summaries As SummaryValuesCollection
        Friend Sub New(band As UltraGridBand, parentRow As UltraGridGroupByRow)
            _band = band
            ParentRowValue = parentRow
        End Sub
        Friend ParentRowValue As UltraGridRow
        Public ReadOnly Property ParentRow As UltraGridRow
            Get
                Return ParentRowValue
            End Get
        End Property
        Public ReadOnly Property Band As UltraGridBand
            Get
                Return _band
            End Get
        End Property
        Public ReadOnly Property IsGroupByRows As Boolean
            Get
                Return List.Count > 0 AndAlso List(0).IsGroupByRow
            End Get
        End Property
        ''' <summary>Data rows below this collection (through group rows), in display order.</summary>
        Friend Iterator Function DataRows() As IEnumerable(Of UltraGridRow)
            For Each r In List
                If r.IsGroupByRow Then
                    For Each d In CType(r, UltraGridGroupByRow).Rows.DataRows()
                        Yield d
                    Next
                Else
                    Yield r
                End If
            Next
        End Function
        Public Function GetFilteredInNonGroupByRows() As UltraGridRow()
            Return DataRows().Where(Function(r) Not r.HiddenResolved).ToArray()
        End Function
        Public ReadOnly Property FilteredInNonGroupByRowCount As Integer
            Get
                Return DataRows().Count(Function(r) Not r.HiddenResolved)
            End Get
        End Property
        ''' <summary>Visible data rows below this collection, plus the summary footer row when there is one.</summary>
        Public ReadOnly Property VisibleRowCount As Integer
            Get
                Return FilteredInNonGroupByRowCount + If(SummaryValues.Count > 0, 1, 0)
            End Get
        End Property
        ''' <summary>Summaries of this collection's rows that pass the filters (grand totals at the top, per group below).</summary>
        Public ReadOnly Property SummaryValues As SummaryValuesCollection
            Get
                If _summaries Is Nothing Then
                    _summaries = New SummaryValuesCollection
                    If _band IsNot Nothing Then
                        Dim rows = GetFilteredInNonGroupByRows()
                        For Each s In _band.Summaries.List
                            _summaries.List.Add(New SummaryValue(s, s.Compute(rows)))
                        Next
                    End If
                End If
                Return _summaries
            End Get
        End Property
        Public Sub ExpandAll(recursive As Boolean)
            SetExpanded(True, recursive)
        End Sub
        Public Sub CollapseAll(recursive As Boolean)
            SetExpanded(False, recursive)
        End Sub
        Private Sub SetExpanded(value As Boolean, recursive As Boolean)
            For Each r In List.OfType(Of UltraGridGroupByRow)()
                r.SetExpandedQuiet(value)
                If recursive Then r.Rows.SetExpanded(value, True)
            Next
            If _band IsNot Nothing Then _band.Layout.Grid.RefreshLook()
        End Sub
        Public Function GetEnumerator() As RowEnumerator
            Return New RowEnumerator(List)
        End Function
    End Class

    Public Class RowEnumerator
        Inherits GridEnumerator(Of UltraGridRow)
        Friend Sub New(items As IEnumerable(Of UltraGridRow))
            MyBase.New(items)
        End Sub
    End Class

    Public Class UltraGridRow
        Private ReadOnly _band As UltraGridBand
        Private _cells As CellsCollection
        Private _appearance As Appearance
        Friend Sub New(band As UltraGridBand, listObject As Object)
            _band = band
            _listObject = listObject
        End Sub
        Public ReadOnly Property Band As UltraGridBand
            Get
                Return _band
            End Get
        End Property
        ''' <summary>The bound list item.</summary>
        Public ReadOnly Property ListObject As Object
        ''' <summary>Position in the parent rows collection.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return IndexValue
            End Get
        End Property
        Friend IndexValue As Integer
        Friend FilteredOut As Boolean
        Public Overridable ReadOnly Property HiddenResolved As Boolean
            Get
                Return FilteredOut
            End Get
        End Property
        Public Overridable ReadOnly Property IsGroupByRow As Boolean
            Get
                Return False
            End Get
        End Property
        Public Property ParentRow As UltraGridRow
        Public Overridable ReadOnly Property Cells As CellsCollection
            Get
                If _cells Is Nothing Then _cells = New CellsCollection(Me)
                Return _cells
            End Get
        End Property
        Public ReadOnly Property Appearance As Appearance
            Get
                If _appearance Is Nothing Then _appearance = New Appearance
                Return _appearance
            End Get
        End Property
        Friend Sub ResetAppearance()
            _appearance = Nothing
        End Sub
    End Class

    Public Class UltraGridGroupByRow
        Inherits UltraGridRow
        Private _expanded As Boolean
        Friend Sub New(band As UltraGridBand, column As UltraGridColumn, text As String, rows As RowsCollection, path As String)
            MyBase.New(band, Nothing)
            Me.Column = column
            ValueAsDisplayText = text
            Me.Rows = rows
            Me.Path = path
        End Sub
        Friend ReadOnly Path As String
        Public ReadOnly Property Column As UltraGridColumn
        Public ReadOnly Property ValueAsDisplayText As String
        Public ReadOnly Property Rows As RowsCollection
        Public ReadOnly Property Description As String
            Get
                Return Column.Header.Caption & ": " & ValueAsDisplayText & " (" & Rows.FilteredInNonGroupByRowCount & " items)"
            End Get
        End Property
        Public Overrides ReadOnly Property IsGroupByRow As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property Cells As CellsCollection
            Get
                Return Nothing
            End Get
        End Property
        Public Overrides ReadOnly Property HiddenResolved As Boolean
            Get
                Return Rows.FilteredInNonGroupByRowCount = 0
            End Get
        End Property
        Public Property Expanded As Boolean
            Get
                Return _expanded
            End Get
            Set(value As Boolean)
                SetExpandedQuiet(value)
                Band.Layout.Grid.RefreshLook()
            End Set
        End Property
        Friend Sub SetExpandedQuiet(value As Boolean)
            _expanded = value
            Band.Layout.Grid.ExpandedPaths(Path) = value
        End Sub
    End Class

    Public Class CellsCollection
        Private ReadOnly _row As UltraGridRow
        Private ReadOnly _cells As New Dictionary(Of UltraGridColumn, UltraGridCell)
        Friend Sub New(row As UltraGridRow)
            _row = row
        End Sub
        Default Public ReadOnly Property Item(column As UltraGridColumn) As UltraGridCell
            Get
                Dim c As UltraGridCell = Nothing
                If Not _cells.TryGetValue(column, c) Then
                    c = New UltraGridCell(_row, column)
                    _cells(column) = c
                End If
                Return c
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As UltraGridCell
            Get
                Return Item(_row.Band.Columns(index))
            End Get
        End Property
    End Class

    Public Class UltraGridCell
        Private ReadOnly _row As UltraGridRow
        Private ReadOnly _column As UltraGridColumn
        Friend Sub New(row As UltraGridRow, column As UltraGridColumn)
            _row = row
            _column = column
        End Sub
        Public ReadOnly Property Row As UltraGridRow
            Get
                Return _row
            End Get
        End Property
        Public ReadOnly Property Column As UltraGridColumn
            Get
                Return _column
            End Get
        End Property
        ''' <summary>The raw value read through the column's property descriptor.</summary>
        Public Property Value As Object
            Get
                Try
                    Return _column.PropertyDescriptor.GetValue(_row.ListObject)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
            Set(value As Object)
                _column.PropertyDescriptor.SetValue(_row.ListObject, value)
                _column.Band.Changed()
            End Set
        End Property
        ''' <summary>
        ''' Unlike the library, where OriginalValue is the value the cell held before the current
        ''' edit, this stub returns the current Value, so it always equals Value, even after a write
        ''' through the Value setter.
        ''' </summary>
        Public ReadOnly Property OriginalValue As Object
            Get
                Return Value
            End Get
        End Property
        ''' <summary>The display text: the value formatted by the column's Format and Style.</summary>
        Public ReadOnly Property Text As String
            Get
                Return _column.FormatValue(Value)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The library's Selected object also exposes the selected Cells and Columns; this stub carries
    ''' only Rows, and nothing in this file adds to or removes from that list.
    ''' </summary>
    Public Class Selected
        Public ReadOnly Property Rows As New SelectedRowsCollection
    End Class

    Public Class SelectedRowsCollection
        Inherits GridItems(Of UltraGridRow)
        Public Function GetEnumerator() As RowEnumerator
            Return New RowEnumerator(List)
        End Function
    End Class
#End Region

#Region "Flattened view (screen and exporters)"
    Friend Enum GridLineKind
        Group
        Data
        Summary
    End Enum

    ''' <summary>One displayed line: a group row, a data row or a summary footer of a rows collection.</summary>
    Friend Class GridLine
        Public Kind As GridLineKind
        Public Row As UltraGridRow
        Public Rows As RowsCollection
        Public Level As Integer

        ''' <summary>Lines of the rows that pass the filters, group footers when the summary area asks for them, grand footer last.</summary>
        Public Shared Sub Flatten(rows As RowsCollection, level As Integer, lines As List(Of GridLine), expandAll As Boolean)
            For Each r In rows.List
                If r.HiddenResolved Then Continue For
                If r.IsGroupByRow Then
                    Dim g = CType(r, UltraGridGroupByRow)
                    lines.Add(New GridLine With {.Kind = GridLineKind.Group, .Row = g, .Rows = g.Rows, .Level = level})
                    If g.Expanded OrElse expandAll Then Flatten(g.Rows, level + 1, lines, expandAll)
                Else
                    lines.Add(New GridLine With {.Kind = GridLineKind.Data, .Row = r, .Rows = rows, .Level = level})
                End If
            Next
            If rows.SummaryValues.Count = 0 OrElse rows.Band Is Nothing Then Return
            Dim area = rows.Band.Layout.Override.SummaryDisplayArea
            If level = 0 OrElse (area And SummaryDisplayAreas.GroupByRowsFooter) <> 0 Then
                lines.Add(New GridLine With {.Kind = GridLineKind.Summary, .Rows = rows, .Row = rows.ParentRow, .Level = level})
            End If
        End Sub

        ''' <summary>Summary texts of this footer line for one column (several joined by new lines).</summary>
        Public Function SummaryTextFor(column As UltraGridColumn) As String
            Return String.Join(Environment.NewLine, Rows.SummaryValues.List.Where(Function(s) s.SummarySettings.SourceColumn Is column).Select(Function(s) s.SummaryText))
        End Function
    End Class
#End Region

#Region "Event arguments"
    Public Class BandEventArgs
        Inherits EventArgs
        Public Sub New(band As UltraGridBand)
            Me.Band = band
        End Sub
        Public ReadOnly Property Band As UltraGridBand
    End Class
    Public Class AfterColPosChangedEventArgs
        Inherits EventArgs
        Public Sub New(posChanged As PosChanged, columnHeaders As ColumnHeader())
            Me.PosChanged = posChanged
            Me.ColumnHeaders = columnHeaders
        End Sub
        Public ReadOnly Property PosChanged As PosChanged
        Public ReadOnly Property ColumnHeaders As ColumnHeader()
    End Class
    Public Class AfterRowFilterChangedEventArgs
        Inherits EventArgs
        Public Sub New(column As UltraGridColumn, newColumnFilter As ColumnFilter)
            Me.Column = column
            Me.NewColumnFilter = newColumnFilter
        End Sub
        Public ReadOnly Property Column As UltraGridColumn
        Public ReadOnly Property NewColumnFilter As ColumnFilter
    End Class
    ''' <summary>
    ''' The library's CellDataErrorEventArgs carries flags such as RaiseErrorEvent,
    ''' RestoreOriginalValue and StayInEditMode that a handler sets to steer the grid; this stub
    ''' class has no members at all, so a handler can neither read nor set them.
    ''' </summary>
    Public Class CellDataErrorEventArgs
        Inherits EventArgs
    End Class
    Public Class AfterSummaryDialogEventArgs
        Inherits EventArgs
        Public Sub New(column As UltraGridColumn)
            Me.Column = column
        End Sub
        Public ReadOnly Property Column As UltraGridColumn
    End Class
    Public Class DoubleClickCellEventArgs
        Inherits EventArgs
        Public Sub New(cell As UltraGridCell)
            Me.Cell = cell
        End Sub
        Public ReadOnly Property Cell As UltraGridCell
    End Class
    Public Class AfterSelectChangeEventArgs
        Inherits EventArgs
        Public Sub New(type As Type)
            Me.Type = type
        End Sub
        Public ReadOnly Property Type As Type
    End Class
#End Region

End Namespace
