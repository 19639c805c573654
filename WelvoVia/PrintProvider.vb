Imports System.IO
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Infragistics.Shared
Imports System.Drawing
Imports Infragistics.Win.UltraWinGrid.DocumentExport

''' <summary>
''' Sends the pages to a printer chosen in a PrintDialog. Drawing each page is left to the base
''' PrintDoc_PrintPage.
''' </summary>
Public Class PrinterPrintProvider
    Inherits PrintProvider
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to this single document, which is
    ''' reused across BeginPrint calls.
    ''' </summary>
    Private WithEvents PrintDoc As New System.Drawing.Printing.PrintDocument

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New(DashboardGrid)
    End Sub

    Protected Overrides Function BeginPrint() As Boolean
        ' With no print items nothing is shown or printed, and OnComplete is not raised.
        If PrintItems.Count > 0 Then
            ' Resets the page counter so a reused provider starts again from the first page.
            CurrentPage = 0
            Dim pDialog As New PrintDialog()
            PrintDoc.DefaultPageSettings.Landscape = PrintOptions.IsLandscape
            pDialog.Document = PrintDoc

            Try
                If pDialog.ShowDialog() = DialogResult.OK Then
                    ' Applied again after the dialog so the saved orientation option wins over any
                    ' change made in the dialog.
                    PrintDoc.DefaultPageSettings.Landscape = PrintOptions.IsLandscape
                    ' Raises PrintPage once per page until the base handler leaves HasMorePages
                    ' false, then raises EndPrint.
                    PrintDoc.Print()
                Else
                    Exit Function
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Raised when the print job ends, so listeners learn of completion through OnComplete.
    ''' </summary>
    Private Sub PrintDoc_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDoc.EndPrint
        OnComplete(Me, New EventArgs())
    End Sub

    Protected Overrides Sub PrintDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDoc.PrintPage
        MyBase.PrintDoc_PrintPage(sender, e)
    End Sub

End Class

''' <summary>
''' Builds a PDF by drawing each page into a bitmap with the base page drawing, saving it to a
''' temporary image file and placing that image full-page in the PDF document.
''' </summary>
Public Class PDFPrintProvider
    Inherits PrintProvider
    Private PDF As PDFCreatorPilot3Lib.PDFDocument3
    Private _PDFFilename As String
    Private _OpenWhenDone As Boolean

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New(DashboardGrid)
    End Sub

    Public Property PDFFilename() As String
        Get
            Return _PDFFilename
        End Get
        Set(ByVal value As String)
            _PDFFilename = value
        End Set
    End Property

    Public Property OpenWhenDone() As Boolean
        Get
            Return _OpenWhenDone
        End Get
        Set(ByVal value As Boolean)
            _OpenWhenDone = value
        End Set
    End Property

    ''' <summary>
    ''' Uses fixed letter-size geometry in hundredths of an inch: 850 x 1100 for portrait with 100
    ''' (one inch) margins, so the margin box is 850 - 200 = 650 wide and 1100 - 200 = 900 high.
    ''' Landscape swaps both rectangles.
    ''' </summary>
    Protected Overrides Function BeginPrint() As Boolean
        Dim myMarginBounds As Rectangle
        Dim myProposedPageBounds As Rectangle
        Dim PEA As System.Drawing.Printing.PrintPageEventArgs

        If PrintOptions.IsLandscape = True Then
            myMarginBounds = New Rectangle(100, 100, 900, 650)
            myProposedPageBounds = New Rectangle(0, 0, 1100, 850)

        Else
            myMarginBounds = New Rectangle(100, 100, 650, 900)
            myProposedPageBounds = New Rectangle(0, 0, 850, 1100)

        End If

        ' The Graphics is Nothing here; PrintDoc_PrintPage replaces these arguments with ones
        ' drawing onto a bitmap before any drawing happens.
        PEA = New System.Drawing.Printing.PrintPageEventArgs(Nothing, myMarginBounds, myProposedPageBounds, New System.Drawing.Printing.PageSettings)


        Try
            ' If the COM object cannot be created, the failure is logged and the method returns
            ' with nothing written and no OnComplete.
            PDF = New PDFCreatorPilot3Lib.PDFDocument3Class()
        Catch ex As Exception
            Logging.WriteToLog("Could not load PDF creator COM object.", Logging.DiagnosticLevel.ErrorLog, ex)
            Exit Function
        End Try

        PDF.StartEngine("licensee@company.example", "PDF-CREATOR-LICENSE-KEY")
        ' With no file name set (Nothing or empty), the user is asked for one in a save dialog
        ' that opens on the desktop. Cancelling ends the export.
        If PDFFilename = "" Then
            Dim DialogResult As DialogResult

            Dim SFD As New SaveFileDialog()
            SFD.AddExtension = True
            SFD.DefaultExt = "pdf"
            SFD.Filter = "PDF|*.pdf"
            SFD.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            DialogResult = SFD.ShowDialog()
            If DialogResult = DialogResult.OK Or DialogResult = DialogResult.Yes Then
                ' Stored on the property, so a later export with the same provider reuses this
                ' file without asking again.
                PDFFilename = SFD.FileName
            Else
                Exit Function
            End If
        End If
        ' An existing file is deleted first. If that fails with an IOException, for example
        ' because the file is open elsewhere, the export stops after logging.
        If File.Exists(PDFFilename) Then
            Try
                File.Delete(PDFFilename)
            Catch ex As IO.IOException
                Logging.WriteToLog("Error printing to pdf: " & ex.ToString, Logging.DiagnosticLevel.ErrorLog, ex)
                Exit Function
            End Try
        End If
        PDF.FileName = PDFFilename
        PDF.AutoLaunch = OpenWhenDone
        Try
            PDF.BeginDoc()
        Catch ex As Exception
            Logging.WriteToLog("Error printing to pdf: " & ex.ToString, Logging.DiagnosticLevel.ErrorLog, ex)
            Exit Function
        End Try


        ' Renders every page synchronously here, rather than through a PrintDocument.
        PrintDoc_PrintPage(Nothing, PEA)

    End Function

    ''' <summary>
    ''' Each page is drawn by the base handler onto a white bitmap the size of PageBounds, for
    ''' example 850 x 1100 pixels in portrait. The temporary file name and the PDF page index both
    ''' use CurrentPage as it stands after that drawing.
    ''' </summary>
    Protected Overrides Sub PrintDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim pageBitmap As Bitmap
        Dim pageGraphics As Graphics
        Dim pageIndex As Integer

        Do
            pageBitmap = New Bitmap(e.PageBounds.Width, e.PageBounds.Height)
            pageGraphics = Graphics.FromImage(pageBitmap)
            pageGraphics.Clear(Color.White)
            e = New Printing.PrintPageEventArgs(pageGraphics, e.MarginBounds, e.PageBounds, New System.Drawing.Printing.PageSettings)
            MyBase.PrintDoc_PrintPage(sender, e)
            Try 'Add bitmap to pdf document
                pageBitmap.Save(Path.GetTempPath & "\dashprint" & CurrentPage & ".bmp", Imaging.ImageFormat.Jpeg)
                ' The Graphics and Bitmap are disposed once the image is saved, so the temporary
                ' file is finished before the PDF library reads it.
                pageGraphics.Dispose()
                pageBitmap.Dispose()
                ' Lets the UI process pending messages between pages of a long export.
                Application.DoEvents()

                ' Page size and orientation are set for every page before its image is added.
                PDF.PDFPAGE_Size = PDFCreatorPilot3Lib.TxPDFPageSize.txPDFPSLetter
                If PrintOptions.IsLandscape = True Then
                    PDF.PDFPAGE_Orientation = PDFCreatorPilot3Lib.TxPDFPageOrientation.txPDFPOLandscape
                Else
                    PDF.PDFPAGE_Orientation = PDFCreatorPilot3Lib.TxPDFPageOrientation.txPDFPOPortrait

                End If

                pageIndex = PDF.AddImageFromFilename(Path.GetTempPath & "\dashprint" & CurrentPage & ".bmp", CType(0, PDFCreatorPilot3Lib.TxImageCompressionType))
                ' Stretches the image over the full page width and height.
                PDF.PDFPAGE_ShowImage(CInt(CurrentPage - 1), 0, 0, PDF.PDFPAGE_Width, PDF.PDFPAGE_Height, 0)

                ' When the base handler asks for another page, a new PDF page is started and a
                ' nested call renders it; this call then returns. As a result, only the call for
                ' the last page reaches EndDoc and OnComplete.
                If Not (e.HasMorePages) Then
                    'Nothing
                Else
                    PDF.NewPage()
                    e.HasMorePages = False
                    IO.File.Delete(Path.GetTempPath & "\dashprint" & CurrentPage & ".bmp")
                    PrintDoc_PrintPage(Nothing, e)
                    Return
                End If
                System.IO.File.Delete(Path.GetTempPath & "\dashprint" & CurrentPage & ".bmp")
            Catch ex As IO.IOException
                Logging.WriteToLog("Error printing to pdf: " & ex.ToString, Logging.DiagnosticLevel.ErrorLog, ex)
            Catch ex As Exception
                Logging.WriteToLog("Error printing to pdf: " & ex.ToString, Logging.DiagnosticLevel.ErrorLog, ex)
            End Try

        Loop While (e.HasMorePages)
        PDF.EndDoc()
        OnComplete(Me, New EventArgs())
    End Sub
End Class

''' <summary>
''' Shows the pages in a maximised print preview and prints them if the dialog returns OK. Page
''' drawing is left to the base handler.
''' </summary>
Public Class PrintPreviewPrintProvider
    Inherits PrintProvider
    ''' <summary>
    ''' A new PrintDocument is assigned on each BeginPrint. Because the field is WithEvents, that
    ''' assignment moves the Handles bindings to the new document.
    ''' </summary>
    Private WithEvents PrintDoc As System.Drawing.Printing.PrintDocument

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New(DashboardGrid)
    End Sub

    Protected Overrides Function BeginPrint() As Boolean
        If PrintItems.Count > 0 Then
            PrintDoc = New Printing.PrintDocument
            CurrentPage = 0
            ' Preview generation raises the document's PrintPage and EndPrint events itself, so
            ' these handlers and OnComplete run for the preview as well as for any later Print.
            Dim pDialog As New PrintPreviewDialog()
            PrintDoc.DefaultPageSettings.Landscape = PrintOptions.IsLandscape
            pDialog.Document = PrintDoc
            pDialog.StartPosition = FormStartPosition.CenterParent
            pDialog.WindowState = FormWindowState.Maximized

            Try
                If pDialog.ShowDialog() = DialogResult.OK Then
                    PrintDoc.DefaultPageSettings.Landscape = PrintOptions.IsLandscape
                    PrintDoc.Print()
                Else
                    Exit Function
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                ' Runs on every path, including the Exit Function taken when the dialog is not
                ' accepted.
                pDialog.Dispose()
            End Try
        End If
    End Function

    Private Sub PrintDoc_EndPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDoc.EndPrint
        OnComplete(Me, New EventArgs())

    End Sub

    Protected Overrides Sub PrintDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDoc.PrintPage
        MyBase.PrintDoc_PrintPage(sender, e)
    End Sub

End Class
