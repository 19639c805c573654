''' <summary>
''' Base of the print and export providers. Print items are stored as panel IDs (or "-PageBreak-") in the
''' dashboard's own PrintOptions, so what PrintSetup chooses is saved with the dashboard; CurrentPrintList
''' resolves them to the panels. Subclasses produce the output in BeginPrint; printer-style subclasses page
''' through PrintDoc_PrintPage.
''' </summary>
Public MustInherit Class PrintProvider

    ''' <summary>What a display style gets to draw with: the page graphics, the current vertical position and the options.</summary>
    Public Class PrintEventArgs
        Inherits EventArgs
        Public Property Graphics As Graphics
        Public Property PrintPosition As Single
        Public Property PrintOptions As PrintOptions
        Public Sub New(ByVal Graphics As Graphics, ByVal PrintPosition As Single, ByVal PrintOptions As PrintOptions)
            Me.Graphics = Graphics
            Me.PrintPosition = PrintPosition
            Me.PrintOptions = PrintOptions
        End Sub
    End Class

    Public Const PageBreak As String = "-PageBreak-"

    Private ReadOnly _DashboardGrid As DashboardGrid
    Private _OwnOptions As PrintOptions
    Private _CurrentPage As Integer
    Private _ItemIndex As Integer

    Public Event PrintComplete(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New(ByVal DashboardGrid As DashboardGrid)
        _DashboardGrid = DashboardGrid
    End Sub

    Public ReadOnly Property DashboardGrid() As DashboardGrid
        Get
            Return _DashboardGrid
        End Get
    End Property

    ''' <summary>The dashboard's saved print options (a private set when the grid has no dashboard).</summary>
    Public ReadOnly Property PrintOptions() As PrintOptions
        Get
            If _DashboardGrid IsNot Nothing AndAlso _DashboardGrid.ParentDashboard IsNot Nothing Then Return _DashboardGrid.ParentDashboard.PrintOptions
            If _OwnOptions Is Nothing Then _OwnOptions = New PrintOptions
            Return _OwnOptions
        End Get
    End Property

    ''' <summary>Panel IDs and page breaks, in print order.</summary>
    Public ReadOnly Property PrintItems() As ArrayList
        Get
            Return PrintOptions.PrintItems
        End Get
    End Property

    Public Sub ClearPrintItems()
        PrintItems.Clear()
    End Sub

    ''' <summary>Adds a panel (stored by its ID) or the "-PageBreak-" marker.</summary>
    Public Sub AddPrintItem(ByVal Item As Object)
        If TypeOf Item Is BasePanel Then
            PrintItems.Add(CType(Item, BasePanel).ID)
        ElseIf Item IsNot Nothing Then
            PrintItems.Add(CStr(Item))
        End If
    End Sub

    ''' <summary>The print items as panels (and page-break strings); IDs of panels no longer on the dashboard are left out.</summary>
    Protected ReadOnly Property CurrentPrintList() As Collection
        Get
            Dim Result As New Collection
            Dim Panels As List(Of BasePanel) = If(_DashboardGrid IsNot Nothing, _DashboardGrid.GetAllPanels, New List(Of BasePanel))
            For Each ID As Object In PrintItems
                If CStr(ID) = PageBreak Then
                    Result.Add(PageBreak)
                Else
                    For Each p As BasePanel In Panels
                        If p.ID = CStr(ID) Then
                            Result.Add(p)
                            Exit For
                        End If
                    Next
                End If
            Next
            Return Result
        End Get
    End Property

    Protected Property CurrentPage() As Integer
        Get
            Return _CurrentPage
        End Get
        Set(ByVal value As Integer)
            _CurrentPage = value
            If value = 0 Then _ItemIndex = 0
        End Set
    End Property

    ''' <summary>Produces the output; False or nothing when nothing was printed.</summary>
    Protected MustOverride Function BeginPrint() As Boolean

    Public Function Print() As Boolean
        Return BeginPrint()
    End Function

    Protected Sub OnComplete(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent PrintComplete(sender, e)
    End Sub

    ''' <summary>
    ''' Lays out one page: the report title on the first page, then each item's title and its display
    ''' style's drawing, until a style reports a full page or a page break comes; the footer goes at the bottom.
    ''' </summary>
    Protected Overridable Sub PrintDoc_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim Items As Collection = CurrentPrintList
        Dim g As Graphics = e.Graphics
        Dim TitleFont As Font = If(PrintOptions.PrintFont, New Font("Arial", 14, FontStyle.Bold))
        Dim TextFont As Font = If(PrintOptions.TextFont, New Font("Arial", 10))
        Dim pa As New PrintEventArgs(g, e.MarginBounds.Top, PrintOptions)
        _CurrentPage += 1

        If _CurrentPage = 1 AndAlso Not String.IsNullOrEmpty(PrintOptions.ReportTitle) Then
            g.DrawString(PrintOptions.ReportTitle, TitleFont, Brushes.Black, e.MarginBounds.Left, pa.PrintPosition)
            pa.PrintPosition += g.MeasureString(PrintOptions.ReportTitle, TitleFont).Height + 10
        End If

        Dim PrintedOnPage As Boolean = False
        e.HasMorePages = False
        While _ItemIndex < Items.Count
            Dim Item As Object = Items(_ItemIndex + 1)
            If TypeOf Item Is String Then
                _ItemIndex += 1
                If PrintedOnPage Then
                    e.HasMorePages = _ItemIndex < Items.Count
                    Exit While
                End If
                Continue While
            End If
            Dim Panel As BasePanel = CType(Item, BasePanel)
            If Panel.DisplayStyle Is Nothing Then
                _ItemIndex += 1
                Continue While
            End If
            PrintOptions.IsFirstPanelOnPage = Not PrintedOnPage
            Dim StartPosition As Single = pa.PrintPosition
            Dim TitleHeight As Single = g.MeasureString(Panel.Title, TextFont).Height
            g.DrawString(Panel.Title, New Font(TextFont, FontStyle.Bold), Brushes.Black, e.MarginBounds.Left, pa.PrintPosition)
            pa.PrintPosition += TitleHeight + 4
            Dim PageFull As Boolean = Panel.DisplayStyle.Print(e, pa)
            If PageFull Then
                If pa.PrintPosition <= StartPosition + TitleHeight + 4 AndAlso Not PrintedOnPage Then
                    ' Nothing of this item fits even on a fresh page: skip it.
                    _ItemIndex += 1
                End If
                e.HasMorePages = _ItemIndex < Items.Count
                Exit While
            End If
            PrintedOnPage = True
            _ItemIndex += 1
            pa.PrintPosition += 12
        End While

        If Not String.IsNullOrEmpty(PrintOptions.FooterText) Then
            g.DrawString(PrintOptions.FooterText, TextFont, Brushes.Gray, e.MarginBounds.Left, e.MarginBounds.Bottom + 4)
        End If
        If Not e.HasMorePages Then _ItemIndex = 0
    End Sub
End Class
