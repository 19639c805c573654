''' <summary>
''' Content of the "WelvoVia Dash" group of ACT!'s navigation bar: a button that opens the
''' dashboard and a tip naming the dashboard shown.
''' </summary>
Public Class LeftNavControl
    Inherits UserControl

    Friend WithEvents btnOpen As Button
    Friend WithEvents lblTip As Label
    Private picIcon As PictureBox

    Public Sub New()
        picIcon = New PictureBox With {.Image = My.Resources.TLD_Icon32, .Size = New Size(32, 32), .Location = New Point(6, 6)}
        btnOpen = New Button With {.Text = "Open the dashboard", .Location = New Point(44, 10), .AutoSize = True}
        lblTip = New Label With {.Location = New Point(6, 48), .Size = New Size(180, 60), .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        Me.Controls.AddRange(New Control() {picIcon, btnOpen, lblTip})
        Me.Name = "LeftNavControl"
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
