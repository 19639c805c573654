' Builds an Infragistics report from the provider's current print list and publishes it as a PDF.
' When PDFFilename is empty it first asks for a path with a save dialog, and it can open the
' finished file.
Imports System.Diagnostics
Imports Infragistics.Win.UltraWinGrid

Public Class InfragisticsPDFPrintProvider
    Inherits PrintProvider
    Public Property PDFFilename As String
    Public Property OpenWhenDone As Boolean

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New(DashboardGrid)
    End Sub


    Protected Overrides Function BeginPrint() As Boolean
        If PrintItems.Count > 0 Then

            Dim dpm As New InfragisticsPrintManager
            dpm.GenerateReport(CurrentPrintList, PrintOptions)

            'If they haven't set a filename then create one
            If PDFFilename = "" Then
                Dim savefiledialoghere As New SaveFileDialog
                savefiledialoghere.AddExtension = True
                savefiledialoghere.DefaultExt = "pdf"
                savefiledialoghere.Filter = "PDF|*.pdf"
                savefiledialoghere.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                Dim result As DialogResult = savefiledialoghere.ShowDialog()
                If result = Windows.Forms.DialogResult.OK Or result = DialogResult.Yes Then
                    PDFFilename = savefiledialoghere.FileName
                Else
                    ' Cancelling leaves with the default False and skips OnComplete, so the report
                    ' generated above is discarded.
                    Exit Function
                End If
            End If

            dpm.GeneratePDF(PDFFilename)
            ' PDFFilename keeps the chosen path, so a later call on the same provider writes there
            ' without asking.
            If OpenWhenDone Then
                Process.Start(PDFFilename)
            End If

            OnComplete(Me, New System.EventArgs)
            Return True

        End If
    End Function
End Class
