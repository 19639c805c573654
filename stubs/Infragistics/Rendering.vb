' Stand-in internals for Infragistics.Documents.Report: section layout, pagination, painting on System.Drawing
' (print and preview) and on PDFsharp (PDF files). Units are points.
Imports SD = System.Drawing
Imports Infragistics.Documents.Report
Imports Infragistics.Documents.Report.Section
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Infragistics.Documents.Rendering

#Region "Painters"
    ''' <summary>Draws in points on a page.</summary>
    Friend MustInherit Class Painter
        Public MustOverride Sub DrawLine(text As String, font As SD.Font, color As SD.Color, x As Single, y As Single)
        Public MustOverride Function TextWidth(text As String, font As SD.Font) As Single
        Public MustOverride Sub FillRect(color As SD.Color, r As SD.RectangleF)
        Public MustOverride Sub StrokeRect(color As SD.Color, r As SD.RectangleF)
        Public MustOverride Sub DrawImage(image As SD.Image, r As SD.RectangleF)

        ''' <summary>Word-wrapped text in a box, aligned horizontally (0 left, 1 centre, 2 right) and vertically (0 top, 1 middle, 2 bottom).</summary>
        Public Sub DrawText(text As String, font As SD.Font, color As SD.Color, box As SD.RectangleF, hAlign As Integer, vAlign As Integer, maxLines As Integer)
            If String.IsNullOrEmpty(text) Then Return
            Dim lines = Wrap(text, font, box.Width, AddressOf TextWidth)
            If maxLines > 0 AndAlso lines.Count > maxLines Then lines = lines.Take(maxLines).ToList()
            Dim lh = LineHeight(font)
            Dim total = lh * lines.Count
            Dim y = box.Top
            If vAlign = 1 Then y = box.Top + (box.Height - total) / 2
            If vAlign = 2 Then y = box.Bottom - total
            For Each l In lines
                Dim w = TextWidth(l, font)
                Dim x = box.Left
                If hAlign = 1 Then x = box.Left + (box.Width - w) / 2
                If hAlign = 2 Then x = box.Right - w
                DrawLine(l, font, color, x, y)
                y += lh
            Next
        End Sub

        Public Shared Function LineHeight(font As SD.Font) As Single
            Return font.SizeInPoints * 1.2F
        End Function

        Public Shared Function Wrap(text As String, font As SD.Font, width As Single, measure As Func(Of String, SD.Font, Single)) As List(Of String)
            Dim result As New List(Of String)
            For Each para In text.Replace(vbCrLf, vbLf).Split(ChrW(10))
                Dim line = ""
                For Each word In para.Split(" "c)
                    Dim candidate = If(line = "", word, line & " " & word)
                    If line <> "" AndAlso width > 0 AndAlso measure(candidate, font) > width Then
                        result.Add(line)
                        line = word
                    Else
                        line = candidate
                    End If
                    While width > 0 AndAlso line.Length > 1 AndAlso measure(line, font) > width
                        Dim cut = line.Length - 1
                        While cut > 1 AndAlso measure(line.Substring(0, cut), font) > width
                            cut -= 1
                        End While
                        result.Add(line.Substring(0, cut))
                        line = line.Substring(cut)
                    End While
                Next
                result.Add(line)
            Next
            Return result
        End Function

        Private Shared ReadOnly MeasureBitmap As New SD.Bitmap(1, 1)
        Private Shared ReadOnly MeasureGraphics As SD.Graphics = CreateMeasure()
        Private Shared Function CreateMeasure() As SD.Graphics
            Dim g = SD.Graphics.FromImage(MeasureBitmap)
            ToPoints(g)
            Return g
        End Function
        ''' <summary>Makes world units points (pixel page unit plus a scale: text positions honour it under libgdiplus too).</summary>
        Public Shared Sub ToPoints(g As SD.Graphics)
            g.PageUnit = SD.GraphicsUnit.Pixel
            g.ScaleTransform(g.DpiX / 72.0F, g.DpiY / 72.0F)
        End Sub
        Private Shared ReadOnly WorldFonts As New Dictionary(Of SD.Font, SD.Font)
        ''' <summary>The same font sized in world units (points after ToPoints).</summary>
        Public Shared Function WorldFont(font As SD.Font) As SD.Font
            SyncLock WorldFonts
                Dim f As SD.Font = Nothing
                If Not WorldFonts.TryGetValue(font, f) Then
                    f = New SD.Font(font.FontFamily, font.SizeInPoints, font.Style, SD.GraphicsUnit.World)
                    WorldFonts(font) = f
                End If
                Return f
            End SyncLock
        End Function
        ''' <summary>Width of one line of text in points (layout measure shared by screen and PDF).</summary>
        Public Shared Function GdiWidth(text As String, font As SD.Font) As Single
            SyncLock MeasureGraphics
                Return MeasureGraphics.MeasureString(text, WorldFont(font), New SD.PointF(0, 0), SD.StringFormat.GenericTypographic).Width
            End SyncLock
        End Function
        ''' <summary>Height of word-wrapped text in a box of the given width.</summary>
        Public Shared Function TextHeight(text As String, font As SD.Font, width As Single, maxLines As Integer) As Single
            If String.IsNullOrEmpty(text) Then Return LineHeight(font)
            Dim n = Wrap(text, font, width, AddressOf GdiWidth).Count
            If maxLines > 0 Then n = Math.Min(n, maxLines)
            Return n * LineHeight(font)
        End Function
    End Class

    Friend Class GdiPainter
        Inherits Painter
        Private ReadOnly _g As SD.Graphics
        Public Sub New(g As SD.Graphics)
            _g = g
        End Sub
        Public Overrides Sub DrawLine(text As String, font As SD.Font, color As SD.Color, x As Single, y As Single)
            Using b As New SD.SolidBrush(color)
                _g.DrawString(text, WorldFont(font), b, x, y, SD.StringFormat.GenericTypographic)
            End Using
        End Sub
        Public Overrides Function TextWidth(text As String, font As SD.Font) As Single
            Return GdiWidth(text, font)
        End Function
        Public Overrides Sub FillRect(color As SD.Color, r As SD.RectangleF)
            Using b As New SD.SolidBrush(color)
                _g.FillRectangle(b, r)
            End Using
        End Sub
        Public Overrides Sub StrokeRect(color As SD.Color, r As SD.RectangleF)
            Using p As New SD.Pen(color, 0.5F)
                _g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
            End Using
        End Sub
        Public Overrides Sub DrawImage(image As SD.Image, r As SD.RectangleF)
            _g.DrawImage(image, r)
        End Sub
    End Class

    Friend Class PdfPainter
        Inherits Painter
        Private ReadOnly _g As XGraphics
        Private ReadOnly _fonts As New Dictionary(Of String, XFont)
        Public Sub New(g As XGraphics)
            _g = g
        End Sub
        Private Function ToX(font As SD.Font) As XFont
            Dim style = XFontStyleEx.Regular
            If font.Bold Then style = style Or XFontStyleEx.Bold
            If font.Italic Then style = style Or XFontStyleEx.Italic
            Dim key = font.FontFamily.Name & "|" & font.SizeInPoints & "|" & CInt(style)
            Dim f As XFont = Nothing
            If Not _fonts.TryGetValue(key, f) Then
                f = New XFont(font.FontFamily.Name, font.SizeInPoints, style)
                _fonts(key) = f
            End If
            Return f
        End Function
        Private Shared Function ToX(color As SD.Color) As XColor
            Return XColor.FromArgb(color.A, color.R, color.G, color.B)
        End Function
        Public Overrides Sub DrawLine(text As String, font As SD.Font, color As SD.Color, x As Single, y As Single)
            If text = "" Then Return
            _g.DrawString(text, ToX(font), New XSolidBrush(ToX(color)), New XRect(x, y, 10000, LineHeight(font)), XStringFormats.TopLeft)
        End Sub
        Public Overrides Function TextWidth(text As String, font As SD.Font) As Single
            If text = "" Then Return 0
            Return CSng(_g.MeasureString(text, ToX(font)).Width)
        End Function
        Public Overrides Sub FillRect(color As SD.Color, r As SD.RectangleF)
            If color.A = 0 Then Return
            _g.DrawRectangle(New XSolidBrush(ToX(color)), r.X, r.Y, r.Width, r.Height)
        End Sub
        Public Overrides Sub StrokeRect(color As SD.Color, r As SD.RectangleF)
            If color.A = 0 Then Return
            _g.DrawRectangle(New XPen(ToX(color), 0.5), r.X, r.Y, r.Width, r.Height)
        End Sub
        Public Overrides Sub DrawImage(image As SD.Image, r As SD.RectangleF)
            Dim ms As New System.IO.MemoryStream
            image.Save(ms, SD.Imaging.ImageFormat.Png)
            ms.Position = 0
            Using xi = XImage.FromStream(ms)
                _g.DrawImage(xi, r.X, r.Y, r.Width, r.Height)
            End Using
        End Sub
    End Class

    ''' <summary>Maps every font family to the DejaVu Sans faces (or Arial on Windows) for PDFsharp.</summary>
    Friend Class PdfFontResolver
        Implements PdfSharp.Fonts.IFontResolver
        Private Shared ReadOnly Dirs As String() = {"/usr/share/fonts/truetype/dejavu", Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
            Return New PdfSharp.Fonts.FontResolverInfo("Face" & If(bold, "B", "") & If(italic, "I", ""))
        End Function
        Public Function GetFont(faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
            Dim bold = faceName.Contains("B"), italic = faceName.Contains("I")
            Dim names = {"DejaVuSans" & If(bold AndAlso italic, "-BoldOblique", If(bold, "-Bold", If(italic, "-Oblique", ""))) & ".ttf",
                         "arial" & If(bold AndAlso italic, "bi", If(bold, "bd", If(italic, "i", ""))) & ".ttf", "DejaVuSans.ttf", "arial.ttf"}
            For Each n In names
                For Each d In Dirs
                    If String.IsNullOrEmpty(d) Then Continue For
                    Dim p = System.IO.Path.Combine(d, n)
                    If System.IO.File.Exists(p) Then Return System.IO.File.ReadAllBytes(p)
                Next
            Next
            Throw New System.IO.FileNotFoundException("No TrueType font found for PDF output (DejaVu Sans or Arial).")
        End Function
        Private Shared _installed As Boolean
        Public Shared Sub Install()
            If _installed Then Return
            _installed = True
            Try
                If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfFontResolver
            Catch ex As InvalidOperationException
            End Try
        End Sub
    End Class

    Friend NotInheritable Class PdfWriter
        Private Sub New()
        End Sub
        Public Shared Sub Write(pages As List(Of ProjectionPage), fileName As String)
            PdfFontResolver.Install()
            Using doc As New PdfDocument
                For Each p In pages
                    Dim pg = doc.AddPage()
                    pg.Width = XUnit.FromPoint(p.Width)
                    pg.Height = XUnit.FromPoint(p.Height)
                    Using xg = XGraphics.FromPdfPage(pg)
                        p.Paint(New PdfPainter(xg))
                    End Using
                Next
                If doc.PageCount = 0 Then doc.AddPage()
                doc.Save(fileName)
            End Using
        End Sub
    End Class
#End Region

#Region "Pages"
    Friend Class ProjectionPage
        Implements Infragistics.Documents.Report.Projection.IProjectionPage
        Public ReadOnly Ops As New List(Of Action(Of Painter))
        Private ReadOnly _w, _h As Single
        Public Sub New(w As Single, h As Single)
            _w = w
            _h = h
        End Sub
        Public ReadOnly Property Width As Single Implements Infragistics.Documents.Report.Projection.IProjectionPage.Width
            Get
                Return _w
            End Get
        End Property
        Public ReadOnly Property Height As Single Implements Infragistics.Documents.Report.Projection.IProjectionPage.Height
            Get
                Return _h
            End Get
        End Property
        Public Sub Paint(p As Painter)
            For Each op In Ops
                op(p)
            Next
        End Sub
        ''' <summary>Paints the page in points on the wrapped System.Drawing surface (after the caller's scale/translate).</summary>
        Public Sub Draw(graphics As Infragistics.Documents.Graphics.Graphics) Implements Infragistics.Documents.Report.Projection.IProjectionPage.Draw
            Dim g = graphics.Native
            ' Mono's printer surface (no visible clip) takes points directly; its text ignores the pixel scale.
            If g.VisibleClipBounds.IsEmpty Then g.PageUnit = SD.GraphicsUnit.Point Else Painter.ToPoints(g)
            g.TextRenderingHint = SD.Text.TextRenderingHint.AntiAlias
            Paint(New GdiPainter(g))
            ' Mono hands every page of a print job the same Graphics: leave it as a fresh page's would be.
            g.ResetTransform()
        End Sub
    End Class

    Friend Class PageCollection
        Implements Infragistics.Documents.Report.Projection.IProjectionPageCollection
        Public ReadOnly List As New List(Of ProjectionPage)
        Default Public ReadOnly Property Item(index As Integer) As Infragistics.Documents.Report.Projection.IProjectionPage Implements Infragistics.Documents.Report.Projection.IProjectionPageCollection.Item
            Get
                Return List(index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer Implements Infragistics.Documents.Report.Projection.IProjectionPageCollection.Count
            Get
                Return List.Count
            End Get
        End Property
    End Class
#End Region

#Region "Section model"
    Friend Class TextImpl
        Implements Infragistics.Documents.Report.Text.IText
        Public X, Y As Single
        Private ReadOnly _content As New System.Text.StringBuilder
        Private _style As Infragistics.Documents.Report.Text.Style
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub
        Public ReadOnly Property Alignment As TextAlignment = New TextAlignment Implements Infragistics.Documents.Report.Text.IText.Alignment
        Public Property Style As Infragistics.Documents.Report.Text.Style Implements Infragistics.Documents.Report.Text.IText.Style
            Get
                If _style Is Nothing Then _style = New Infragistics.Documents.Report.Text.Style(Infragistics.Documents.Graphics.Fonts.Arial, Infragistics.Documents.Graphics.Brushes.Black)
                Return _style
            End Get
            Set(value As Infragistics.Documents.Report.Text.Style)
                _style = value
            End Set
        End Property
        Public Property Width As FixedWidth Implements Infragistics.Documents.Report.Text.IText.Width
        Public Sub AddContent(text As String) Implements Infragistics.Documents.Report.Text.IText.AddContent
            _content.Append(text)
        End Sub
        Public ReadOnly Property Content As String
            Get
                Return _content.ToString()
            End Get
        End Property
        Public ReadOnly Property Font As SD.Font
            Get
                Return If(Style.Font Is Nothing, Infragistics.Documents.Graphics.Fonts.Arial.Native, Style.Font.Native)
            End Get
        End Property
        Public ReadOnly Property Color As SD.Color
            Get
                Return If(Style.Brush Is Nothing, SD.Color.Black, Style.Brush.Color)
            End Get
        End Property
        ''' <summary>Size of the content: wrapped to the fixed width when there is one.</summary>
        Public Function Measure() As SD.SizeF Implements Infragistics.Documents.Report.Text.IText.Measure
            Dim w = If(Width Is Nothing, Content.Split(ChrW(10)).Max(Function(l) Painter.GdiWidth(l, Font)), Width.Value)
            Return New SD.SizeF(w, Painter.TextHeight(Content, Font, w, 0))
        End Function
        Public Sub Paint(p As Painter, area As SD.RectangleF)
            Dim w = If(Width Is Nothing, area.Width - X, Width.Value)
            Dim box As New SD.RectangleF(area.Left + X, area.Top + Y, w, Math.Max(area.Height - Y, Painter.LineHeight(Font)))
            p.DrawText(Content, Font, Color, box, HIndex(Alignment.Horizontal), VIndex(Alignment.Vertical), 0)
        End Sub
        Public Shared Function HIndex(a As Alignment) As Integer
            Return If(a = Infragistics.Documents.Report.Alignment.Center, 1, If(a = Infragistics.Documents.Report.Alignment.Right, 2, 0))
        End Function
        Public Shared Function VIndex(a As Alignment) As Integer
            Return If(a = Infragistics.Documents.Report.Alignment.Middle, 1, If(a = Infragistics.Documents.Report.Alignment.Bottom, 2, 0))
        End Function
    End Class

    Friend Class BandImpl
        Implements ISectionFooter
        Public ReadOnly Texts As New List(Of TextImpl)
        Public ReadOnly Images As New List(Of Tuple(Of SD.Image, Single, Single))
        Public Property Height As Single Implements ISectionHeader.Height
        Public Property Repeat As Boolean = True Implements ISectionHeader.Repeat
        Public Function AddText(x As Single, y As Single) As Infragistics.Documents.Report.Text.IText Implements ISectionHeader.AddText
            Dim t As New TextImpl(x, y)
            Texts.Add(t)
            Return t
        End Function
        Public Sub AddImage(image As Infragistics.Documents.Graphics.Image, x As Single, y As Single) Implements ISectionHeader.AddImage
            Images.Add(Tuple.Create(image.Native, x, y))
        End Sub
        Public Sub Paint(p As Painter, area As SD.RectangleF)
            For Each i In Images
                p.DrawImage(i.Item1, New SD.RectangleF(area.Left + i.Item2, area.Top + i.Item3, i.Item1.Width, i.Item1.Height))
            Next
            For Each t In Texts
                t.Paint(p, area)
            Next
        End Sub
    End Class

    ''' <summary>A block of the section body: measured, then split over pages.</summary>
    Friend MustInherit Class Block
        ''' <summary>Places the block from y on pages of the given body; returns the y where the next block starts.</summary>
        Public MustOverride Function Place(pages As PageSink, y As Single) As Single
    End Class

    Friend Class PageSink
        Public Body As SD.RectangleF
        Public PageSize As SD.SizeF
        Public Pages As List(Of ProjectionPage)
        Public Current As ProjectionPage

        ''' <summary>Adds a page of PageSize to Pages and returns it.</summary>
        Public Function NewPage() As ProjectionPage
            Dim pg As New ProjectionPage(PageSize.Width, PageSize.Height)
            Pages.Add(pg)
            Return pg
        End Function
    End Class

    Friend Class ImageBlock
        Inherits Block
        Private ReadOnly _image As SD.Image
        Public Sub New(image As SD.Image)
            _image = image
        End Sub
        Public Overrides Function Place(pages As PageSink, y As Single) As Single
            Dim b = pages.Body
            Dim scale = Math.Min(b.Width / _image.Width, b.Height / _image.Height)
            Dim w = CSng(_image.Width * scale), h = CSng(_image.Height * scale)
            If y + h > b.Bottom + 0.5 AndAlso y > b.Top Then
                pages.Current = pages.NewPage()
                y = b.Top
            End If
            Dim r As New SD.RectangleF(b.Left + (b.Width - w) / 2, y, w, h)
            Dim img = _image
            pages.Current.Ops.Add(Sub(p) p.DrawImage(img, r))
            Return y + h
        End Function
    End Class

    ''' <summary>A table of rows (cells with text, fill, border); the header row repeats on each page.</summary>
    Friend Class TableBlock
        Inherits Block
        Public Class TableRow
            Public Cells As String()
            Public Span As Boolean
            Public Bold As Boolean
            Public Back As SD.Color = SD.Color.Empty
            Public Border As SD.Color = SD.Color.Silver
            Public Align As Integer()
            Public Indent As Single
            Public Height As Single
        End Class
        Public Widths As Single()
        Public Font As SD.Font
        Public Header As TableRow
        Public ReadOnly Rows As New List(Of TableRow)
        Public MaxLines As Integer

        Public Sub Measure()
            For Each r In {Header}.Concat(Rows)
                Dim f = If(r.Bold, New SD.Font(Font, SD.FontStyle.Bold), Font)
                Dim h = Painter.LineHeight(f)
                If r.Span Then
                    h = Math.Max(h, Painter.TextHeight(r.Cells(0), f, Widths.Sum() - r.Indent - 4, MaxLines))
                Else
                    For i = 0 To Widths.Length - 1
                        h = Math.Max(h, Painter.TextHeight(r.Cells(i), f, Widths(i) - 4, If(r Is Header, 0, MaxLines)))
                    Next
                End If
                r.Height = h + 4
            Next
        End Sub

        Public Overrides Function Place(pages As PageSink, y As Single) As Single
            Dim b = pages.Body
            If y + Header.Height + If(Rows.Count > 0, Rows(0).Height, 0) > b.Bottom AndAlso y > b.Top Then
                pages.Current = pages.NewPage()
                y = b.Top
            End If
            y = PlaceRow(pages.Current, Header, b.Left, y)
            For Each r In Rows
                If y + r.Height > b.Bottom AndAlso y > b.Top + Header.Height + 0.5 Then
                    pages.Current = pages.NewPage()
                    y = PlaceRow(pages.Current, Header, b.Left, b.Top)
                End If
                y = PlaceRow(pages.Current, r, b.Left, y)
            Next
            Return y
        End Function

        Private Function PlaceRow(page As ProjectionPage, r As TableRow, left As Single, y As Single) As Single
            Dim placed As New PlacedRow With {.Row = r, .Widths = Me.Widths, .Font = If(r.Bold, New SD.Font(Me.Font, SD.FontStyle.Bold), Me.Font), .MaxLines = If(r Is Header, 0, Me.MaxLines), .Left = left, .Top = y}
            page.Ops.Add(AddressOf placed.Paint)
            Return y + r.Height
        End Function

        ''' <summary>A row placed on a page at (Left, Top), with the widths, font and line limit it was placed with.</summary>
        Private Class PlacedRow
            Public Row As TableRow
            Public Widths As Single()
            Public Font As SD.Font
            Public MaxLines As Integer
            Public Left, Top As Single

            Public Sub Paint(p As Painter)
                Dim r = Row
                Dim x = Left
                Dim total = Widths.Sum()
                If r.Back <> SD.Color.Empty Then p.FillRect(r.Back, New SD.RectangleF(Left, Top, total, r.Height))
                If r.Span Then
                    Dim box As New SD.RectangleF(Left + 2 + r.Indent, Top + 2, total - 4 - r.Indent, r.Height - 4)
                    p.DrawText(r.Cells(0), Font, SD.Color.Black, box, 0, 0, MaxLines)
                    If r.Border.A > 0 Then p.StrokeRect(r.Border, New SD.RectangleF(Left, Top, total, r.Height))
                    Return
                End If
                For i = 0 To Widths.Length - 1
                    Dim cell As New SD.RectangleF(x, Top, Widths(i), r.Height)
                    p.DrawText(r.Cells(i), Font, SD.Color.Black, New SD.RectangleF(x + 2, Top + 2, Widths(i) - 4, r.Height - 4), r.Align(i), 0, MaxLines)
                    If r.Border.A > 0 Then p.StrokeRect(r.Border, cell)
                    x += Widths(i)
                Next
            End Sub
        End Class
    End Class

    Friend Class SectionImpl
        Implements ISection
        Private _size As New PageSize(612, 792)
        Private ReadOnly _margins As New SectionMargins
        Private ReadOnly _numbering As New PageNumbering
        Public ReadOnly Blocks As New List(Of Block)
        Public Header As BandImpl
        Public Footer As BandImpl

        Public ReadOnly Property PageSize As PageSize Implements ISection.PageSize
            Get
                Return _size
            End Get
        End Property
        Public Sub SetPageSize(size As PageSize)
            _size = size
        End Sub
        Public Property PageOrientation As PageOrientation Implements ISection.PageOrientation
        Public ReadOnly Property PageMargins As SectionMargins Implements ISection.PageMargins
            Get
                Return _margins
            End Get
        End Property
        Public ReadOnly Property PageNumbering As PageNumbering Implements ISection.PageNumbering
            Get
                Return _numbering
            End Get
        End Property
        Public Sub AddImage(image As Infragistics.Documents.Graphics.Image) Implements ISection.AddImage
            Blocks.Add(New ImageBlock(image.Native))
        End Sub
        Public Function AddHeader() As ISectionHeader Implements ISection.AddHeader
            Header = New BandImpl
            Return Header
        End Function
        Public Function AddFooter() As ISectionFooter Implements ISection.AddFooter
            Footer = New BandImpl
            Return Footer
        End Function

        ''' <summary>Page width and height in points after the orientation is applied.</summary>
        Public ReadOnly Property PageDims As SD.SizeF
            Get
                Dim w = _size.Width, h = _size.Height
                If PageOrientation = PageOrientation.Landscape AndAlso w < h Then Return New SD.SizeF(h, w)
                Return New SD.SizeF(w, h)
            End Get
        End Property

        Public Function Paginate() As List(Of ProjectionPage)
            Dim dims = PageDims
            Dim m = _margins
            Dim headerH = If(Header Is Nothing, 0, Header.Height), footerH = If(Footer Is Nothing, 0, Footer.Height)
            Dim pages As New List(Of ProjectionPage)
            Dim content As New SD.RectangleF(m.Left, m.Top, dims.Width - m.Left - m.Right, dims.Height - m.Top - m.Bottom)
            Dim sink As New PageSink With {.Body = New SD.RectangleF(content.Left, content.Top + headerH, content.Width, content.Height - headerH - footerH), .PageSize = dims, .Pages = pages}
            sink.Current = sink.NewPage()
            Dim y = sink.Body.Top
            For Each b In Blocks
                y = b.Place(sink, y)
            Next
            Dim total = pages.Count
            For i = 0 To total - 1
                Dim pg = pages(i)
                If Header IsNot Nothing AndAlso (i = 0 OrElse Header.Repeat) Then
                    Dim area As New SD.RectangleF(content.Left, content.Top, content.Width, headerH)
                    Dim hb = Header
                    pg.Ops.Add(Sub(p) hb.Paint(p, area))
                End If
                If Footer IsNot Nothing AndAlso (i = total - 1 OrElse Footer.Repeat) Then
                    Dim area As New SD.RectangleF(content.Left, content.Bottom - footerH, content.Width, footerH)
                    Dim fb = Footer
                    pg.Ops.Add(Sub(p) fb.Paint(p, area))
                End If
            Next
            Return pages
        End Function

        ''' <summary>Adds the page numbers to this section's pages: [Page #] counts from firstNumber through the
        ''' whole document, [TotalPages] is the document's page count.</summary>
        Public Sub NumberPages(pages As List(Of ProjectionPage), firstNumber As Integer, documentPages As Integer)
            Dim dims = PageDims
            For i = 0 To pages.Count - 1
                Dim pg = pages(i), number = firstNumber + i
                If Not String.IsNullOrEmpty(_numbering.Template) AndAlso Not (_numbering.SkipFirst AndAlso i = 0) Then
                    Dim text = _numbering.Template.Replace("[Page #]", number.ToString()).Replace("[TotalPages]", documentPages.ToString())
                    Dim font = If(_numbering.Style Is Nothing OrElse _numbering.Style.Font Is Nothing, Infragistics.Documents.Graphics.Fonts.Arial.Native, _numbering.Style.Font.Native)
                    Dim color = If(_numbering.Style Is Nothing OrElse _numbering.Style.Brush Is Nothing, SD.Color.Black, _numbering.Style.Brush.Color)
                    Dim box As New SD.RectangleF(_numbering.OffsetX, _numbering.OffsetY, dims.Width, dims.Height)
                    Dim ha = TextImpl.HIndex(_numbering.Alignment.Horizontal), va = TextImpl.VIndex(_numbering.Alignment.Vertical)
                    pg.Ops.Add(Sub(p) p.DrawText(text, font, color, box, ha, va, 1))
                End If
            Next
        End Sub
    End Class
#End Region

End Namespace
