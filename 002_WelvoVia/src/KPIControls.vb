''' <summary>Shared by the KPI styles: the component's KPIs as a table, one row per key (e.g. user) and one column per KPI, with a total row.</summary>
Friend Module KPITable
    Public Function Build(ByVal Component As IDataComponent, ByVal Sender As Object) As DataTable
        Dim dt As New DataTable("KPI")
        dt.Columns.Add("Name", GetType(String))
        If Component Is Nothing OrElse Component.KPIs Is Nothing Then Return dt
        Dim Rows As New Dictionary(Of String, DataRow)
        Dim Totals As New List(Of Double)
        For Each k As KPI In Component.KPIs
            Dim col As DataColumn = dt.Columns.Add(k.Name, GetType(Double))
            Dim rs As KPI.KPIReturnSet = k.GetValues(Sender)
            Dim Sum As Double = 0
            If rs IsNot Nothing AndAlso rs.Values IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Double) In rs.Values
                    If Not Rows.ContainsKey(kv.Key) Then
                        Rows(kv.Key) = dt.NewRow
                        Rows(kv.Key)("Name") = kv.Key
                        dt.Rows.Add(Rows(kv.Key))
                    End If
                    Rows(kv.Key)(col) = kv.Value
                    Sum += kv.Value
                Next
            End If
            Totals.Add(Sum)
        Next
        If Component.KPIs.Count > 0 Then
            Dim TotalRow As DataRow = dt.NewRow
            TotalRow("Name") = "Total"
            For i As Integer = 0 To Totals.Count - 1
                TotalRow(i + 1) = Totals(i)
            Next
            dt.Rows.Add(TotalRow)
        End If
        Return dt
    End Function
End Module

''' <summary>KPI display style on a grid.</summary>
Public Class UltraKPIControl
    Inherits BaseDisplayStyle
    Friend WithEvents grdList As Infragistics.Win.UltraWinGrid.UltraGrid

    Public Sub New()
        grdList = New Infragistics.Win.UltraWinGrid.UltraGrid With {.Dock = DockStyle.Fill}
        Me.Controls.Add(grdList)
        Me.Name = "UltraKPIControl"
    End Sub

    Public Overrides ReadOnly Property StyleType() As String
        Get
            Return "KPI"
        End Get
    End Property
    Public Overrides ReadOnly Property StyleName() As String
        Get
            Return "UltraKPIControl"
        End Get
    End Property
    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        Return Panel.Component IsNot Nothing AndAlso Panel.Component.KPIs IsNot Nothing AndAlso Panel.Component.KPIs.Count > 0
    End Function

    ''' <summary>The table shown, kept for printing.</summary>
    Public ReadOnly Property Table() As DataTable
        Get
            Return TryCast(grdList.DataSource, DataTable)
        End Get
    End Property

    Public Overrides Sub RefreshDisplay(ByVal Components As ICollection)
        MyBase.RefreshDisplay(Components)
        grdList.DataSource = KPITable.Build(Component, Me)
    End Sub

    Public Overrides Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        Return KPIControl.PrintTable(Table, e, pa)
    End Function
End Class

''' <summary>KPI display style on a plain list view.</summary>
Public Class KPIControl
    Inherits BaseDisplayStyle
    Friend WithEvents lstList As ListView
    Private _Table As DataTable

    Public Sub New()
        lstList = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .GridLines = True}
        Me.Controls.Add(lstList)
        Me.Name = "KPIControl"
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
        Return Panel.Component IsNot Nothing AndAlso Panel.Component.KPIs IsNot Nothing AndAlso Panel.Component.KPIs.Count > 0
    End Function

    Public Overrides Sub RefreshDisplay(ByVal Components As ICollection)
        MyBase.RefreshDisplay(Components)
        _Table = KPITable.Build(Component, Me)
        lstList.BeginUpdate()
        lstList.Columns.Clear()
        lstList.Items.Clear()
        For Each c As DataColumn In _Table.Columns
            lstList.Columns.Add(c.ColumnName, 110, If(c.Ordinal = 0, HorizontalAlignment.Left, HorizontalAlignment.Right))
        Next
        For Each r As DataRow In _Table.Rows
            Dim it As New ListViewItem(CStr(r(0)))
            For i As Integer = 1 To _Table.Columns.Count - 1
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
        pa.PrintPosition = y
        Return False
    End Function
End Class
