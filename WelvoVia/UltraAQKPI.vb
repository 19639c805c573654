''' <summary>
''' Shows a dashboard list as an Infragistics grid styled as a KPI display, with summary footers
''' under its numeric columns. RefreshDisplay paints the grid's headers, footer captions and group
''' rows from the host dashboard's colours. SetGridColumns separately formats each band 0 column by
''' its Field data type and adds one summary per numeric column according to FunctionType. Once the
''' control has a parent panel it registers an Export To Excel header button, and Close unregisters
''' it with the same key and handler. Column resizes in the grid are copied back into the matching
''' entries of Columns.
''' </summary>
Public Class UltraAQKPI
    Inherits BaseDisplayStyle

    '**** Declarations
    Protected _Columns As List(Of ListColumn)
    Private _NumKPIFields As Integer = 0
    ''' <summary>
    ''' Summary function name read by SetGridColumns, where "Count" is treated as "Sum" and "None"
    ''' or Nothing adds no summary.
    ''' </summary>
    Private _FunctionType As String = "Count"
    Private _F1DateFunction As DateFunction
    Protected ChildListId As String = ""

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#Region " Style Properties "

    '******************************************************************
    '* PROPERTY: StyleType 
    '--
    '* Purpose: Returns the Style Type for this style
    '*
    '******************************************************************
    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "KPI"
        End Get
    End Property

    '******************************************************************
    '* PROPERTY: StyleName
    '--
    '* Purpose: Returns the Style Name for this style
    '*
    '******************************************************************
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "ACTList"
        End Get
    End Property

    Public ReadOnly Property List() As Infragistics.Win.UltraWinGrid.UltraGrid
        Get
            Return grdData
        End Get
    End Property

    ''' <summary>
    ''' Layout entries whose Width follows user column resizes; when Nothing, resizes are simply not
    ''' recorded.
    ''' </summary>
    Public Property Columns() As List(Of ListColumn)
        Get
            Return _Columns
        End Get
        Set(ByVal Value As List(Of ListColumn))
            _Columns = Value
        End Set
    End Property

    Public Property NumKPIFields() As Integer
        Get
            Return _NumKPIFields
        End Get
        Set(ByVal Value As Integer)
            _NumKPIFields = Value
        End Set
    End Property

    Public Property FunctionType() As String
        Get
            Return _FunctionType
        End Get
        Set(ByVal Value As String)
            _FunctionType = Value
        End Set
    End Property

    Public Property F1DateFunction() As DateFunction
        Get
            Return _F1DateFunction
        End Get
        Set(ByVal Value As DateFunction)
            _F1DateFunction = Value
        End Set
    End Property
#End Region

#Region " Module Functions "

    '******************************************************************
    '* PROCEDURE: RefreshDisplay 
    '--
    '* Purpose: Sets up the style appearance and populates the
    '*          list with the appropriate data. 
    '******************************************************************
    Public Overrides Sub RefreshDisplay(ByVal Components As System.Collections.ICollection)

        ' Every styling step sits in one Try with an empty Catch, so a failure such as a Nothing
        ' ParentPanel or HostDashboard silently stops the remaining steps and leaves the grid
        ' partly styled.
        Try

            grdData.DisplayLayout.Override.CellMultiLine = Infragistics.Win.DefaultableBoolean.True
            grdData.DisplayLayout.Override.HeaderAppearance.BackColor = ParentPanel.HostDashboard.Color1
            grdData.DisplayLayout.Override.HeaderAppearance.BackColor2 = ParentPanel.HostDashboard.Color2
            grdData.DisplayLayout.Override.HeaderAppearance.ForeColor = ParentPanel.HostDashboard.TextColor
            grdData.DisplayLayout.Override.SummaryFooterCaptionAppearance.BackColor = ParentPanel.HostDashboard.Color3
            grdData.DisplayLayout.Override.SummaryFooterCaptionAppearance.BackColor2 = ParentPanel.HostDashboard.Color2
            grdData.DisplayLayout.Override.SummaryFooterCaptionAppearance.ForeColor = ParentPanel.HostDashboard.TextColor

            grdData.DisplayLayout.Override.GroupByRowAppearance.BackColor = ParentPanel.HostDashboard.Color1
            grdData.DisplayLayout.Override.GroupByRowAppearance.BackColor2 = ParentPanel.HostDashboard.Color2
            grdData.DisplayLayout.Override.GroupByRowAppearance.ForeColor = ParentPanel.HostDashboard.TextColor

            ' Summary values are right aligned so they line up under the right-aligned numeric
            ' columns that SetGridColumns produces.
            grdData.DisplayLayout.Override.SummaryValueAppearance.BackColor = Color.Transparent
            grdData.DisplayLayout.Override.SummaryValueAppearance.TextHAlign = Infragistics.Win.HAlign.Right
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Only band 0 is walked, so child bands keep their default styles. Every column's
    ''' PropertyDescriptor must be a Field, otherwise the CType throws and the loop stops partway.
    ''' </summary>
    Protected Sub SetGridColumns()

        Dim column As Infragistics.Win.UltraWinGrid.UltraGridColumn
        For Each column In grdData.DisplayLayout.Bands(0).Columns
            Dim columnField As Field = CType(column.PropertyDescriptor, Field)
            ' Left is the default header alignment; the numeric cases below switch it to right.
            column.Header.Appearance.TextHAlign = Infragistics.Win.HAlign.Left

            Select Case columnField.DataType
                Case IField.DataTypes.Date
                    column.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Date
                Case IField.DataTypes.DateTime
                    column.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.DateTime
                Case IField.DataTypes.Link 'HyperLink
                    column.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.URL
                Case IField.DataTypes.Number
                    column.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Integer
                    column.Header.Appearance.TextHAlign = Infragistics.Win.HAlign.Right
                    column.Format = "#,##0"
                    column.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right
                Case IField.DataTypes.DecimalNumber
                    column.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Double
                    column.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right
                    column.Header.Appearance.TextHAlign = Infragistics.Win.HAlign.Right
                Case IField.DataTypes.Currency
                    Dim numberFormat As Globalization.NumberFormatInfo = _
                    Globalization.NumberFormatInfo.CurrentInfo
                    ' The four CurrencyPositivePattern values place the symbol before, after,
                    ' before with a space, or after with a space. "#,##0." is six characters, so
                    ' padding to 6 + PrecisionRight appends one zero per decimal place: with
                    ' PrecisionRight 2, pattern 0 and symbol "$", the format is "$#,##0.00".
                    If numberFormat.CurrencyPositivePattern = 0 Then
                        column.Format = numberFormat.CurrencySymbol & "#,##0.".PadRight(6 + columnField.PrecisionRight, "0"c)
                    ElseIf numberFormat.CurrencyPositivePattern = 1 Then
                        column.Format = "#,##0.".PadRight(6 + columnField.PrecisionRight, "0"c) & numberFormat.CurrencySymbol
                    ElseIf numberFormat.CurrencyPositivePattern = 2 Then
                        ' The leading space makes this base seven characters, hence 7 +
                        ' PrecisionRight, giving for example "$ #,##0.00" for two decimals.
                        column.Format = numberFormat.CurrencySymbol & " #,##0.".PadRight(7 + columnField.PrecisionRight, "0"c)
                    ElseIf numberFormat.CurrencyPositivePattern = 3 Then
                        column.Format = "#,##0.".PadRight(6 + columnField.PrecisionRight, "0"c) & " " & numberFormat.CurrencySymbol
                    End If
                    column.CellAppearance.TextHAlign = Infragistics.Win.HAlign.Right
                    column.Header.Appearance.TextHAlign = Infragistics.Win.HAlign.Right
                    column.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.Currency

                Case IField.DataTypes.Text
                    column.CellMultiLine = Infragistics.Win.DefaultableBoolean.True
                Case IField.DataTypes.Bool
                    column.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.CheckBox
                End Select

            ' Only the three numeric types get a footer summary; dates, text, links and booleans
            ' get none.
            If columnField.DataType = IField.DataTypes.Number OrElse columnField.DataType = IField.DataTypes.Currency OrElse columnField.DataType = IField.DataTypes.DecimalNumber Then

                Dim Func As String = Me.FunctionType
                ' Numeric columns are summed rather than counted when the display's function is a
                ' count.
                If Func = "Count" Then Func = "Sum"
                If Not Func Is Nothing AndAlso Not Func = "None" Then
                    Dim shorthand As String = ""
                    ' Func is rewritten to the SummaryType member name and shorthand becomes the
                    ' footer label prefix. Any other value keeps an empty shorthand and reaches
                    ' Enum.Parse unchanged, which throws unless it names a SummaryType member.
                    Select Case Func
                        Case "Avg"
                            shorthand = "A"
                            Func = "Average"
                        Case "Sum"
                            shorthand = "S"
                        Case "Min"
                            shorthand = "Min"
                            Func = "Minimum"
                        Case "Max"
                            shorthand = "Max"
                            Func = "Maximum"
                    End Select
                    Dim numberFormat As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
                    ' The summary key joins the column key and the function name; for example,
                    ' column "Amount" with Average gives "AmountAverage".
                    Dim summary As Infragistics.Win.UltraWinGrid.SummarySettings = grdData.DisplayLayout.Bands(0).Summaries.Add(column.Key + Func, [Enum].Parse(GetType(Infragistics.Win.UltraWinGrid.SummaryType), Func), column)

                    If columnField.DataType = IField.DataTypes.DecimalNumber Then
                        Dim decimals As String = "".PadLeft(columnField.PrecisionRight, "0"c)
                        ' With PrecisionRight 2 and Average this yields "A: {0:#,##0.00}"; with
                        ' PrecisionRight 0 the point is left out, giving "A: {0:#,##0}".
                        summary.DisplayFormat = shorthand + ": {0:#,##0" + (If((columnField.PrecisionRight > 0), ".", "")) + decimals + "}"
                    ElseIf columnField.DataType = IField.DataTypes.Currency Then
                        Dim Currdecimals As String = "".PadLeft(columnField.PrecisionRight, "0"c)
                        ' Unlike the column format above, the footer always puts the currency
                        ' symbol first, whatever the culture's pattern, as in "S: {0:$#,##0.00}".
                        summary.DisplayFormat = shorthand + ": {0:" & numberFormat.CurrencySymbol & "#,##0" + (If(columnField.PrecisionRight > 0, ".", "")) + Currdecimals + "}"
                    ElseIf columnField.DataType = IField.DataTypes.Number Then
                        summary.DisplayFormat = shorthand + ": {0:#,##0}"
                    Else
                        summary.DisplayFormat = shorthand + ": {0:#,##0}"
                    End If

                End If
            End If
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Runs on every parent change, so the "ExportToExcel" button is requested each time the
    ''' control lands in a panel.
    ''' </summary>
    Private Sub UltraList_ParentChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
        If ParentPanel Is Nothing Then
            Return
        End If

        If ParentPanel IsNot Nothing Then
            ParentPanel.AddButtonToHeader("ExportToExcel", "Export To Excel", My.Resources.ExcelExport, AddressOf ExportToExcel_Click, My.Resources.HelperPopupExportToExcelImage, My.Resources.HelperPopupExportToExcel)
        End If
    End Sub

    ''' <summary>
    ''' Asks for an .xls path, defaulting to the desktop and a name built from the panel title,
    ''' exports the grid as shown, then opens the file.
    ''' </summary>
    Protected Overridable Sub ExportToExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim grdExcelDocument As New Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter

        Dim saveDialog As New Windows.Forms.SaveFileDialog()
        saveDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        saveDialog.FileName = ParentPanel.Title & " Export.xls"
        saveDialog.Filter = "(*.xls)|*.xls"
        ' A cancelled dialog exports nothing and logs nothing.
        If saveDialog.ShowDialog = DialogResult.OK Then
            Try
                grdExcelDocument.Export(grdData, saveDialog.FileName)
                ' Process.Start on a file path opens it in the program registered for that file
                ' type.
                System.Diagnostics.Process.Start(saveDialog.FileName)
            Catch ex1 As System.IO.IOException
                ' A file held open elsewhere is logged at info level with advice to close it;
                ' other IO failures and all remaining exceptions are logged as errors, and none
                ' are rethrown.
                If ex1.Message.Contains("being used by another process") Then
                    Logging.WriteToLog("The file is already open by another program.  Make sure that the file is closed and try again.", Logging.DiagnosticLevel.InfoLog, ex1)
                Else
                    Logging.WriteToLog("There was an unexpected error creating the excel spreadsheet.", Logging.DiagnosticLevel.ErrorLog, ex1)
                End If
            Catch ex As Exception
                Logging.WriteToLog("There was an error exporting the data to excel.", Logging.DiagnosticLevel.ErrorLog, ex)
            End Try
        End If

    End Sub

    Public Overrides Sub Close()
        MyBase.Close()
        If ParentPanel IsNot Nothing Then
            ' Undoes the registration made in UltraList_ParentChanged, matched by the same key and
            ' handler, and runs only after the base Close.
            ParentPanel.RemoveHeaderButton("ExportToExcel", AddressOf ExportToExcel_Click)
        End If
    End Sub

    ''' <summary>
    ''' Only size changes are handled, and column moves are ignored. The first entry in
    ''' ColumnHeaders is taken as the resized column.
    ''' </summary>
    Private Sub grdData_AfterColPosChanged(ByVal sender As System.Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterColPosChangedEventArgs) Handles grdData.AfterColPosChanged
        'The column has been resized.
        'Get the corresponding column in the data view's list
        'and update that column's width
        If e.PosChanged = Infragistics.Win.UltraWinGrid.PosChanged.Sized Then
            If Not Columns Is Nothing Then
                For Each lc As ListColumn In Columns
                    ' Matching is by reference: the ListColumn's Field must be the very object
                    ' held as MyField by the grid column's Field descriptor, and every match
                    ' receives the new width.
                    If lc.Field Is CType(e.ColumnHeaders(0).Column.PropertyDescriptor, Field).MyField Then
                        lc.Width = e.ColumnHeaders(0).Column.Width
                    End If
                Next
            End If
        End If
    End Sub
End Class
