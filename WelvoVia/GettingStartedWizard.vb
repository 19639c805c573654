''' <summary>First-start guide: how to build a dashboard, and whether to show this again.</summary>
Public Class GettingStartedWizard
    Private ReadOnly _Dashboard As Dashboard

    Public Sub New(ByVal Dashboard As Dashboard)
        InitializeComponent()
        _Dashboard = Dashboard
        ' With no dashboard the box keeps its designer state, and OK then saves nothing.
        If Dashboard IsNot Nothing Then chkShowAgain.Checked = Dashboard.ShowGettingStartedWizard
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' The settings file is rewritten only when the choice actually changed.
        If _Dashboard IsNot Nothing AndAlso _Dashboard.ShowGettingStartedWizard <> chkShowAgain.Checked Then
            _Dashboard.ShowGettingStartedWizard = chkShowAgain.Checked
            _Dashboard.SerializeGlobalSettings()
        End If
    End Sub
End Class
