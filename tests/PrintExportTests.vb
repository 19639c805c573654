Imports WelvoVia
Imports WelvoVia.ACTPanels12
Imports Infragistics.Win.UltraWinGrid

''' <summary>
''' The print providers over a shown dashboard of demo panels (the plug-in's components and list style over the
''' demo database), and the headless export run through the host program.
''' </summary>
<Collection("WelvoVia.Globals")>
Public Class PrintExportTests
    Implements IClassFixture(Of PanelsFixture), IDisposable

    Private ReadOnly Fx As PanelsFixture
    ''' <summary>
    ''' A folder unique to each test instance. It serves as the settings and saves folder and is
    ''' deleted in Dispose.
    ''' </summary>
    Private ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "print-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Dash As Dashboard
    Private ReadOnly Grid As DashboardGrid
    ''' <summary>
    ''' Strip 0 holds Companies and Users, and strip 1 holds Products and Pipeline, which is shown
    ''' as a graph.
    ''' </summary>
    Private ReadOnly Companies, Users, Products, Pipeline As BasePanel

    Public Sub New(ByVal fixture As PanelsFixture)
        Fx = fixture
        Directory.CreateDirectory(Temp)
        ' Settings and saved dashboards are pointed into Temp, so runs never share files.
        Globals.AppDataFolder = Temp
        Globals.SavesFolder = Temp
        Dim f As New Form With {.Width = 1000, .Height = 700, .ShowInTaskbar = False}
        Dash = New Dashboard(Nothing, 12) With {.Dock = DockStyle.Fill}
        f.Controls.Add(Dash)
        ' The form is shown and its messages pumped so that the dashboard's controls are created
        ' before they are searched and filled.
        f.Show()
        Application.DoEvents()
        ' Searches the control tree recursively for the grid named "DashboardGrid". It throws if
        ' none is found.
        Grid = CType(Dash.Controls.Find("DashboardGrid", True)(0), DashboardGrid)
        Grid.Reset(False)
        Companies = AddListPanel(Grid.AddStrip(), Fx.NewComponent(Of CompanyInfo)(), "Demo Companies")
        Users = AddListPanel(Grid.GetStrip(0), Fx.NewComponent(Of UserInfo)(), "Demo Users")
        Products = AddListPanel(Grid.AddStrip(), Fx.NewComponent(Of ProductInfo)(), "Demo Products")
        Pipeline = AddListPanel(Grid.GetStrip(1), Fx.NewComponent(Of OpportunityInfo)(), "Demo Pipeline", New ACTGraphControl)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' strip is typed Object, so Panel and NumPanels are late-bound. Writing at index NumPanels
    ''' appends after the last panel. The component is set first, then the style (a list unless one
    ''' is given), then the data is refreshed.
    ''' </summary>
    Private Shared Function AddListPanel(ByVal strip As Object, ByVal component As IDataComponent, ByVal title As String, Optional ByVal style As BaseDisplayStyle = Nothing) As BasePanel
        Dim p As New ACTPanel With {.Title = title}
        strip.Panel(strip.NumPanels) = p
        p.Component = component
        p.DisplayStyle = If(style, New ACTUltraListControl)
        p.BeginRefreshData()
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dash.FindForm.Close()
        Try
            Directory.Delete(Temp, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only valid for panels with a list style. A graph-style panel would fail the cast.
    ''' </summary>
    Private Shared Function GridOf(ByVal p As BasePanel) As UltraGrid
        Return CType(p.DisplayStyle, UltraList).List
    End Function

    ''' <summary>The text of each cell of the grid's visible rows, row by row.</summary>
    Private Shared Function VisibleRows(ByVal g As UltraGrid) As List(Of String())
        ' Only rows that pass the column filters are taken, with group-by rows left out. Cells are
        ' read in band column order.
        Return g.Rows.GetFilteredInNonGroupByRows.Cast(Of UltraGridRow).Select(Function(r) r.Band.Columns.Cast(Of UltraGridColumn).Select(Function(c) r.Cells(c).Text).ToArray).ToList
    End Function

    ''' <summary>Asserts that each string occurs in the text after the one before it.</summary>
    Private Shared Sub AssertInOrder(ByVal text As String, ByVal parts As IEnumerable(Of String))
        ' Each search starts just after the previous match, and matching is ordinal. For example,
        ' text "A B A" with parts {"A","A"} finds index 0, moves to 1, then finds index 4.
        Dim at As Integer = 0
        For Each part As String In parts
            Dim found As Integer = text.IndexOf(part, at, StringComparison.Ordinal)
            Assert.True(found >= 0, "'" & part & "' not found in order in: " & text)
            at = found + part.Length
        Next
    End Sub

    <Fact>
    Public Sub PdfHoldsEachChosenPanelsTitleAndRowsInTheChosenOrder()
        Dim pdf As New InfragisticsPDFPrintProvider(Grid) With {.PDFFilename = Path.Combine(Temp, "dash.pdf")}
        pdf.PrintOptions.ReportTitle = "Quarterly Report"
        pdf.PrintOptions.FooterText = "Footer text"
        pdf.ClearPrintItems()
        ' The order in which items are added is the order of the panels in the PDF. Products is
        ' left out on purpose.
        pdf.AddPrintItem(Users)
        pdf.AddPrintItem(Companies)
        pdf.AddPrintItem(Pipeline)
        pdf.Print()

        ' "-" makes pdftotext write the text to standard output, which Run captures.
        Dim text As String = Run("pdftotext", """" & pdf.PDFFilename & """ -")
        ' The pages are Letter (no printer) or the printer's paper, A4 here: report points, not hundredths of an inch.
        Assert.Matches("Page size:\s+(612 x 792|595[.0-9]* x 841[.0-9]*) pts", Run("pdfinfo", """" & pdf.PDFFilename & """"))
        Dim expected As New List(Of String)
        For Each panel As BasePanel In {Users, Companies}
            ' The header of each list panel is its title plus the grid's row count.
            expected.AddRange({"Quarterly Report", panel.Title & " | Total: " & GridOf(panel).Rows.Count})
            ' Then the first cell of each visible row, followed by the footer.
            expected.AddRange(VisibleRows(GridOf(panel)).Select(Function(r) r(0)))
            expected.Add("Footer text")
        Next
        ' A graph panel gets its chart as a picture under its header.
        expected.AddRange({"Quarterly Report", "Demo Pipeline", "Footer text"})
        AssertInOrder(text, expected)
        ' pdfimages lists page, image number and type. One image on page 3 is the Pipeline chart.
        Assert.Matches("(?m)^\s+3\s+0\s+image\s", Run("pdfimages", "-list """ & pdf.PDFFilename & """"))
        ' The Users panel has 4 visible rows.
        Assert.Equal(4, VisibleRows(GridOf(Users)).Count)
        Assert.DoesNotContain("Demo Products", text)
    End Sub

    ''' <summary>
    ''' Runs a program without the shell and returns everything it wrote to standard output. The
    ''' output is read to the end before WaitForExit, so a full pipe cannot block the child.
    ''' </summary>
    Private Shared Function Run(ByVal program As String, ByVal args As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub PrintedPagesAreDrawnOnePerChosenPanel()
        ' The printer and preview path: the report's pages played through the PrintDocument (here into preview images).
        ' Previewing needs an installed printer (.ci/run sets up CUPS's virtual PDF printer); without one the test fails.
        Dim Options As New PrintOptions With {.ReportTitle = "Printed"}
        ' Two panels are chosen, so two preview pages are expected.
        Dim Items As New Collection From {Users, Companies}
        Dim ipm As New InfragisticsPrintManager
        ipm.GenerateReport(Items, Options)
        Dim preview As New Drawing.Printing.PreviewPrintController
        ' With a preview controller, Print renders the pages into images in memory instead of
        ' sending them to a device.
        ipm.PrintDocument.PrintController = preview
        ipm.PrintDocument.Print()
        Dim pages = preview.GetPreviewPageInfo()
        Assert.Equal(2, pages.Length)
        For Each page In pages
            ' Something is drawn in the table area under the header (a blank page stays white).
            Dim img As New Drawing.Bitmap(page.Image)
            Dim inked As Integer = 0
            ' Scans every second pixel in a band from 1/20 to 1/5 of the page height. On an
            ' 1100-pixel page that is rows 55 to 220. More than 50 dark pixels count as a drawn
            ' table.
            For y As Integer = img.Height \ 20 To img.Height \ 5 Step 2
                For x As Integer = 0 To img.Width - 1 Step 2
                    If img.GetPixel(x, y).GetBrightness < 0.5 Then inked += 1
                Next
            Next
            Assert.True(inked > 50, "page without table: " & inked)
        Next
    End Sub

    <Fact>
    Public Sub CsvAndExcelHoldTheVisibleRowsOfEachChosenList()
        ' The companies list is filtered to the companies in Washington and Texas.
        Dim companyGrid As UltraGrid = GridOf(Companies)
        Dim phone As UltraGridColumn = companyGrid.DisplayLayout.Bands(0).Columns.Cast(Of UltraGridColumn).First(Function(c) c.Header.Caption = "Phone")
        ' The Or operator makes the two StartsWith conditions alternatives: a phone starting with
        ' 206 or with 512 passes.
        companyGrid.DisplayLayout.Bands(0).ColumnFilters(phone).LogicalOperator = FilterLogicalOperator.Or
        companyGrid.DisplayLayout.Bands(0).ColumnFilters(phone).FilterConditions.Add(New FilterCondition(FilterComparisionOperator.StartsWith, "206"))
        companyGrid.DisplayLayout.Bands(0).ColumnFilters(phone).FilterConditions.Add(New FilterCondition(FilterComparisionOperator.StartsWith, "512"))
        Dim companyRows As List(Of String()) = VisibleRows(companyGrid)
        ' Exactly those two companies remain, compared in descending order.
        Assert.Equal({"Northwind Traders", "Fabrikam Inc"}, companyRows.Select(Function(r) r(0)).OrderByDescending(Function(s) s))

        Dim csv As New CSVPrintProvider(Grid) With {.Filename = Path.Combine(Temp, "dash.csv")}
        csv.ClearPrintItems()
        csv.AddPrintItem(Companies)
        csv.AddPrintItem(Products)
        csv.Print()
        Dim expected As New List(Of String)
        For Each panel As BasePanel In {Companies, Products}
            Dim g As UltraGrid = GridOf(panel)
            ' Expected CSV header: every column caption, quoted and joined by commas.
            expected.Add(String.Join(",", g.DisplayLayout.Bands(0).Columns.Cast(Of UltraGridColumn).Select(Function(c) """" & c.Header.Caption & """")))
            ' Each visible row's cells have their commas removed and are quoted, so "Seattle, WA"
            ' is written as "Seattle WA".
            expected.AddRange(VisibleRows(g).Select(Function(r) String.Join(",", r.Select(Function(s) """" & s.Replace(",", "") & """"))))
        Next
        ' The file is only headers and visible rows for each panel in turn, with no title lines.
        Assert.Equal(expected, File.ReadAllLines(csv.Filename))

        Dim xl As New ExcelPrintProvider(Grid) With {.Filename = Path.Combine(Temp, "dash.xlsx")}
        xl.ClearPrintItems()
        xl.AddPrintItem(Companies)
        xl.Print()
        Dim sheet As NPOI.SS.UserModel.ISheet
        Using fs As New FileStream(Path.Combine(Temp, "dash.xlsx"), FileMode.Open, FileAccess.Read)
            sheet = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheetAt(0)
        End Using
        ' The first three cells of a row. A missing cell gives Nothing through ?.
        Dim cells = Function(r As Integer) Enumerable.Range(0, 3).Select(Function(c) sheet.GetRow(r).GetCell(c)?.ToString).ToArray
        Assert.Equal("Demo Companies", sheet.GetRow(0).GetCell(0).ToString)
        Assert.Equal({"Company", "Phone", "Record Manager"}, cells(1))
        Assert.Equal(companyRows(0), cells(2))
        Assert.Equal(companyRows(1), cells(3))
        ' Row 0 is the title, row 1 the headers, rows 2 and 3 the two filtered companies, and
        ' nothing follows them.
        Assert.True(sheet.GetRow(4) Is Nothing OrElse sheet.GetRow(4).GetCell(0) Is Nothing)
    End Sub

    <Theory>
    <InlineData("PrintAtStartup", "dash.pdf")>
    <InlineData("OutputToExcel", "dash.xlsx")>
    Public Sub HeadlessRunWritesItsFileAndExits(ByVal mode As String, ByVal fileName As String)
        Dim pdf As New InfragisticsPDFPrintProvider(Grid)
        pdf.ClearPrintItems()
        pdf.AddPrintItem(Companies)
        Dim tld As String = Path.Combine(Temp, "Headless Dash.tld")
        ' The dashboard is saved with Companies as its only print item. The host run loads it
        ' through StartupDash.
        Dash.SaveDashboard(tld)
        ' The run's own settings (under its HOME) have the getting-started guide turned off: under Mono an
        ' Application.Exit made while the modal guide is open cannot end the host's message loop.
        Globals.AppDataFolder = Path.Combine(Temp, ".config", "WelvoVia Dash")
        Dash.ShowGettingStartedWizard = False
        ' Writes the global settings into the new AppDataFolder, which lies under the HOME given
        ' to the child process.
        Dash.SerializeGlobalSettings()
        Dim output As String = Path.Combine(Temp, fileName)
        Dim outDir As String = AppDomain.CurrentDomain.BaseDirectory
        ' The child gets the database, the saved dashboard, the mode switch set to True and the
        ' output path, and opens the dashboard view through the act-ui address.
        Dim psi As New ProcessStartInfo("mono", String.Format("ActHost.exe ""db={0}"" ""StartupDash={1}"" {2}=True ""OutputFile={3}"" act-ui://com.act/application/menu/View/TLRDashboard",
                                                              Path.Combine(Temp, "demo.db"), tld, mode, output)) With {.UseShellExecute = False, .WorkingDirectory = outDir}
        ' Under Mono, the child reads its settings from $HOME/.config, so HOME = Temp makes it use
        ' the settings written above.
        psi.EnvironmentVariables("HOME") = Temp
        ' Makes Mono match file paths case-insensitively and accept either path separator.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' The run gets 60 seconds. A process still running after that is killed, and the
            ' assertion then fails.
            Dim exited As Boolean = p.WaitForExit(60000)
            If Not exited Then p.Kill()
            Assert.True(exited, "the headless run did not exit")
        End Using
        Dim written As String
        If mode = "PrintAtStartup" Then
            written = Run("pdftotext", """" & output & """ -")
        Else
            Using fs As New FileStream(output, FileMode.Open, FileAccess.Read)
                Dim sheet As NPOI.SS.UserModel.ISheet = New NPOI.XSSF.UserModel.XSSFWorkbook(fs).GetSheetAt(0)
                ' Column A of every row up to LastRowNum. A missing row or cell adds an empty
                ' line.
                written = String.Join(vbLf, Enumerable.Range(0, sheet.LastRowNum + 1).Select(Function(r) sheet.GetRow(r)?.GetCell(0)?.ToString))
            End Using
        End If
        ' Every visible company name must appear in the file the headless run wrote.
        For Each row As String() In VisibleRows(GridOf(Companies))
            Assert.Contains(row(0), written)
        Next
    End Sub
End Class
