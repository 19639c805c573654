<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Preferences
    Inherits WelvoVia.BaseDialog

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkWizard = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSavesPath = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.nudRefresh = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboStartup = New System.Windows.Forms.ComboBox()
        Me.Panel2.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.nudRefresh, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.Location = New System.Drawing.Point(0, 193)
        Me.Panel2.Size = New System.Drawing.Size(440, 32)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(276, 5)
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(356, 5)
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.chkWizard)
        Me.pnlMain.Controls.Add(Me.Label1)
        Me.pnlMain.Controls.Add(Me.txtSavesPath)
        Me.pnlMain.Controls.Add(Me.btnBrowse)
        Me.pnlMain.Controls.Add(Me.Label2)
        Me.pnlMain.Controls.Add(Me.nudRefresh)
        Me.pnlMain.Controls.Add(Me.Label3)
        Me.pnlMain.Controls.Add(Me.cboStartup)
        Me.pnlMain.Size = New System.Drawing.Size(440, 137)
        '
        'chkWizard
        '
        Me.chkWizard.AutoSize = True
        Me.chkWizard.Location = New System.Drawing.Point(12, 12)
        Me.chkWizard.Name = "chkWizard"
        Me.chkWizard.Size = New System.Drawing.Size(189, 17)
        Me.chkWizard.TabIndex = 0
        Me.chkWizard.Text = "Show the Getting Started wizard"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 45)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Dashboards folder:"
        '
        'txtSavesPath
        '
        Me.txtSavesPath.Location = New System.Drawing.Point(150, 42)
        Me.txtSavesPath.Name = "txtSavesPath"
        Me.txtSavesPath.Size = New System.Drawing.Size(250, 20)
        Me.txtSavesPath.TabIndex = 2
        '
        'btnBrowse
        '
        Me.btnBrowse.Location = New System.Drawing.Point(404, 41)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(28, 22)
        Me.btnBrowse.TabIndex = 3
        Me.btnBrowse.Text = "..."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 74)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(105, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Refresh every (min):"
        '
        'nudRefresh
        '
        Me.nudRefresh.Location = New System.Drawing.Point(150, 71)
        Me.nudRefresh.Maximum = New Decimal(New Integer() {1440, 0, 0, 0})
        Me.nudRefresh.Name = "nudRefresh"
        Me.nudRefresh.Size = New System.Drawing.Size(80, 20)
        Me.nudRefresh.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 103)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(89, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Open at start-up:"
        '
        'cboStartup
        '
        Me.cboStartup.Items.AddRange(New Object() {"Last", "None"})
        Me.cboStartup.Location = New System.Drawing.Point(150, 100)
        Me.cboStartup.Name = "cboStartup"
        Me.cboStartup.Size = New System.Drawing.Size(250, 21)
        Me.cboStartup.TabIndex = 7
        '
        'Preferences
        '
        Me.ClientSize = New System.Drawing.Size(440, 225)
        Me.Name = "Preferences"
        Me.Text = "Settings"
        Me.Title = "Settings"
        Me.Panel2.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlMain.PerformLayout()
        CType(Me.nudRefresh, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkWizard As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSavesPath As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents nudRefresh As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboStartup As System.Windows.Forms.ComboBox
End Class
