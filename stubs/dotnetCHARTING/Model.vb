' Stand-in for the dotnetCHARTING WinForms charting library: the chart's data model (series, elements, axes,
' legend) and the appearance settings its designer file assigns. Drawing is in Chart.vb.

Namespace dotnetCHARTING.WinForms
    Public Enum ChartType
        Combo = 0
        Pie = 1
        Pies = 2
        Donut = 3
        Donuts = 4
        Funnel = 5
        Funnels = 6
    End Enum
    Public Enum SeriesType
        Bar = 0
        Line = 1
    End Enum
    Public Enum Orientation
        RightTop = 0
        BottomLeft = 1
    End Enum
    Public Enum Scale
        Normal = 0
        Time = 1
    End Enum
    Public Enum TimeInterval
        [Default] = 0
        Years = 1
    End Enum
    Public Enum ImageFormat
        Bmp = 0
    End Enum
    Public Enum BoxCorner
        Square = 0
        Cut = 1
    End Enum
    Public Enum LegendBoxPosition
        [Default] = 0
    End Enum
    Public Enum ShadingEffectMode
        None = 0
        Three = 3
    End Enum

    ' Appearance settings the designer assigns; they are kept but do not change the drawing.
    Public Class Hotspot
    End Class
    Public Class Truncation
    End Class
    Public Class Shadow
    End Class
    Public Class ScaleRange
    End Class
    Public Class Background
        Public Property Color As Color = Color.White
    End Class
    Public Class Line
        Public Property Color As Color = Color.Gray
        Public Property Length As Integer
    End Class
    Public Class SubValue
        Public Property Line As New Line
    End Class
    Public Class Label
        Public Property Text As String = ""
        Public Property Color As Color = Color.Black
        Public Property Font As Font
        Public Property Hotspot As New Hotspot
        Public Property Truncation As New Truncation
    End Class
    Public Class SmartLabel
        Public Property Color As Color
        Public Property Hotspot As New Hotspot
        Public Property Line As New Line
        Public Property Truncation As New Truncation
    End Class
    Public Class TimeIntervalAdvanced
        Public Property Start As Date
        Public Property TimeSpan As TimeSpan
    End Class
    Public Class AxisTick
        Public Property GridLine As New Line
        Public Property Line As New Line
    End Class
    Public Class Box
        Public Property Background As New Background
        Public Property InteriorLine As New Line
        Public Property Label As New Label
        Public Property Line As New Line
        Public Property Position As Object
        Public Property Shadow As New Shadow
        Public Property Visible As Boolean = True
    End Class

    ''' <summary>A legend entry; Name and Value are templates in which %name and %value are replaced.</summary>
    Public Class LegendEntry
        Public Property Background As New Background
        Public Property DividerLine As New Line
        Public Property Hotspot As New Hotspot
        Public Property LabelStyle As New Label
        Public Property Name As String = ""
        Public Property Value As String = ""
        Public Property SortOrder As Integer
        Public Property Visible As Boolean = True
    End Class

    Public Class LegendBox
        Public Property Background As New Background
        Public Property CornerBottomRight As BoxCorner
        Public Property DefaultEntry As New LegendEntry
        Public Property HeaderEntry As New LegendEntry
        Public Property InteriorLine As New Line
        Public Property LabelStyle As New Label
        Public Property Line As New Line
        Public Property Padding As Integer
        Public Property Position As LegendBoxPosition
        Public Property Shadow As New Shadow
        Public Property Visible As Boolean = True
        Public Property Orientation As Orientation = Orientation.RightTop
    End Class

    ''' <summary>A horizontal line across the chart at Value (e.g. a target).</summary>
    Public Class AxisMarker
        Public Property Label As New Label
        Public Property Color As Color
        Public Property Value As Double
        Public Sub New(label As String, color As Color, value As Object)
            Me.Label.Text = label
            Me.Color = color
            Me.Value = CDbl(value)
        End Sub
    End Class
    Public Class AxisMarkerCollection
        Inherits Collection(Of AxisMarker)
    End Class

    Public Class Axis
        Public Property DefaultTick As New AxisTick
        Public Property ZeroTick As New AxisTick
        Public Property LabelMarker As Object
        Public Property MinorTimeIntervalAdvanced As New TimeIntervalAdvanced
        Public Property TimeIntervalAdvanced As New TimeIntervalAdvanced
        Public Property ScaleRange As New ScaleRange
        Public Property TickLabelSeparatorLine As New Line
        Public Property TimeInterval As TimeInterval
        Public Property SmartScaleBreak As Boolean
        Public Property Scale As Scale
        Public Property Markers As New AxisMarkerCollection
    End Class

    Public Class ChartArea
        Public Property Background As New Background
        Public Property DefaultElement As New Element
        Public Property InteriorLine As New Line
        Public Property Label As New Label
        Public Property Line As New Line
        Public Property Shadow As New Shadow
        Public Property StartDateOfYear As Date
        Public Property TitleBox As New Box
        Public Property XAxis As New Axis
        Public Property YAxis As New Axis
        Public Property LegendBox As New LegendBox
    End Class

    ''' <summary>One data point: a bar, line point, pie slice or funnel section.</summary>
    Public Class Element
        Public Property Name As String = ""
        Public Property YValue As Double
        Public Property XDateTime As Date
        Public Property ShowValue As Boolean
        Public ReadOnly Property CustomAttributes As New Hashtable
        Public Property DefaultSubValue As New SubValue
        Public Property Hotspot As New Hotspot
        Public Property LegendEntry As New LegendEntry
        Public Property SmartLabel As New SmartLabel
        Public Property XAxisTick As AxisTick
        Public Property YAxisTick As AxisTick
    End Class
    Public Class ElementCollection
        Inherits Collection(Of Element)
    End Class

    Public Class Series
        Public Property Name As String = ""
        Public Property Type As SeriesType = SeriesType.Bar
        Public ReadOnly Property Elements As New ElementCollection
        Public Property LegendEntry As New LegendEntry
        Public Property DefaultElement As New Element
    End Class
    Public Class SeriesCollection
        Inherits Collection(Of Series)
        Friend Changed As Action
        Protected Overrides Sub InsertItem(index As Integer, item As Series)
            MyBase.InsertItem(index, item)
            If Changed IsNot Nothing Then Changed()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            If Changed IsNot Nothing Then Changed()
        End Sub
        Public Overloads Sub Add(series As SeriesCollection)
            For Each s As Series In series
                Add(s)
            Next
        End Sub
    End Class

    ''' <summary>What lies under a point: an Element (bar, slice, section), a Series (legend entry) or Nothing.</summary>
    Public Class HitTestInfo
        Public ReadOnly Property [Object] As Object
        Public Sub New(hit As Object)
            [Object] = hit
        End Sub
    End Class
End Namespace
