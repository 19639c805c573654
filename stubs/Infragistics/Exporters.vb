' Stand-in for Infragistics.Win.UltraWinGrid.DocumentExport (grid -> report section table) and
' Infragistics.Win.UltraWinGrid.ExcelExport (grid -> Excel file through NPOI).
Imports SD = System.Drawing
Imports Infragistics.Documents.Rendering
Imports Infragistics.Win.UltraWinGrid

Namespace Infragistics.Win.UltraWinGrid.DocumentExport

    Public Enum AutoSize
        None = 0
        All = 1
    End Enum

    Public Class DocumentExportInitializeRowEventArgs
        Inherits EventArgs
        Public Sub New(row As UltraGridRow)
            Me.Row = row
        End Sub
        Public ReadOnly Property Row As UltraGridRow
    End Class
    Public Class BeginExportEventArgs
        Inherits EventArgs
    End Class
    Public Class EndExportEventArgs
        Inherits EventArgs
    End Class
    Public Class SummaryRowExportingEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>Puts a grid's visible columns and the rows that pass its filters (group rows, summaries) into a report section.</summary>
    Public Class UltraGridDocumentExporter
        Inherits Component
        Public Event InitializeRow As EventHandler(Of DocumentExportInitializeRowEventArgs)
        Public Event BeginExport As EventHandler(Of BeginExportEventArgs)
        Public Event EndExport As EventHandler(Of EndExportEventArgs)
        Public Event SummaryRowExporting As EventHandler(Of SummaryRowExportingEventArgs)
        Public Property AutoSize As AutoSize
        Public Property TargetPaperSize As Infragistics.Documents.Report.PageSize
        Public Property TargetPaperOrientation As Infragistics.Documents.Report.PageOrientation

        Public Sub Export(grid As UltraGrid, section As Infragistics.Documents.Report.Section.ISection)
            Dim sec = CType(section, SectionImpl)
            If TargetPaperSize IsNot Nothing Then sec.SetPageSize(TargetPaperSize)
            sec.PageOrientation = TargetPaperOrientation
            RaiseEvent BeginExport(Me, New BeginExportEventArgs)
            Try
                If grid.DisplayLayout.Bands.Count = 0 Then Return
                Dim band = grid.DisplayLayout.Bands(0)
                Dim cols = band.Columns.List.Where(Function(c) Not c.Hidden).ToList()
                If cols.Count = 0 Then Return
                Dim font = New SD.Font(grid.Font.FontFamily, Math.Min(grid.Font.SizeInPoints, 9.0F), SD.FontStyle.Regular, SD.GraphicsUnit.Point)
                Dim ov = grid.DisplayLayout.Override
                Dim t As New TableBlock With {.Font = font, .MaxLines = Math.Max(1, ov.RowSizingAutoMaxLines)}
                Dim align = cols.Select(Function(c) If(c.CellAppearance.TextHAlign = HAlign.Right, 2, If(c.CellAppearance.TextHAlign = HAlign.Center, 1, 0))).ToArray()
                t.Header = New TableBlock.TableRow With {.Cells = cols.Select(Function(c) c.Header.Caption).ToArray(), .Bold = True,
                    .Back = If(ov.HeaderAppearance.BackColor = SD.Color.Empty, SD.Color.Gainsboro, ov.HeaderAppearance.BackColor), .Align = align}
                Dim lines As New List(Of GridLine)
                GridLine.Flatten(grid.Rows, 0, lines, True)
                For Each l In lines
                    Select Case l.Kind
                        Case GridLineKind.Data, GridLineKind.Group
                            l.Row.ResetAppearance()
                            Dim e As New DocumentExportInitializeRowEventArgs(l.Row)
                            RaiseEvent InitializeRow(Me, e)
                            Dim a = l.Row.Appearance
                            Dim r As New TableBlock.TableRow With {.Align = align, .Indent = l.Level * 10}
                            If l.Kind = GridLineKind.Group Then
                                r.Cells = {CType(l.Row, UltraGridGroupByRow).Description}
                                r.Span = True
                                r.Bold = True
                                r.Back = If(a.BackColor <> SD.Color.Empty, a.BackColor, SD.Color.FromArgb(230, 230, 230))
                            Else
                                r.Cells = cols.Select(Function(c) l.Row.Cells(c).Text).ToArray()
                                r.Back = a.BackColor
                            End If
                            If a.BorderColor <> SD.Color.Empty Then r.Border = a.BorderColor
                            l.Row.ResetAppearance()
                            t.Rows.Add(r)
                        Case GridLineKind.Summary
                            RaiseEvent SummaryRowExporting(Me, New SummaryRowExportingEventArgs)
                            Dim cells = cols.Select(Function(c) l.SummaryTextFor(c)).ToArray()
                            If cells(0) = "" Then cells(0) = UltraGrid.SummaryCaption(l.Rows)
                            t.Rows.Add(New TableBlock.TableRow With {.Cells = cells, .Bold = True, .Back = SD.Color.FromArgb(245, 245, 220),
                                .Align = cols.Select(Function(c, i) If(i = 0 AndAlso l.SummaryTextFor(c) = "", 0, 2)).ToArray()})
                    End Select
                Next
                Dim dims = sec.PageDims
                Dim avail = dims.Width - sec.PageMargins.Left - sec.PageMargins.Right
                Dim bold As New SD.Font(font, SD.FontStyle.Bold)
                Dim widths = cols.Select(Function(c) CSng(c.Width) * 0.75F).ToArray()
                If AutoSize <> AutoSize.None Then
                    For i = 0 To cols.Count - 1
                        Dim idx = i
                        Dim w = Painter.GdiWidth(t.Header.Cells(i), bold)
                        For Each r In t.Rows.Where(Function(x) Not x.Span).Take(500)
                            w = Math.Max(w, Math.Min(250, Painter.GdiWidth(r.Cells(idx), If(r.Bold, bold, font))))
                        Next
                        widths(i) = w + 8
                    Next
                End If
                Dim scale = avail / widths.Sum()
                t.Widths = widths.Select(Function(w) w * scale).ToArray()
                t.Measure()
                sec.Blocks.Add(t)
            Finally
                RaiseEvent EndExport(Me, New EndExportEventArgs)
            End Try
        End Sub
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinGrid.ExcelExport

    ''' <summary>Writes a grid's visible columns and the rows that pass its filters (with group rows and summaries) to .xls/.xlsx.</summary>
    Public Class UltraGridExcelExporter
        Inherits Component

        Public Sub Export(grid As UltraGrid, fileName As String)
            Dim wb As NPOI.SS.UserModel.IWorkbook
            If fileName.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
                wb = New NPOI.XSSF.UserModel.XSSFWorkbook()
            Else
                wb = New NPOI.HSSF.UserModel.HSSFWorkbook()
            End If
            Dim sheet = wb.CreateSheet(If(String.IsNullOrEmpty(grid.Name), "Sheet1", grid.Name))
            Dim boldFont = wb.CreateFont()
            boldFont.IsBold = True
            Dim bold = wb.CreateCellStyle()
            bold.SetFont(boldFont)
            Dim formats As New Dictionary(Of String, NPOI.SS.UserModel.ICellStyle)
            If grid.DisplayLayout.Bands.Count > 0 Then
                Dim cols = grid.DisplayLayout.Bands(0).Columns.List.Where(Function(c) Not c.Hidden).ToList()
                Dim lines As New List(Of GridLine)
                GridLine.Flatten(grid.Rows, 0, lines, True)
                Dim row = sheet.CreateRow(0)
                For i = 0 To cols.Count - 1
                    Dim c = row.CreateCell(i)
                    c.SetCellValue(cols(i).Header.Caption)
                    c.CellStyle = bold
                    sheet.SetColumnWidth(i, Math.Min(255 * 256, Math.Max(8, cols(i).Width \ 7) * 256))
                Next
                Dim n = 1
                For Each l In lines
                    row = sheet.CreateRow(n)
                    n += 1
                    Select Case l.Kind
                        Case GridLineKind.Group
                            Dim c = row.CreateCell(0)
                            c.SetCellValue(New String(" "c, l.Level * 2) & CType(l.Row, UltraGridGroupByRow).Description)
                            c.CellStyle = bold
                        Case GridLineKind.Summary
                            For i = 0 To cols.Count - 1
                                Dim text = l.SummaryTextFor(cols(i))
                                If i = 0 AndAlso text = "" Then text = UltraGrid.SummaryCaption(l.Rows)
                                If text <> "" Then
                                    Dim c = row.CreateCell(i)
                                    c.SetCellValue(text)
                                    c.CellStyle = bold
                                End If
                            Next
                        Case GridLineKind.Data
                            For i = 0 To cols.Count - 1
                                Dim cell = l.Row.Cells(cols(i))
                                Dim v = cell.Value
                                If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                                Dim c = row.CreateCell(i)
                                If TypeOf v Is Date Then
                                    c.SetCellValue(CDate(v))
                                    c.CellStyle = StyleFor(wb, formats, If(CDate(v).TimeOfDay = TimeSpan.Zero, "yyyy-mm-dd", "yyyy-mm-dd hh:mm"))
                                ElseIf TypeOf v Is Boolean Then
                                    c.SetCellValue(CBool(v))
                                ElseIf SummarySettings.IsNumericValue(v) Then
                                    c.SetCellValue(Convert.ToDouble(v))
                                    Dim f = cols(i).Format
                                    If Not String.IsNullOrEmpty(f) AndAlso f.All(Function(ch) "#,0.".IndexOf(ch) >= 0) Then c.CellStyle = StyleFor(wb, formats, f)
                                Else
                                    c.SetCellValue(cell.Text)
                                End If
                            Next
                    End Select
                Next
            End If
            Using fs As New IO.FileStream(fileName, IO.FileMode.Create, IO.FileAccess.Write)
                wb.Write(fs)
            End Using
        End Sub

        ''' <summary>The workbook's cell style of that number format, made once and kept in formats.</summary>
        Private Shared Function StyleFor(wb As NPOI.SS.UserModel.IWorkbook, formats As Dictionary(Of String, NPOI.SS.UserModel.ICellStyle), format As String) As NPOI.SS.UserModel.ICellStyle
            If Not formats.ContainsKey(format) Then
                Dim s = wb.CreateCellStyle()
                s.DataFormat = wb.CreateDataFormat().GetFormat(format)
                formats(format) = s
            End If
            Return formats(format)
        End Function
    End Class

End Namespace
