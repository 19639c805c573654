' Stand-in for Microsoft Excel's automation object ("Excel.Application"): under Mono, VB's CreateObject finds
' this class by its ProgId in the run folder. Only the late-bound members the dashboard's Excel wrapper calls
' exist; a workbook keeps its cells in memory and SaveAs writes a real .xls or .xlsx with NPOI.
Imports NPOI.SS.UserModel

Namespace ExcelStandIn
    <ProgId("Excel.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Workbooks As New Workbooks

        Public Sub Quit()
            Workbooks.Items.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Friend ReadOnly Items As New List(Of Workbook)
        Public Function Add() As Workbook
            Dim book As New Workbook(Me)
            Items.Add(book)
            Return book
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _owner As Workbooks
        Public ReadOnly Property Worksheets As New Sheets

        Friend Sub New(owner As Workbooks)
            _owner = owner
            Worksheets.Add()
        End Sub

        ''' <summary>Writes the workbook: .xls (or FileFormat 56) as Excel 97-2003, anything else as .xlsx; a name
        ''' without extension gets ".xlsx" as Excel's default.</summary>
        Public Sub SaveAs(fileName As String, Optional fileFormat As Object = Nothing)
            If Path.GetExtension(fileName) = "" Then fileName &= If(fileFormat IsNot Nothing AndAlso CInt(fileFormat) = 56, ".xls", ".xlsx")
            Dim xls = Path.GetExtension(fileName).Equals(".xls", StringComparison.OrdinalIgnoreCase)
            Dim book As IWorkbook = If(xls, CType(New NPOI.HSSF.UserModel.HSSFWorkbook(), IWorkbook), New NPOI.XSSF.UserModel.XSSFWorkbook())
            Dim boldFont = book.CreateFont()
            boldFont.IsBold = True
            Dim bold = book.CreateCellStyle()
            bold.SetFont(boldFont)
            For Each ws In Worksheets.Items
                Dim sheet = book.CreateSheet(ws.Name)
                For Each kv In ws.Cells.Items
                    Dim row = If(sheet.GetRow(kv.Key.Item1 - 1), sheet.CreateRow(kv.Key.Item1 - 1))
                    Dim cell = row.CreateCell(kv.Key.Item2 - 1)
                    Dim v = kv.Value.Value
                    If v Is Nothing OrElse TypeOf v Is DBNull Then
                    ElseIf TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single OrElse TypeOf v Is Short Then
                        cell.SetCellValue(Convert.ToDouble(v))
                    ElseIf TypeOf v Is Boolean Then
                        cell.SetCellValue(CBool(v))
                    ElseIf TypeOf v Is Date Then
                        ' Dates are stored as text in this stub, whereas Excel stores a Date as a
                        ' date serial number.
                        cell.SetCellValue(CDate(v).ToString("yyyy-MM-dd HH:mm:ss"))
                    Else
                        cell.SetCellValue(v.ToString())
                    End If
                    If kv.Value.Font.Bold Then cell.CellStyle = bold
                Next
            Next
            ' The file is always overwritten without asking, whatever DisplayAlerts holds, whereas
            ' Excel asks before replacing an existing file when DisplayAlerts is True.
            Using fs As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                book.Write(fs)
            End Using
        End Sub

        Public Sub Close(Optional saveChanges As Object = Nothing)
            ' saveChanges is ignored and nothing is saved, whereas Excel saves the workbook when
            ' it is True.
            _owner.Items.Remove(Me)
        End Sub
    End Class

    Public Class Sheets
        Friend ReadOnly Items As New List(Of Worksheet)
        Public Function Add() As Worksheet
            Dim ws As New Worksheet With {.Name = "Sheet" & (Items.Count + 1)}
            Items.Add(ws)
            Return ws
        End Function
        ''' <summary>A sheet by 1-based number.</summary>
        Default Public ReadOnly Property Item(index As Integer) As Worksheet
            Get
                ' Only a number is accepted here, while Excel's Worksheets also takes a sheet
                ' name.
                Return Items(index - 1)
            End Get
        End Property
    End Class

    Public Class Worksheet
        Public Property Name As String
        Public ReadOnly Property Cells As New Cells
    End Class

    Public Class Cells
        Friend ReadOnly Items As New SortedDictionary(Of Tuple(Of Integer, Integer), Range)
        ''' <summary>The cell at a 1-based row and column.</summary>
        Default Public ReadOnly Property Item(row As Integer, column As Integer) As Range
            Get
                Dim key = Tuple.Create(row, column)
                Dim r As Range = Nothing
                If Not Items.TryGetValue(key, r) Then
                    r = New Range
                    Items(key) = r
                End If
                Return r
            End Get
        End Property
    End Class

    Public Class Range
        Public Property Value As Object
        Public ReadOnly Property Font As New Font
    End Class

    Public Class Font
        Public Property Bold As Boolean
    End Class
End Namespace
