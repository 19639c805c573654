''' <summary>Settings of the dashboard: getting-started wizard, saves folder, refresh interval and start-up dashboard.</summary>
Public Class Preferences

    Public Property ShowGettingStartedWizard() As Boolean
        Get
            Return chkWizard.Checked
        End Get
        Set(ByVal value As Boolean)
            chkWizard.Checked = value
        End Set
    End Property
    Public Property DashSavesPath() As String
        Get
            Return txtSavesPath.Text
        End Get
        Set(ByVal value As String)
            txtSavesPath.Text = value
        End Set
    End Property
    Public Property RefreshInterval() As Integer
        Get
            Dim Typed As Decimal ' a typed number is not in Value yet under Mono until the box parses it
            If Decimal.TryParse(nudRefresh.Text, Typed) Then Me.RefreshInterval = CInt(Typed)
            Return CInt(nudRefresh.Value)
        End Get
        Set(ByVal value As Integer)
            nudRefresh.Value = Math.Max(nudRefresh.Minimum, Math.Min(nudRefresh.Maximum, value))
        End Set
    End Property
    ''' <summary>"Last" reopens the last dashboard, "" opens none, anything else is a file.</summary>
    Public Property StartupDash() As String
        Get
            Return If(cboStartup.Text = "None", "", cboStartup.Text)
        End Get
        Set(ByVal value As String)
            cboStartup.Text = If(String.IsNullOrEmpty(value), "None", value)
        End Set
    End Property

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        Using fbd As New FolderBrowserDialog
            fbd.SelectedPath = txtSavesPath.Text
            If fbd.ShowDialog(Me) = DialogResult.OK Then txtSavesPath.Text = fbd.SelectedPath
        End Using
    End Sub
End Class
