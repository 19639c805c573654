' Stand-in for the PDFCreatorPilot3 COM library: the PDF document object that PDFPrintProvider fills with one
' page image per printed page; the work is handed on to PDFsharp.
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace PDFCreatorPilot3Lib
    Public Enum TxPDFPageSize
        txPDFPSLetter = 0
    End Enum

    Public Enum TxPDFPageOrientation
        txPDFPOPortrait = 0
        txPDFPOLandscape = 1
    End Enum

    Public Enum TxImageCompressionType
        itcNone = 0
    End Enum

    Public Interface PDFDocument3
        Sub StartEngine(licensee As String, key As String)
        Property FileName As String
        Property AutoLaunch As Boolean
        Sub BeginDoc()
        Sub NewPage()
        Sub EndDoc()
        Property PDFPAGE_Size As TxPDFPageSize
        Property PDFPAGE_Orientation As TxPDFPageOrientation
        ReadOnly Property PDFPAGE_Width As Double
        ReadOnly Property PDFPAGE_Height As Double
        Function AddImageFromFilename(fileName As String, compression As TxImageCompressionType) As Integer
        Sub PDFPAGE_ShowImage(imageIndex As Integer, x As Double, y As Double, width As Double, height As Double, angle As Double)
    End Interface

    ''' <summary>A PDF document written page by page; sizes are in points, (0,0) is the top left corner.</summary>
    Public Class PDFDocument3Class
        Implements PDFDocument3

        Private _doc As PdfDocument
        Private _page As PdfPage
        Private _size As TxPDFPageSize = TxPDFPageSize.txPDFPSLetter
        Private _orientation As TxPDFPageOrientation = TxPDFPageOrientation.txPDFPOPortrait
        Private ReadOnly _images As New List(Of XImage)

        Public Sub StartEngine(licensee As String, key As String) Implements PDFDocument3.StartEngine
        End Sub

        Public Property FileName As String Implements PDFDocument3.FileName
        Public Property AutoLaunch As Boolean Implements PDFDocument3.AutoLaunch

        Public Sub BeginDoc() Implements PDFDocument3.BeginDoc
            _doc = New PdfDocument()
            _images.Clear()
            NewPage()
        End Sub

        Public Sub NewPage() Implements PDFDocument3.NewPage
            _page = _doc.AddPage()
            ApplySize()
        End Sub

        Public Sub EndDoc() Implements PDFDocument3.EndDoc
            _doc.Save(FileName)
            _doc.Close()
            For Each img In _images
                img.Dispose()
            Next
            _images.Clear()
            If AutoLaunch Then
                Try
                    Process.Start(New ProcessStartInfo(FileName) With {.UseShellExecute = True})
                Catch ex As Exception
                    Trace.WriteLine("PDF written but not opened: " & ex.Message)
                End Try
            End If
        End Sub

        Public Property PDFPAGE_Size As TxPDFPageSize Implements PDFDocument3.PDFPAGE_Size
            Get
                Return _size
            End Get
            Set(value As TxPDFPageSize)
                _size = value
                ApplySize()
            End Set
        End Property

        Public Property PDFPAGE_Orientation As TxPDFPageOrientation Implements PDFDocument3.PDFPAGE_Orientation
            Get
                Return _orientation
            End Get
            Set(value As TxPDFPageOrientation)
                _orientation = value
                ApplySize()
            End Set
        End Property

        Public ReadOnly Property PDFPAGE_Width As Double Implements PDFDocument3.PDFPAGE_Width
            Get
                Return _page.Width.Point
            End Get
        End Property

        Public ReadOnly Property PDFPAGE_Height As Double Implements PDFDocument3.PDFPAGE_Height
            Get
                Return _page.Height.Point
            End Get
        End Property

        ''' <summary>Loads an image (JPEG, PNG or BMP, told by its content) and returns its 0-based index.</summary>
        Public Function AddImageFromFilename(fileName As String, compression As TxImageCompressionType) As Integer Implements PDFDocument3.AddImageFromFilename
            _images.Add(XImage.FromStream(New MemoryStream(File.ReadAllBytes(fileName))))
            Return _images.Count - 1
        End Function

        Public Sub PDFPAGE_ShowImage(imageIndex As Integer, x As Double, y As Double, width As Double, height As Double, angle As Double) Implements PDFDocument3.PDFPAGE_ShowImage
            Using gfx = XGraphics.FromPdfPage(_page, XGraphicsPdfPageOptions.Append)
                If angle <> 0 Then gfx.RotateAtTransform(angle, New XPoint(x, y))
                gfx.DrawImage(_images(imageIndex), x, y, width, height)
            End Using
        End Sub

        Private Sub ApplySize()
            If _page Is Nothing Then Return
            Dim w = 612.0, h = 792.0 ' Letter, 8.5 x 11 in
            If _orientation = TxPDFPageOrientation.txPDFPOLandscape Then
                _page.Width = XUnit.FromPoint(h)
                _page.Height = XUnit.FromPoint(w)
            Else
                _page.Width = XUnit.FromPoint(w)
                _page.Height = XUnit.FromPoint(h)
            End If
        End Sub
    End Class
End Namespace
