' Lets the user pick which dashboard panels are output, in what order and with which page breaks,
' and how they are output: printer, PDF, CSV or HTML. Panels start in lstControls and move into
' lstPrint. Each change to lstPrint is written to the dashboard's current print provider by
' SavePrintOrder. On load, LoadPrintOrder restores the saved order from the provider's stored item
' IDs. Option controls write straight into the provider's PrintOptions as they change. The OK and
' preview buttons replace the dashboard's provider with one of the chosen kind, refill its items
' from lstPrint and call Print.
Option Explicit On 

Imports System.Collections.Generic
Imports System
Imports System.ComponentModel
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinGrid.ExcelExport

Imports System.IO


Partial Public Class PrintSetup
    Inherits BaseDialog

    ''' <summary>
    ''' When True, SavePrintOrder leaves the provider's item list untouched.
    ''' </summary>
    Dim DoNotSave As Boolean

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Load and every option handler reach the provider through this stored grid, so this is the
    ''' constructor to use when the form is shown.
    ''' </summary>
    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me._DashboardGrid = DashboardGrid


    End Sub


    ''' <summary>
    ''' Creates a PrinterPrintProvider on the parent dashboard only when none exists. Later reads
    ''' return that same instance until a print button assigns a different provider.
    ''' </summary>
    Private ReadOnly Property PrintProvider() As PrintProvider
        Get
            'If an old DNJ (before 9.1.0) then the ParentDashboard.PrintProvider will be
            'nothing and crash
            If Me.DashboardGrid.ParentDashboard.PrintProvider Is Nothing Then
                Me.DashboardGrid.ParentDashboard.PrintProvider = New PrinterPrintProvider(Me.DashboardGrid)
            End If

            Return Me.DashboardGrid.ParentDashboard.PrintProvider
        End Get
    End Property

    Dim _DashboardGrid As WelvoVia.DashboardGrid
    Private ReadOnly Property DashboardGrid() As WelvoVia.DashboardGrid
        Get
            Return Me._DashboardGrid
        End Get
    End Property

    ''' <summary>
    ''' Setting the option controls below raises their Changed handlers, which write the values
    ''' straight back into PrintOptions. For example, a stored empty separator checks optShaded, and
    ''' its handler then stores "Shaded".
    ''' </summary>
    Private Sub PrintSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' The CSV option is available only when the global export permission allows it.
        If Globals.IsAllowedToExportToExcel = False Then
            Me.optExcel.Enabled = False
        Else
            Me.optExcel.Enabled = True
        End If

        ' Columns and items are cleared first so that loading the form again does not duplicate
        ' them.
        Me.lstControls.Columns.Clear()
        Me.lstPrint.Columns.Clear()

        Me.lstControls.Items.Clear()
        Me.lstPrint.Items.Clear()

        Me.lstControls.Columns.Add("Name", 200, HorizontalAlignment.Left)
        Me.lstPrint.Columns.Add("Name", 200, HorizontalAlignment.Left)

        ' Each item's Tag holds its panel. SavePrintOrder passes that Tag to the provider, and
        ' LoadPrintOrder matches it by ID.
        For Each mypanel As BasePanel In DashboardGrid.GetAllPanels()
            Dim Item As ListViewItem = Me.lstControls.Items.Add(mypanel.Title)
            Item.Tag = mypanel
        Next


        'Load our printing options

        Me.PrintSeparator = PrintProvider.PrintOptions.ListItemSeparator

        If Me.PrintProvider.PrintOptions.IsLandscape = True Then
            Me.optLandscape.Checked = True
        Else
            Me.optPortrait.Checked = True
        End If

        Me.txtReportTitle.Text = PrintProvider.PrintOptions.ReportTitle

        Me.cboGraphSize.Text = PrintProvider.PrintOptions.GraphSize

        Me.txtFooterText.Text = PrintProvider.PrintOptions.FooterText


        ' Must run after lstControls is filled, because it moves the matching items out of
        ' lstControls.
        LoadPrintOrder()

        UpdatePanelTypeOptionsBoxes()

        ttOpenPDF.SetToolTip(Me.chkOpenPDF, "If this is checked, then the file will automatically open after it is created.")
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        If lstControls.SelectedItems.Count > 0 Then
            ' A ListViewItem can belong to only one ListView, so it is removed from its source
            ' list before being added to the other.
            For Each LvItem In lstControls.SelectedItems
                lstControls.Items.Remove(LvItem)
                lstPrint.Items.Add(LvItem)
            Next
        End If

        ' Rewrites the provider's whole item list from lstPrint, then refreshes which option
        ' groups are shown.
        SavePrintOrder()

        UpdatePanelTypeOptionsBoxes()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If lstPrint.SelectedItems.Count > 0 Then
            For Each LvItem In lstPrint.SelectedItems

                ' Page-break entries are discarded rather than returned, because lstControls holds
                ' only panels.
                If (DirectCast(LvItem, ListViewItem).Text = "-PageBreak-") Then
                    lstPrint.Items.Remove(LvItem)
                Else
                    lstPrint.Items.Remove(LvItem)
                    lstControls.Items.Add(LvItem)
                End If
            Next
        End If


        SavePrintOrder()

        UpdatePanelTypeOptionsBoxes()
    End Sub

    Private Sub btnMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUp.Click
        ' Moves the item only when exactly one is selected and it is not already first. For
        ' example, an item at index 2 is removed and reinserted at index 1.
        If lstPrint.SelectedItems.Count = 1 Then
            Dim i As Integer = lstPrint.SelectedItems.Item(0).Index

            If i <> 0 Then
                ' The item is held before removal so that it can be reinserted, because removing
                ' it also drops it from SelectedItems.
                Dim obj As Object = lstPrint.SelectedItems.Item(0)
                lstPrint.Items.Remove(lstPrint.SelectedItems.Item(0))
                lstPrint.Items.Insert(i - 1, obj)
            End If
        End If
        ' Saves even when nothing moved, which rewrites the same order.
        SavePrintOrder()
        lstPrint.Focus()
    End Sub

    Private Sub btnMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveDown.Click
        If lstPrint.SelectedItems.Count = 1 Then
            Dim i As Integer = lstPrint.SelectedItems.Item(0).Index
            ' The last item cannot move down. With 4 items, index 3 is left in place.
            If i <> lstPrint.Items.Count - 1 Then
                Dim obj As Object = lstPrint.SelectedItems.Item(0)
                lstPrint.Items.Remove(lstPrint.SelectedItems.Item(0))
                lstPrint.Items.Insert(i + 1, obj)
            End If
        End If
        SavePrintOrder()
        lstPrint.Focus()
    End Sub

    ''' <summary>
    ''' Shows the list options when any chosen panel's display style directly derives from UltraList
    ''' or UltraKPIControl. Shows the graph options when one directly derives from GraphControl.
    ''' Only the immediate base type is compared. Page-break entries have a String Tag, so TryCast
    ''' gives Nothing and they are skipped.
    ''' </summary>
    Private Sub UpdatePanelTypeOptionsBoxes()
        Me.grpListOptions.Visible = False
        Me.grpGraphOptions.Visible = False

        For Each LvItem As ListViewItem In lstPrint.Items

            Dim Obj = LvItem.Tag
            Dim Panel As BasePanel = TryCast(Obj, BasePanel)
            If Panel IsNot Nothing Then
                If Panel.DisplayStyle.GetType.BaseType Is GetType(UltraList) OrElse Panel.DisplayStyle.GetType.BaseType Is GetType(UltraKPIControl) Then
                    Me.grpListOptions.Visible = True
                    Continue For
                End If

                If Panel.DisplayStyle.GetType.BaseType Is GetType(GraphControl) Then
                    Me.grpGraphOptions.Visible = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each Tag passed on is either a panel or the "-PageBreak-" marker string.
    ''' </summary>
    Private Sub SavePrintOrder()

        If DoNotSave = False Then
            Me.PrintProvider.ClearPrintItems()

            Dim item As ListViewItem
            For Each item In lstPrint.Items
                Me.PrintProvider.AddPrintItem(item.Tag)
            Next
        End If


    End Sub

    ''' <summary>
    ''' Reads the provider's stored items as strings. The page-break marker becomes a new break
    ''' entry, and any other non-empty name is matched against panel IDs. A name that matches no
    ''' remaining panel is dropped silently. A repeated ID moves only once, because the first match
    ''' has already left lstControls. An error shows a message box, and items moved before it stay
    ''' in lstPrint.
    ''' </summary>
    Private Sub LoadPrintOrder()
        Try
            Dim Name As String
            For Each Name In Me.PrintProvider.PrintItems
                If Name = "-PageBreak-" Then
                    Dim ItemBreak = Me.lstPrint.Items.Add("-PageBreak-")
                    ItemBreak.Tag = "-PageBreak-"
                ElseIf Name IsNot Nothing AndAlso Name <> "" Then
                    For i As Integer = 0 To lstControls.Items.Count - 1
                        Dim Item As ListViewItem = Me.lstControls.Items(i)
                        ' The CType is valid because lstControls only ever holds panel-tagged
                        ' items.
                        If CType(Item.Tag, BasePanel).ID = Name Then
                            Me.lstControls.Items.Remove(Item)
                            Me.lstPrint.Items.Add(Item)
                            Exit For
                        End If
                    Next
                End If
            Next
        Catch err As Exception
            MsgBox(err.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the dashboard's provider with one of the chosen kind, so later PrintProvider reads
    ''' return the new one. For CSV, cancelling the file dialog returns before anything is replaced.
    ''' The item list is then rebuilt on the new provider from lstPrint before Print is called.
    ''' </summary>
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        If Me.optExcel.Checked = True Then
            Dim savediag As New SaveFileDialog
            savediag.DefaultExt = "csv"
            savediag.Filter = "*.csv|*.csv"
            If savediag.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Me.DashboardGrid.ParentDashboard.PrintProvider = New CSVPrintProvider(Me.DashboardGrid)
                CType(Me.DashboardGrid.ParentDashboard.PrintProvider, CSVPrintProvider).Filename = savediag.FileName
            Else
                Return
            End If
        ElseIf Me.optHTML.Checked Then
            Me.DashboardGrid.ParentDashboard.PrintProvider = New HTMLPrintProvider(Me.DashboardGrid)
        Else
            Me.DashboardGrid.ParentDashboard.PrintProvider = New InfragisticsPrintProvider(Me.DashboardGrid)
        End If

        Me.PrintProvider.ClearPrintItems()

        For Each LvItem As ListViewItem In Me.lstPrint.Items
            Me.PrintProvider.AddPrintItem(LvItem.Tag)
        Next

        Me.PrintProvider.Print()

    End Sub

    ''' <summary>
    ''' In PDF mode this button is labelled "Print" and writes a PDF, opening it afterwards if
    ''' chkOpenPDF is checked. Otherwise it shows a print preview.
    ''' </summary>
    Private Sub btnPrintPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrintPreview.Click


        If PrintPDF = True Then
            Me.DashboardGrid.ParentDashboard.PrintProvider = New InfragisticsPDFPrintProvider(Me.DashboardGrid)
            CType(Me.PrintProvider, WelvoVia.InfragisticsPDFPrintProvider).OpenWhenDone = Me.chkOpenPDF.Checked
        Else
            Me.DashboardGrid.ParentDashboard.PrintProvider = New InfragisticsPrintPreviewProvider(Me.DashboardGrid)
        End If


        Me.PrintProvider.ClearPrintItems()

        For Each LvItem As ListViewItem In Me.lstPrint.Items
            Me.PrintProvider.AddPrintItem(LvItem.Tag)
        Next

        Me.PrintProvider.Print()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub

    Private Sub lstControls_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstControls.DoubleClick
        btnAdd_Click(Nothing, Nothing)
    End Sub

    Private Sub lstPrint_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstPrint.DoubleClick
        btnRemove_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Appends a break at the end of lstPrint. Its Tag is the same marker text that LoadPrintOrder
    ''' recognises.
    ''' </summary>
    Private Sub btnInsertPageBreak_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ItemBreak = Me.lstPrint.Items.Add("-PageBreak-")
        ItemBreak.Tag = "-PageBreak-"

        SavePrintOrder()
    End Sub

    ''' <summary>
    ''' Printer mode: OK prints, the second button previews, and orientation can be chosen.
    ''' </summary>
    Private Sub optPrinter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPrinter.CheckedChanged
        Me.btnOK.Enabled = True
        Me.btnPrintPreview.Text = "Print Preview"
        Me.chkOpenPDF.Enabled = False
        Me.btnPrintPreview.Enabled = True
        Me.grpPageOrientation.Visible = True
        Me.grpHTMLOptions.Visible = False
    End Sub

    ''' <summary>
    ''' PDF mode: OK is disabled, so output happens only through the second button, relabelled
    ''' "Print".
    ''' </summary>
    Private Sub optPDF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPDF.CheckedChanged
        Me.btnOK.Enabled = False
        Me.btnPrintPreview.Text = "Print"
        Me.chkOpenPDF.Enabled = True
        Me.btnPrintPreview.Enabled = True
        Me.grpPageOrientation.Visible = True
        Me.grpHTMLOptions.Visible = False
    End Sub

    ''' <summary>
    ''' CSV mode has no preview and no page orientation.
    ''' </summary>
    Private Sub optExcel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optExcel.CheckedChanged
        Me.btnOK.Enabled = True
        Me.btnPrintPreview.Text = "Print Preview"
        Me.chkOpenPDF.Enabled = False
        Me.btnPrintPreview.Enabled = False
        Me.grpPageOrientation.Visible = False
        Me.grpHTMLOptions.Visible = False
    End Sub

    ''' <summary>
    ''' HTML mode shows its own options group instead of orientation, and has no preview.
    ''' </summary>
    Private Sub optHTML_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optHTML.CheckedChanged
        Me.btnOK.Enabled = True
        Me.btnPrintPreview.Text = "Print Preview"
        Me.chkOpenPDF.Enabled = False
        Me.btnPrintPreview.Enabled = False
        Me.grpPageOrientation.Visible = False
        Me.grpHTMLOptions.Visible = True
    End Sub

    ''' <summary>
    ''' Edits the font in the current provider's PrintOptions. Cancelling the dialog leaves the font
    ''' unchanged.
    ''' </summary>
    Private Sub btnTitleFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTitleFont.Click
        Dim fontDialog As New FontDialog()
        fontDialog.Font = Me.PrintProvider.PrintOptions.PrintFont

        If fontDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.PrintProvider.PrintOptions.PrintFont = fontDialog.Font
        End If

    End Sub

    ''' <summary>
    ''' Orientation is written to whichever provider is current when the button changes.
    ''' </summary>
    Private Sub optPortrait_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPortrait.CheckedChanged
        Me.PrintProvider.PrintOptions.IsLandscape = False
    End Sub

    Private Sub optLandscape_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLandscape.CheckedChanged
        Me.PrintProvider.PrintOptions.IsLandscape = True
    End Sub

    ''' <summary>
    ''' One handler serves all three separator buttons, and reads the combined choice through
    ''' PrintSeparator.
    ''' </summary>
    Private Sub optLineItemSeparators_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optNone.CheckedChanged, optLine.CheckedChanged, optShaded.CheckedChanged
        Me.PrintProvider.PrintOptions.ListItemSeparator = Me.PrintSeparator
    End Sub

    Private Sub txtReportTitle_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtReportTitle.TextChanged
        Me.PrintProvider.PrintOptions.ReportTitle = txtReportTitle.Text
    End Sub

    Private ReadOnly Property PrintPDF() As Boolean
        Get
            If optPDF.Checked = True Then

                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Private Function IsLandscape() As Boolean
        Return optLandscape.Checked
    End Function

    ''' <summary>
    ''' Get maps the checked button to its string, falling back to "Shaded" when none is checked.
    ''' Set checks optShaded for an empty string. A value other than "Line", "Shaded" or "None"
    ''' checks nothing, so the previous selection stays.
    ''' </summary>
    Private Property PrintSeparator() As String
        Get
            If optLine.Checked Then
                Return "Line"
            ElseIf optShaded.Checked Then
                Return "Shaded"
            ElseIf optNone.Checked Then
                Return "None"
            Else
                Return "Shaded"
            End If

        End Get
        Set(ByVal value As String)
            If value = "" Then
                optShaded.Checked = True
            Else
                If value = "Line" Then
                    optLine.Checked = True
                End If
                If value = "Shaded" Then
                    optShaded.Checked = True
                End If
                If value = "None" Then
                    optNone.Checked = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Graph size is stored only when the selected index changes, not on free typing.
    ''' </summary>
    Private Sub cboGraphSize_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboGraphSize.SelectedIndexChanged
        Me.PrintProvider.PrintOptions.GraphSize = Me.cboGraphSize.Text
    End Sub

    Private Sub txtFooterText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFooterText.TextChanged
        Me.PrintProvider.PrintOptions.FooterText = txtFooterText.Text
    End Sub

    ''' <summary>
    ''' Passes the current provider's PrintOptions to the HTML options dialog. The Using block
    ''' disposes the dialog once it closes.
    ''' </summary>
    Private Sub btnHTMLSelectOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHTMLSelectOptions.Click
        Using Dlg As New WelvoVia.HTMLPrintOptions(Me.PrintProvider.PrintOptions)

            Dlg.ShowDialog(Me)
        End Using
    End Sub

End Class
