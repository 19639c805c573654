' Shows the provider's current print list in a print preview dialog. The pages are rendered
' through the PrintDocument of an InfragisticsPrintManager.
Imports System.Drawing.Printing
Imports WelvoVia.BasePanel

Public Class InfragisticsPrintPreviewProvider
    Inherits PrintProvider

    

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New(DashboardGrid)
    End Sub

    Protected Overrides Function BeginPrint() As Boolean

        If PrintItems.Count > 0 Then

            Dim ppd As New PrintPreviewDialog
            ppd.Width = 1000
            ppd.Height = 700
            Dim dpm As New InfragisticsPrintManager

            dpm.GenerateReport(CurrentPrintList, PrintOptions)
            ' PrintPage reads this default landscape flag when the page settings report no
            ' printable area.
            dpm.PrintDocument.DefaultPageSettings.Landscape = PrintOptions.IsLandscape
            ppd.Document = dpm.PrintDocument
            ppd.ShowDialog()
            ppd.Dispose()

            OnComplete(Me, New System.EventArgs)

        End If

    End Function
End Class
