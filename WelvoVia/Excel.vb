''' <summary>
''' Writes dashboard panels into one Excel worksheet through Office automation (late bound, so no Interop
''' assembly is needed): each panel as a bold title, a header row and its visible rows, optionally with a
''' totals row under it; ShowAllPanelsTotals and ShowFinalTotals add the totals of every panel and their sum
''' at the bottom.
''' </summary>
Public Class Excel
    Implements IDisposable

    Private _App As Object
    Private _Book As Object
    Private _Sheet As Object
    Private _Row As Integer = 1
    ' Per exported panel: its title and the sum of each numeric column, by column caption.
    Private ReadOnly _PanelTotals As New List(Of KeyValuePair(Of String, Dictionary(Of String, Double)))

    Public Sub New()
        _App = CreateObject("Excel.Application")
        _App.DisplayAlerts = False
        _Book = _App.Workbooks.Add()
        _Sheet = _Book.Worksheets.Item(1)
    End Sub

    ''' <summary>
    ''' Appends a panel's list (an UltraGrid or a ListView) below what is already on the sheet. Numeric columns
    ''' are written as numbers and summed; ShowTotals writes the sums under the list; Visible shows Excel to the
    ''' user (used when the workbook is not saved).
    ''' </summary>
    Public Sub ExportListViewToExcel(ByVal List As Object, ByVal Title As String, ByVal ShowTotals As Boolean, ByVal Visible As Boolean)
        Dim Headers As New List(Of String)
        Dim Rows As New List(Of String())
        If TypeOf List Is System.Windows.Forms.ListView Then
            Dim lv = DirectCast(List, System.Windows.Forms.ListView)
            For Each Column As System.Windows.Forms.ColumnHeader In lv.Columns
                Headers.Add(Column.Text)
            Next
            For Each Item As System.Windows.Forms.ListViewItem In lv.Items
                Dim Cells(Headers.Count - 1) As String
                For i As Integer = 0 To Math.Min(Headers.Count, Item.SubItems.Count) - 1
                    Cells(i) = Item.SubItems(i).Text
                Next
                Rows.Add(Cells)
            Next
        Else
            Dim Grid = DirectCast(List, Infragistics.Win.UltraWinGrid.UltraGrid)
            For Each Column As Infragistics.Win.UltraWinGrid.UltraGridColumn In Grid.DisplayLayout.Bands(0).Columns
                Headers.Add(Column.Header.Caption)
            Next
            ' Only rows that pass the grid filters; group-by header rows are left out.
            For Each Row As Infragistics.Win.UltraWinGrid.UltraGridRow In Grid.Rows.GetFilteredInNonGroupByRows
                If Row.Cells Is Nothing Then Continue For
                Dim Cells As New List(Of String)
                For Each Column As Infragistics.Win.UltraWinGrid.UltraGridColumn In Row.Band.Columns
                    Cells.Add(Row.Cells(Column).Text)
                Next
                Rows.Add(Cells.ToArray)
            Next
        End If

        ' A column is numeric when every non-empty cell reads as a number.
        Dim Numeric(Headers.Count - 1) As Boolean
        For c As Integer = 0 To Headers.Count - 1
            Dim Any As Boolean = False
            Numeric(c) = True
            For Each Cells As String() In Rows
                Dim Text As String = If(c < Cells.Length, Cells(c), Nothing)
                If String.IsNullOrEmpty(Text) Then Continue For
                Any = True
                If Not IsNumber(Text, Nothing) Then
                    Numeric(c) = False
                    Exit For
                End If
            Next
            Numeric(c) = Numeric(c) AndAlso Any
        Next

        WriteCell(_Row, 1, Title, True)
        _Row += 1
        For c As Integer = 0 To Headers.Count - 1
            WriteCell(_Row, c + 1, Headers(c), True)
        Next
        _Row += 1
        Dim Sums(Headers.Count - 1) As Double
        For Each Cells As String() In Rows
            For c As Integer = 0 To Math.Min(Headers.Count, Cells.Length) - 1
                Dim Number As Double
                If Numeric(c) AndAlso IsNumber(Cells(c), Number) Then
                    WriteCell(_Row, c + 1, Number, False)
                    Sums(c) += Number
                ElseIf Not String.IsNullOrEmpty(Cells(c)) Then
                    WriteCell(_Row, c + 1, Cells(c), False)
                End If
            Next
            _Row += 1
        Next

        Dim Totals As New Dictionary(Of String, Double)
        For c As Integer = 0 To Headers.Count - 1
            If Numeric(c) AndAlso Not Totals.ContainsKey(Headers(c)) Then Totals.Add(Headers(c), Sums(c))
        Next
        _PanelTotals.Add(New KeyValuePair(Of String, Dictionary(Of String, Double))(Title, Totals))
        If ShowTotals AndAlso Totals.Count > 0 Then
            WriteCell(_Row, 1, "Total", True)
            For c As Integer = 0 To Headers.Count - 1
                If Numeric(c) Then WriteCell(_Row, c + 1, Sums(c), True)
            Next
            _Row += 1
        End If
        _Row += 1
        If Visible Then _App.Visible = True
    End Sub

    ''' <summary>Writes, for every exported panel with numeric columns, its title and its column totals.</summary>
    Public Sub ShowAllPanelsTotals()
        WriteCell(_Row, 1, "Panel totals", True)
        _Row += 1
        For Each Panel In _PanelTotals
            If Panel.Value.Count = 0 Then Continue For
            WriteTotals(Panel.Key, Panel.Value)
        Next
        _Row += 1
    End Sub

    ''' <summary>Writes the sum over all panels of each numeric column, matched by column caption.</summary>
    Public Sub ShowFinalTotals()
        Dim Final As New Dictionary(Of String, Double)
        For Each Panel In _PanelTotals
            For Each Total In Panel.Value
                If Final.ContainsKey(Total.Key) Then Final(Total.Key) += Total.Value Else Final.Add(Total.Key, Total.Value)
            Next
        Next
        If Final.Count = 0 Then Return
        WriteTotals("Final totals", Final)
        _Row += 1
    End Sub

    ''' <summary>Saves the workbook as FileName plus ".xlsx" (the caller passes the name without extension).</summary>
    Public Sub Save(ByVal FileName As String)
        _Book.SaveAs(FileName & ".xlsx", 51)
    End Sub

    Public Sub CloseExcel()
        If _Book IsNot Nothing Then _Book.Close(False)
        If _App IsNot Nothing Then _App.Quit()
        _Book = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each ComObject As Object In New Object() {_Sheet, _Book, _App}
            If ComObject IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(ComObject) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ComObject)
            End If
        Next
        _Sheet = Nothing
        _Book = Nothing
        _App = Nothing
    End Sub

    Private Sub WriteTotals(ByVal Caption As String, ByVal Totals As Dictionary(Of String, Double))
        WriteCell(_Row, 1, Caption, True)
        Dim c As Integer = 2
        For Each Total In Totals
            WriteCell(_Row, c, Total.Key, True)
            WriteCell(_Row + 1, c, Total.Value, False)
            c += 1
        Next
        _Row += 2
    End Sub

    Private Sub WriteCell(ByVal Row As Integer, ByVal Column As Integer, ByVal Value As Object, ByVal Bold As Boolean)
        Dim Cell As Object = _Sheet.Cells.Item(Row, Column)
        Cell.Value = Value
        If Bold Then Cell.Font.Bold = True
    End Sub

    ''' <summary>Reads numbers as shown in lists, e.g. "1,234.5", "$12" or "(3)".</summary>
    Private Shared Function IsNumber(ByVal Text As String, ByRef Number As Double) As Boolean
        Return Double.TryParse(Text, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, Number)
    End Function
End Class
