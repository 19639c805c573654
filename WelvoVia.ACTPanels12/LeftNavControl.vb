''' <summary>
''' Content of the "WelvoVia Dash" group of ACT!'s navigation bar: a button that opens the
''' dashboard and a tip naming the dashboard shown.
''' </summary>
Public Class LeftNavControl

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RefreshTip()
    End Sub

    ''' <summary>Shows which dashboard is open, or how to open one.</summary>
    Public Sub RefreshTip()
        Dim text As String = "Click to show your dashboard."
        Try
            If Globals.HasDashboardForm Then
                Dim dash As WelvoVia.Dashboard = Globals.DashboardForm.Dashboard1
                If dash IsNot Nothing AndAlso Not String.IsNullOrEmpty(dash.Title) Then text = "Dashboard: " & dash.Title
            End If
        Catch ex As Exception
            Logging.WriteToLog("Could not read the dashboard name.", Logging.DiagnosticLevel.WarningLog, ex)
        End Try
        lblTip.Text = text
    End Sub

    Private Sub btnOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpen.Click
        If Globals.ACTUI IsNot Nothing Then Globals.ACTUI.ExecuteCommand("act-ui://com.act/application/menu/View/TLRDashboard")
    End Sub
End Class
