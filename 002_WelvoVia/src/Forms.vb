Imports System.IO
Imports System.Reflection

''' <summary>Settings of the dashboard: getting-started wizard, saves folder, refresh interval and start-up dashboard.</summary>
Public Class Preferences
    Inherits BaseDialog
    Private chkWizard As New CheckBox With {.Text = "Show the Getting Started wizard", .AutoSize = True}
    Private txtSavesPath As New TextBox
    Private btnBrowse As New Button With {.Text = "...", .Size = New Size(28, 22)}
    Private nudRefresh As New NumericUpDown With {.Minimum = 0, .Maximum = 1440}
    Private cboStartup As New ComboBox

    Public Sub New()
        Title = "Settings"
        Dim y As Integer = 12
        chkWizard.Location = New Point(12, y) : pnlMain.Controls.Add(chkWizard) : y += 30
        y = AddRow("Dashboards folder:", txtSavesPath, y, 250)
        btnBrowse.Location = New Point(404, txtSavesPath.Top - 1) : pnlMain.Controls.Add(btnBrowse)
        y = AddRow("Refresh every (min):", nudRefresh, y, 80)
        cboStartup.Items.AddRange(New Object() {"Last", "None"})
        y = AddRow("Open at start-up:", cboStartup, y, 250)
        FitMain(440, y + 8)
        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click
    End Sub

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
            If Decimal.TryParse(nudRefresh.Text, Typed) Then RefreshInterval = CInt(Typed)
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

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using fbd As New FolderBrowserDialog With {.SelectedPath = txtSavesPath.Text}
            If fbd.ShowDialog(Me) = DialogResult.OK Then txtSavesPath.Text = fbd.SelectedPath
        End Using
    End Sub
End Class

''' <summary>Product, version, edition and serial number of the given assembly.</summary>
Public Class AboutBox
    Inherits BaseDialog
    Private lblInfo As New Label With {.Location = New Point(12, 12), .Size = New Size(380, 150)}
    Private _AppEntryAssembly As Assembly

    Public Sub New()
        Title = "About WelvoVia Dash"
        pnlMain.Controls.Add(lblInfo)
        btnCancel.Visible = False
        FitMain(400, 170)
        AppEntryAssembly = GetType(AboutBox).Assembly
    End Sub

    Public Property AppEntryAssembly() As Assembly
        Get
            Return _AppEntryAssembly
        End Get
        Set(ByVal value As Assembly)
            _AppEntryAssembly = value
            If value Is Nothing Then Return
            Dim Name As AssemblyName = value.GetName
            Dim Product As String = Name.Name
            Dim pa As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(value, GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
            If pa IsNot Nothing AndAlso pa.Product <> "" Then Product = pa.Product
            Dim Copyright As String = ""
            Dim ca As AssemblyCopyrightAttribute = CType(Attribute.GetCustomAttribute(value, GetType(AssemblyCopyrightAttribute)), AssemblyCopyrightAttribute)
            If ca IsNot Nothing Then Copyright = ca.Copyright
            lblInfo.Text = Product & vbCrLf & "Version " & Name.Version.ToString & vbCrLf & vbCrLf &
                "Edition: " & Globals.Edition & vbCrLf & "Serial number: " & Globals.SerialNumber & vbCrLf & vbCrLf & Copyright
        End Set
    End Property

    Public ReadOnly Property InfoText() As String
        Get
            Return lblInfo.Text
        End Get
    End Property
End Class

''' <summary>The three title-bar colours and the text colour of the dashboard, with a preview.</summary>
Public Class SelectDashColors
    Inherits BaseDialog
    Private Swatches(3) As Button
    Private Preview As New Panel With {.Location = New Point(12, 130), .Size = New Size(360, 24)}

    Public Sub New()
        Title = "Title Bar Colors"
        Dim Captions As String() = {"Gradient colour 1:", "Gradient colour 2:", "Summary colour:", "Text colour:"}
        Dim y As Integer = 8
        For i As Integer = 0 To 3
            Swatches(i) = New Button With {.FlatStyle = FlatStyle.Flat, .Height = 22, .Tag = i}
            AddHandler Swatches(i).Click, AddressOf Swatch_Click
            y = AddRow(Captions(i), Swatches(i), y, 60)
        Next
        Preview.Top = y
        pnlMain.Controls.Add(Preview)
        AddHandler Preview.Paint, AddressOf Preview_Paint
        FitMain(400, y + 32)
    End Sub

    Public Property Color1() As Color
        Get
            Return Swatches(0).BackColor
        End Get
        Set(ByVal value As Color)
            Swatches(0).BackColor = value : Preview.Invalidate()
        End Set
    End Property
    Public Property Color2() As Color
        Get
            Return Swatches(1).BackColor
        End Get
        Set(ByVal value As Color)
            Swatches(1).BackColor = value : Preview.Invalidate()
        End Set
    End Property
    Public Property Color3() As Color
        Get
            Return Swatches(2).BackColor
        End Get
        Set(ByVal value As Color)
            Swatches(2).BackColor = value : Preview.Invalidate()
        End Set
    End Property
    Public Property TextColor() As Color
        Get
            Return Swatches(3).BackColor
        End Get
        Set(ByVal value As Color)
            Swatches(3).BackColor = value : Preview.Invalidate()
        End Set
    End Property

    Private Sub Swatch_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim b As Button = CType(sender, Button)
        Using cd As New ColorDialog With {.Color = b.BackColor, .FullOpen = True}
            If cd.ShowDialog(Me) = DialogResult.OK Then b.BackColor = cd.Color : Preview.Invalidate()
        End Using
    End Sub

    Private Sub Preview_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Using br As New Drawing2D.LinearGradientBrush(Preview.ClientRectangle, Color.FromArgb(255, Color2), Color.FromArgb(255, Color1), Drawing2D.LinearGradientMode.Vertical)
            e.Graphics.FillRectangle(br, Preview.ClientRectangle)
        End Using
        Using tb As New SolidBrush(Color.FromArgb(255, TextColor))
            e.Graphics.DrawString("Panel title", New Font(SystemFonts.DefaultFont, FontStyle.Bold), tb, 4, 5)
        End Using
    End Sub
End Class

''' <summary>Collects the user's name, e-mail and a description for an error and writes the report file.</summary>
Public Class ErrorInformationCollector
    Inherits BaseDialog
    Private txtName As New TextBox
    Private txtEmail As New TextBox
    Private txtDescription As New TextBox With {.Multiline = True, .Height = 60, .ScrollBars = ScrollBars.Vertical}
    Private txtError As New TextBox With {.Multiline = True, .Height = 110, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}
    Private ReadOnly _Exception As Exception
    Private _ReportFile As String

    Public Sub New(ByVal ex As Exception)
        _Exception = ex
        Title = "Send Error Report"
        btnOK.Text = "Save Report"
        Dim y As Integer = 8
        y = AddRow("Your name:", txtName, y, 300)
        y = AddRow("Your e-mail:", txtEmail, y, 300)
        y = AddRow("What were you doing?", txtDescription, y, 300)
        y = AddRow("Error:", txtError, y, 300)
        FitMain(470, y + 4)
        txtName.Text = Globals.ErrorName
        txtEmail.Text = Globals.ErrorEmail
        txtError.Text = If(ex Is Nothing, "(no error recorded)", ex.ToString)
    End Sub

    ''' <summary>The file the last report was written to.</summary>
    Public ReadOnly Property ReportFile() As String
        Get
            Return _ReportFile
        End Get
    End Property

    ''' <summary>Writes the report (sender, description, error, edition and the log's tail) into the application data folder.</summary>
    Public Function SaveReport() As String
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
            sb.AppendLine() : sb.AppendLine("Log (last lines):")
            For i As Integer = Math.Max(0, Lines.Length - 50) To Lines.Length - 1
                sb.AppendLine(Lines(i))
            Next
        End If
        _ReportFile = Path.Combine(Globals.AppDataFolder, "ErrorReport_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt")
        File.WriteAllText(_ReportFile, sb.ToString)
        Return _ReportFile
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Try
            MsgBox("The error report was saved to " & SaveReport() & "." & vbCrLf & "Please send this file to support.", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox("The error report could not be saved: " & ex.Message, MsgBoxStyle.Exclamation)
            Me.DialogResult = DialogResult.None
        End Try
    End Sub
End Class

''' <summary>First-start guide: how to build a dashboard, and whether to show this again.</summary>
Public Class GettingStartedWizard
    Inherits BaseDialog
    Private ReadOnly _Dashboard As Dashboard
    Private chkShowAgain As New CheckBox With {.Text = "Show this guide when the dashboard starts", .AutoSize = True}

    Public Sub New(ByVal Dashboard As Dashboard)
        _Dashboard = Dashboard
        Title = "Getting Started"
        btnOK.Text = "Finish"
        btnCancel.Visible = False
        Dim lbl As New Label With {.Location = New Point(12, 8), .Size = New Size(440, 150), .Text =
            "Welcome to WelvoVia Dash." & vbCrLf & vbCrLf &
            "1. Click New to start a dashboard: it begins with one blank panel." & vbCrLf &
            "2. Right-click a panel's title (or use its setup button) to choose the panel type, the data it lists and how it is shown: list, graph or KPI." & vbCrLf &
            "3. Add panels beside it or rows below it from the same menu." & vbCrLf &
            "4. Double-click the dashboard title to rename it, then Save: it appears in the saves bar." & vbCrLf &
            "5. Settings sets the dashboards folder and which dashboard opens at start-up."}
        pnlMain.Controls.Add(lbl)
        chkShowAgain.Location = New Point(12, 166)
        pnlMain.Controls.Add(chkShowAgain)
        FitMain(470, 196)
        If Dashboard IsNot Nothing Then chkShowAgain.Checked = Dashboard.ShowGettingStartedWizard
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If _Dashboard IsNot Nothing AndAlso _Dashboard.ShowGettingStartedWizard <> chkShowAgain.Checked Then
            _Dashboard.ShowGettingStartedWizard = chkShowAgain.Checked
            _Dashboard.SerializeGlobalSettings()
        End If
    End Sub
End Class
