' Prints the provider's current print list on a printer chosen in a print dialog.
' InfragisticsPrintManager builds the report and pages it through its PrintDocument.
Imports System.Drawing.Printing

Public Class InfragisticsPrintProvider
    Inherits PrintProvider

    

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New(DashboardGrid)
    End Sub

    Protected Overrides Function BeginPrint() As Boolean

        If PrintItems.Count > 0 Then
            Dim pd As New PrintDialog
            If pd.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    Dim ipm As New InfragisticsPrintManager
                    ' Assigned before GenerateReport so that the paper list and the grid export
                    ' paper come from the chosen printer.
                    ipm.PrintDocument.PrinterSettings = pd.PrinterSettings
                    ipm.GenerateReport(CurrentPrintList, PrintOptions)
                    pd.Document = ipm.PrintDocument
                    ipm.PrintDocument.DefaultPageSettings.Landscape = PrintOptions.IsLandscape
                    ipm.PrintDocument.Print()
                Catch ex As Exception
                    MsgBox("Print Failed.  " & ex.Message)
                End Try
            Else
                ' Cancelling returns False without OnComplete. A failed print still reaches
                ' OnComplete after its message.
                Exit Function
            End If

            OnComplete(Me, New System.EventArgs)

        End If

    End Function

    
End Class
