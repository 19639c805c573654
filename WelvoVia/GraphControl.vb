' Renders a panel's items as a dotnetCHARTING chart and lets users drill into a clicked wedge or
' legend entry. RefreshDisplay groups items into a category, group and items table, orders the
' keys with the overridable CategorySort and GroupSort, which use the nested GraphSort comparer,
' then builds one series per category and one element per group. Each element's Y value is a
' count, sum or average of ValueField, and each element keeps its item list for Chart1_Click to
' open in a new panel with the drill-down display style. Settings live in fields and are pushed to
' Chart1 by the property setters; InnerSerialize and InnerDeserialize round-trip them as XML, with
' overridable hooks for fields and extra data. Print and GetChartImage render the same chart to a
' bitmap sized from the print options.
Imports System.Xml
Imports dotnetCHARTING.WinForms

Public Class GraphControl
    Inherits BaseDisplayStyle

    ''' <summary>
    ''' Compares category or group keys for ArrayList.Sort through a chain of stages. In order, it
    ''' tries a date parse for date-typed fields, the field's own Compare, a numeric comparison
    ''' after stripping currency and percent marks, a slash-date parse, and finally a plain string
    ''' comparison. Only the numeric, slash-date and string stages apply the descending flip.
    ''' </summary>
    Public Class GraphSort
        Implements IComparer

        ''' <summary>
        ''' Holds the requested order; Descending makes the later stages swap their -1 and 1
        ''' results.
        ''' </summary>
        Private _SortOrder As Integer
        ''' <summary>
        ''' Decides the first two stages through its DataType and Compare; when Nothing, every pair
        ''' compares equal.
        ''' </summary>
        Private _Field As IField
        ''' <summary>
        ''' Passed through unchanged as the context for the field's own Compare.
        ''' </summary>
        Private _Component As IDataComponent
        Public Sub New(ByVal Component As IDataComponent, ByVal Field As IField, ByVal SortOrder As SortOrder)
            _SortOrder = SortOrder
            _Component = Component
            _Field = Field
        End Sub
        Public ReadOnly Property SortOrder() As SortOrder
            Get
                Return _SortOrder
            End Get
        End Property
        Protected ReadOnly Property Component() As IDataComponent
            Get
                Return _Component
            End Get
        End Property
        Protected ReadOnly Property Field() As IField
            Get
                Return _Field
            End Get
        End Property
        ''' <summary>
        ''' Returns a negative, zero or positive value as IComparer requires. Example: for a
        ''' non-date field whose Compare yields -2, "$1,200" and "950" become 1200 and 950 and the
        ''' result is 1, or -1 when descending.
        ''' </summary>
        Public Overridable Function Compare(ByVal First As Object, ByVal Second As Object) As Integer Implements System.Collections.IComparer.Compare
            'JAS-6984 I've added a Field is Nothing condition here.
            If Me.Field Is Nothing Then
                Return 0
            End If

            'JAS-3709: Allow sorting by specific columns such as modules. Workflows are sorting
            'on the creation date of the underlying instance rather than the LastDateChanged property.
            'JAS-3965 3. If MD.sortOrder(above) is datetime, then cast the values to date prior to comparing and not as strings
            If Me.Field.DataType = IField.DataTypes.DateOnly OrElse Me.Field.DataType = IField.DataTypes.DateTime OrElse Me.Field.DataType = IField.DataTypes.Time Then
                ' The initial Now values are only placeholders that TryParse overwrites.
                Dim firstDate As DateTime = Now
                Dim secondDate As DateTime = Now
                If DateTime.TryParse(CStr(First), firstDate) AndAlso DateTime.TryParse(CStr(Second), secondDate) Then
                    Return DateTime.Compare(DateTime.Parse(CStr(First)), DateTime.Parse(CStr(Second)))
                End If
            End If

            If (Me.Field IsNot Nothing) Then
                ' The field gets the first say on its own values. A result of -2 is treated as no
                ' decision and drops through to the generic stages; any other value is returned
                ' unchanged.
                Dim value As Integer = Me.Field.Compare(Component, First, Second)
                If value <> -2 Then
                    Return value
                End If
            End If

            ' Currency signs, thousands separators and percent signs are removed so formatted
            ' numbers compare by value. For example, "12%" against "9%" compares 12 with 9 rather
            ' than using string order.
            Dim FirstString As String = First.Replace("$", "")
            FirstString = FirstString.Replace(",", "")
            FirstString = FirstString.Replace("%", "")
            Dim SecondString As String = Second.Replace("$", "")
            SecondString = SecondString.Replace(",", "")
            SecondString = SecondString.Replace("%", "")
            If IsNumeric(FirstString) And IsNumeric(SecondString) Then
                Dim Num As Integer = CompareNum(Double.Parse(FirstString), Double.Parse(SecondString))
                If Me.SortOrder = System.Windows.Forms.SortOrder.Ascending Then
                    Return Num
                Else
                    Return Flip(Num)
                End If
            Else
                ' Values reach the date stage only when both parse as dates and both contain a
                ' slash; any other case, including an exception, jumps to the string comparison at
                ' Ugly. Example: "10/1/2019" against "9/1/2019" returns 1 here, while string order
                ' would return -1.
                Try
                    Dim FirstParsed As DateTime = Now
                    Dim SecondParsed As DateTime = Now
                    If Not (DateTime.TryParse(CStr(First), FirstParsed) AndAlso DateTime.TryParse(CStr(Second), SecondParsed)) Then
                        GoTo Ugly
                    End If
                    ' The slash test keeps text that DateTime.TryParse happens to accept, such as
                    ' month names, from being ordered as dates.
                    If First.IndexOf("/") = -1 OrElse Second.IndexOf("/") = -1 Then
                        GoTo Ugly
                    End If
                    Dim Num As Integer = DateTime.Compare(DateTime.Parse(CStr(First)), DateTime.Parse(CStr(Second)))
                    If Me.SortOrder = SortOrder.Ascending Then
                        Return Num
                    Else
                        Return Flip(Num)
                    End If
                Catch
                    GoTo Ugly
                End Try
            End If

' Last resort for everything else: String.Compare is culture-aware and case-sensitive. Keys built
' by RefreshDisplay are already upper-cased.
Ugly:
            Dim stringCompare As Integer = String.Compare(CStr(First), CStr(Second))
            If Me.SortOrder = SortOrder.Ascending Then
                Return stringCompare
            Else
                Return Flip(stringCompare)
            End If
        End Function
        ''' <summary>
        ''' Three-way comparison of two doubles giving -1, 0 or 1, used by the numeric stage of
        ''' Compare.
        ''' </summary>
        Protected Function CompareNum(ByVal x As Double, ByVal y As Double) As Integer
            If x < y Then
                Return -1
            ElseIf x = y Then
                Return 0
            ElseIf x > y Then
                Return 1
            End If
        End Function
        ''' <summary>
        ''' Reverses a three-way result for descending order; only -1 and 1 are swapped, and 0 or
        ''' any other value passes through unchanged.
        ''' </summary>
        Protected Function Flip(ByVal Num As Integer) As Integer
            If Num = 1 Then
                Num = -1
            ElseIf Num = -1 Then
                Num = 1
            End If
            Return Num
        End Function
    End Class
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Field whose value names each series. When both this and _GroupField are Nothing,
    ''' RefreshDisplay falls back to the component's default graph fields for that run without
    ''' storing them here.
    ''' </summary>
    Dim _CategoryField As IField
    ''' <summary>
    ''' Field whose value names the elements inside each series.
    ''' </summary>
    Dim _GroupField As IField
    ''' <summary>
    ''' Field summed or averaged when ValueFunction is Sum or Average; a Count chart does not read
    ''' it.
    ''' </summary>
    Dim _ValueField As IField
    Dim _ValueFunction As ValueFunctions
    Dim _GraphType As GraphTypes
    Dim _UseSmartBreaks As Boolean
    Dim _ShowValues As Boolean
    Dim _Use3D As Boolean
    Dim _LegendPosition As LegendPositions
    ''' <summary>
    ''' Created on first use by the DrilldownDisplayStyle property and handed to every drill-down
    ''' window opened from this chart.
    ''' </summary>
    Dim _DrilldownDisplayStyle As BaseDisplayStyle
    ''' <summary>
    ''' Y position of the target line; zero or a negative value means no line is drawn.
    ''' </summary>
    Dim _Target As Long
    ''' <summary>
    ''' Target line color until TargetColor is set or loaded.
    ''' </summary>
    Dim _TargetColor As Color = Color.Red
    ''' <summary>
    ''' True by default, and loading keeps it True unless the stored attribute is exactly "False".
    ''' </summary>
    Dim _UseShortFieldList As Boolean = True

    ''' <summary>
    ''' Index into Globals.ColorPallets; RefreshDisplay applies that palette to Chart1 on each run.
    ''' </summary>
    Property ColorPalletIndex As Integer = 0

    ''' <summary>
    ''' Builds a new preferences editor on every read, bound to this control and the parent panel's
    ''' component; returns Nothing while the control has no parent panel.
    ''' </summary>
    Public Overrides ReadOnly Property PropertiesControl() As System.Windows.Forms.Control
        Get
            If ParentPanel IsNot Nothing Then
                Return New GraphPreferencesControl(Me, ParentPanel.Component)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' A graph can only be offered for a panel that has a data component.
    ''' </summary>
    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        If Panel.Component IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Lazily creates the list display used in drill-down windows from the component's
    ''' DefaultListControl type through Activator. That type must have a parameterless constructor
    ''' and derive from BaseDisplayStyle, and Me.Component must be set before the first read.
    ''' </summary>
    Private ReadOnly Property DrilldownDisplayStyle() As BaseDisplayStyle
        Get
            If _DrilldownDisplayStyle Is Nothing Then
                _DrilldownDisplayStyle = DirectCast(Activator.CreateInstance(Me.Component.DefaultListControl), BaseDisplayStyle)
                _DrilldownDisplayStyle.Component = Me.Component
            End If
            Return _DrilldownDisplayStyle
        End Get
    End Property
    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "Graph"
        End Get
    End Property
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "GraphControl"
        End Get
    End Property
    'JAS-3709: Allow sorting by specific columns such as modules. I left the properties in-place in case they are used by derived classes
    Public Property CategoryField() As IField
        Get
            Return _CategoryField
        End Get
        Set(ByVal value As IField)
            ' Assigning Nothing when the field is already Nothing changes nothing.
            If Me.CategoryField Is Nothing And value Is Nothing Then
                Return
            End If
            ' Two fields count as the same when Table and DisplayName both match. In that case the
            ' stored instance is kept, so an equivalent but different IField object does not
            ' replace it; any change to or from Nothing is stored.
            Dim Result As Integer
            If _CategoryField Is Nothing OrElse value Is Nothing Then
                Result = 1
            ElseIf _CategoryField.Table = value.Table AndAlso _CategoryField.DisplayName = value.DisplayName Then
                Result = 0
            Else
                Result = 1
            End If
            If Result <> 0 Then
                _CategoryField = value
                If Me.ParentPanel IsNot Nothing AndAlso Me.ParentPanel.Component IsNot Nothing Then
                    Dim StackTrace As New StackTrace(True)
                    If StackTrace.GetFrame(1).GetMethod().Name <> "RefreshDisplay" Then

                    End If
                End If
            End If
        End Set

    End Property
    Public Property GroupField() As IField
        Get
            Return _GroupField
        End Get
        Set(ByVal value As IField)
            ' Apart from Nothing over Nothing, every assignment is stored, even one equivalent to
            ' the current field.
            If Me.GroupField Is Nothing And value Is Nothing Then
                Return
            End If
            _GroupField = value
            If Me.ParentPanel IsNot Nothing AndAlso Me.ParentPanel.Component IsNot Nothing Then

            End If
        End Set

    End Property
    Public Property ValueField() As IField
        Get
            Return _ValueField
        End Get
        Set(ByVal value As IField)
            ' Uses the same Table and DisplayName test as CategoryField. Nothing over Nothing
            ' reaches the assignment here, which leaves the value unchanged.
            Dim Result As Integer
            If _ValueField Is Nothing OrElse value Is Nothing Then
                Result = 1
            ElseIf _ValueField.Table = value.Table AndAlso _ValueField.DisplayName = value.DisplayName Then
                Result = 0
            Else
                Result = 1
            End If
            If Result <> 0 Then
                _ValueField = value
                If Me.ParentPanel IsNot Nothing AndAlso Me.ParentPanel.Component IsNot Nothing Then

                End If
            End If
        End Set

    End Property
    ''' <summary>
    ''' These numbers are what InnerSerialize writes to FunctionType and InnerDeserialize reads back
    ''' with CInt, so existing values must keep their numbers.
    ''' </summary>
    Public Enum ValueFunctions As Integer
        Count = 0
        Sum = 1
        Average = 2
    End Enum
    Public Property ValueFunction() As ValueFunctions
        Get
            Return _ValueFunction
        End Get
        Set(ByVal value As ValueFunctions)
            If _ValueFunction <> value Then
                _ValueFunction = value
                If Me.ParentPanel IsNot Nothing AndAlso Me.ParentPanel.Component IsNot Nothing Then

                End If
            End If
        End Set

    End Property
    ''' <summary>
    ''' Members take the implicit values 0 to 4, stored as numbers in the GraphType attribute.
    ''' Reordering the members or inserting one before the end would change what saved layouts load
    ''' as.
    ''' </summary>
    Public Enum GraphTypes As Integer
        Bar
        Pie
        Donut
        Funnel
        Line
    End Enum
    ''' <summary>
    ''' This setter and the ShowValues and Use3D setters write straight through to Chart1 as well as
    ''' the field. Setting them during loading therefore reconfigures the chart at once.
    ''' </summary>
    Public Property UseSmartBreaks() As Boolean
        Get
            Return _UseSmartBreaks
        End Get
        Set(ByVal value As Boolean)
            _UseSmartBreaks = value
            Me.Chart1.YAxis.SmartScaleBreak = value
        End Set
    End Property
    Public Property ShowValues() As Boolean
        Get
            Return _ShowValues
        End Get
        Set(ByVal value As Boolean)
            _ShowValues = value
            Me.Chart1.DefaultSeries.DefaultElement.ShowValue = value
        End Set
    End Property
    Public Property Use3D() As Boolean
        Get
            Return _Use3D
        End Get
        Set(ByVal value As Boolean)
            _Use3D = value
            Me.Chart1.Use3D = value
        End Set
    End Property
    Public Property UseShortFieldList() As Boolean
        Get
            Return _UseShortFieldList
        End Get
        Set(ByVal value As Boolean)
            _UseShortFieldList = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as its number, 0 or 1, in the LegendPosition attribute.
    ''' </summary>
    Public Enum LegendPositions
        TopRight
        Bottom
    End Enum
    Public Property LegendPosition() As LegendPositions
        Get
            Return _LegendPosition
        End Get
        Set(ByVal value As LegendPositions)
            _LegendPosition = value
            ' A value outside the two members is stored but leaves the legend box orientation
            ' unchanged.
            If value = LegendPositions.Bottom Then
                Me.Chart1.LegendBox.Orientation = dotnetCHARTING.WinForms.Orientation.BottomLeft
            ElseIf value = LegendPositions.TopRight Then
                Me.Chart1.LegendBox.Orientation = dotnetCHARTING.WinForms.Orientation.RightTop
            End If
        End Set
    End Property
    'JAS-4091: Add a target line.
    Public Property Target() As Long
        Get
            Return _Target
        End Get
        Set(ByVal value As Long)
            ' All Y-axis markers are cleared and at most one "Target" line is added back, drawn in
            ' TargetColor at the new value.
            _Target = value
            Me.Chart1.YAxis.Markers.Clear()
            If Not Me.Target <= 0 Then
                Me.Chart1.YAxis.Markers.Add(New dotnetCHARTING.WinForms.AxisMarker("Target", Me.TargetColor, Me.Target))
            End If
        End Set
    End Property
    Public Property TargetColor() As Color
        Get
            Return _TargetColor

        End Get
        Set(ByVal value As Color)
            ' Shares Target's rebuild, so a color change redraws an existing line; with Target at
            ' 0 or below the color is only stored.
            _TargetColor = value
            Me.Chart1.YAxis.Markers.Clear()
            If Not Me.Target <= 0 Then
                Me.Chart1.YAxis.Markers.Add(New dotnetCHARTING.WinForms.AxisMarker("Target", Me.TargetColor, Me.Target))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the underlying chart so callers can adjust it directly.
    ''' </summary>
    Public ReadOnly Property Chart() As dotnetCHARTING.WinForms.Chart
        Get
            Return Me.Chart1
        End Get
    End Property

    Public Property GraphType() As GraphTypes
        Get
            Return Me._GraphType
        End Get
        Set(ByVal value As GraphTypes)
            ' Pie, donut and funnel use the plural chart type when the chart's first current
            ' series has more than one element, otherwise the single form. This looks at the
            ' series already on Chart1, and RefreshDisplay makes the choice again after replacing
            ' them. Bar and Line both use a combo chart with a different default series type.
            Me._GraphType = value
            If Me.GraphType = GraphTypes.Bar Then
                Me.Chart1.Type = ChartType.Combo
                Me.Chart1.DefaultSeries.Type = SeriesType.Bar
                'JAS-6520
            ElseIf Me.GraphType = GraphTypes.Pie Then
                If Me.Chart1.SeriesCollection IsNot Nothing AndAlso Me.Chart1.SeriesCollection.Count > 0 AndAlso Me.Chart1.SeriesCollection(0).Elements.Count > 1 Then
                    Me.Chart1.Type = ChartType.Pies
                Else
                    Me.Chart1.Type = ChartType.Pie
                End If
            ElseIf Me.GraphType = GraphTypes.Donut Then
                If Me.Chart1.SeriesCollection IsNot Nothing AndAlso Me.Chart1.SeriesCollection.Count > 0 AndAlso Me.Chart1.SeriesCollection(0).Elements.Count > 1 Then
                    Me.Chart1.Type = ChartType.Donuts
                Else
                    Me.Chart1.Type = ChartType.Donut
                End If
                ' The hole size is fixed at 50 whenever the donut type is chosen.
                Me.Chart1.DonutHoleSize = 50
            ElseIf Me.GraphType = GraphTypes.Funnel Then
                If Me.Chart1.SeriesCollection IsNot Nothing AndAlso Me.Chart1.SeriesCollection.Count > 0 AndAlso Me.Chart1.SeriesCollection(0).Elements.Count > 1 Then
                    Me.Chart1.Type = ChartType.Funnels
                Else
                    Me.Chart1.Type = ChartType.Funnel
                End If
            ElseIf Me.GraphType = GraphTypes.Line Then
                Me.Chart1.Type = ChartType.Combo
                Me.Chart1.DefaultSeries.Type = SeriesType.Line
            End If
            ' Redraws so the new type shows without waiting for a data refresh.
            Me.Chart1.RefreshChart() 'JAS-8642
        End Set
    End Property
    ''' <summary>
    ''' Builds a GraphSort over the control's CategoryField with the requested order.
    ''' </summary>
    Protected Overridable Function GetSortObject(ByVal Component As IDataComponent, ByVal Field As IField, ByVal SortOrder As SortOrder) As GraphSort
        Return New GraphSort(Component, Me.CategoryField, SortOrder)
    End Function
    ''' <summary>
    ''' Writes a Graph element whose attributes are the display settings. Its children are the set
    ''' fields, the value function, the drill-down style and an InnerGraph element for derived data.
    ''' Booleans and enums are converted implicitly to text, as "True"/"False" and as numbers, which
    ''' is the form InnerDeserialize parses.
    ''' </summary>
    Protected Overrides Sub InnerSerialize(ByRef xw As System.Xml.XmlWriter)
        xw.WriteStartElement("Graph")
        xw.WriteAttributeString("GraphType", GraphType)
        xw.WriteAttributeString("UseSmartBreaks", UseSmartBreaks)
        xw.WriteAttributeString("ShowValues", ShowValues)
        xw.WriteAttributeString("Use3D", Use3D)
        xw.WriteAttributeString("UseShortFieldList", UseShortFieldList)
        xw.WriteAttributeString("LegendPosition", LegendPosition)
        xw.WriteAttributeString("Target", Target)
        ' The color is stored as its 32-bit ARGB integer and restored with Color.FromArgb.
        xw.WriteAttributeString("TargetColor", TargetColor.ToArgb)
        xw.WriteAttributeString("ColorPalletIndex", ColorPalletIndex)

        ' A field element is written only when that field is set, so on load an absent element
        ' leaves the property as it was.
        If Me.CategoryField IsNot Nothing Then
            xw.WriteStartElement("CategoryField")
            Me.CategoryField.Serialize(xw)
            xw.WriteEndElement()
        End If

        If Me.GroupField IsNot Nothing Then
            xw.WriteStartElement("GroupField")
            Me.GroupField.Serialize(xw)
            xw.WriteEndElement()
        End If

        If Me.ValueField IsNot Nothing Then
            xw.WriteStartElement("ValueField")
            Me.ValueField.Serialize(xw)
            xw.WriteEndElement()
        End If

        xw.WriteStartElement("ValueFunction")
        xw.WriteAttributeString("FunctionType", ValueFunction)
        xw.WriteEndElement()

        ' Reading DrilldownDisplayStyle creates the style if needed, so Component must already be
        ' set when serializing.
        xw.WriteStartElement("DrilldownDisplayStyle")
        Me.DrilldownDisplayStyle.Serialize(xw)
        xw.WriteEndElement()

        xw.WriteStartElement("InnerGraph")
        Me.InnerInnerSerialize(xw)
        xw.WriteEndElement()

        xw.WriteEndElement()
    End Sub
    ''' <summary>
    ''' Hook for derived classes to write extra content inside InnerGraph; the base writes nothing
    ''' and leaves the element empty.
    ''' </summary>
    Protected Overridable Sub InnerInnerSerialize(ByRef xw As System.Xml.XmlWriter)

    End Sub
    ''' <summary>
    ''' Expects the reader on the Graph element that InnerSerialize wrote. Attributes are applied
    ''' through the property setters, which also update Chart1. Child elements are then read until
    ''' the matching end tag or the end of input.
    ''' </summary>
    Protected Overrides Sub InnerDeserialize(ByVal reader As System.Xml.XmlReader)
        MyBase.InnerDeserialize(reader)
        If (reader.NodeType = XmlNodeType.Element) AndAlso (reader.LocalName = "Graph") Then
            ' The GraphType setter runs here and immediately sets Chart1's type from the chart's
            ' current series.
            GraphType = CInt(reader.Item("GraphType"))
            Dim UseSmartBreaksString As String = reader.Item("UseSmartBreaks")
            ' Anything other than exactly "True", including a missing attribute, turns the option
            ' off.
            If UseSmartBreaksString = "True" Then
                Me.UseSmartBreaks = True
            Else
                Me.UseSmartBreaks = False
            End If

            Dim ShowValuesString As String = reader.Item("ShowValues")
            If ShowValuesString = "True" Then
                Me.ShowValues = True
            Else
                Me.ShowValues = False
            End If

            Dim Use3DString As String = reader.Item("Use3D")
            If Use3DString = "True" Then
                Me.Use3D = True
            Else
                Me.Use3D = False
            End If

            Dim UseShortFieldListString As String = reader.Item("UseShortFieldList")
            ' The test is reversed here: only an exact "False" turns the short field list off, so
            ' layouts without the attribute keep the True default.
            If UseShortFieldListString = "False" Then
                Me.UseShortFieldList = False
            Else
                Me.UseShortFieldList = True
            End If

            ' Target changes only for numeric text. It is set before TargetColor, and each setter
            ' rebuilds the marker with the values known at that moment.
            If IsNumeric(reader.Item("Target")) Then
                Me.Target = CLng(reader.Item("Target"))
            End If
            ' A missing or unreadable color leaves the current TargetColor in place.
            Try
                Me.TargetColor = Color.FromArgb(CInt(reader.Item("TargetColor")))
            Catch ex As Exception

            End Try
            Dim LegendPositionString As String = reader.Item("LegendPosition")
            ' An empty or non-numeric position falls back to TopRight; a numeric value is cast
            ' without a range check.
            If LegendPositionString = "" Then
                Me.LegendPosition = LegendPositions.TopRight
            Else
                If Not IsNumeric(LegendPositionString) Then
                    Me.LegendPosition = LegendPositions.TopRight
                Else
                    Me.LegendPosition = CType(CInt(LegendPositionString), LegendPositions)
                End If
            End If
            ' The local shadows the property, so the assignment below needs Me. The index is
            ' applied only when the attribute is numeric; otherwise the current index stays.
            Dim ColorPalletIndex As Object = reader.Item("ColorPalletIndex")

            If Not IsDBNull(ColorPalletIndex) AndAlso IsNumeric(ColorPalletIndex) Then
                Me.ColorPalletIndex = CInt(ColorPalletIndex)
            End If

            ' A self-closing Graph element has no children, so reading stops after the attributes.
            If reader.IsEmptyElement Then
                Return
            End If
            ' Each Read moves one node forward, and only element nodes are dispatched by name. The
            ' loop ends at the closing Graph tag, or when the reader reports no node at the end of
            ' input.
            Do
                reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    Select Case reader.LocalName
                        ' The base DeserializeField returns Nothing, so these three properties end
                        ' up Nothing unless a derived class overrides it.
                        Case "CategoryField" : Me.CategoryField = DeserializeField(reader)
                        Case "GroupField" : Me.GroupField = DeserializeField(reader)
                        Case "ValueField" : Me.ValueField = DeserializeField(reader)
                        Case "ValueFunction" : Me.ValueFunction = CInt(reader.Item("FunctionType"))
                        Case "InnerGraph" : Me.InnerInnerDeserialize(reader)
                        ' Two further Reads move past the wrapper's start before the drill-down
                        ' style reads its own content. This depends on the nesting that
                        ' InnerSerialize writes.
                        Case "DrilldownDisplayStyle" : reader.Read() : reader.Read() : Me.DrilldownDisplayStyle.Deserialize(reader)
                    End Select
                End If
            Loop While Not (reader.NodeType = XmlNodeType.EndElement AndAlso reader.LocalName = "Graph") AndAlso Not (reader.NodeType = XmlNodeType.None)
        End If
    End Sub
    ''' <summary>
    ''' Override point that turns a field element into an IField; the base returns Nothing.
    ''' </summary>
    Protected Overridable Function DeserializeField(ByVal reader As System.Xml.XmlReader) As IField
        Return Nothing
    End Function
    ''' <summary>
    ''' Counterpart of InnerInnerSerialize, called with the reader on the InnerGraph element.
    ''' </summary>
    Protected Overridable Sub InnerInnerDeserialize(ByVal reader As System.Xml.XmlReader)

    End Sub
    ''' <summary>
    ''' Redraws with the chart's current series and settings without regrouping any data.
    ''' </summary>
    Public Sub RefreshChart()
        Me.Chart1.RefreshChart()
    End Sub

    ''' <summary>
    ''' Draws the chart at the current print position and advances that position. Returns True when
    ''' the chart cannot go on this page, and otherwise False, the default Boolean result, after
    ''' drawing.
    ''' </summary>
    Public Overrides Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        Dim Height As Integer
        Dim PageWidth As Integer = e.MarginBounds.Width
        ' Full Page uses the space left below the print position minus 5, and prints only as the
        ' first panel on a page. The fractional sizes divide the margin height less the font size
        ' and 5. Example: a margin height of 1000 and a 10-point font give (1000 - 10 - 5) / 2 =
        ' 492.5, which CInt rounds to 492 for One Half Page. Any other size string leaves Height
        ' at 0.
        Select Case pa.PrintOptions.GraphSize
            Case "Full Page"
                If Not pa.PrintOptions.IsFirstPanelOnPage Then
                    Return True
                End If
                Height = CInt(e.MarginBounds.Height - pa.PrintPosition - 5)
            Case "One Half Page"
                Height = CInt((e.MarginBounds.Height - pa.PrintOptions.PrintFont.Size - 5) / 2)
            Case "One Third Page"
                Height = CInt((e.MarginBounds.Height - pa.PrintOptions.PrintFont.Size - 5) / 3)
            Case "One Fourth Page"
                Height = CInt((e.MarginBounds.Height - pa.PrintOptions.PrintFont.Size - 5) / 4)
        End Select
        'Return true if the image will not fit.
        If pa.PrintPosition + Height >= e.MarginBounds.Bottom Then
            Return True
        End If

        ' The chart is hidden while it is resized to the page width and chosen height and
        ' rendered, then shown again.
        With Me.Chart1
            .ImageFormat = ImageFormat.Bmp
            'Don't display the chart
            .Visible = False
            .Width = PageWidth
            .Height = Height

            Dim Bm As Bitmap = .GetChartBitmap()
            e.Graphics.DrawImage(Bm, e.MarginBounds.Left, pa.PrintPosition, PageWidth, Height)

            ' Moves the shared print position down so the next panel prints below the chart.
            pa.PrintPosition += Height
            .Visible = True
        End With
    End Function
    ''' <summary>
    ''' Renders a bitmap the full page width and a fraction of PageHeight chosen by GraphSize,
    ''' without the font and margin allowances that Print subtracts. Example: PageHeight 1000 with
    ''' One Third Page gives CInt(333.33) = 333. An unrecognized size leaves the height at 0.
    ''' </summary>
    Public Function GetChartImage(PageWidth As Integer, PageHeight As Integer, PrintOptions As PrintOptions) As Bitmap
        Dim ImageHeight As Integer
        Dim ImageWidth As Integer = PageWidth
        Select Case PrintOptions.GraphSize
            Case "Full Page"
                ImageHeight = PageHeight
            Case "One Half Page"
                ImageHeight = CInt(PageHeight / 2)
            Case "One Third Page"
                ImageHeight = CInt(PageHeight / 3)
            Case "One Fourth Page"
                ImageHeight = CInt(PageHeight / 4)
        End Select
        With Me.Chart1
            .ImageFormat = ImageFormat.Bmp
            'Don't display the chart
            .Visible = False
            .Width = ImageWidth
            .Height = ImageHeight
        End With
        Dim Bm As Bitmap = Me.Chart1.GetChartBitmap()
        Me.Chart1.Visible = True
        Return Bm
    End Function

    ''' <summary>
    ''' Returns the item's value for the field as text, or an empty string when the field or the
    ''' value is Nothing. Callers can therefore use ToUpper, Split and IsNumeric without null
    ''' checks.
    ''' </summary>
    Private Function GetValue(ByVal Item As Object, ByVal Field As IField) As String
        Dim Result As String = ""
        If Field IsNot Nothing Then
            Dim Value As Object = Field.Value(Item)
            If Value IsNot Nothing Then
                Result = Value.ToString
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Rebuilds the chart in four passes. It groups items by category and group text, sorts the
    ''' category keys and each category's group keys, and turns each category into a series of group
    ''' elements with a computed Y value. It then picks the chart type and axis scales and swaps the
    ''' new series into Chart1. No series are built when Components is Nothing.
    ''' </summary>
    Public Overrides Sub RefreshDisplay(ByVal Components As System.Collections.ICollection)
        MyBase.RefreshDisplay(Components)

        Try
            ' The palette is applied even when there are no items to show.
            Me.Chart1.Palette = Globals.ColorPallets(ColorPalletIndex).ToArray
            If Components IsNot Nothing Then
                ParentPanel.StatusText = "Generating Graph"
                ' These DoEvents calls keep the status text and the rest of the UI responsive
                ' during long loops. They also let other events run while this method is only
                ' part-way through.
                Application.DoEvents()
                Dim CategoryField As IField = Me.CategoryField
                Dim ValueField As IField = Me.ValueField
                Dim GroupField As IField = Me.GroupField

                Dim CategoryFieldIsDate As Boolean = False
                Dim GroupFieldIsDate As Boolean = False
                Dim ValueFieldIsCurrency As Boolean = False
                ' The component's default category and group fields are used only when neither
                ' field has been chosen. These locals drive the grouping, while the stored
                ' properties, which the sort methods read, stay unchanged.
                If Me.CategoryField Is Nothing AndAlso Me.GroupField Is Nothing Then
                    If Me.Component.DefaultGraphCategoryField IsNot Nothing Then
                        CategoryField = Me.Component.DefaultGraphCategoryField
                    End If
                    If Me.Component.DefaultGraphGroupField IsNot Nothing Then
                        GroupField = Me.Component.DefaultGraphGroupField
                    End If
                End If
                ' A date field gets month bucketing below and a time scale on its axis later.
                If CategoryField IsNot Nothing AndAlso CategoryField.IsDate Then
                    CategoryFieldIsDate = True
                End If
                If GroupField IsNot Nothing AndAlso GroupField.IsDate Then
                    GroupFieldIsDate = True
                End If
                If ValueField IsNot Nothing AndAlso ValueField.DataType = IField.DataTypes.Currency Then
                    ValueFieldIsCurrency = True
                End If
                ' DataSoFar maps category text to group text to the items falling in that cell.
                Dim CategoryList As New ArrayList
                Dim GroupList As New ArrayList
                Dim DataSoFar As New Dictionary(Of String, Dictionary(Of String, ArrayList))

                'Step one: Gather all unique category values
                Me.ParentPanel.StatusText = "Grouping Data"

                For Each Item As Object In Components
                    ' Values are upper-cased so keys that differ only in case share one bucket.
                    Dim CategoryString As String = Me.GetValue(Item, CategoryField).ToUpper
                    Dim GroupString As String = Me.GetValue(Item, GroupField).ToUpper

                    'For groups, if the category/group combination is a multivalue field
                    'add each value separately
                    For Each CategoryPart As String In CategoryString.Split(";"c)
                        For Each GroupPart As String In GroupString.Split(";"c)

                            'Change the value from any date/time to
                            'only the month value
                            If CategoryFieldIsDate Then
                                If CategoryPart = "None" OrElse CategoryPart = "Blank" OrElse CategoryPart = "12/31/9999 12:00:00 AM" Then
                                    CategoryPart = ""
                                Else
                                    Dim Dt As Date
                                    If Date.TryParse(CategoryPart, Dt) Then
                                        CategoryPart = New Date(Dt.Year, Dt.Month, 1)
                                    Else
                                        CategoryPart = ""
                                    End If
                                End If
                            End If
                            If GroupFieldIsDate Then
                                If GroupPart = "None" OrElse GroupPart = "Blank" OrElse GroupPart = "12/31/9999 12:00:00 AM" Then
                                    GroupPart = ""
                                Else
                                    Dim Dt As Date
                                    If Date.TryParse(GroupPart, Dt) Then
                                        GroupPart = New Date(Dt.Year, Dt.Month, 1)
                                    Else
                                        GroupPart = ""
                                    End If
                                End If
                            End If

                            If Not CategoryList.Contains(CategoryPart) Then
                                CategoryList.Add(CategoryPart)
                            End If
                            If Not GroupList.Contains(GroupPart) Then
                                GroupList.Add(GroupPart)
                            End If

                            'Now put this item in its particular grouping
                            If DataSoFar.ContainsKey(CategoryPart) Then
                                If DataSoFar(CategoryPart).ContainsKey(GroupPart) Then
                                    DataSoFar(CategoryPart)(GroupPart).Add(Item)
                                Else
                                    Dim Add As New ArrayList
                                    Add.Add(Item)
                                    DataSoFar(CategoryPart).Add(GroupPart, Add)
                                End If
                            Else
                                Dim Tmp As New Dictionary(Of String, ArrayList)
                                Dim NewList As New ArrayList
                                NewList.Add(Item)
                                Tmp.Add(GroupPart, NewList)
                                DataSoFar.Add(CategoryPart, Tmp)
                            End If
                        Next
                    Next
                    Application.DoEvents()
                Next

                ' If the control has lost its parent panel by this point, the method stops without
                ' touching the chart.
                If Me.ParentPanel Is Nothing Then Return

                'Sort all the keys in the primary dictionary
                Me.ParentPanel.StatusText = "Sorting Data"
                ' Category keys are copied into a list so the overridable CategorySort can order
                ' them.
                Dim CategorySorted As New ArrayList
                For Each Key As String In DataSoFar.Keys
                    CategorySorted.Add(Key)
                    Application.DoEvents()
                Next
                CategorySort(CategorySorted)

                'Sort the values in the secondary dictionary
                Dim Values As New Dictionary(Of String, Dictionary(Of String, ArrayList))

                For Each Key As String In CategorySorted
                    Dim GroupSorted As New ArrayList
                    If DataSoFar.ContainsKey(Key) Then
                        For Each GroupKey As String In DataSoFar(Key).Keys
                            GroupSorted.Add(GroupKey)
                        Next
                        GroupSort(GroupSorted)
                        Dim ValueByCategoryList As New Dictionary(Of String, ArrayList)
                        For Each GroupKey As String In GroupSorted
                            ValueByCategoryList.Add(GroupKey, DataSoFar(Key)(GroupKey))
                        Next
                        Values.Add(Key, ValueByCategoryList)
                    Else
                        Dim BlankVariable As New Dictionary(Of String, ArrayList)
                        Dim BlankList As New ArrayList
                        BlankVariable.Add("Blank", BlankList)
                        Values.Add(Key, BlankVariable)
                    End If
                    Application.DoEvents()
                Next
                CategoryList.Sort()
                GroupList.Sort()
                ParentPanel.StatusText = "Creating Graph Elements"
                Dim SeriesCount As Long = 0
                Dim Series As New dotnetCHARTING.WinForms.SeriesCollection
                For Each CategoryKey As String In Values.Keys
                    ' At most 101 series are built, because the check allows counts 0 through 100.
                    ' Reaching the cap appends " (Graph is Limited)" to the panel header and
                    ' stops. Categories skipped for blank dates do not count toward the cap.
                    If SeriesCount <= 100 Then
                        ' For date categories, the blank bucket made from placeholder or
                        ' unparsable dates gets no series.
                        If Not (CategoryFieldIsDate AndAlso CategoryKey = "") Then
                            Dim ElementValue As Dictionary(Of String, ArrayList) = Values(CategoryKey)

                            Dim NewSeries As New dotnetCHARTING.WinForms.Series
                            NewSeries.Name = CategoryKey
                            Dim ElementCount As Long = 0
                            For Each GroupKey As String In ElementValue.Keys
                                ' The same 101-element cap applies within each series and also
                                ' marks the header.
                                If ElementCount <= 100 Then
                                    If GroupFieldIsDate AndAlso GroupKey = "" Then
                                        Continue For
                                    End If
                                    Dim Items As ArrayList = ElementValue(GroupKey)
                                    Dim NewElement As New dotnetCHARTING.WinForms.Element()
                                    NewElement.Name = GroupKey
                                    ' These attributes carry the series name, the element name and
                                    ' the cell's items, which Chart1_Click reads back for
                                    ' drill-down.
                                    NewElement.CustomAttributes.Add("Series", CategoryKey)
                                    NewElement.CustomAttributes.Add("Element", GroupKey)
                                    NewElement.CustomAttributes.Add("Values", Items)
                                    ' When both fields are dates, the group date is assigned last
                                    ' and wins.
                                    If CategoryFieldIsDate Then
                                        NewElement.XDateTime = CDate(CategoryKey)
                                    End If
                                    If GroupFieldIsDate Then
                                        NewElement.XDateTime = CDate(GroupKey)
                                    End If
                                    ' Example: a cell whose ValueField texts are "10", "" and "20"
                                    ' gives Count 3, Sum 30 and Average 30 / 3 = 10. Non-numeric
                                    ' values are skipped in the sum but still counted in the
                                    ' divisor.
                                    If Me.ValueFunction = ValueFunctions.Count Then
                                        NewElement.YValue = Items.Count
                                    ElseIf Me.ValueFunction = ValueFunctions.Sum OrElse Me.ValueFunction = ValueFunctions.Average Then
                                        Dim ActualSum As Double = 0
                                        For Each Item As Object In Items
                                            Dim ItemValue As String = GetValue(Item, ValueField)
                                            If ItemValue <> "" AndAlso IsNumeric(ItemValue) Then
                                                ActualSum += CDbl(GetValue(Item, ValueField))
                                            End If
                                        Next
                                        If Me.ValueFunction = ValueFunctions.Sum Then
                                            NewElement.YValue = ActualSum
                                        Else
                                            NewElement.YValue = ActualSum / Items.Count
                                        End If
                                    End If

                                    NewSeries.Elements.Add(NewElement)
                                    ElementCount += 1
                                    Application.DoEvents()
                                Else
                                    ParentPanel.RightHeaderText &= " (Graph is Limited)"
                                    Exit For
                                End If
                            Next
                            Series.Add(NewSeries)
                            ' %name and %value are chart placeholders filled in per series; for
                            ' currency fields the current culture's currency symbol goes before
                            ' the value.
                            If ValueFieldIsCurrency Then
                                NewSeries.LegendEntry.Name = "%name (" & Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol & "%value)"
                            Else
                                NewSeries.LegendEntry.Name = "%name (%value)"
                            End If
                            SeriesCount += 1
                        End If
                    Else
                        ParentPanel.RightHeaderText &= " (Graph is Limited)"
                        Exit For
                    End If
                    Application.DoEvents()
                Next
                ParentPanel.StatusText = "Finishing"
                ' With the new series known, pie and donut use the plural type when any series has
                ' more than one element, whereas the funnel check below looks only at the first
                ' series.
                If Me.GraphType = GraphTypes.Pie Then
                    If Series.Count > 0 Then
                        Dim PieChart As Boolean = False
                        For Each Ser As dotnetCHARTING.WinForms.Series In Series
                            'No need to check the rest.
                            If Ser.Elements.Count > 1 Then
                                PieChart = True
                                Exit For
                            End If
                        Next
                        If PieChart Then
                            Me.Chart1.Type = ChartType.Pies
                        Else
                            Me.Chart1.Type = ChartType.Pie
                        End If
                    Else
                        Me.Chart1.Type = ChartType.Pie
                    End If
                End If
                If Me.GraphType = GraphTypes.Donut Then
                    If Series.Count > 0 Then
                        Dim PieChart As Boolean = False
                        For Each Ser As dotnetCHARTING.WinForms.Series In Series
                            If Ser.Elements.Count > 1 Then
                                PieChart = True
                                Exit For
                            End If
                        Next
                        If PieChart Then
                            Me.Chart1.Type = ChartType.Donuts
                        Else
                            Me.Chart1.Type = ChartType.Donut
                        End If
                    Else
                        Me.Chart1.Type = ChartType.Donut
                    End If
                End If
                If Me.GraphType = GraphTypes.Funnel Then
                    If Series IsNot Nothing AndAlso Series.Count > 0 AndAlso Series(0).Elements.Count > 1 Then
                        Me.Chart1.Type = ChartType.Funnels
                    Else
                        Me.Chart1.Type = ChartType.Funnel
                    End If
                End If

                If Me.GraphType = GraphTypes.Line Then
                    Me.Chart1.Type = ChartType.Combo
                    Me.Chart1.DefaultSeries.Type = SeriesType.Line
                End If

                ' Date categories put a yearly time scale on the Y axis and date groups put one on
                ' the X axis. Otherwise each axis is set back to a normal scale, so a time scale
                ' from an earlier refresh does not remain.
                If CategoryFieldIsDate Then
                    Me.Chart1.YAxis.TimeInterval = dotnetCHARTING.WinForms.TimeInterval.Years
                    Me.Chart1.YAxis.Scale = dotnetCHARTING.WinForms.Scale.Time
                    'JAS-5783
                Else
                    Me.Chart1.YAxis.Scale = dotnetCHARTING.WinForms.Scale.Normal
                End If
                If GroupFieldIsDate Then
                    Me.Chart1.XAxis.TimeInterval = dotnetCHARTING.WinForms.TimeInterval.Years
                    Me.Chart1.XAxis.Scale = dotnetCHARTING.WinForms.Scale.Time
                Else
                    Me.Chart1.XAxis.Scale = dotnetCHARTING.WinForms.Scale.Normal
                End If
                Me.Chart1.LegendBox.DefaultEntry.Name = "%Name - (%Value)"
                Me.Chart1.LegendBox.DefaultEntry.Value = ""
                ' Old series are cleared and replaced only at the end, so a failure earlier in the
                ' method leaves the previous series showing.
                Me.Chart1.SeriesCollection.Clear()
                Me.Chart1.SeriesCollection.Add(Series)
                ParentPanel.StatusText = ""
            End If
        Catch Excp As NullReferenceException
            ' Only NullReferenceException is handled: it is logged and the panel status reports
            ' the failure, while other exceptions reach the caller.
            Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, Excp)
            ' ParentPanel may itself be the Nothing that failed, so setting the status is wrapped
            ' and any error from it is ignored.
            Try
                ParentPanel.StatusText = "Error creating graph."
            Catch ex As Exception
            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Shows a hand cursor over elements and series, the two kinds of object Chart1_Click acts on.
    ''' The type test is an exact match, and any hit-test failure falls back to the default cursor.
    ''' </summary>
    Private Sub Chart1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Chart1.MouseMove
        Try
            Dim hitTestInfo As dotnetCHARTING.WinForms.HitTestInfo = Me.Chart1.HitTest()
            If Not hitTestInfo.Object Is Nothing Then
                If hitTestInfo.Object.GetType() Is GetType(dotnetCHARTING.WinForms.Element) OrElse hitTestInfo.Object.GetType() Is GetType(dotnetCHARTING.WinForms.Series) Then
                    Me.Cursor = Cursors.Hand
                Else
                    Me.Cursor = Cursors.Default
                End If
            Else
                Me.Cursor = Cursors.Default
            End If
        Catch
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Chart1_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Chart1.MouseLeave
        ' Restores the default cursor when the pointer leaves the chart.
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Opens a separate window listing the items behind a clicked element or legend series.
    ''' </summary>
    Private Sub Chart1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Chart1.Click
        Try
            Dim hitTestInfo As dotnetCHARTING.WinForms.HitTestInfo = Me.Chart1.HitTest()
            If Not hitTestInfo.Object Is Nothing Then
                ' The drill-down panel is a new instance of the parent panel's own type, so that
                ' type needs a parameterless constructor. It gets a clone of the component, whose
                ' Components is replaced below with the selected items.
                Dim PanelType As BasePanel = DirectCast(Activator.CreateInstance(Me.ParentPanel.GetType), BasePanel)

                PanelType.Component = Me.Component.Clone()

                Dim SeriesName As String = ""
                Dim ElementName As String = ""
                Dim ElementsList As New ArrayList
                Dim CurrentElement As dotnetCHARTING.WinForms.Element = Nothing
                ' A click on an element takes its item list and names straight from the custom
                ' attributes written in RefreshDisplay.
                If hitTestInfo.Object.GetType() Is GetType(dotnetCHARTING.WinForms.Element) Then
                    'Someone clicked on a pie or donut wedge.
                    CurrentElement = DirectCast(hitTestInfo.Object, dotnetCHARTING.WinForms.Element)
                    ElementsList.AddRange(DirectCast(CurrentElement.CustomAttributes.Item("Values"), ICollection))
                    SeriesName = CStr(CurrentElement.CustomAttributes.Item("Series"))
                    ElementName = CStr(CurrentElement.CustomAttributes.Item("Element"))
                ElseIf hitTestInfo.Object.GetType() Is GetType(dotnetCHARTING.WinForms.Series) Then
                    If DirectCast(hitTestInfo.Object, dotnetCHARTING.WinForms.Series).Elements.Count >= 1 Then
                        'Someone clicked on a series in the legend.
                        For Each Element As dotnetCHARTING.WinForms.Element In DirectCast(hitTestInfo.Object, dotnetCHARTING.WinForms.Series).Elements
                            If (Element.CustomAttributes.Item("Series") <> "") Then SeriesName = CStr(Element.CustomAttributes.Item("Series"))
                            If (Element.CustomAttributes.Item("Element") <> "") Then ElementName = CStr(Element.CustomAttributes.Item("Element"))
                            If Element.CustomAttributes.Item("Values") IsNot Nothing AndAlso DirectCast(Element.CustomAttributes.Item("Values"), ArrayList).Count > 0 Then
                                ElementsList.AddRange(DirectCast(Element.CustomAttributes.Item("Values"), ICollection))
                            End If
                        Next
                    End If
                End If
                ' The window opens only when at least one item was collected.
                If ElementsList.Count > 0 Then
                    PanelType.Component.Components = ElementsList
                    ' The style's settings are captured as a string before the style is handed to
                    ' the new panel, then reapplied from that string. The same
                    ' DrilldownDisplayStyle instance goes to every drill-down panel.
                    Dim DrilldownDisplayString As String = Me.DrilldownDisplayStyle.SerializeToString()

                    PanelType.DisplayStyle = Me.DrilldownDisplayStyle
                    PanelType.DisplayStyle.DeserializeFromString(DrilldownDisplayString)
                    PanelType.HostDashboard = Me.ParentPanel.HostDashboard
                    PanelType.Dock = DockStyle.Fill
                    ' The title and window caption are "Series - Element", or just the series name
                    ' when the element name is empty.
                    PanelType.Title = SeriesName & IIf(ElementName = "", "", " - " & ElementName)
                    ' DrillDown_Closing finds the panel by this name.
                    PanelType.Name = "ap"
                    Dim Form As New Form
                    ' The window is half the primary screen's working width and 400 pixels high.
                    Form.Width = CInt(Screen.PrimaryScreen.WorkingArea.Width / 2)
                    Form.Height = 400
                    Form.Controls.Add(PanelType)
                    Form.Text = SeriesName & IIf(ElementName = "", "", " - " & ElementName)
                    AddHandler PanelType.BeginningRefresh, AddressOf DrillDown_BeginningRefresh
                    Form.Show()
                    ' Data loading starts after the form is shown, and the header buttons are
                    ' adjusted after that.
                    PanelType.BeginRefreshData(True)
                    PanelType.ComponentPreferencesButtonVisible = False
                    PanelType.RemoveHeaderButton("SelectUser")
                    PanelType.RemoveHeaderButton("SelectGroup")
                    AddHandler Form.Closing, AddressOf DrillDown_Closing
                End If
            End If
        Catch ex As Exception
            ' Any failure while building the drill-down is logged together with the chart type.
            Logging.WriteToLog("There was an error drilling down into a chart: " & Me.Chart1.Type, Logging.DiagnosticLevel.ErrorLog, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Detaches both handlers added in Chart1_Click and empties the form. It relies on the panel
    ''' named "ap" being somewhere on the closing form.
    ''' </summary>
    Private Sub DrillDown_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim Form As Form = DirectCast(sender, Form)
        Dim PanelType As BasePanel = DirectCast(Form.Controls.Find("ap", True)(0), BasePanel)
        RemoveHandler PanelType.BeginningRefresh, AddressOf DrillDown_BeginningRefresh
        RemoveHandler Form.Closing, AddressOf DrillDown_Closing
        DirectCast(sender, Form).Controls.Clear()

    End Sub
    ''' <summary>
    ''' Attached to each drill-down panel's BeginningRefresh and removed in DrillDown_Closing; its
    ''' body is empty.
    ''' </summary>
    Private Sub DrillDown_BeginningRefresh(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    'JAS-7063 Added methods to sort the blocks and categories. These methods can be overridden
    'in a derived class.
    Protected Overridable Sub GroupSort(ByVal list As ArrayList)
        ' Sorts group keys ascending with GraphSort over the stored GroupField. Derived classes
        ' may override this to order elements differently.
        list.Sort(New GraphSort(Me.Component, Me.GroupField, SortOrder.Ascending))
    End Sub
    ''' <summary>
    ''' Orders the category keys, and so the series RefreshDisplay adds, ascending by the stored
    ''' CategoryField.
    ''' </summary>
    Protected Overridable Sub CategorySort(ByVal list As ArrayList)
        list.Sort(New GraphSort(Me.Component, Me.CategoryField, SortOrder.Ascending))
    End Sub

End Class
