' Turns a list of dashboard panels into an Infragistics report that can be printed, previewed or
' published. InfragisticsPrint builds one section per list entry: grids go through a document
' exporter, charts are added as images, and each panel section gets a title header and a footer
' with the date and page numbers. GenerateReport must run first, because it keeps the report,
' projects it into pages and wires the PrintDocument events. During printing, QueryPageSettings
' chooses paper and orientation for the page at _index, PrintPage draws that page and advances
' _index, and GeneratePDF publishes the same report to a file.
Imports Infragistics.Documents.Report
Imports Infragistics.Documents.Report.Preferences
Imports Infragistics.Documents.Report.Section
Imports Infragistics.Documents.Report.Text
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinGrid.ExcelExport
Imports Infragistics.Documents.Excel
Imports Infragistics.Win.UltraWinGrid.DocumentExport
Imports System.Drawing.Printing
Imports System.IO


Public Class InfragisticsPrintManager

    ''' <summary>
    ''' Zero-based index of the next projected page. QueryPageSettings and PrintPage both read it,
    ''' and only PrintPage advances it.
    ''' </summary>
    Private _index As Integer
    Private _pages As Infragistics.Documents.Report.Projection.IProjectionPageCollection
    ''' <summary>
    ''' Paper sizes of the document's printer, captured in GenerateReport and searched by both
    ''' GetPaperSize overloads.
    ''' </summary>
    Private _paperSizes As PrinterSettings.PaperSizeCollection
    Private _pd As New PrintDocument
    Private _report As Report
    Private _printoptions As PrintOptions
    ''' <summary>
    ''' Panel being exported, set before each grid export so the BeginExport and EndExport handlers
    ''' can reach its list.
    ''' </summary>
    Private currentPrintObject As BasePanel

#Region "PDF Generation"

    ''' <summary>
    ''' Keeps the options for the row handler, builds the report and projects it into pages. It
    ''' resets _index so printing starts at the first page.
    ''' </summary>
    Public Sub GenerateReport(ByVal CurrentPrintList As Collection, ByVal PrintOptions As PrintOptions)
        _printoptions = PrintOptions
        _report = InfragisticsPrint(CurrentPrintList, PrintOptions)
        
        _pages = _report.Generate()
        _index = 0
        
        ' Each call detaches the pair added by an earlier call, then adds it to the same PrintDocument.
        RemoveHandler _pd.QueryPageSettings, AddressOf QueryPageSettings
        RemoveHandler _pd.PrintPage, AddressOf PrintPage
        AddHandler _pd.QueryPageSettings, New QueryPageSettingsEventHandler(AddressOf QueryPageSettings)
        AddHandler _pd.PrintPage, New PrintPageEventHandler(AddressOf PrintPage)
        ' The paper list comes from whatever printer the document holds at this moment. Callers
        ' must set PrinterSettings before this call for the list to match their printer.
        ' With no printer installed the list is empty, so no paper is matched.
        Try
            _paperSizes = _pd.PrinterSettings.PaperSizes
        Catch ex As InvalidPrinterException
            _paperSizes = New PrinterSettings.PaperSizeCollection(New PaperSize() {})
        End Try

    End Sub

    ''' <summary>
    ''' The one document whose events GenerateReport wires. Providers set its printer and default
    ''' landscape flag and hand it to their dialogs.
    ''' </summary>
    Public ReadOnly Property PrintDocument() As PrintDocument
        Get
            Return _pd
        End Get
    End Property

    ''' <summary>
    ''' Maps the report's named paper preference to a PaperKind and returns the first printer paper
    ''' of that kind. It returns Nothing when the preference is not one of these names or the
    ''' printer lacks that kind.
    ''' </summary>
    Private Function GetPaperSize() As PaperSize

        Dim kind As System.Drawing.Printing.PaperKind = Drawing.Printing.PaperKind.Letter

        Select Case _report.Preferences.Printing.PaperSize
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Letter
                kind = Drawing.Printing.PaperKind.Letter
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Legal
                kind = Drawing.Printing.PaperKind.Legal
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Tabloid
                kind = Drawing.Printing.PaperKind.Tabloid
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Ledger
                kind = Drawing.Printing.PaperKind.Ledger
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Statement
                kind = Drawing.Printing.PaperKind.Statement
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Executive
                kind = Drawing.Printing.PaperKind.Executive
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Folio
                kind = Drawing.Printing.PaperKind.Folio
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Quarto
                kind = Drawing.Printing.PaperKind.Quarto
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.A5
                kind = Drawing.Printing.PaperKind.A5
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.A4
                kind = Drawing.Printing.PaperKind.A4
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.A3
                kind = Drawing.Printing.PaperKind.A3
            Case Else
                Return Nothing
        End Select

        For Each availableSize As PaperSize In _paperSizes
            If (kind = availableSize.Kind) Then
                Return availableSize
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the printer paper that matches width and height exactly. Otherwise it returns the
    ''' closest paper by straight-line distance among papers at least as large on both sides,
    ''' skipping any smaller on either side, or Nothing when none fits. Sizes are in hundredths of
    ''' an inch. For 800 x 1000, Letter (850 x 1100) is 50 and 100 larger, a distance of about
    ''' 111.8, while Legal (850 x 1400) is about 403.1, so Letter is chosen.
    ''' </summary>
    Private Function GetPaperSize(ByVal width As Single, ByVal height As Single) As PaperSize
        Dim paper As PaperSize = Nothing
        Dim smallestDistance As Double = Double.MaxValue

        For Each availableSize As PaperSize In _paperSizes
            Dim widthDifference As Single = availableSize.Width - width
            Dim heightDifference As Single = availableSize.Height - height

            ' Same paper size
            If widthDifference = 0 AndAlso heightDifference = 0 Then
                Return availableSize
            End If

            ' Can print on this paper but size is too large
            If widthDifference >= 0 AndAlso heightDifference >= 0 Then
                Dim currentDistance As Double = Math.Sqrt(widthDifference * widthDifference + heightDifference * heightDifference)


                ' The strict comparison keeps the first paper when two lie at the same distance.
                If smallestDistance > currentDistance Then
                    smallestDistance = currentDistance
                    paper = availableSize
                End If
            End If
        Next
        Return paper
    End Function

    ''' <summary>
    ''' Draws the page at _index onto the printer graphics through an Infragistics Graphics wrapper,
    ''' scaled or shifted to the page settings. It then advances _index and tells the document
    ''' whether another page follows.
    ''' </summary>
    Private Sub PrintPage(ByVal sender As Object, ByVal ev As PrintPageEventArgs)
        Dim projectionPage As Infragistics.Documents.Report.Projection.IProjectionPage = _pages(_index)
        Dim g As New Infragistics.Documents.Graphics.Graphics(ev.Graphics)
        If ev.PageSettings.PrintableArea.IsEmpty Then
            ' Mono leaves PrintableArea empty and ignores the paper and orientation chosen per page: its preview
            ' draws every page on its portrait visible clip, its printer (no clip) on the document's default
            ' paper, turned when that is landscape. The page is fitted into that area at one scale.
            Dim area As RectangleF = ev.Graphics.VisibleClipBounds
            Dim Paper As PaperSize = _pd.DefaultPageSettings.PaperSize
            If area.IsEmpty AndAlso _pd.DefaultPageSettings.Landscape Then
                ' The job's options are read from these settings when it ends: the turned paper, not landscape, so
                ' that CUPS does not turn the already turned pages again and cut them.
                Paper = New PaperSize(Paper.PaperName, Paper.Height, Paper.Width)
                _pd.DefaultPageSettings.PaperSize = Paper
                _pd.DefaultPageSettings.Landscape = False
            End If
            If area.IsEmpty Then area = New RectangleF(0, 0, Paper.Width, Paper.Height)
            ' Example: an area of 850 x 1100 hundredths and a 792 x 612 pt page give 612/792 ≈
            ' 0.773 across and 792/612 ≈ 1.294 down. The smaller, 0.773, keeps the whole page on
            ' the paper.
            Dim fit As Single = Math.Min(area.Width * 72 / 100 / projectionPage.Width, area.Height * 72 / 100 / projectionPage.Height)
            g.Scale(fit, fit)
        ElseIf _report.Preferences.Printing.FitToMargins Then
            ' In landscape the area's height is matched to the page width and its width to the
            ' page height.
            If ev.PageSettings.Landscape Then
                Dim scalex As Single = ev.PageSettings.PrintableArea.Height * 72 / 100 / projectionPage.Width
                Dim scaley As Single = ev.PageSettings.PrintableArea.Width * 72 / 100 / projectionPage.Height
                g.Scale(scalex, scaley)
            Else
                Dim scalex As Single = ev.PageSettings.PrintableArea.Width * 72 / 100 / projectionPage.Width
                Dim scaley As Single = ev.PageSettings.PrintableArea.Height * 72 / 100 / projectionPage.Height
                g.Scale(scalex, scaley)
            End If
        Else
            ' Without fitting, the graphics is shifted back by the hard margins, converted to
            ' points, so the page's origin falls on the paper's corner rather than on the
            ' printable area's.
            Dim transx As Single = -ev.PageSettings.HardMarginX * 72 / 100
            Dim transy As Single = -ev.PageSettings.HardMarginY * 72 / 100
            g.Translate(transx, transy)
        End If
        Try
            ' A drawing error is shown in a message box, and printing carries on with the next
            ' page.
            projectionPage.Draw(g)
        Catch ex As Exception
            MsgBox("There was a problem printing the page.  " & ex.ToString())
        End Try

        ' Resetting to 0 after the last page lets the same document be run again, such as printing
        ' from the preview dialog, starting from the first page.
        _index = _index + 1
        If _index < _pages.Count Then
            ev.HasMorePages = True
        Else
            ev.HasMorePages = False
            _index = 0
        End If
    End Sub

    ''' <summary>
    ''' Raised before each PrintPage, it sets paper, orientation and zero margins for the page at
    ''' _index; with Default paper nothing is picked, so only the margins change. Auto sizes each
    ''' page on its own. A 792 x 612 pt page becomes 1100 x 850 hundredths and is looked up as 850 x
    ''' 1100 (Letter, say). With Default orientation it is then turned to landscape because 1100
    ''' &gt; 850. Other preferences use the named paper.
    ''' </summary>
    Private Sub QueryPageSettings(ByVal sender As Object, ByVal ev As QueryPageSettingsEventArgs)
        Dim picked As System.Drawing.Printing.PaperSize = Nothing

        Dim width As Single = 0
        Dim height As Single = 0
        Select Case _report.Preferences.Printing.PaperSize
            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Default

            Case Infragistics.Documents.Report.Preferences.Printing.PaperSize.Auto
                Dim page As Infragistics.Documents.Report.Projection.IProjectionPage = _pages(_index)
                width = page.Width * 100 / 72
                height = page.Height * 100 / 72

                ' The shorter side is passed as width, so the lookup compares against an upright
                ' paper and the orientation step below turns it when needed.
                If width >= height Then
                    picked = GetPaperSize(height, width)
                Else
                    picked = GetPaperSize(width, height)
                End If

            Case Else
                picked = GetPaperSize()
                If Not picked Is Nothing Then
                    width = picked.Width
                    height = picked.Height
                End If
        End Select
        If Not picked Is Nothing Then
            ev.PageSettings.PaperSize = picked
            ' Reports from InfragisticsPrint always carry Portrait or Landscape here, following
            ' PrintOptions.IsLandscape.
            Select Case _report.Preferences.Printing.PaperOrientation
                Case Infragistics.Documents.Report.Preferences.Printing.PaperOrientation.Default
                    If width <= height Then
                        ev.PageSettings.Landscape = False
                    Else
                        ev.PageSettings.Landscape = True
                    End If
                Case Infragistics.Documents.Report.Preferences.Printing.PaperOrientation.Portrait
                    ev.PageSettings.Landscape = False
                Case Infragistics.Documents.Report.Preferences.Printing.PaperOrientation.Landscape
                    ev.PageSettings.Landscape = True
            End Select
        End If
        ' Margins are zeroed so that only PrintPage's scaling or hard-margin shift decides where
        ' the page lands.
        ev.PageSettings.Margins.Left = 0
        ev.PageSettings.Margins.Right = 0
        ev.PageSettings.Margins.Top = 0
        ev.PageSettings.Margins.Bottom = 0
    End Sub

    ''' <summary>
    ''' Builds the report from the print list, giving each entry its own section. Grid panels are
    ''' exported into their section and chart panels are added as an image. Every panel section then
    ''' gets a header, a footer and page numbering. A missing logo file just leaves the logo out,
    ''' and a missing print font falls back to 8.25 pt sans-serif.
    ''' </summary>
    Public Function InfragisticsPrint(ByVal CurrentPrintList As Collection, ByVal PrintOptions As PrintOptions) As Report

        Dim ReportLogo As System.Drawing.Bitmap = Nothing

        If IO.File.Exists(InstallPath & "\ReportLogo.png") Then
            ReportLogo = New Drawing.Bitmap(InstallPath & "\ReportLogo.png")
        End If

        Dim reportDoc As New Report
        If PrintOptions.IsLandscape Then
            'maybe use a switch here if you decide to actually have a portrait option.
            reportDoc.Preferences.Printing.PaperOrientation = Infragistics.Documents.Report.Preferences.Printing.PaperOrientation.Landscape
        Else
            reportDoc.Preferences.Printing.PaperOrientation = Infragistics.Documents.Report.Preferences.Printing.PaperOrientation.Portrait
        End If

        For Each ThisChild As Object In CurrentPrintList

            '**** Add Section
            Dim reportSection As ISection = reportDoc.AddSection
            If PrintOptions.IsLandscape Then
                
            Else
                
            End If


            ' The section is added before this test, so a page-break entry produces a section with
            ' no content, header or footer.
            If ThisChild.ToString = "-PageBreak-" Then
            Else
                Dim ThisPanel As BasePanel = ThisChild
                ' Held in a field because the exporter's BeginExport and EndExport handlers
                ' receive only the exporter, not the panel.
                currentPrintObject = ThisPanel
                Dim isGrid As Boolean = False
                ' These three display styles hold a grid and are exported as tables.
                ' "GraphControl" is drawn as an image, and any other style gets only the header
                ' and footer.
                If ThisPanel.DisplayStyle.Name = "UltraList" OrElse ThisPanel.DisplayStyle.Name = "UltraKPIControl" OrElse ThisPanel.DisplayStyle.Name = "UltraACTAQKPI" Then
                    isGrid = True
                End If

                If isGrid Then
                    ' A fresh exporter is made for each grid; its handlers are detached and it is
                    ' disposed afterwards, so no handler outlives the export.
                    Dim _excelExporter As New UltraGridDocumentExporter()
                    AddHandler _excelExporter.InitializeRow, AddressOf UltraGridDocumentExporter1_InitializeRow
                    AddHandler _excelExporter.BeginExport, AddressOf UltraGridDocumentExporter1_BeginExport
                    AddHandler _excelExporter.EndExport, AddressOf UltraGridDocumentExporter1_EndExport
                    AddHandler _excelExporter.SummaryRowExporting, AddressOf UltraGridDocumentExporter1_SummaryRowExporting
                    _excelExporter.AutoSize = AutoSize.All

                    Try
                        ' Uses the default printer's paper, turned from hundredths of an inch into points.
                        ' InvalidPrinterException means there is no usable printer, so Letter, 8.5
                        ' x 11 in, is assumed.
                        _excelExporter.TargetPaperSize = New PageSize(PrintDocument.PrinterSettings.DefaultPageSettings.PaperSize.Width * 72 / 100, PrintDocument.PrinterSettings.DefaultPageSettings.PaperSize.Height * 72 / 100)
                    Catch ex As System.Drawing.Printing.InvalidPrinterException
                        _excelExporter.TargetPaperSize = New PageSize(850 * 72 / 100, 1100 * 72 / 100)
                    End Try

                    _excelExporter.TargetPaperOrientation = IIf(PrintOptions.IsLandscape, Infragistics.Documents.Report.PageOrientation.Landscape, Infragistics.Documents.Report.PageOrientation.Portrait)

                    Try
                        Cursor.Current = Windows.Forms.Cursors.WaitCursor
                        If ThisPanel.DisplayStyle.Name = "UltraList" Then
                            _excelExporter.Export(DirectCast(ThisPanel.DisplayStyle, UltraList).List, reportSection)
                        ElseIf ThisPanel.DisplayStyle.Name = "UltraKPIControl" Then
                            _excelExporter.Export(DirectCast(ThisPanel.DisplayStyle, UltraKPIControl).grdList, reportSection)
                        ElseIf ThisPanel.DisplayStyle.Name = "UltraACTAQKPI" Then
                            _excelExporter.Export(DirectCast(ThisPanel.DisplayStyle, UltraAQKPI).List, reportSection)
                        End If
                    Catch ex As Exception
                        Logging.WriteToLog("There was a problem printing the list (" & ThisPanel.Name & ").", Logging.DiagnosticLevel.ErrorLog, ex)
                    Finally
                        Cursor.Current = Windows.Forms.Cursors.Default
                    End Try
                    RemoveHandler _excelExporter.InitializeRow, AddressOf UltraGridDocumentExporter1_InitializeRow
                    RemoveHandler _excelExporter.BeginExport, AddressOf UltraGridDocumentExporter1_BeginExport
                    RemoveHandler _excelExporter.EndExport, AddressOf UltraGridDocumentExporter1_EndExport
                    RemoveHandler _excelExporter.SummaryRowExporting, AddressOf UltraGridDocumentExporter1_SummaryRowExporting
                    _excelExporter.Dispose()

                ElseIf ThisPanel.DisplayStyle.Name = "GraphControl" Then
                    ' The chart image is sized from the section page in points. In landscape the
                    ' two sides are taken swapped, so the image's width comes from the page's
                    ' height.
                    Dim requestedwidth As Single = reportSection.PageSize.Width
                    Dim requestedheight As Single = reportSection.PageSize.Height
                    If PrintOptions.IsLandscape Then
                        reportSection.PageOrientation = Infragistics.Documents.Report.PageOrientation.Landscape
                        requestedwidth = reportSection.PageSize.Height
                        requestedheight = reportSection.PageSize.Width
                    Else
                        reportSection.PageOrientation = Infragistics.Documents.Report.PageOrientation.Portrait
                    End If
                    ' 36 pt is half an inch on every side.
                    reportSection.PageMargins.All = 36

                    Dim chartImage As New Infragistics.Documents.Graphics.Image(DirectCast(ThisPanel.DisplayStyle, GraphControl).GetChartImage(CInt(requestedwidth), CInt(requestedheight), PrintOptions))

                    reportSection.AddImage(chartImage)
                End If

                Dim sectionheader As Infragistics.Documents.Report.Section.ISectionHeader = reportSection.AddHeader
                Dim reportFont As Font
                If PrintOptions.PrintFont Is Nothing Then
                    reportFont = New Font(FontFamily.GenericSansSerif, 8.25!, FontStyle.Regular, GraphicsUnit.Point)
                Else
                    reportFont = PrintOptions.PrintFont
                End If
                ' Line height in points at 72 dpi, used to place the panel title row below the
                ' centered report title.
                Dim fontHeight As Single = reportFont.GetHeight(72)

                Dim header As Infragistics.Documents.Report.Text.IText
                If Not PrintOptions.ReportTitle = "" Then
                    header = sectionheader.AddText(0, 0)
                    header.Alignment.Horizontal = Infragistics.Documents.Report.Alignment.Center
                    header.Style.Font = New Infragistics.Documents.Graphics.Font(reportFont)
                    header.AddContent(PrintOptions.ReportTitle)
                End If

                Dim secondRowHeight As Integer = 0
                If Not (ReportLogo Is Nothing) Then
                    secondRowHeight = ReportLogo.Height
                    sectionheader.AddImage(New Infragistics.Documents.Graphics.Image(ReportLogo), 0, 0)
                End If

                Dim subtitle As String = ThisPanel.Title
                If ThisPanel.DisplayStyle.Name = "UltraList" Then
                    ' Only UltraList panels get a total: the count of filtered-in rows that are
                    ' not group-by rows.
                    subtitle = subtitle & " | Total: " & DirectCast(ThisPanel.DisplayStyle, UltraList).List.Rows.FilteredInNonGroupByRowCount
                End If

                Dim title As Infragistics.Documents.Report.Text.IText
                
                If Not String.IsNullOrEmpty(ThisPanel.Title) Then
                    If Not (ReportLogo Is Nothing) Then
                        ' The subtitle sits one line plus 8 pt down, or lower when the logo is
                        ' taller. With a 10 pt line and a logo 40 high it sits at max(18, 26) =
                        ' 26, and the header below becomes max(34, 40) = 40.
                        title = sectionheader.AddText(0, Math.Max((fontHeight + 8), secondRowHeight - 14))
                    Else
                        title = sectionheader.AddText(0, fontHeight + 8)
                    End If
                    title.Alignment.Horizontal = Infragistics.Documents.Report.Alignment.Left
                    title.AddContent(subtitle)
                End If

                If Not (ReportLogo Is Nothing) Then
                    sectionheader.Height = Math.Max((fontHeight + 24), secondRowHeight)
                Else
                    sectionheader.Height = fontHeight + 24
                End If

                ' Without footer text the depth stays 0, so the date alone sets the footer height.
                Dim footerMeasuredDepth As Single = 0
                Dim sectionfooter As Infragistics.Documents.Report.Section.ISectionFooter = reportSection.AddFooter
                Dim FooterFont As New System.Drawing.Font(reportFont.FontFamily, 8.25!, FontStyle.Regular, GraphicsUnit.Point)
                sectionfooter.Repeat = True
                If Not PrintOptions.FooterText = "" Then
                    Dim footerIText As Infragistics.Documents.Report.Text.IText = sectionfooter.AddText(0, 0)
                    footerIText.Width = New FixedWidth(reportSection.PageSize.Width - reportSection.PageMargins.Left - reportSection.PageMargins.Right)
                    footerIText.Alignment.Horizontal = Infragistics.Documents.Report.Alignment.Center
                    footerIText.Style.Font = New Infragistics.Documents.Graphics.Font(FooterFont)
                    footerIText.AddContent(PrintOptions.FooterText)
                    footerMeasuredDepth = footerIText.Measure.Height
                    sectionfooter.Height = footerMeasuredDepth + 17
                End If

                Dim footer As Infragistics.Documents.Report.Text.IText
                If Not PrintOptions.FooterText = "" Then
                    ' With footer text, the date starts 8.25 pt above the bottom of that text.
                    footer = sectionfooter.AddText(0, footerMeasuredDepth - 8.25)
                Else
                    footer = sectionfooter.AddText(0, footerMeasuredDepth)
                End If
                footer.Alignment.Horizontal = Infragistics.Documents.Report.Alignment.Right
                footer.Alignment.Vertical = Infragistics.Documents.Report.Alignment.Bottom
                footer.Style.Font = New Infragistics.Documents.Graphics.Font(FooterFont)
                footer.AddContent(Now)
                ' The final height is the larger of the footer text depth and the date's own
                ' height, replacing the depth + 17 set above.
                sectionfooter.Height = Math.Max(footerMeasuredDepth, footer.Measure.Height)

                Dim pageNumbers As PageNumbering = reportSection.PageNumbering
                pageNumbers.Style = New Infragistics.Documents.Report.Text.Style(Infragistics.Documents.Graphics.Fonts.Arial, Infragistics.Documents.Graphics.Brushes.Black)
                ' The bracketed tokens are filled with the current page number and the total page
                ' count.
                pageNumbers.Template = "Page [Page #] of [TotalPages]"
                pageNumbers.SkipFirst = False
                pageNumbers.Alignment.Horizontal = Infragistics.Documents.Report.Alignment.Right
                pageNumbers.Alignment.Vertical = Infragistics.Documents.Report.Alignment.Bottom
                ' The negative offsets move the number 44.25 pt up and 16 pt left of its
                ' bottom-right alignment.
                pageNumbers.OffsetY = -44.25
                pageNumbers.OffsetX = -16
                pageNumbers.Style.Font = New Infragistics.Documents.Graphics.Font(FooterFont)
            End If
        Next
        ' PrintPage reads this flag to stretch each page into the printable area.
        reportDoc.Preferences.Printing.FitToMargins = True
        Return reportDoc
    End Function

    ''' <summary>
    ''' Styles exported grid rows from the stored options. "Shaded" gives even-indexed rows that are
    ''' not group-by rows a WhiteSmoke background, "None" makes row borders transparent, and any
    ''' other value leaves rows unchanged.
    ''' </summary>
    Private Sub UltraGridDocumentExporter1_InitializeRow(ByVal sender As Object, ByVal e As DocumentExportInitializeRowEventArgs)
        If (Not _printoptions Is Nothing) AndAlso _printoptions.ListItemSeparator = "Shaded" Then
            If (e.Row.Index Mod 2) = 0 AndAlso Not e.Row.IsGroupByRow Then
                e.Row.Appearance.BackColor = Color.WhiteSmoke
            End If
        ElseIf _printoptions.ListItemSeparator = "None" Then
            e.Row.Appearance.BorderColor = Color.Transparent
        End If
    End Sub

    Private Sub UltraGridDocumentExporter1_SummaryRowExporting(ByVal sender As Object, _
      ByVal e As SummaryRowExportingEventArgs)

    End Sub

    ''' <summary>
    ''' Applies only when the display style's immediate base type is UltraList. It lets auto-sized
    ''' rows grow to 99 lines during the export.
    ''' </summary>
    Private Sub UltraGridDocumentExporter1_BeginExport(ByVal sender As Object, _
      ByVal e As BeginExportEventArgs)

        If currentPrintObject.DisplayStyle.GetType.BaseType Is GetType(UltraList) Then
            Dim list As UltraGridBase = DirectCast(currentPrintObject.DisplayStyle, UltraList).List
            list.DisplayLayout.Override.RowSizingAutoMaxLines = 99
        End If
    End Sub

    ''' <summary>
    ''' Sets the line limit to 5 afterwards, whatever it was before the export.
    ''' </summary>
    Private Sub UltraGridDocumentExporter1_EndExport(ByVal sender As Object, ByVal e As EndExportEventArgs)
        If currentPrintObject.DisplayStyle.GetType.BaseType Is GetType(UltraList) Then
            Dim list As UltraGridBase = DirectCast(currentPrintObject.DisplayStyle, UltraList).List
            list.DisplayLayout.Override.RowSizingAutoMaxLines = 5
        End If
    End Sub

    ''' <summary>
    ''' Publishes the report kept by GenerateReport as a PDF at Filename. Before any GenerateReport
    ''' call it writes nothing.
    ''' </summary>
    Public Sub GeneratePDF(ByVal Filename As String)
        If Not _report Is Nothing Then
            _report.Publish(Filename, Infragistics.Documents.Report.FileFormat.PDF)
        End If
    End Sub


#End Region

End Class
