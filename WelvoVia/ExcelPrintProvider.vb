''' <summary>
''' Exports a dashboard's print items to Excel through the `Excel` helper class. `BeginPrint` starts
''' `Excel` and walks `CurrentPrintList`, skipping string items and `ListControl` display styles.
''' For `UltraList`, `UltraKPIControl` and `KPIControl` styles it exports the item's list with its
''' title. It then adds per-panel totals when `ShowTotalsAtBottom` is set, and final totals when
''' there is more than one item. When `Filename` is non-empty, it saves and closes Excel before
''' disposing the helper. `BeginPrint` returns `True` only if it reaches the end of that sequence.
''' </summary>
Public Class ExcelPrintProvider : Inherits WelvoVia.PrintProvider
	Public Sub New(ByVal DashboardGrid As WelvoVia.DashboardGrid)
		MyBase.New(DashboardGrid)

		' An empty name means `BeginPrint` neither saves nor closes the workbook, and it passes
		' `True` as the last export argument.
		_Filename = ""

	End Sub

	Private _ShowTotalsAtBottom As Boolean
	Public Property ShowTotalsAtBottom() As Boolean
		Get
			Return _ShowTotalsAtBottom
		End Get
		Set(ByVal Value As Boolean)
			_ShowTotalsAtBottom = Value
		End Set
	End Property

	Private _Filename As String
	Public Property Filename() As String
		Get
			Return _Filename
		End Get
		Set(ByVal Value As String)

			' Drops everything from the last dot, so "report.xls" becomes "report" and "data.xlsx"
			' becomes "data"; names without ".xls" keep any other extension.
			If Value.Contains(".xls") Then
				Value = Value.Substring(0, Value.LastIndexOf("."))
			End If

			_Filename = Value
		End Set
	End Property

	Protected Overrides Function BeginPrint() As Boolean

		If Me.PrintItems.Count > 0 Then

			Dim Excel As Excel = Nothing

			Logging.WriteToLog("BeginPrint()", Logging.DiagnosticLevel.InfoLog)

			' If Excel cannot start, the failure is only logged and the method falls through to
			' return `False`.
			Try
				Excel = New Excel
			Catch ex As Exception
				Logging.WriteToLog("There was a problem starting Microsoft Excel.", Logging.DiagnosticLevel.ErrorLog, ex)
			End Try

			If Not Excel Is Nothing Then

				Try

					Dim PrintPanel As BasePanel
					For Each Item As Object In Me.CurrentPrintList
						' Each item is guarded on its own, so one failed export is logged and the
						' loop moves to the next item.
						Try

							If Item.GetType Is GetType(String) Then

							Else

								PrintPanel = CType(Item, BasePanel)

								' The type test matches the exact class or a direct subclass only,
								' since `BaseType` looks one level up; matching `ListControl`
								' items are not exported.
								If Item.DisplayStyle.GetType.BaseType Is GetType(ListControl) OrElse Item.DisplayStyle.GetType Is GetType(ListControl) Then

								Else

									If Item.displaystyle.GetType.BaseType Is GetType(UltraList) OrElse Item.DisplayStyle.GetType Is GetType(UltraList) Then
										Excel.ExportListViewToExcel(CType(Item.DisplayStyle, UltraList).List, Item.Title, Not Me.ShowTotalsAtBottom, _Filename = "")

									ElseIf Item.displaystyle.GetType.BaseType Is GetType(UltraKPIControl) OrElse Item.DisplayStyle.GetType Is GetType(UltraKPIControl) Then
										Excel.ExportListViewToExcel(CType(Item.DisplayStyle, UltraKPIControl).grdList, Item.Title, Not Me.ShowTotalsAtBottom, _Filename = "")

									ElseIf Item.DisplayStyle.GetType.BaseType Is GetType(KPIControl) OrElse Item.DisplayStyle.GetType Is GetType(KPIControl) Then
										Excel.ExportListViewToExcel(CType(Item.DisplayStyle, KPIControl).lstList, Item.Title, Not Me.ShowTotalsAtBottom, _Filename = "")

									End If

								End If

							End If

						Catch ex As Exception
							Logging.WriteToLog("", Logging.DiagnosticLevel.ErrorLog, ex)
						End Try

					Next

					If Me.ShowTotalsAtBottom Then
						Excel.ShowAllPanelsTotals()
					End If

					' With a single item there are no final totals, since they would only repeat
					' that item.
					If Me.CurrentPrintList.Count > 1 Then
						Excel.ShowFinalTotals()
					End If

					If _Filename <> "" Then

						Logging.WriteToLog("Saving: " & _Filename, Logging.DiagnosticLevel.InfoLog)
						Excel.Save(_Filename)
						Excel.CloseExcel()

					End If

					Excel.Dispose()
					Excel = Nothing

					' Forces a collection and waits for finalizers so the disposed helper's
					' objects are released before returning.
					GC.Collect()
					GC.WaitForPendingFinalizers()

					Return True

				Catch ex As System.Exception
					Logging.WriteToLog("There was an error printing to Excel.", Logging.DiagnosticLevel.ErrorLog, ex)
				End Try

			End If

		End If

		' Reached when there are no print items, Excel failed to start or an error escaped the
		' export loop.
		Return False

	End Function

End Class
