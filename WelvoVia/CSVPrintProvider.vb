' Exports the list-style panels of a dashboard print run to one CSV file. BeginPrint walks the
' base class's CurrentPrintList and skips string entries and any panel whose DisplayStyle is not a
' grid-backed list. For each remaining panel it builds a header line from band 0's column
' captions, then one line per filtered-in data row, with every field wrapped in double quotes.
' Filename must be set before printing: the file is deleted once, then each panel's block is
' appended, so several panels end up stacked in the same file.
Imports Infragistics.Win.UltraWinGrid
Imports System.IO

Public Class CSVPrintProvider

    Inherits PrintProvider

    ''' <summary>
    ''' While this stays empty, the CSV text is still built for each panel but nothing is deleted or
    ''' written.
    ''' </summary>
    Private _Filename As String = ""

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New(DashboardGrid)
    End Sub

    Public Property Filename() As String
        Get
            Return _Filename
        End Get
        Set(ByVal value As String)
            _Filename = value
        End Set
    End Property



    Protected Overrides Function BeginPrint() As Boolean
        ' Runs only when PrintItems has entries, yet it iterates CurrentPrintList; item members
        ' such as DisplayStyle are resolved late-bound on Object.
        If Me.PrintItems.Count > 0 Then
            Logging.WriteToLog("BeginPrint()", Logging.DiagnosticLevel.InfoLog)
            Try
                ' Deleting here, once before the loop, is what lets the append below hold only
                ' this run's panels.
                If Filename <> "" AndAlso System.IO.File.Exists(Filename) Then System.IO.File.Delete(Filename)
                For Each item As Object In Me.CurrentPrintList
                    Try
                        If item.GetType Is GetType(String) Then
                            Continue For
                        End If
                        Dim Panel As BasePanel = DirectCast(item, BasePanel)
                        If (item.DisplayStyle.GetType.BaseType Is GetType(System.Windows.Forms.ListControl)) OrElse (item.DisplayStyle.GetType Is GetType(System.Windows.Forms.ListControl)) Then
                            Continue For
                        End If
                        ' A panel is kept only when its DisplayStyle is an UltraList, or a type
                        ' whose direct base is UltraList or UltraAQKPI; BaseType looks one level
                        ' up only, so deeper subclasses are skipped.
                        If (Not item.displaystyle.GetType.BaseType Is GetType(UltraList)) AndAlso (Not item.DisplayStyle.GetType Is GetType(UltraList)) AndAlso (Not item.DisplayStyle.GetType.BaseType Is GetType(UltraAQKPI)) Then
                            Continue For
                        End If

                        Dim grid As UltraGrid
                        If item.DisplayStyle.GetType.BaseType Is GetType(UltraAQKPI) Then
                            grid = DirectCast(item.DisplayStyle, UltraAQKPI).List
                        Else
                            grid = DirectCast(item.DisplayStyle, UltraList).List
                        End If

                        Dim builder As New System.Text.StringBuilder

                        For Each Column As UltraGridColumn In grid.DisplayLayout.Bands(0).Columns

                            builder.Append("""")
                            ' Embedded quotes are doubled, so the caption Say "hi" is written as
                            ' "Say ""hi""".
                            builder.Append(Column.Header.Caption.Replace("""", """"""))
                            builder.Append("""")
                            builder.Append(",")

                        Next

                        ' Drops the trailing comma; with zero columns the index is -1, Remove
                        ' throws, and the catch at the end of the loop logs it and moves to the
                        ' next panel.
                        builder.Remove(builder.Length - 1, 1)
                        builder.AppendLine()

                        ' Only data rows that pass the grid's filters are written, and group-by
                        ' header rows are left out; each row uses its own band's columns, while
                        ' the header came from band 0.
                        For Each row As UltraGridRow In grid.Rows.GetFilteredInNonGroupByRows

                            If Not row.Cells Is Nothing Then

                                For Each Column As UltraGridColumn In row.Band.Columns
                                    Dim cellText As String
                                    If Column.DataType Is GetType(Integer) OrElse Column.DataType Is GetType(Decimal) Then
                                        ' Integer and Decimal columns lose the separators in their
                                        ' displayed text, so 1,234.50 becomes "1234.50" and stays
                                        ' one number when read back.
                                        cellText = row.Cells(Column).Text.Replace(",", "").Replace("""", """""")
                                    Else
                                        cellText = row.Cells(Column).Text.Replace("""", """""")
                                    End If
                                    builder.Append("""")
                                    builder.Append(cellText)
                                    builder.Append("""")
                                    builder.Append(",")

                                Next
                                builder.Remove(builder.Length - 1, 1)
                                builder.AppendLine()
                            End If

                        Next
                        If Filename <> "" Then
                            Logging.WriteToLog("Saving: " & Filename, Logging.DiagnosticLevel.InfoLog)
                            Try
                                ' Each exported panel is appended; the file was emptied before the first one.
                                Dim file As New System.IO.StreamWriter(Filename, True)
                                file.Write(builder.ToString)
                                file.Close()
                            Catch ex As Exception
                                Logging.WriteToLog("Cannot save CSV file", Logging.DiagnosticLevel.ErrorLog, ex)
                            End Try
                        End If

                    Catch ex As Exception
                        ' A failure on one panel is logged here and the loop continues with the
                        ' next panel, so the file keeps every panel written so far.
                        Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)
                    End Try
                Next
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception
                Logging.WriteToLog("There was an error printing to csv.", Logging.DiagnosticLevel.ErrorLog, ex)
            End Try
        End If
    End Function

End Class
