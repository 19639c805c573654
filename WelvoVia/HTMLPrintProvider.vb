' Turns the dashboard panels queued for printing into one HTML report and, in the path BeginPrint
' takes, uploads it with its chart images through the ReportService client. CreateDocument walks
' the current print list and writes a titled block per panel: grids become tables through the
' OutputList family of helpers, and charts become images. BeginPrint then packs the HTML, styles
' and PNG bytes into a WebPage and uploads it. Chart order ties it together, because the Nth chart
' gets PictureID N in the markup and is the Nth entry in Output.Images and Report.Images.
' StatusUpdate is raised at each stage so a caller can show progress.
Imports System.IO
Imports System.Text
Imports WelvoVia.ReportService
Imports Infragistics.Win.UltraWinGrid
Imports System.Drawing.Imaging

''' <summary>
''' Rendering state lives in the base PrintProvider (PrintItems, CurrentPrintList, PrintOptions);
''' this class adds the upload identity and the output path.
''' </summary>
Public Class HTMLPrintProvider
    Inherits PrintProvider

    ' # Member Variables #

    Private _Filename As String = ""
    ''' <summary>
    ''' Both backing fields start as empty strings, so an unset Category fails the blank check in
    ''' BeginPrint rather than arriving as Nothing.
    ''' </summary>
    Private _Category As String = ""

    ' # Constructors # -----------------------------------------------------------------------------

    Sub New(ByVal DashboardGrid As DashboardGrid)
        ' The grid is passed straight to the base class, which owns the list of items to print.
        MyBase.New(DashboardGrid)
    End Sub

    ' # Events and Declarations # ------------------------------------------------------------------

    Public Event StatusUpdate(ByVal sender As Object, ByVal e As StatusUpdateEventArgs)

    ''' <summary>
    ''' Carries only a human-readable stage message such as "Converting Images" or "Total Page Size
    ''' = 45000".
    ''' </summary>
    Public Class StatusUpdateEventArgs
        Inherits System.EventArgs

        Public Property Message As String
    End Class

    ''' <summary>
    ''' File writes the HTML and Chart{n}.png files next to Filename; Server uploads everything and
    ''' has charts fetched back by id.
    ''' </summary>
    Private Enum OutputTo
        File
        Server
    End Enum

    ' # Properties # -------------------------------------------------------------------------------

    Public Property Filename() As String
        Set(ByVal value As String)
            _Filename = value
        End Set
        Get
            Return _Filename
        End Get
    End Property

    Public Property Category() As String
        Set(ByVal value As String)
            _Category = value
        End Set
        Get
            Return _Category
        End Get
    End Property

    ''' <summary>
    ''' Folder part of Filename, used by CreateDocument as the target for chart PNGs in File mode.
    ''' </summary>
    Public ReadOnly Property FileFolder() As String
        Get
            Return Path.GetDirectoryName(Filename)
        End Get
    End Property

    ''' <summary>
    ''' AccountId and UserId go to UploadHTML as credentials, while DatabaseName and UserName are
    ''' copied onto the uploaded WebPage.
    ''' </summary>
    Public Property AccountId As String
    Public Property UserId As String
    Public Property DatabaseName As String
    Public Property UserName As String
    Public Property Company As String

    ''' <summary>
    ''' Set only after a successful upload, to the Guid string that identifies the report on the
    ''' server.
    ''' </summary>
    Public Property Id As String

    ' # Methods # ---------------------------------------------------------------------------------

    Private Sub OnStatusUpdate(ByVal Message As String)
        ' Raised synchronously, so handlers run on the printing thread before the next stage
        ' starts.
        RaiseEvent StatusUpdate(Me, New HTMLPrintProvider.StatusUpdateEventArgs() With {.Message = Message})
    End Sub

    ''' <summary>
    ''' Returns True only when the upload reports Success; an empty print list, a blank title or
    ''' category, a non-success status or any exception ends at the function's end, which returns
    ''' the default False.
    ''' </summary>
    Protected Overrides Function BeginPrint() As Boolean

        ' With nothing queued the function returns False without logging anything.
        If PrintItems.Count > 0 Then
            Logging.WriteToLog("BeginPrint()", Logging.DiagnosticLevel.InfoLog, Nothing)

            If PrintOptions.ReportTitle = "" Then
                Logging.WriteToLog("Report Title cannot be blank", Logging.DiagnosticLevel.ErrorLog, Nothing)
                Return False
            End If

            If Category = "" Then
                Logging.WriteToLog("Category cannot be blank", Logging.DiagnosticLevel.ErrorLog, Nothing)
                Return False
            End If

            ' This must probably be changed
            Dim OutputType As OutputTo = OutputTo.Server
            ' This local shadows the Id property, which is why the success branch writes Me.Id
            ' explicitly.
            Dim Id As Guid = Guid.NewGuid

            Try

                OnStatusUpdate("Creating HTML document")

                ' The Guid string is embedded in every chart URL, so it must be the same value
                ' later sent as Report.Id.
                Dim Output As HTMLOutput = CreateDocument(Id.ToString, OutputType)

                Output.Title = PrintOptions.ReportTitle

                OnStatusUpdate("Document Created")

                If OutputType = OutputTo.File Then

                    ' In File mode the chart PNGs were already written by CreateDocument, so only
                    ' the markup is saved here before the bitmaps are released.
                    Dim OutputStream As New StreamWriter(Filename)
                    OutputStream.Write(Output.HTML)
                    OutputStream.Close()
                    For Each item In Output.Images
                        item.Dispose()
                    Next
                Else


                    Dim Report As New WebPage() With {.Id = Output.Id, .Styles = Output.Styles, .HTML = Output.HTML, .Title = Output.Title}
                    ' Size mixes HTML character count with image byte counts; for example 10000
                    ' characters plus images of 20000 and 15000 bytes gives 45000.
                    Dim Size As Long = Output.HTML.Length

                OnStatusUpdate("Converting Images")

                Dim WebImages As New List(Of ReportService.WebImage)
                For Each item In Output.Images

                    Dim WebImage As New WebImage
                    Dim Stream As New MemoryStream()
                    ' Each bitmap is encoded to PNG in memory and disposed immediately, so
                    ' Output.Images holds disposed objects after this loop.
                    item.Save(Stream, ImageFormat.Png)
                    item.Dispose()

                    ' Saving leaves the stream at its end; rewinding is needed or Read would copy
                    ' nothing.
                    Stream.Position = 0
                    Dim Data(CInt(Stream.Length) - 1) As Byte
                    Stream.Read(Data, 0, Data.Length)

                    WebImage.Data = Data
                    WebImages.Add(WebImage)

                    ' Adds the encoded PNG length, not the bitmap's in-memory size.
                    Size += Data.Length

                Next

                OnStatusUpdate("Total Page Size = " & Size)

                ' Images keep the order of Output.Images, so entry N-1 is the picture that the
                ' markup requests as PictureID N.
                Report.Images = WebImages.ToArray
                Report.Category = Category
                Report.Title = PrintOptions.ReportTitle
                Report.Size = Size
                ' Host name of the machine doing the printing, taken from DNS.
                Report.RemoteComputerName = System.Net.Dns.GetHostName
                Report.DatabaseName = DatabaseName
                Report.UserName = UserName

                OnStatusUpdate("Uploading Document")

                    Dim ReportUploader As New ReportUploader
                    ' The server's reply drives the messages below; the upload call itself runs on
                    ' this thread.
                    Dim Response As ReportService.ReturnValue = ReportUploader.UploadHTML(AccountId, UserId, Report)

                OnStatusUpdate("Upload Complete")

                ' A server exception text is shown first and can be followed by a second,
                ' status-specific message box.
                If Not String.IsNullOrEmpty(Response.ExceptionMessage) Then
                    MsgBox("Error: " & Response.ExceptionMessage)
                End If

                ' Statuses not listed here and every failure case leave the Select without
                ' returning, so the function falls through to False.
                Select Case Response.Status
                    Case ReturnStatus.[Error]
                        MsgBox("There was a problem uploading the report")
                    Case ReturnStatus.SerialNumberError
                        MsgBox("There was an error validating your serial number.  Please try again later.")
                    Case ReturnStatus.SerialNumberNotFound
                        MsgBox("Your serial number was not found in the WelvoVia Results database.")
                    Case ReturnStatus.SerialNumberExpired
                        MsgBox("Your serial number has expired.  You can no longer use this service.")
                    Case ReturnStatus.Success
                        ' Me.Id receives the same Guid string that was used in the chart URLs.
                        Me.Id = Report.Id
                        Return True
                    End Select


                End If
            Catch ex As Exception
                ' Any failure while building, converting or uploading is logged and swallowed; the
                ' caller sees only False.
                Logging.WriteToLog("There was an error printing to HTML.", Logging.DiagnosticLevel.ErrorLog, ex)
            End Try

        End If

    End Function

    ' # Methods # ---------------------------------------------------------------------------------

    Private Function CreateDocument(ByVal Id As String, ByVal OutputTo As OutputTo) As HTMLOutput

        ' Output.Id is the report Guid string, reused as WebPageId in chart image URLs.
        Dim Output As New HTMLOutput()
        Output.Id = Id

        Dim HTML As New StringBuilder

        Dim Styles As New StringBuilder
        OutputStyles(Styles)

        HTML.AppendLine("<!-- START REPORT TITLE -->")
        OutputReportTitle(HTML)
        HTML.AppendLine("<!-- END REPORT TITLE -->")

        Dim ImageCount As Integer = 0

        ' Items are rendered in CurrentPrintList order, one div per panel, after the report title.
        For Each PrintItem In CurrentPrintList

            Try

                ' String entries produce no markup at all.
                If PrintItem.GetType Is GetType(String) Then
                Else
                    Dim DashboardItem As BasePanel = CType(PrintItem, BasePanel)

                    Dim List As UltraGrid = Nothing
                    Dim Chart As Bitmap = Nothing

                    ' A display style matches when its exact type or its immediate base type is
                    ' UltraList, UltraKPIControl or GraphControl; a type derived two levels down
                    ' produces no list or chart.
                    If PrintItem.displaystyle.GetType.BaseType Is GetType(UltraList) OrElse PrintItem.DisplayStyle.GetType Is GetType(UltraList) Then
                        List = CType(PrintItem.DisplayStyle, UltraList).List
                    ElseIf PrintItem.displaystyle.GetType.BaseType Is GetType(UltraKPIControl) OrElse PrintItem.DisplayStyle.GetType Is GetType(UltraKPIControl) Then
                        List = CType(PrintItem.DisplayStyle, UltraKPIControl).grdList
                    ElseIf PrintItem.displaystyle.GetType.BaseType Is GetType(GraphControl) OrElse PrintItem.displaystyle.GetType Is GetType(GraphControl) Then
                        ' Charts are rendered at a fixed 800 by 500 pixels with the current print
                        ' options.
                        Chart = (CType(PrintItem.DisplayStyle, GraphControl)).GetChartImage(800, 500, PrintOptions)
                    End If

                    ' The div id is "id" followed by the panel ID, so a panel with ID 7 becomes
                    ' id7.
                    HTML.AppendLine(String.Format("<div id=""id{0}"" class=""panel"">", DashboardItem.ID))

                    OutputPanelTitle(HTML, DashboardItem.Title)

                    If Not List Is Nothing Then
                        OutputList(HTML, List)
                    ElseIf Not Chart Is Nothing Then
                        ' The counter is incremented before use, so the first chart is 1, matching
                        ' its 1-based PictureID and its position in Output.Images.
                        ImageCount += 1
                        Output.Images.Add(Chart)
                        If OutputTo = OutputTo.File Then
                            ' Files are named Chart1.png, Chart2.png and so on in FileFolder, and
                            ' the img src is relative, so the HTML must sit in that same folder.
                            Chart.Save(FileFolder & "\Chart" & ImageCount & ".png", System.Drawing.Imaging.ImageFormat.Png)
                            HTML.AppendLine("<IMG src=""Chart" & ImageCount & ".png"">")
                        Else
                            ' The ampersand is written as &amp; so the query string is valid
                            ' inside the HTML attribute. Id is the report Guid passed in by
                            ' BeginPrint.
                            HTML.AppendLine(String.Format("<img src='ShowPicture.aspx?WebPageId={0}&amp;PictureID={1}' alt=""Chart"" />", Id.ToString, ImageCount))
                        End If
                    End If

                    HTML.AppendLine("</div>")

                End If

            Catch ex As Exception

                ' A failing panel is logged and the loop moves on to the next item.
                Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)

            End Try

        Next

        ' Styles are kept apart from the body HTML; the uploaded WebPage carries them in a
        ' separate field.
        Output.Styles = Styles.ToString
        Output.HTML = HTML.ToString

        Return Output

    End Function

    Private Function FormatOutput(ByVal InputValue As String) As String

        ' Every piece of grid or title text passes through here, so characters such as < and & in
        ' data appear as text rather than markup.
        InputValue = System.Net.WebUtility.HtmlEncode(InputValue)

        Return InputValue

    End Function

    Private Sub OutputStyles(ByVal HTML As StringBuilder)

        HTML.AppendLine("<style type=""text/css"">")
        ' Wraps the CSS from Style in a single style element.
        HTML.AppendLine(Style)
        HTML.AppendLine("</style>")

    End Sub

    Private Sub OutputReportTitle(ByVal HTML As StringBuilder)
        HTML.AppendLine("<span class='reporttitle'>")
        HTML.AppendLine(FormatOutput(PrintOptions.ReportTitle))
        HTML.AppendLine("</span>")
        HTML.AppendLine("<br />")
    End Sub

    Private Sub OutputPanelTitle(ByVal HTML As StringBuilder, ByVal Title As String)
        HTML.Append("<span class='title'>")
        HTML.Append(FormatOutput(Title))
        HTML.Append("</span>")
        HTML.Append("<br />")
    End Sub

    Private Sub OutputList(ByVal HTML As StringBuilder, ByVal Grid As UltraGrid)

        ' Layout is one header block, the recursive body rows, optional grand totals and a closing
        ' record-count row, all inside one table.
        HTML.AppendLine("<table>")

        OutputColumnHeaderRow(HTML, Grid)

        ' Rows
        OutputRows(HTML, Grid, Grid.Rows, 0)

        ' Grand total
        If Grid.Rows.SummaryValues.Count > 0 Then
            ' Grand totals appear only when the root rows carry summary values.
            HTML.AppendLine("<tr class='grandsummaryheader'>")
            HTML.AppendLine("<td colspan='" & GetNumberOfHeaderColumns(Grid) & "'>")
            HTML.AppendLine("Totals")
            HTML.AppendLine("</td>")
            HTML.AppendLine("</tr>")

            OutputSummaryRow(HTML, "", 0, Grid.Rows)
        End If

        ' Show total number of rows
        HTML.AppendLine("<tr class='grandsummaryheader'>")
        HTML.AppendLine("<td colspan='" & GetNumberOfHeaderColumns(Grid) & "'>")
        ' FilteredInNonGroupByRowCount counts data rows that pass filtering and leaves group-by
        ' rows out of the total.
        HTML.AppendLine("Total Number of Records: " & Grid.Rows.FilteredInNonGroupByRowCount)
        HTML.AppendLine("</td>")
        HTML.AppendLine("</tr>")

        HTML.AppendLine("</table>")

    End Sub

    Private Sub OutputColumnHeaderRow(ByVal HTML As StringBuilder, ByVal Grid As UltraGrid)
        Dim ColumnEnumerator As Infragistics.Win.UltraWinGrid.ColumnEnumerator

        ' Header cells mirror OutputRow: group-by captions take the cells that data rows fill with
        ' indent blanks, followed by the ordinary columns.
        HTML.AppendLine("<tr class=""header"">")

        ' If the grid is banding, then display the banding column values
        If Grid.Rows.IsGroupByRows Then
            ' Group-by columns are listed in the order GetGroupByColumns returns them.
            For Each Column In GetGroupByColumns(Grid)
                ' Output header label
                HTML.AppendLine("<td>")
                HTML.AppendLine(FormatOutput(Column.Header.Caption))
                HTML.AppendLine("</td>")
            Next
        End If

        Dim MemoFields As ArrayList = GetMemoFields(Grid)

        ' Output the column headers
        ColumnEnumerator = Grid.DisplayLayout.Bands(0).Columns.GetEnumerator
        Do While ColumnEnumerator.MoveNext

            ' Memo columns are left out of the header row because each gets its own full-width row
            ' below.
            If (Not ColumnEnumerator.Current.IsGroupByColumn) AndAlso (Not MemoFields.Contains(ColumnEnumerator.Current.Key)) Then
                HTML.AppendLine("<td>")
                HTML.AppendLine(FormatOutput(ColumnEnumerator.Current.Header.Caption))
                HTML.AppendLine("</td>")
            End If
        Loop

        HTML.AppendLine("</tr>")

        ' Output the rows for the Memo fields
        If MemoFields.Count > 0 Then

            Dim MemoField As String
            Dim Column As UltraGridColumn

            ' One full-width header row per memo field, matching the per-memo rows that OutputRow
            ' adds under each data row.
            For I As Integer = 0 To MemoFields.Count - 1
                MemoField = CStr(MemoFields(I))
                Column = Grid.DisplayLayout.Bands(0).Columns(MemoField)

                HTML.AppendLine("<tr class=""header"">")
                HTML.AppendLine(String.Format("<td colspan='{0}'>", GetNumberOfHeaderColumns(Grid)))
                HTML.AppendLine(FormatOutput(Column.Header.Caption))
                HTML.AppendLine("</td>")
                HTML.AppendLine("</tr>")

            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes one summary row for a rows collection, with summary values in their column cells and
    ''' a label such as "Total: East = 3" at the indent position.
    ''' </summary>
    Private Sub OutputSummaryRow(ByVal HTML As StringBuilder, ByVal Text As String, ByVal Indent As Integer, ByVal RowCollection As RowsCollection)

        ' Output total count by indented amount
        Text &= " = " & RowCollection.Count

        HTML.AppendLine("<tr class='summaryrow'>")

        ' Keys are source column indexes, compared directly with the loop position I.
        Dim Summaries As SortedDictionary(Of Integer, String) = GetSummaries(RowCollection)

        For I As Integer = 0 To RowCollection.Band.Columns.Count - (GetGroupByColumns(CType(RowCollection.Band.Layout.Grid, UltraGrid)).Count + GetMemoFields(CType(RowCollection.Band.Layout.Grid, UltraGrid)).Count)

            ' Summary text is already encoded by GetSummaries, so it is appended as is to keep its
            ' <br /> separators as markup.
            If Summaries.ContainsKey(I) Then
                HTML.AppendLine("<td>")
                HTML.AppendLine(Summaries(I))
                HTML.AppendLine("</td>")
            ElseIf I = Indent Then
                HTML.AppendLine("<td>")
                HTML.AppendLine(FormatOutput(Text))
                HTML.AppendLine("</td>")
            Else
                HTML.AppendLine("<td>")
                HTML.AppendLine("</td>")
            End If
        Next


        HTML.AppendLine("</tr>")

    End Sub

    Private Sub OutputRows(ByVal HTML As StringBuilder, ByVal Grid As UltraGrid, ByVal Rows As RowsCollection, ByVal Indent As Integer)

        ' Striping restarts at 'alt' for each collection, so every group's first data row is
        ' 'alt'.
        Dim IsAlt As Boolean = True

        ' Rows
        For Each Row As UltraGridRow In Rows

            ' Hidden rows produce nothing and do not advance the striping.
            If Not Row.HiddenResolved Then

                If Row.IsGroupByRow Then

                    Dim Group As UltraGridGroupByRow = CType(Row, UltraGridGroupByRow)

                    HTML.AppendLine("<tr class='groupheader'>")

                    For I As Integer = 0 To Indent - 1
                        AddBlankColumn(HTML)
                    Next

                    HTML.AppendLine("<td>")
                    HTML.AppendLine(FormatOutput(Group.ValueAsDisplayText))
                    HTML.AppendLine("</td>")
                    ' The empty cell spans the rest of the band; with 6 columns at indent 1 it
                    ' spans 4, after one indent cell and the value cell.
                    HTML.AppendLine("<td colspan='" & Rows.Band.Columns.Count - Indent - 1 & "'>")
                    HTML.AppendLine("</td>")
                    HTML.AppendLine("</tr>")

                    ' Child rows are rendered one indent level deeper, and their summary follows
                    ' at this group's own indent.
                    OutputRows(HTML, Grid, Group.Rows, Indent + 1)

                    OutputSummaryRow(HTML, "Total: " & Group.ValueAsDisplayText, Indent, Group.Rows)
                Else

                    OutputRow(HTML, Grid, Row, Indent, IsAlt)
                    ' Only data rows toggle the stripe; group headers and summary rows leave it
                    ' unchanged.
                    IsAlt = Not IsAlt

                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Writes one data row with indent blanks and non-memo cells, then one extra row per non-blank
    ''' memo value, all in the same stripe class.
    ''' </summary>
    Private Sub OutputRow(ByVal HTML As StringBuilder, ByVal Grid As UltraGrid, ByVal Row As UltraGridRow, ByVal Indent As Integer, ByVal IsAlt As Boolean)

        If IsAlt Then
            HTML.AppendLine("<tr class='alt'>")
        Else
            HTML.AppendLine("<tr class='alt2'>")
        End If

        ' Indent
        For I As Integer = 0 To Indent - 1
            AddBlankColumn(HTML)
        Next

        ' Output row with Columns
        Dim MemoFields As ArrayList = GetMemoFields(Grid)

        For Each column As UltraGridColumn In Row.Band.Columns

            If Not column.IsGroupByColumn Then

                ' Memo fields get their own row below
                If Not MemoFields.Contains(column.Key) Then

                    ' Format if Currency
                    Dim Currency As String = ""
                    ' Decimal and Integer columns get the right-aligned currency class defined in
                    ' Style.
                    If column.DataType Is GetType(Decimal) OrElse column.DataType Is GetType(Integer) Then
                        Currency = " class=""currency"" "
                    End If

                    HTML.AppendLine(String.Format("<td{0}>", Currency))
                    HTML.AppendLine(FormatOutput(Row.Cells(column).Text))
                    HTML.AppendLine("</td>")

                Else
                    ' Handled below
                End If

            End If
        Next

        HTML.AppendLine("</tr>")

        ' Output the rows for the Memo fields
        For Each Item In MemoFields

            ' Memo values are looked up by the column keys collected in GetMemoFields.
            Dim MemoField As String = CStr(Item)
            Dim Column As UltraGridColumn = Row.Band.Columns(MemoField)
            Dim Value As String = Row.Cells(Column).Text

            ' Only display non-blank rows
            If Not String.IsNullOrEmpty(Value) Then

                ' The memo cell spans the header column count, which follows any indent cells
                ' written for this row.
                Dim ColCount As Integer = GetNumberOfHeaderColumns(Grid)
                Dim AltText As String = ""

                ' Color the row
                If IsAlt Then
                    AltText = "alt"
                Else
                    AltText = "alt2"
                End If

                HTML.AppendLine(String.Format("<tr class='{0}'>", AltText))

                ' Indent
                For I As Integer = 0 To Indent - 1
                    AddBlankColumn(HTML)
                Next

                HTML.AppendLine(String.Format("<td colspan='{0}'>", ColCount))
                HTML.AppendLine(FormatOutput(Value))
                HTML.AppendLine("</td>")
                HTML.AppendLine("</tr>")

            End If

        Next

    End Sub

    Private Sub AddBlankColumn(ByVal HTML As StringBuilder)
        HTML.AppendLine("<td>")
        HTML.AppendLine("</td>")
    End Sub

    Private Function GetNumberOfColumns(ByVal Grid As UltraGrid) As Integer

        Return Grid.Rows.Band.Columns.Count

    End Function

    Private Function GetNumberOfHeaderColumns(ByVal Grid As UltraGrid) As Integer

        ' Example: 6 band columns with 1 memo and 1 group-by column give 4 header columns.
        Return GetNumberOfColumns(Grid) - GetMemoFields(Grid).Count - GetGroupByColumns(Grid).Count

    End Function

    Private Function GetMemoFields(ByVal Grid As UltraGrid) As ArrayList

        Dim MemoFields As New ArrayList()

        Dim ColumnEnumerator As Infragistics.Win.UltraWinGrid.ColumnEnumerator = Grid.Rows.Band.Columns.GetEnumerator
        Do While ColumnEnumerator.MoveNext

            ' Every column's PropertyDescriptor is cast to Field, so the grid must be bound to a
            ' source whose columns are described by Field objects.
            If CType(CObj(ColumnEnumerator.Current.PropertyDescriptor), Field).DataType = IField.DataTypes.Memo Then
                MemoFields.Add(ColumnEnumerator.Current.Key)
            End If

        Loop

        Return MemoFields

    End Function

    ''' <summary>
    ''' Returns the list of Column Enumerators for the GroupBy Columns
    ''' </summary>
    ''' <param name="Grid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetGroupByColumns(Grid As UltraGrid) As List(Of UltraGridColumn)

        Dim GroupByColumns As New List(Of UltraGridColumn)

        ' SortedColumns holds the band's sort and group-by columns, so the group-by columns come
        ' out in grouping order.
        For Each column As UltraGridColumn In Grid.Rows.Band.SortedColumns
            If column.IsGroupByColumn Then
                GroupByColumns.Add(column)
            End If
        Next

        Return GroupByColumns
    End Function

    Private Function GetSummaries(ByVal RowCollection As RowsCollection) As SortedDictionary(Of Integer, String)

        Dim Summaries As New SortedDictionary(Of Integer, String)

        For Each Item As SummaryValue In RowCollection.SummaryValues

            Dim Column As Integer = Item.SummarySettings.SourceColumn.Index

            ' Several summaries on one column are joined into a single cell with line breaks, each
            ' part encoded on its own.
            If Summaries.ContainsKey(Column) Then
                Summaries(Column) &= "<br />" & FormatOutput(Item.SummaryText)
            Else
                Summaries.Add(Column, FormatOutput(Item.SummaryText))
            End If

        Next

        Return Summaries

    End Function

    Private Function Style() As String

        Dim StyleString As New StringBuilder

        ' The built-in rules come first, so style definitions from PrintOptions appended below can
        ' override them under normal CSS cascade.
        StyleString.AppendLine(".Header {")
        StyleString.AppendLine(vbTab & "font-weight: bold;")
        StyleString.AppendLine(vbTab & "border: thin solid #808080;")
        StyleString.AppendLine(vbTab & "background-color: #C0C0C0;")
        StyleString.AppendLine(vbTab & "font-size: x-small;")
        StyleString.AppendLine("}")

        StyleString.AppendLine("table {border-collapse:collapse;}")
        StyleString.AppendLine("table, th, td {border: 1px solid;}")
        StyleString.AppendLine("tr {font-size: x-small;}")
        StyleString.AppendLine("td {border-spacing: 2px;}")
        StyleString.AppendLine("div.panel {margin-bottom: 1em;}")
        StyleString.AppendLine(".currency {text-align: right;}")

        ' Each StyleOption supplies its own complete CSS rule text.
        For Each Item As StyleOption In PrintOptions.Styles
            StyleString.AppendLine(Item.GetStyleDefinition)
        Next

        Return StyleString.ToString

    End Function

End Class
