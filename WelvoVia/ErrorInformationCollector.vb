''' <summary>Collects the user's name, e-mail and a description for an error and writes the report file.</summary>
Public Class ErrorInformationCollector
    Private ReadOnly _Exception As Exception

    Public Sub New(ByVal ex As Exception)
        InitializeComponent()
        _Exception = ex
        ' Prefilled with the name and e-mail that the last SaveReport stored.
        txtName.Text = Globals.ErrorName
        txtEmail.Text = Globals.ErrorEmail
        txtError.Text = If(ex Is Nothing, "(no error recorded)", ex.ToString)
    End Sub

    ''' <summary>Writes the report (sender, description, error, edition and the log's tail) into the application data folder.</summary>
    Public Function SaveReport() As String
        ' Stored before the file is written, so they are kept even if writing fails.
        Globals.ErrorName = txtName.Text
        Globals.ErrorEmail = txtEmail.Text
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("WelvoVia Dash error report " & DateTime.Now.ToString("u"))
        sb.AppendLine("Name: " & txtName.Text)
        sb.AppendLine("E-mail: " & txtEmail.Text)
        sb.AppendLine("Version: " & GetType(Dashboard).Assembly.GetName.Version.ToString & "  Edition: " & Globals.Edition)
        sb.AppendLine("Description: " & txtDescription.Text)
        sb.AppendLine()
        sb.AppendLine(txtError.Text)
        If File.Exists(Logging.LogFile) Then
            Dim Lines As String() = File.ReadAllLines(Logging.LogFile)
            sb.AppendLine()
            sb.AppendLine("Log (last lines):")
            ' Only the last 50 lines are copied: a 30-line log starts at 0, a 200-line log at 150.
            For i As Integer = Math.Max(0, Lines.Length - 50) To Lines.Length - 1
                sb.AppendLine(Lines(i))
            Next
        End If
        ' Names are unique only to the second; two saves within the same second write the same
        ' file.
        Dim ReportFile As String = Path.Combine(Globals.AppDataFolder, "ErrorReport_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt")
        File.WriteAllText(ReportFile, sb.ToString)
        Return ReportFile
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            MsgBox("The error report was saved to " & SaveReport() & "." & vbCrLf & "Please send this file to support.", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox("The error report could not be saved: " & ex.Message, MsgBoxStyle.Exclamation)
            ' Resetting DialogResult keeps the form open after a failed save, so the user can try
            ' again.
            Me.DialogResult = DialogResult.None
        End Try
    End Sub
End Class
