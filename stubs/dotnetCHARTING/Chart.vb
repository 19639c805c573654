' Stand-in for the dotnetCHARTING WinForms Chart control: draws combo (bar/line), pie, donut and funnel charts
' (one or one per series) with ZedGraph, renders to a bitmap while hidden, and tells which element or legend
' entry lies under the mouse.
Imports ZedGraph

Namespace dotnetCHARTING.WinForms
    Public Class Chart
        Inherits System.Windows.Forms.Control
        Implements ISupportInitialize

        Private ReadOnly _series As New SeriesCollection
        Private _area As New ChartArea
        Private _type As ChartType = ChartType.Combo
        Private _master As MasterPane
        Private _renderSize As Size
        Private ReadOnly _regions As New List(Of KeyValuePair(Of GraphicsPath, Object))

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
            _series.Changed = AddressOf RefreshChart
        End Sub

#Region "Settings"
        Public Property Application As String
        Public Property ApplicationDNC As String
        Public Property Background As New Background
        Public Property DataGrid As Object
        Public Property DefaultAxis As New Axis
        Public Property DefaultCultureName As String
        Public Property DefaultElement As New Element
        Public Property DefaultShadow As New Shadow
        Public ReadOnly Property DefaultSeries As New Series
        Public Property FunnelNozzleWidthPercentage As Integer = 35
        Public Property NoDataLabel As New Label With {.Text = "No Data"}
        ''' <summary>
        ''' ShadingEffectMode is only stored and never read while drawing, so bars, slices and
        ''' funnel sections get a plain solid fill, unlike dotnetCHARTING, which applies the chosen
        ''' shading effect to the elements.
        ''' </summary>
        Public Property ShadingEffectMode As ShadingEffectMode
        Public Property SmartLabelLine As New Line
        Public Property SmartPaletteAutoSync As Boolean
        Public Property StartDateOfYear As Date
        Public Property TempDirectory As String
        Public Property ToolTipTemplate As String
        Public Property VolumeArea As New ChartArea
        ''' <summary>
        ''' Use3D is only stored and never read while drawing, so this stub always draws flat
        ''' charts, unlike dotnetCHARTING, where setting it renders the chart in 3D.
        ''' </summary>
        Public Property Use3D As Boolean
        Public Property DonutHoleSize As Integer = 50
        Public Property ImageFormat As ImageFormat = ImageFormat.Bmp
        Public Property Palette As Color() = {Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.Goldenrod, Color.MediumPurple, Color.Teal, Color.Chocolate, Color.SlateGray}

        Public Property Type As ChartType
            Get
                Return _type
            End Get
            Set(value As ChartType)
                _type = value
                RefreshChart()
            End Set
        End Property

        Public Property ChartArea As ChartArea
            Get
                If _area Is Nothing Then _area = New ChartArea
                Return _area
            End Get
            Set(value As ChartArea)
                _area = value
            End Set
        End Property

        Public ReadOnly Property YAxis As Axis
            Get
                If ChartArea.YAxis Is Nothing Then ChartArea.YAxis = New Axis
                Return ChartArea.YAxis
            End Get
        End Property

        Public ReadOnly Property XAxis As Axis
            Get
                If ChartArea.XAxis Is Nothing Then ChartArea.XAxis = New Axis
                Return ChartArea.XAxis
            End Get
        End Property

        Public ReadOnly Property LegendBox As LegendBox
            Get
                If ChartArea.LegendBox Is Nothing Then ChartArea.LegendBox = New LegendBox
                Return ChartArea.LegendBox
            End Get
        End Property

        Public ReadOnly Property SeriesCollection As SeriesCollection
            Get
                Return _series
            End Get
        End Property
#End Region

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            RefreshChart()
        End Sub

        ''' <summary>Redraws the chart from the current series and settings.</summary>
        Public Sub RefreshChart()
            _master = Nothing
            Invalidate()
        End Sub

        ''' <summary>Draws the chart at the control's current Width x Height, also while it is hidden.</summary>
        Public Function GetChartBitmap() As Bitmap
            Dim bmp As New Bitmap(Math.Max(Width, 1), Math.Max(Height, 1))
            Using g = Graphics.FromImage(bmp)
                Render(g, bmp.Size)
            End Using
            Return bmp
        End Function

        ''' <summary>What lies under the mouse: an Element (bar, point, slice, section), a Series (legend entry of a
        ''' bar/line chart) or, in a pie/donut/funnel legend, the Element; Object is Nothing elsewhere.</summary>
        Public Function HitTest() As HitTestInfo
            Return HitTestAt(PointToClient(MousePosition))
        End Function

        Friend Function HitTestAt(pt As Point) As HitTestInfo
            Dim size = ClientSize
            ' Layout and hit testing need only a Graphics to measure with, so a 1x1 surface is enough.
            Using bmp As New Bitmap(1, 1), g = Graphics.FromImage(bmp)
                If _master Is Nothing OrElse _renderSize <> size Then Render(g, size)
                If _master Is Nothing Then Return New HitTestInfo(Nothing)
                For Each hit In _regions
                    If hit.Key.IsVisible(pt) Then Return New HitTestInfo(hit.Value)
                Next
                For Each pane As GraphPane In _master.PaneList
                    If Not pane.Rect.Contains(pt) Then Continue For
                    Dim index As Integer
                    If pane.Legend.IsVisible AndAlso pane.Legend.FindPoint(pt, pane, pane.CalcScaleFactor(), index) AndAlso index >= 0 AndAlso index < pane.CurveList.Count Then
                        Return New HitTestInfo(pane.CurveList(index).Tag)
                    End If
                    Dim curve As CurveItem = Nothing
                    If pane.FindNearestPoint(pt, curve, index) AndAlso curve IsNot Nothing Then
                        If TypeOf curve Is PieItem Then Return New HitTestInfo(curve.Tag)
                        If index >= 0 AndAlso index < curve.Points.Count Then Return New HitTestInfo(curve.Points(index).Tag)
                    End If
                Next
            End Using
            Return New HitTestInfo(Nothing)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Render(e.Graphics, ClientSize)
        End Sub

#Region "Drawing"
        Private ReadOnly Property ShowValues As Boolean
            Get
                Return DefaultSeries.DefaultElement IsNot Nothing AndAlso DefaultSeries.DefaultElement.ShowValue
            End Get
        End Property

        Private Function PaletteColor(i As Integer) As Color
            If Palette Is Nothing OrElse Palette.Length = 0 Then Return Color.SteelBlue
            Return Palette(i Mod Palette.Length)
        End Function

        Private Shared Function Num(v As Double) As String
            Return v.ToString("#,##0.##")
        End Function

        ''' <summary>Fills a legend template: %name and %value (any case) become the name and the value.</summary>
        Private Shared Function Fill(template As String, name As String, value As Double) As String
            If String.IsNullOrEmpty(template) Then template = "%name"
            Dim s = Regex.Replace(template, "%name", Function(m) name, RegexOptions.IgnoreCase)
            Return Regex.Replace(s, "%value", Function(m) Num(value), RegexOptions.IgnoreCase)
        End Function

        Private Sub Render(g As Graphics, size As Size)
            _regions.Clear()
            _master = Nothing
            _renderSize = size
            Dim back = If(Background IsNot Nothing, Background.Color, Color.White)
            g.Clear(back)
            Dim data As New List(Of Series)
            For Each s As Series In _series
                If s.Elements.Count > 0 Then data.Add(s)
            Next
            If data.Count = 0 Then
                Dim text = If(NoDataLabel IsNot Nothing, NoDataLabel.Text, "")
                Using f As New Font(FontFamily.GenericSansSerif, 9), sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    g.DrawString(text, f, Brushes.Black, New RectangleF(0, 0, size.Width, size.Height), sf)
                End Using
                Return
            End If

            Dim master As New MasterPane("", New RectangleF(0, 0, Math.Max(size.Width, 1), Math.Max(size.Height, 1)))
            master.PaneList.Clear()
            master.Title.IsVisible = False
            master.Legend.IsVisible = False
            master.Border.IsVisible = False
            master.Fill = New ZedGraph.Fill(back)
            master.Margin.All = 2
            master.InnerPaneGap = 4

            Select Case _type
                Case ChartType.Pie, ChartType.Donut, ChartType.Funnel
                    Dim items As New List(Of Tuple(Of Element, String, Color))
                    For Each s In data
                        For Each el As Element In s.Elements
                            Dim name = If(s.Elements.Count = 1, s.Name, el.Name)
                            items.Add(Tuple.Create(el, Fill(s.LegendEntry?.Name, name, el.YValue), PaletteColor(items.Count)))
                        Next
                    Next
                    master.PaneList.Add(SlicePane(TitleText(), items))
                Case ChartType.Pies, ChartType.Donuts, ChartType.Funnels
                    Dim colorOf As New Dictionary(Of String, Integer)
                    For Each s In data
                        Dim items As New List(Of Tuple(Of Element, String, Color))
                        For Each el As Element In s.Elements
                            If Not colorOf.ContainsKey(el.Name) Then colorOf(el.Name) = colorOf.Count
                            items.Add(Tuple.Create(el, Fill(LegendBox.DefaultEntry?.Name, el.Name, el.YValue), PaletteColor(colorOf(el.Name))))
                        Next
                        master.PaneList.Add(SlicePane(s.Name, items))
                    Next
                Case Else
                    master.PaneList.Add(ComboPane(data))
            End Select

            master.SetLayout(g, PaneLayout.SquareColPreferred)
            For Each pane As GraphPane In master.PaneList
                pane.AxisChange(g)
                If _type = ChartType.Combo AndAlso ShowValues AndAlso DefaultSeries.Type = SeriesType.Bar Then BarItem.CreateBarLabels(pane, False, "#,##0.##")
            Next
            master.Draw(g)
            For Each pane As GraphPane In master.PaneList
                If _type = ChartType.Donut OrElse _type = ChartType.Donuts Then DrawHole(g, pane)
                If _type = ChartType.Funnel OrElse _type = ChartType.Funnels Then DrawFunnel(g, pane)
            Next
            _master = master
        End Sub

        Private Function TitleText() As String
            Dim box = ChartArea.TitleBox
            If box IsNot Nothing AndAlso box.Visible AndAlso box.Label IsNot Nothing Then Return box.Label.Text
            Return ""
        End Function

        Private Function NewPane(title As String) As GraphPane
            Dim pane As New GraphPane(New RectangleF(0, 0, 100, 100), If(title, ""), "", "")
            pane.IsFontsScaled = False
            pane.Title.IsVisible = Not String.IsNullOrEmpty(title)
            pane.Title.FontSpec.Size = 11
            pane.Border.IsVisible = False
            pane.Fill = New ZedGraph.Fill(If(Background IsNot Nothing, Background.Color, Color.White))
            Dim areaColor = If(ChartArea.Background IsNot Nothing, ChartArea.Background.Color, Color.White)
            pane.Chart.Fill = New ZedGraph.Fill(areaColor)
            pane.Legend.IsVisible = LegendBox.Visible
            pane.Legend.Position = If(LegendBox.Orientation = Orientation.BottomLeft, LegendPos.Bottom, LegendPos.Right)
            pane.Legend.FontSpec.Size = 9
            If LegendBox.Background IsNot Nothing Then pane.Legend.Fill = New ZedGraph.Fill(LegendBox.Background.Color)
            pane.XAxis.Scale.FontSpec.Size = 9
            pane.YAxis.Scale.FontSpec.Size = 9
            Return pane
        End Function

        ''' <summary>Bars or lines, one per series, over the element names as categories.</summary>
        Private Function ComboPane(data As List(Of Series)) As GraphPane
            Dim pane = NewPane(TitleText())
            Dim firstOf As New Dictionary(Of String, Element)
            Dim categories As New List(Of String)
            For Each s In data
                For Each el As Element In s.Elements
                    If Not firstOf.ContainsKey(el.Name) Then
                        firstOf(el.Name) = el
                        categories.Add(el.Name)
                    End If
                Next
            Next
            If XAxis.Scale = dotnetCHARTING.WinForms.Scale.Time Then categories = categories.OrderBy(Function(c) firstOf(c).XDateTime).ToList()
            Dim max As Double = 0, min As Double = 0
            For i = 0 To data.Count - 1
                Dim s = data(i)
                Dim points As New PointPairList
                Dim total As Double = 0
                For c = 0 To categories.Count - 1
                    Dim el As Element = Nothing
                    For Each e As Element In s.Elements
                        If e.Name = categories(c) Then
                            el = e
                            Exit For
                        End If
                    Next
                    If el Is Nothing Then
                        ' a bar leaves a gap; a line joins its neighbours (it keeps its real X on the text axis)
                        If DefaultSeries.Type = SeriesType.Bar Then points.Add(New PointPair(c + 1, PointPair.Missing))
                    Else
                        points.Add(New PointPair(c + 1, el.YValue) With {.Tag = el})
                        total += el.YValue
                        max = Math.Max(max, el.YValue)
                        min = Math.Min(min, el.YValue)
                    End If
                Next
                Dim label = Fill(s.LegendEntry?.Name, s.Name, total)
                Dim curve As CurveItem
                If DefaultSeries.Type = SeriesType.Line Then
                    Dim line = pane.AddCurve(label, points, PaletteColor(i), SymbolType.Circle)
                    line.Line.Width = 2
                    line.Symbol.Fill = New ZedGraph.Fill(PaletteColor(i))
                    line.IsOverrideOrdinal = True
                    curve = line
                Else
                    Dim bar = pane.AddBar(label, points, PaletteColor(i))
                    bar.Bar.Fill = New ZedGraph.Fill(PaletteColor(i))
                    curve = bar
                End If
                curve.Tag = s
                If ShowValues AndAlso DefaultSeries.Type = SeriesType.Line Then
                    For Each p As PointPair In points
                        If p.IsMissing Then Continue For
                        Dim t As New TextObj(Num(p.Y), p.X, p.Y, CoordType.AxisXYScale, AlignH.Center, AlignV.Bottom) With {.ZOrder = ZOrder.A_InFront}
                        t.FontSpec.Size = 9
                        t.FontSpec.Border.IsVisible = False
                        t.FontSpec.Fill.IsVisible = False
                        pane.GraphObjList.Add(t)
                    Next
                End If
            Next
            pane.XAxis.Type = AxisType.Text
            pane.XAxis.Scale.TextLabels = categories.ToArray()
            pane.XAxis.MajorTic.IsBetweenLabels = DefaultSeries.Type = SeriesType.Bar
            pane.YAxis.MajorGrid.IsVisible = True
            pane.YAxis.MajorGrid.Color = Color.LightGray
            If min >= 0 Then pane.YAxis.Scale.Min = 0
            For Each m As AxisMarker In YAxis.Markers
                pane.GraphObjList.Add(New LineObj(m.Color, 0, m.Value, 1, m.Value) With {.IsClippedToChartRect = True})
                pane.GraphObjList.Last().Location.CoordinateFrame = CoordType.XChartFractionYScale
                DirectCast(pane.GraphObjList.Last(), LineObj).Line.Width = 2
                Dim t As New TextObj(m.Label.Text & " (" & Num(m.Value) & ")", 1, m.Value, CoordType.XChartFractionYScale, AlignH.Right, AlignV.Bottom)
                t.FontSpec.Size = 9
                t.FontSpec.FontColor = m.Color
                t.FontSpec.Border.IsVisible = False
                t.FontSpec.Fill.IsVisible = False
                pane.GraphObjList.Add(t)
                max = Math.Max(max, m.Value)
            Next
            If YAxis.Markers.Count > 0 Then pane.YAxis.Scale.Max = max * 1.1
            Return pane
        End Function

        ''' <summary>A pie (also the base of a donut) or an empty frame for a funnel, with one legend entry per item.</summary>
        Private Function SlicePane(title As String, items As List(Of Tuple(Of Element, String, Color))) As GraphPane
            Dim pane = NewPane(title)
            Dim funnel = _type = ChartType.Funnel OrElse _type = ChartType.Funnels
            For Each it In items
                Dim curve As CurveItem
                If funnel Then
                    Dim bar = pane.AddBar(it.Item2, New PointPairList(), it.Item3)
                    bar.Bar.Fill = New ZedGraph.Fill(it.Item3)
                    curve = bar
                Else
                    Dim slice = pane.AddPieSlice(Math.Max(it.Item1.YValue, 0), it.Item3, 0, it.Item2)
                    slice.Fill = New ZedGraph.Fill(it.Item3)
                    slice.LabelType = If(ShowValues, PieLabelType.Value, PieLabelType.None)
                    curve = slice
                End If
                curve.Tag = it.Item1
            Next
            If funnel Then
                pane.XAxis.IsVisible = False
                pane.YAxis.IsVisible = False
                pane.Chart.Border.IsVisible = False
                pane.Chart.Fill = New ZedGraph.Fill(pane.Fill.Color)
            End If
            Return pane
        End Function

        Private Sub DrawHole(g As Graphics, pane As GraphPane)
            Dim pie = pane.CurveList.OfType(Of PieItem)().FirstOrDefault()
            If pie Is Nothing Then Return
            Dim r = PieItem.CalcPieRect(g, pane, pane.CalcScaleFactor(), pane.Chart.Rect)
            Dim d = r.Width * Math.Max(0, Math.Min(DonutHoleSize, 95)) / 100.0F
            Dim hole As New RectangleF(r.X + (r.Width - d) / 2, r.Y + (r.Height - d) / 2, d, d)
            Using b As New SolidBrush(pane.Chart.Fill.Color)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.FillEllipse(b, hole)
            End Using
            Dim path As New GraphicsPath
            path.AddEllipse(hole)
            _regions.Add(New KeyValuePair(Of GraphicsPath, Object)(path, Nothing))
        End Sub

        ''' <summary>Stacked trapezoids narrowing to the nozzle width, each as high as its share of the total.</summary>
        Private Sub DrawFunnel(g As Graphics, pane As GraphPane)
            Dim r = pane.Chart.Rect
            Dim curves = pane.CurveList.ToList()
            Dim total As Double = curves.Sum(Function(c) Math.Max(DirectCast(c.Tag, Element).YValue, 0))
            Dim nozzle = r.Width * Math.Max(0, Math.Min(FunnelNozzleWidthPercentage, 100)) / 100.0F
            Dim widthAt = Function(y As Single) r.Width - (r.Width - nozzle) * (y - r.Top) / Math.Max(r.Height, 1)
            Dim cx = r.Left + r.Width / 2, y0 = r.Top
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using font As New Font(FontFamily.GenericSansSerif, 8), sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                For Each c In curves
                    Dim el = DirectCast(c.Tag, Element)
                    Dim share = If(total > 0, Math.Max(el.YValue, 0) / total, 1.0 / curves.Count)
                    Dim y1 = CSng(y0 + r.Height * share)
                    Dim w0 = widthAt(y0), w1 = widthAt(y1)
                    Dim path As New GraphicsPath
                    path.AddPolygon({New PointF(cx - w0 / 2, y0), New PointF(cx + w0 / 2, y0), New PointF(cx + w1 / 2, y1), New PointF(cx - w1 / 2, y1)})
                    Using b As New SolidBrush(DirectCast(c, BarItem).Bar.Fill.Color)
                        g.FillPath(b, path)
                    End Using
                    g.DrawPath(Pens.White, path)
                    If ShowValues AndAlso y1 - y0 >= font.Height Then g.DrawString(Num(el.YValue), font, Brushes.Black, New RectangleF(cx - w0 / 2, y0, w0, y1 - y0), sf)
                    _regions.Add(New KeyValuePair(Of GraphicsPath, Object)(path, el))
                    y0 = y1
                Next
            End Using
        End Sub
#End Region
    End Class
End Namespace
