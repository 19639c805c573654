''' <summary>KPI display style on a grid.</summary>
Public Class UltraKPIControl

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
            Return "UltraKPIControl"
        End Get
    End Property
    Public Overrides Function IsDisplayStyleAllowed(ByVal Panel As BasePanel) As Boolean
        ' The KPI style is offered only when the panel's component has at least one KPI. A missing
        ' component or a missing KPI list counts as none.
        Return Panel.Component IsNot Nothing AndAlso Panel.Component.KPIs IsNot Nothing AndAlso Panel.Component.KPIs.Count > 0
    End Function

    ''' <summary>The table shown, kept for printing.</summary>
    Public ReadOnly Property Table() As DataTable
        Get
            ' TryCast returns Nothing when the grid is unbound or bound to something other than a
            ' DataTable, so Print can receive Nothing.
            Return TryCast(grdList.DataSource, DataTable)
        End Get
    End Property

    Public Overrides Sub RefreshDisplay(ByVal Components As ICollection)
        MyBase.RefreshDisplay(Components)
        ' The base refresh runs first. The grid is then rebound to a newly built table, which
        ' replaces the previous data source.
        grdList.DataSource = KPITable.Build(Component, Me)
    End Sub

    Public Overrides Function Print(ByRef e As System.Drawing.Printing.PrintPageEventArgs, ByRef pa As PrintProvider.PrintEventArgs) As Boolean
        Return KPIControl.PrintTable(Table, e, pa)
    End Function
End Class
