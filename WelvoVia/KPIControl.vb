''' <summary>KPI display style on a plain list view.</summary>
Public Class KPIControl

    ''' <summary>
    ''' Kept from the last refresh so that Print draws the same table the list shows.
    ''' </summary>
    Private _Table As DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "KPI"
        End Get
    End Property
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "KPIControl"
        End Get
    End Property
    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        ' Offered only for a component with at least one KPI; PanelSetup asks this before listing
        ' the style.
        Return Panel.Component IsNot Nothing AndAlso Panel.Component.KPIs IsNot Nothing AndAlso Panel.Component.KPIs.Count > 0
    End Function

    Public Overrides Sub RefreshDisplay(ByVal Components As ICollection)
        MyBase.RefreshDisplay(Components)
        ' Build runs every KPI's handler with this control as the sender.
        _Table = KPITable.Build(Component, Me)
        lstList.BeginUpdate()
        lstList.Columns.Clear()
        lstList.Items.Clear()
        For Each c As DataColumn In _Table.Columns
            ' Column 0 holds the row keys and is left-aligned; the KPI columns are right-aligned
            ' numbers, and all columns are 110 pixels wide.
            lstList.Columns.Add(c.ColumnName, 110, If(c.Ordinal = 0, HorizontalAlignment.Left, HorizontalAlignment.Right))
        Next
        For Each r As DataRow In _Table.Rows
            Dim it As New ListViewItem(CStr(r(0)))
            For i As Integer = 1 To _Table.Columns.Count - 1
                ' A DBNull cell, from a key missing in one KPI or from a total that does not add
                ' up, stays blank. Other values get thousands separators and at most two decimals,
                ' so 12345.678 shows as 12,345.68 under an English culture.
                it.SubItems.Add(If(IsDBNull(r(i)), "", CDbl(r(i)).ToString("#,##0.##")))
            Next
            lstList.Items.Add(it)
        Next
        lstList.EndUpdate()
    End Sub

    Public Overrides Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        Return PrintTable(_Table, e, pa)
    End Function

    ''' <summary>Draws a small table; True when it does not fit below the current position.</summary>
    Friend Shared Function PrintTable(ByVal dt As DataTable, ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return False
        Dim f As Font = If(pa.PrintOptions.TextFont, New Font("Arial", 9))
        Dim LineHeight As Single = f.GetHeight(pa.Graphics) + 2
        ' The header and all rows must fit together: with a line height of 16 and three rows, 64
        ' units are needed below PrintPosition, otherwise nothing is drawn and True is returned.
        If pa.PrintPosition + LineHeight * (dt.Rows.Count + 1) > e.MarginBounds.Bottom Then Return True
        Dim ColWidth As Single = CSng(e.MarginBounds.Width / dt.Columns.Count)
        Dim y As Single = pa.PrintPosition
        For i As Integer = 0 To dt.Columns.Count - 1
            pa.Graphics.DrawString(dt.Columns(i).ColumnName, New Font(f, FontStyle.Bold), Brushes.Black, e.MarginBounds.Left + i * ColWidth, y)
        Next
        y += LineHeight
        For Each r As DataRow In dt.Rows
            For i As Integer = 0 To dt.Columns.Count - 1
                Dim s As String = If(IsDBNull(r(i)), "", If(i = 0, CStr(r(i)), CDbl(r(i)).ToString("#,##0.##")))
                pa.Graphics.DrawString(s, f, Brushes.Black, e.MarginBounds.Left + i * ColWidth, y)
            Next
            y += LineHeight
        Next
        ' Moves the position past the table for whatever prints next.
        pa.PrintPosition = y
        Return False
    End Function
End Class
